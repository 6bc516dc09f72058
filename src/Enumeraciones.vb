Namespace norbeno.Enumeraciones
    ''' <summary>
    ''' MySQL is the first value, so a database whose Tipo is never set is a MySQL database.
    ''' </summary>
    Public Enum TipoBD
        MySQL
        SQLServer
        LocalDB
    End Enum

    Public Enum LocalizacionesEnum
        Local
        Remoto
    End Enum
End Namespace
