Imports System.Data.Common

Namespace norbeno.tsl5Model
    ''' <summary>
    ''' A row of the menus table. NULL columns read as 0 or Nothing.
    ''' </summary>
    Public Class menus
        Public Property idMenus As Integer
        Public Property idGrupoMenu As Integer
        ''' <summary>
        ''' It is 0 when NULL. The tests leave it NULL on top-level rows, which carry idGrupoMenu,
        ''' and set it on children, which leave idGrupoMenu NULL.
        ''' </summary>
        Public Property idMenuPadre As Integer
        Public Property Orden As Integer
        Public Property Texto As String
        Public Property Accion As String
        Public Property Ayuda As String
    End Class

    ''' <summary>
    ''' The menus table, read once through the given connection.
    ''' </summary>
    Public Class tsl5Entities
        ''' <summary>
        ''' The constructor fills this once, so later changes to the table are not seen.
        ''' </summary>
        Public ReadOnly Property menus As New List(Of menus)

        Public Sub New(Conexion As DbConnection)
            ' This takes ownership: the connection is disposed when the constructor ends, so the
            ' caller can't reuse it.
            Using Conexion
                Conexion.Open()
                Using cmd As DbCommand = Conexion.CreateCommand()
                    cmd.CommandText = "SELECT idMenus, idGrupoMenu, idMenuPadre, Orden, Texto, Accion, Ayuda FROM menus"
                    Using dr As DbDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' idMenus has no NULL check, so a NULL there fails the conversion to
                            ' Integer and the constructor throws. The other columns map NULL to 0
                            ' or Nothing.
                            menus.Add(New menus With {
                                .idMenus = dr("idMenus"),
                                .idGrupoMenu = If(IsDBNull(dr("idGrupoMenu")), 0, dr("idGrupoMenu")),
                                .idMenuPadre = If(IsDBNull(dr("idMenuPadre")), 0, dr("idMenuPadre")),
                                .Orden = If(IsDBNull(dr("Orden")), 0, dr("Orden")),
                                .Texto = If(IsDBNull(dr("Texto")), Nothing, dr("Texto")),
                                .Accion = If(IsDBNull(dr("Accion")), Nothing, dr("Accion")),
                                .Ayuda = If(IsDBNull(dr("Ayuda")), Nothing, dr("Ayuda"))})
                        End While
                    End Using
                End Using
            End Using
        End Sub
    End Class
End Namespace
