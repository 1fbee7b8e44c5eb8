<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSync
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.lblStatus = New System.Windows.Forms.Label
        Me.TimerProgress = New System.Windows.Forms.Timer
        Me.lnkAbort = New System.Windows.Forms.LinkLabel
        Me.lnkDummy = New System.Windows.Forms.LinkLabel
        Me.lblSummary = New System.Windows.Forms.Label
        Me.lnkMapSync = New System.Windows.Forms.LinkLabel
        Me.pelritoProgressBar = New velsaRia.pelritoProgress
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblStatus.ForeColor = System.Drawing.Color.White
        Me.lblStatus.Location = New System.Drawing.Point(4, 267)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(187, 23)
        Me.lblStatus.Text = "Initialising"
        '
        'TimerProgress
        '
        Me.TimerProgress.Interval = 500
        '
        'lnkAbort
        '
        Me.lnkAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkAbort.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkAbort.ForeColor = System.Drawing.Color.White
        Me.lnkAbort.Location = New System.Drawing.Point(185, 267)
        Me.lnkAbort.Name = "lnkAbort"
        Me.lnkAbort.Size = New System.Drawing.Size(54, 27)
        Me.lnkAbort.TabIndex = 2
        Me.lnkAbort.Text = "Abort"
        Me.lnkAbort.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lnkDummy
        '
        Me.lnkDummy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkDummy.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkDummy.ForeColor = System.Drawing.Color.White
        Me.lnkDummy.Location = New System.Drawing.Point(158, 54)
        Me.lnkDummy.Name = "lnkDummy"
        Me.lnkDummy.Size = New System.Drawing.Size(70, 27)
        Me.lnkDummy.TabIndex = 1
        Me.lnkDummy.Text = "dummy"
        Me.lnkDummy.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblSummary
        '
        Me.lblSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSummary.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblSummary.ForeColor = System.Drawing.Color.White
        Me.lblSummary.Location = New System.Drawing.Point(17, 206)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(211, 30)
        Me.lblSummary.Text = "Initialising"
        Me.lblSummary.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lnkMapSync
        '
        Me.lnkMapSync.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkMapSync.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkMapSync.ForeColor = System.Drawing.Color.White
        Me.lnkMapSync.Location = New System.Drawing.Point(93, 0)
        Me.lnkMapSync.Name = "lnkMapSync"
        Me.lnkMapSync.Size = New System.Drawing.Size(144, 24)
        Me.lnkMapSync.TabIndex = 6
        Me.lnkMapSync.Text = "MapSync: Off"
        Me.lnkMapSync.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lnkMapSync.Visible = False
        '
        'pelritoProgressBar
        '
        Me.pelritoProgressBar.BackColor = System.Drawing.Color.Black
        Me.pelritoProgressBar.Location = New System.Drawing.Point(62, 73)
        Me.pelritoProgressBar.Name = "pelritoProgressBar"
        Me.pelritoProgressBar.Size = New System.Drawing.Size(129, 121)
        Me.pelritoProgressBar.TabIndex = 4
        '
        'frmSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.lnkMapSync)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.lnkDummy)
        Me.Controls.Add(Me.lnkAbort)
        Me.Controls.Add(Me.pelritoProgressBar)
        Me.Controls.Add(Me.lblStatus)
        Me.ForeColor = System.Drawing.Color.White
        Me.Name = "frmSync"
        Me.Text = "K-Sync"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
    Friend WithEvents lnkAbort As System.Windows.Forms.LinkLabel
    Friend WithEvents pelritoProgressBar As velsaRia.pelritoProgress
    Friend WithEvents lnkDummy As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents lnkMapSync As System.Windows.Forms.LinkLabel
End Class
