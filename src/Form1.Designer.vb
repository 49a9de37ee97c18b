<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OpenButton = New System.Windows.Forms.Button()
        Me.SpacesCheckBox = New System.Windows.Forms.CheckBox()
        Me.SingleLineCheckBox = New System.Windows.Forms.CheckBox()
        Me.ResultTextBox = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        Me.OpenButton.Location = New System.Drawing.Point(12, 12)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(75, 23)
        Me.OpenButton.Text = "Open..."
        Me.SpacesCheckBox.Location = New System.Drawing.Point(100, 12)
        Me.SpacesCheckBox.Name = "SpacesCheckBox"
        Me.SpacesCheckBox.Size = New System.Drawing.Size(130, 23)
        Me.SpacesCheckBox.Text = "Recognize spaces"
        Me.SingleLineCheckBox.Location = New System.Drawing.Point(240, 12)
        Me.SingleLineCheckBox.Name = "SingleLineCheckBox"
        Me.SingleLineCheckBox.Size = New System.Drawing.Size(100, 23)
        Me.SingleLineCheckBox.Text = "Single line"
        Me.ResultTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.ResultTextBox.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.ResultTextBox.Location = New System.Drawing.Point(12, 45)
        Me.ResultTextBox.Multiline = True
        Me.ResultTextBox.Name = "ResultTextBox"
        Me.ResultTextBox.ReadOnly = True
        Me.ResultTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ResultTextBox.Size = New System.Drawing.Size(460, 405)
        Me.OpenFileDialog1.Filter = "BMP or TIFF images|*.bmp;*.tif;*.tiff"
        Me.ClientSize = New System.Drawing.Size(484, 462)
        Me.Controls.Add(Me.ResultTextBox)
        Me.Controls.Add(Me.SingleLineCheckBox)
        Me.Controls.Add(Me.SpacesCheckBox)
        Me.Controls.Add(Me.OpenButton)
        Me.Name = "Form1"
        Me.Text = "E13B Demo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents SpacesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SingleLineCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ResultTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

End Class
