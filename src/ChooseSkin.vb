' Shows each subdirectory of a given folder as a skin in a list and reports the user's choice
' through Shared fields. The constructor stores the folder path, and Load sizes the list and fills
' it. Choosing an item sets response to Ok and SkinName to the item's text, then closes the form.
' Cancelling or losing focus sets response to Cancel and leaves SkinName unchanged.
Imports System.IO

Partial Public Class ChooseSkin
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so the caller reads it after the form closes; it defaults to Cancel.
    ''' </summary>
    Public Shared response As MsgBoxResult = MsgBoxResult.Cancel
    Public Shared SkinName As String

    Private SkinDir As String

    Public Sub New(ByVal path As String)
        MyBase.New()

        SkinDir = path
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Private Subs "

    Private Sub LoadSkins(ByVal SkinPath As String)
        Dim SkinFolder As String
        Dim Skins() As String
        Dim SkinItem As System.Windows.Forms.ListViewItem

        ' Only immediate subfolders are listed; each one becomes one skin entry.
        Skins = Directory.GetDirectories(SkinPath)

        ' Redrawing is suspended until EndUpdate, so the list repaints once after all items are
        ' added.
        lstSkins.BeginUpdate()

        For Each SkinFolder In Skins
            SkinItem = New System.Windows.Forms.ListViewItem
            SkinItem.ImageIndex = 0
            ' The folder's whole name, "Dark.v2" included; this text is what SkinName reports.
            SkinItem.Text = Path.GetFileName(SkinFolder)
            ' The full path is kept as the second column's value.
            SkinItem.SubItems.Add(Path.GetFullPath(SkinFolder))
            lstSkins.Items.Add(SkinItem)
        Next

        lstSkins.EndUpdate()
    End Sub

#End Region

#Region " Private Event Handlers "

    Private Sub mnuCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCancel.Click
        response = MsgBoxResult.Cancel
        Me.Close()
    End Sub

    Private Sub mnuSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelect.Click
        response = MsgBoxResult.Ok
        ' Reads FocusedItem, not the selection, to get the chosen name.
        SkinName = lstSkins.FocusedItem.Text
        Me.Close()
    End Sub

    Private Sub ChooseSkin_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        response = MsgBoxResult.Cancel
    End Sub

    Private Sub ChooseSkin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lstSkins.Left = 5
        ' Leaves a 5-pixel margin on each side, e.g. a client width of 240 gives a list 230 wide.
        lstSkins.Width = Me.ClientSize.Width - 10
        lstSkins.Height = Me.ClientSize.Height - lstSkins.Top - 5
        lstSkins.Columns.Item(0).Width = lstSkins.Width - 2
        lstSkins.Font = Me.Font
        LoadSkins(SkinDir)
        lstSkins.Visible = True
        lstSkins.Focus()
    End Sub

#End Region

    Private Sub lstSkins_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSkins.SelectedIndexChanged
        ' Select is enabled after the first selection change.
        mnuSelect.Enabled = True
    End Sub

    Private Sub lstSkins_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSkins.ItemActivate
        response = MsgBoxResult.Ok
        ' Activating an item, for example by double-click, does the same as the Select menu.
        SkinName = lstSkins.FocusedItem.Text
        Me.Close()
    End Sub
End Class
