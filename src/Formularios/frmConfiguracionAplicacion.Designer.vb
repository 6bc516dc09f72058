Namespace norbeno
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmConfiguracionAplicacion
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        Public Sub New()
            InitializeComponent()
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.lblRutaDatos = New System.Windows.Forms.Label()
            Me.tbRutaDatos = New System.Windows.Forms.TextBox()
            Me.lblRutaTemporales = New System.Windows.Forms.Label()
            Me.tbRutaTemporales = New System.Windows.Forms.TextBox()
            Me.lblServidorLocal = New System.Windows.Forms.Label()
            Me.tbServidorLocal = New System.Windows.Forms.TextBox()
            Me.lblPuertoLocal = New System.Windows.Forms.Label()
            Me.tbPuertoLocal = New System.Windows.Forms.TextBox()
            Me.lblServidorRemoto = New System.Windows.Forms.Label()
            Me.tbServidorRemoto = New System.Windows.Forms.TextBox()
            Me.lblPuertoRemoto = New System.Windows.Forms.Label()
            Me.tbPuertoRemoto = New System.Windows.Forms.TextBox()
            Me.btAceptar = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'lblRutaDatos
            '
            Me.lblRutaDatos.AutoSize = True
            Me.lblRutaDatos.Location = New System.Drawing.Point(12, 15)
            Me.lblRutaDatos.Name = "lblRutaDatos"
            Me.lblRutaDatos.Text = "Ruta de datos"
            '
            'tbRutaDatos
            '
            Me.tbRutaDatos.Location = New System.Drawing.Point(130, 12)
            Me.tbRutaDatos.Name = "tbRutaDatos"
            Me.tbRutaDatos.Size = New System.Drawing.Size(240, 20)
            Me.tbRutaDatos.TabIndex = 0
            '
            'lblRutaTemporales
            '
            Me.lblRutaTemporales.AutoSize = True
            Me.lblRutaTemporales.Location = New System.Drawing.Point(12, 41)
            Me.lblRutaTemporales.Name = "lblRutaTemporales"
            Me.lblRutaTemporales.Text = "Ruta de temporales"
            '
            'tbRutaTemporales
            '
            Me.tbRutaTemporales.Location = New System.Drawing.Point(130, 38)
            Me.tbRutaTemporales.Name = "tbRutaTemporales"
            Me.tbRutaTemporales.Size = New System.Drawing.Size(240, 20)
            Me.tbRutaTemporales.TabIndex = 1
            '
            'lblServidorLocal
            '
            Me.lblServidorLocal.AutoSize = True
            Me.lblServidorLocal.Location = New System.Drawing.Point(12, 67)
            Me.lblServidorLocal.Name = "lblServidorLocal"
            Me.lblServidorLocal.Text = "Servidor local"
            '
            'tbServidorLocal
            '
            Me.tbServidorLocal.Location = New System.Drawing.Point(130, 64)
            Me.tbServidorLocal.Name = "tbServidorLocal"
            Me.tbServidorLocal.Size = New System.Drawing.Size(240, 20)
            Me.tbServidorLocal.TabIndex = 2
            '
            'lblPuertoLocal
            '
            Me.lblPuertoLocal.AutoSize = True
            Me.lblPuertoLocal.Location = New System.Drawing.Point(12, 93)
            Me.lblPuertoLocal.Name = "lblPuertoLocal"
            Me.lblPuertoLocal.Text = "Puerto local"
            '
            'tbPuertoLocal
            '
            Me.tbPuertoLocal.Location = New System.Drawing.Point(130, 90)
            Me.tbPuertoLocal.Name = "tbPuertoLocal"
            Me.tbPuertoLocal.Size = New System.Drawing.Size(240, 20)
            Me.tbPuertoLocal.TabIndex = 3
            '
            'lblServidorRemoto
            '
            Me.lblServidorRemoto.AutoSize = True
            Me.lblServidorRemoto.Location = New System.Drawing.Point(12, 119)
            Me.lblServidorRemoto.Name = "lblServidorRemoto"
            Me.lblServidorRemoto.Text = "Servidor remoto"
            '
            'tbServidorRemoto
            '
            Me.tbServidorRemoto.Location = New System.Drawing.Point(130, 116)
            Me.tbServidorRemoto.Name = "tbServidorRemoto"
            Me.tbServidorRemoto.Size = New System.Drawing.Size(240, 20)
            Me.tbServidorRemoto.TabIndex = 4
            '
            'lblPuertoRemoto
            '
            Me.lblPuertoRemoto.AutoSize = True
            Me.lblPuertoRemoto.Location = New System.Drawing.Point(12, 145)
            Me.lblPuertoRemoto.Name = "lblPuertoRemoto"
            Me.lblPuertoRemoto.Text = "Puerto remoto"
            '
            'tbPuertoRemoto
            '
            Me.tbPuertoRemoto.Location = New System.Drawing.Point(130, 142)
            Me.tbPuertoRemoto.Name = "tbPuertoRemoto"
            Me.tbPuertoRemoto.Size = New System.Drawing.Size(240, 20)
            Me.tbPuertoRemoto.TabIndex = 5
            '
            'btAceptar
            '
            Me.btAceptar.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.btAceptar.Location = New System.Drawing.Point(295, 170)
            Me.btAceptar.Name = "btAceptar"
            Me.btAceptar.Size = New System.Drawing.Size(75, 23)
            Me.btAceptar.TabIndex = 6
            Me.btAceptar.Text = "Aceptar"
            '
            'frmConfiguracionAplicacion
            '
            Me.AcceptButton = Me.btAceptar
            Me.ClientSize = New System.Drawing.Size(384, 205)
            Me.Controls.Add(Me.lblRutaDatos)
            Me.Controls.Add(Me.tbRutaDatos)
            Me.Controls.Add(Me.lblRutaTemporales)
            Me.Controls.Add(Me.tbRutaTemporales)
            Me.Controls.Add(Me.lblServidorLocal)
            Me.Controls.Add(Me.tbServidorLocal)
            Me.Controls.Add(Me.lblPuertoLocal)
            Me.Controls.Add(Me.tbPuertoLocal)
            Me.Controls.Add(Me.lblServidorRemoto)
            Me.Controls.Add(Me.tbServidorRemoto)
            Me.Controls.Add(Me.lblPuertoRemoto)
            Me.Controls.Add(Me.tbPuertoRemoto)
            Me.Controls.Add(Me.btAceptar)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Name = "frmConfiguracionAplicacion"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Configuración de la aplicación"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

        Friend WithEvents lblRutaDatos As System.Windows.Forms.Label
        Friend WithEvents tbRutaDatos As System.Windows.Forms.TextBox
        Friend WithEvents lblRutaTemporales As System.Windows.Forms.Label
        Friend WithEvents tbRutaTemporales As System.Windows.Forms.TextBox
        Friend WithEvents lblServidorLocal As System.Windows.Forms.Label
        Friend WithEvents tbServidorLocal As System.Windows.Forms.TextBox
        Friend WithEvents lblPuertoLocal As System.Windows.Forms.Label
        Friend WithEvents tbPuertoLocal As System.Windows.Forms.TextBox
        Friend WithEvents lblServidorRemoto As System.Windows.Forms.Label
        Friend WithEvents tbServidorRemoto As System.Windows.Forms.TextBox
        Friend WithEvents lblPuertoRemoto As System.Windows.Forms.Label
        Friend WithEvents tbPuertoRemoto As System.Windows.Forms.TextBox
        Friend WithEvents btAceptar As System.Windows.Forms.Button
    End Class
End Namespace
