<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FRMMENU
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDir = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblDir
        '
        Me.lblDir.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDir.Name = "lblDir"
        Me.lblDir.Size = New System.Drawing.Size(640, 40)
        Me.lblDir.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FRMMENU
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 400)
        Me.Controls.Add(Me.lblDir)
        Me.Name = "FRMMENU"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Business NET"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblDir As System.Windows.Forms.Label
End Class
