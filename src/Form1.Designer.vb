Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblOperator As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents mnuClear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFunc As System.Windows.Forms.MenuItem
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblMem As System.Windows.Forms.Label
    Friend WithEvents lblDisplay As System.Windows.Forms.Label
    Friend WithEvents picHL As System.Windows.Forms.PictureBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuClear = New System.Windows.Forms.MenuItem
        Me.mnuFunc = New System.Windows.Forms.MenuItem
        Me.lblDisplay = New System.Windows.Forms.Label
        Me.lblOperator = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.lblMem = New System.Windows.Forms.Label
        Me.picHL = New System.Windows.Forms.PictureBox
        Me.MainMenu1.MenuItems.Add(Me.mnuClear)
        Me.MainMenu1.MenuItems.Add(Me.mnuFunc)
        '
        'mnuClear
        '
        Me.mnuClear.Text = "Clear"
        '
        'mnuFunc
        '
        Me.mnuFunc.Text = "Shift"
        '
        'lblDisplay
        '
        Me.lblDisplay.Font = New System.Drawing.Font("Nina", 15.75!, System.Drawing.FontStyle.Bold)
        Me.lblDisplay.ForeColor = System.Drawing.Color.White
        Me.lblDisplay.Location = New System.Drawing.Point(5, 10)
        Me.lblDisplay.Size = New System.Drawing.Size(144, 38)
        Me.lblDisplay.Text = "Label1"
        Me.lblDisplay.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblOperator
        '
        Me.lblOperator.Font = New System.Drawing.Font("Nina", 11.25!, System.Drawing.FontStyle.Regular)
        Me.lblOperator.ForeColor = System.Drawing.Color.White
        Me.lblOperator.Location = New System.Drawing.Point(5, 26)
        Me.lblOperator.Size = New System.Drawing.Size(19, 19)
        Me.lblOperator.Text = "x"
        Me.lblOperator.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(16, 24)
        Me.PictureBox1.Size = New System.Drawing.Size(240, 152)
        '
        'PictureBox2
        '
        Me.PictureBox2.Size = New System.Drawing.Size(240, 136)
        '
        'lblMem
        '
        Me.lblMem.Font = New System.Drawing.Font("Nina", 9.75!, System.Drawing.FontStyle.Regular)
        Me.lblMem.ForeColor = System.Drawing.Color.White
        Me.lblMem.Location = New System.Drawing.Point(5, 10)
        Me.lblMem.Size = New System.Drawing.Size(19, 19)
        Me.lblMem.Text = "M"
        Me.lblMem.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'picHL
        '
        Me.picHL.Location = New System.Drawing.Point(32, 72)
        Me.picHL.Size = New System.Drawing.Size(56, 32)
        Me.picHL.Visible = False
        '
        'Form1
        '
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.picHL)
        Me.Controls.Add(Me.lblOperator)
        Me.Controls.Add(Me.lblMem)
        Me.Controls.Add(Me.lblDisplay)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Menu = Me.MainMenu1
        Me.Text = "gCalc"

    End Sub

End Class
