<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.wbrowser = New System.Windows.Forms.WebBrowser()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.btnPlay = New System.Windows.Forms.PictureBox()
        Me.picOverallBar = New System.Windows.Forms.PictureBox()
        Me.picPatchBar = New System.Windows.Forms.PictureBox()
        Me.lblpatchtxt = New System.Windows.Forms.Label()
        Me.lblOverall = New System.Windows.Forms.Label()
        Me.lbloveralltxt = New System.Windows.Forms.Label()
        CType(Me.btnPlay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picOverallBar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPatchBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wbrowser
        '
        Me.wbrowser.Location = New System.Drawing.Point(0, 0)
        Me.wbrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbrowser.Name = "wbrowser"
        Me.wbrowser.ScriptErrorsSuppressed = True
        Me.wbrowser.ScrollBarsEnabled = False
        Me.wbrowser.Size = New System.Drawing.Size(784, 476)
        Me.wbrowser.TabIndex = 0
        Me.wbrowser.Url = New System.Uri("", System.UriKind.Relative)
        '
        'lblTotal
        '
        Me.lblTotal.AutoSize = True
        Me.lblTotal.BackColor = System.Drawing.Color.Transparent
        Me.lblTotal.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotal.ForeColor = System.Drawing.Color.Black
        Me.lblTotal.Location = New System.Drawing.Point(15, 491)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(41, 16)
        Me.lblTotal.TabIndex = 5
        Me.lblTotal.Text = "888%"
        Me.lblTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblProgress
        '
        Me.lblProgress.BackColor = System.Drawing.Color.Transparent
        Me.lblProgress.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.ForeColor = System.Drawing.Color.Black
        Me.lblProgress.Location = New System.Drawing.Point(323, 491)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(287, 16)
        Me.lblProgress.TabIndex = 6
        Me.lblProgress.Text = "downloading: 88 of 88"
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnPlay
        '
        Me.btnPlay.BackColor = System.Drawing.Color.Transparent
        Me.btnPlay.Enabled = False
        Me.btnPlay.Location = New System.Drawing.Point(612, 491)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(155, 61)
        Me.btnPlay.TabIndex = 7
        Me.btnPlay.TabStop = False
        '
        'picOverallBar
        '
        Me.picOverallBar.BackColor = System.Drawing.Color.Transparent
        Me.picOverallBar.Location = New System.Drawing.Point(17, 528)
        Me.picOverallBar.Name = "picOverallBar"
        Me.picOverallBar.Size = New System.Drawing.Size(591, 24)
        Me.picOverallBar.TabIndex = 8
        Me.picOverallBar.TabStop = False
        Me.picOverallBar.WaitOnLoad = True
        '
        'picPatchBar
        '
        Me.picPatchBar.BackColor = System.Drawing.Color.Transparent
        Me.picPatchBar.Location = New System.Drawing.Point(17, 508)
        Me.picPatchBar.Name = "picPatchBar"
        Me.picPatchBar.Size = New System.Drawing.Size(591, 16)
        Me.picPatchBar.TabIndex = 9
        Me.picPatchBar.TabStop = False
        Me.picPatchBar.WaitOnLoad = True
        '
        'lblpatchtxt
        '
        Me.lblpatchtxt.AutoSize = True
        Me.lblpatchtxt.BackColor = System.Drawing.Color.Transparent
        Me.lblpatchtxt.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblpatchtxt.ForeColor = System.Drawing.Color.Black
        Me.lblpatchtxt.Location = New System.Drawing.Point(50, 491)
        Me.lblpatchtxt.Name = "lblpatchtxt"
        Me.lblpatchtxt.Size = New System.Drawing.Size(52, 16)
        Me.lblpatchtxt.TabIndex = 10
        Me.lblpatchtxt.Text = "patch - "
        Me.lblpatchtxt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblOverall
        '
        Me.lblOverall.AutoSize = True
        Me.lblOverall.BackColor = System.Drawing.Color.Transparent
        Me.lblOverall.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOverall.ForeColor = System.Drawing.Color.Black
        Me.lblOverall.Location = New System.Drawing.Point(94, 491)
        Me.lblOverall.Name = "lblOverall"
        Me.lblOverall.Size = New System.Drawing.Size(41, 16)
        Me.lblOverall.TabIndex = 11
        Me.lblOverall.Text = "888%"
        Me.lblOverall.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbloveralltxt
        '
        Me.lbloveralltxt.AutoSize = True
        Me.lbloveralltxt.BackColor = System.Drawing.Color.Transparent
        Me.lbloveralltxt.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbloveralltxt.ForeColor = System.Drawing.Color.Black
        Me.lbloveralltxt.Location = New System.Drawing.Point(130, 491)
        Me.lbloveralltxt.Name = "lbloveralltxt"
        Me.lbloveralltxt.Size = New System.Drawing.Size(44, 16)
        Me.lbloveralltxt.TabIndex = 12
        Me.lbloveralltxt.Text = "overall"
        Me.lbloveralltxt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 562)
        Me.Controls.Add(Me.lbloveralltxt)
        Me.Controls.Add(Me.lblOverall)
        Me.Controls.Add(Me.lblpatchtxt)
        Me.Controls.Add(Me.picPatchBar)
        Me.Controls.Add(Me.picOverallBar)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.lblTotal)
        Me.Controls.Add(Me.wbrowser)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(800, 600)
        Me.MinimumSize = New System.Drawing.Size(800, 600)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Title - Telmevan Updater"
        CType(Me.btnPlay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picOverallBar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPatchBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents wbrowser As System.Windows.Forms.WebBrowser
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents btnPlay As System.Windows.Forms.PictureBox
    Friend WithEvents picOverallBar As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents picPatchBar As System.Windows.Forms.PictureBox
    Friend WithEvents lblpatchtxt As System.Windows.Forms.Label
    Friend WithEvents lblOverall As System.Windows.Forms.Label
    Friend WithEvents lbloveralltxt As System.Windows.Forms.Label
End Class
