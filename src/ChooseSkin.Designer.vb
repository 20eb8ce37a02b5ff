Partial Public Class ChooseSkin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lstSkins As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(gCalc.ChooseSkin))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.mnuSelect = New System.Windows.Forms.MenuItem()
        Me.mnuCancel = New System.Windows.Forms.MenuItem()
        Me.lstSkins = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.mnuSelect)
        Me.MainMenu1.MenuItems.Add(Me.mnuCancel)
        '
        'mnuSelect
        '
        Me.mnuSelect.Enabled = False
        Me.mnuSelect.Text = "Select"
        '
        'mnuCancel
        '
        Me.mnuCancel.Text = "Cancel"
        '
        'lstSkins
        '
        Me.lstSkins.Columns.Add(Me.ColumnHeader1)
        Me.lstSkins.FullRowSelect = True
        Me.lstSkins.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstSkins.Location = New System.Drawing.Point(8, 104)
        Me.lstSkins.Size = New System.Drawing.Size(160, 72)
        Me.lstSkins.View = System.Windows.Forms.View.Details
        Me.lstSkins.Visible = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "ColumnHeader"
        Me.ColumnHeader1.Width = 320
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Size = New System.Drawing.Size(43, 43)
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Nina", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(56, 8)
        Me.Label1.Size = New System.Drawing.Size(120, 24)
        Me.Label1.Text = "gCalc v1.0"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Nina", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(56, 32)
        Me.Label2.Size = New System.Drawing.Size(144, 16)
        Me.Label2.Text = "by John Doe"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Nina", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(5, 80)
        Me.Label3.Size = New System.Drawing.Size(168, 16)
        Me.Label3.Text = "Installed Skins:"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Nina", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(56, 48)
        Me.Label4.Size = New System.Drawing.Size(144, 22)
        Me.Label4.Text = "calcblog.example"
        '
        'ChooseSkin
        '
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lstSkins)
        Me.Font = New System.Drawing.Font("Nina", 9.75!, System.Drawing.FontStyle.Regular)
        Me.Menu = Me.MainMenu1
        Me.Text = "About"

    End Sub
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuSelect As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCancel As System.Windows.Forms.MenuItem
End Class
