Namespace Ejemplo
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmPrincipal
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

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.tcFormularios = New System.Windows.Forms.TabControl()
            Me.SuspendLayout()
            '
            'tcFormularios
            '
            Me.tcFormularios.Dock = System.Windows.Forms.DockStyle.Fill
            Me.tcFormularios.Name = "tcFormularios"
            Me.tcFormularios.TabIndex = 0
            '
            'frmPrincipal
            '
            Me.ClientSize = New System.Drawing.Size(640, 400)
            Me.Controls.Add(Me.tcFormularios)
            Me.Name = "frmPrincipal"
            Me.Text = "Ejemplo"
            Me.ResumeLayout(False)
        End Sub

        Friend WithEvents tcFormularios As System.Windows.Forms.TabControl
    End Class
End Namespace
