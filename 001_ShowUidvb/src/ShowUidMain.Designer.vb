Option Explicit

Partial Public Class ShowUidMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Control "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lbStatus As Label
    Friend WithEvents eStatus As TextBox
    Friend WithEvents lbSnr As Label
    Friend WithEvents eSnr As TextBox
    Friend WithEvents eAts As TextBox
    Friend WithEvents lbAts As Label
    Friend WithEvents tmrWork As System.Windows.Forms.Timer
    Friend WithEvents lbDesc As Label
    Friend WithEvents eInfo As TextBox
    Private WithEvents header As PictureBox
    Private WithEvents branded As PictureBox
    Private WithEvents background As PictureBox
    Friend WithEvents lbInfo As Label

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShowUidMain))
        Me.lbStatus = New System.Windows.Forms.Label
        Me.eStatus = New System.Windows.Forms.TextBox
        Me.lbSnr = New System.Windows.Forms.Label
        Me.eSnr = New System.Windows.Forms.TextBox
        Me.eAts = New System.Windows.Forms.TextBox
        Me.lbAts = New System.Windows.Forms.Label
        Me.tmrWork = New System.Windows.Forms.Timer
        Me.lbDesc = New System.Windows.Forms.Label
        Me.eInfo = New System.Windows.Forms.TextBox
        Me.lbInfo = New System.Windows.Forms.Label
        Me.header = New System.Windows.Forms.PictureBox
        Me.branded = New System.Windows.Forms.PictureBox
        Me.background = New System.Windows.Forms.PictureBox
        '
        'lbStatus
        '
        Me.lbStatus.Location = New System.Drawing.Point(8, 32)
        Me.lbStatus.Size = New System.Drawing.Size(100, 20)
        Me.lbStatus.Text = "Status :"
        '
        'eStatus
        '
        Me.eStatus.Location = New System.Drawing.Point(8, 48)
        Me.eStatus.ReadOnly = True
        Me.eStatus.Size = New System.Drawing.Size(216, 21)
        '
        'lbSnr
        '
        Me.lbSnr.Location = New System.Drawing.Point(8, 80)
        Me.lbSnr.Size = New System.Drawing.Size(100, 16)
        Me.lbSnr.Text = "//"
        Me.lbSnr.Visible = False
        '
        'eSnr
        '
        Me.eSnr.Location = New System.Drawing.Point(8, 96)
        Me.eSnr.ReadOnly = True
        Me.eSnr.Size = New System.Drawing.Size(216, 21)
        Me.eSnr.Visible = False
        '
        'eAts
        '
        Me.eAts.Location = New System.Drawing.Point(8, 184)
        Me.eAts.ReadOnly = True
        Me.eAts.Size = New System.Drawing.Size(216, 21)
        Me.eAts.Visible = False
        '
        'lbAts
        '
        Me.lbAts.Location = New System.Drawing.Point(8, 168)
        Me.lbAts.Size = New System.Drawing.Size(100, 16)
        Me.lbAts.Text = "//"
        Me.lbAts.Visible = False
        '
        'tmrWork
        '
        Me.tmrWork.Enabled = True
        '
        'lbDesc
        '
        Me.lbDesc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lbDesc.ForeColor = System.Drawing.Color.FromArgb(CType(CType(217, Byte), Integer), CType(CType(9, Byte), Integer), CType(CType(27, Byte), Integer))
        Me.lbDesc.Location = New System.Drawing.Point(50, 218)
        Me.lbDesc.Size = New System.Drawing.Size(133, 16)
        Me.lbDesc.Text = "SpringProx SDK sample"
        Me.lbDesc.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'eInfo
        '
        Me.eInfo.Location = New System.Drawing.Point(8, 136)
        Me.eInfo.ReadOnly = True
        Me.eInfo.Size = New System.Drawing.Size(216, 21)
        Me.eInfo.Visible = False
        '
        'lbInfo
        '
        Me.lbInfo.Location = New System.Drawing.Point(8, 120)
        Me.lbInfo.Size = New System.Drawing.Size(100, 16)
        Me.lbInfo.Text = "//"
        Me.lbInfo.Visible = False
        '
        'header
        '
        Me.header.Image = CType(resources.GetObject("header.Image"), System.Drawing.Image)
        Me.header.Location = New System.Drawing.Point(0, 0)
        Me.header.Size = New System.Drawing.Size(240, 30)
        '
        'branded
        '
        Me.branded.Image = CType(resources.GetObject("branded.Image"), System.Drawing.Image)
        Me.branded.Location = New System.Drawing.Point(173, 243)
        Me.branded.Size = New System.Drawing.Size(67, 30)
        '
        'background
        '
        Me.background.Image = CType(resources.GetObject("background.Image"), System.Drawing.Image)
        Me.background.Location = New System.Drawing.Point(0, 21)
        Me.background.Size = New System.Drawing.Size(240, 252)
        '
        'ShowUidMain
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 274)
        Me.Controls.Add(Me.branded)
        Me.Controls.Add(Me.header)
        Me.Controls.Add(Me.lbInfo)
        Me.Controls.Add(Me.eInfo)
        Me.Controls.Add(Me.lbDesc)
        Me.Controls.Add(Me.lbAts)
        Me.Controls.Add(Me.eAts)
        Me.Controls.Add(Me.eSnr)
        Me.Controls.Add(Me.lbSnr)
        Me.Controls.Add(Me.eStatus)
        Me.Controls.Add(Me.lbStatus)
        Me.Controls.Add(Me.background)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "ShowUID"

    End Sub
#End Region

End Class
