<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pelritoProgress
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.panelProgress = New System.Windows.Forms.Panel
        Me.picEmpty = New System.Windows.Forms.PictureBox
        Me.picFull = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'panelProgress
        '
        Me.panelProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelProgress.Location = New System.Drawing.Point(25, 11)
        Me.panelProgress.Name = "panelProgress"
        Me.panelProgress.Size = New System.Drawing.Size(140, 18)
        '
        'picEmpty
        '
        Me.picEmpty.Location = New System.Drawing.Point(132, 48)
        Me.picEmpty.Name = "picEmpty"
        Me.picEmpty.Size = New System.Drawing.Size(129, 121)
        Me.picEmpty.Visible = False
        '
        'picFull
        '
        Me.picFull.Location = New System.Drawing.Point(25, 48)
        Me.picFull.Name = "picFull"
        Me.picFull.Size = New System.Drawing.Size(129, 121)
        Me.picFull.Visible = False
        '
        'pelritoProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.picEmpty)
        Me.Controls.Add(Me.picFull)
        Me.Controls.Add(Me.panelProgress)
        Me.Name = "pelritoProgress"
        Me.Size = New System.Drawing.Size(619, 404)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panelProgress As System.Windows.Forms.Panel
    Friend WithEvents picEmpty As System.Windows.Forms.PictureBox
    Friend WithEvents picFull As System.Windows.Forms.PictureBox

End Class
