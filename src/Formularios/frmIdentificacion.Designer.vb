Namespace norbeno
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmIdentificacion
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
            Me.lblUsuario = New System.Windows.Forms.Label()
            Me.tbUsuario = New System.Windows.Forms.TextBox()
            Me.lblClave = New System.Windows.Forms.Label()
            Me.tbClave = New System.Windows.Forms.TextBox()
            Me.btAceptar = New System.Windows.Forms.Button()
            Me.btCancelar = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'lblUsuario
            '
            Me.lblUsuario.AutoSize = True
            Me.lblUsuario.Location = New System.Drawing.Point(12, 15)
            Me.lblUsuario.Name = "lblUsuario"
            Me.lblUsuario.Text = "Usuario"
            '
            'tbUsuario
            '
            Me.tbUsuario.Location = New System.Drawing.Point(90, 12)
            Me.tbUsuario.Name = "tbUsuario"
            Me.tbUsuario.Size = New System.Drawing.Size(180, 20)
            Me.tbUsuario.TabIndex = 0
            '
            'lblClave
            '
            Me.lblClave.AutoSize = True
            Me.lblClave.Location = New System.Drawing.Point(12, 41)
            Me.lblClave.Name = "lblClave"
            Me.lblClave.Text = "Contraseña"
            '
            'tbClave
            '
            Me.tbClave.Location = New System.Drawing.Point(90, 38)
            Me.tbClave.Name = "tbClave"
            Me.tbClave.PasswordChar = "*"c
            Me.tbClave.Size = New System.Drawing.Size(180, 20)
            Me.tbClave.TabIndex = 1
            '
            'btAceptar
            '
            Me.btAceptar.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.btAceptar.Location = New System.Drawing.Point(114, 70)
            Me.btAceptar.Name = "btAceptar"
            Me.btAceptar.Size = New System.Drawing.Size(75, 23)
            Me.btAceptar.TabIndex = 2
            Me.btAceptar.Text = "Aceptar"
            '
            'btCancelar
            '
            Me.btCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btCancelar.Location = New System.Drawing.Point(195, 70)
            Me.btCancelar.Name = "btCancelar"
            Me.btCancelar.Size = New System.Drawing.Size(75, 23)
            Me.btCancelar.TabIndex = 3
            Me.btCancelar.Text = "Cancelar"
            '
            'frmIdentificacion
            '
            Me.AcceptButton = Me.btAceptar
            Me.CancelButton = Me.btCancelar
            Me.ClientSize = New System.Drawing.Size(284, 105)
            Me.Controls.Add(Me.lblUsuario)
            Me.Controls.Add(Me.tbUsuario)
            Me.Controls.Add(Me.lblClave)
            Me.Controls.Add(Me.tbClave)
            Me.Controls.Add(Me.btAceptar)
            Me.Controls.Add(Me.btCancelar)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Name = "frmIdentificacion"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Identificación"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

        Friend WithEvents lblUsuario As System.Windows.Forms.Label
        Friend WithEvents tbUsuario As System.Windows.Forms.TextBox
        Friend WithEvents lblClave As System.Windows.Forms.Label
        Friend WithEvents tbClave As System.Windows.Forms.TextBox
        Friend WithEvents btAceptar As System.Windows.Forms.Button
        Friend WithEvents btCancelar As System.Windows.Forms.Button
    End Class
End Namespace
