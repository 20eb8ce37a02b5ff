Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Form1 as the program shows it, driven the way a user does: keys through KeyDown, menu items by
''' PerformClick and taps as MouseDown on the picture boxes.
''' </summary>
Public Class TestForm
    Inherits gCalc.Form1

    ''' <summary>
    ''' Each key goes straight into OnKeyDown in the order given, so every handler has run before
    ''' Press returns and the next assert sees its effect.
    ''' </summary>
    Public Sub Press(ByVal ParamArray keyList() As Keys)
        For Each k As Keys In keyList
            OnKeyDown(New KeyEventArgs(k))
        Next
    End Sub

    ''' <summary>Presses the digit keys of a number, and F8 for its separator.</summary>
    Public Sub TypeIn(ByVal number As String)
        For Each c As Char In number
            ' Keys.D0 to Keys.D9 are consecutive, so a digit becomes Keys.D0 plus its distance
            ' from "0"; for example "7" gives Keys.D7. Callers pass only digits and ".".
            Press(If(c = "."c, Keys.F8, Keys.D0 + AscW(c) - AscW("0"c)))
        Next
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test and calls Dispose after it, so Forms and Messages
''' start empty every time. Parallel runs are turned off for the assembly because all tests share
''' config.ini and the Skins folder on disk.
''' </summary>
Public Class CalcTests
    Implements IDisposable

    Private ReadOnly AppDir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly ConfigFile As String = Path.Combine(AppDir, "config.ini")
    ''' <summary>
    ''' This is Shared, so it is read once before any test has written the file. Every Dispose
    ''' restores config.ini to the contents it had at the start of the run.
    ''' </summary>
    Private Shared ReadOnly SavedConfig As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.ini"))
    Private ReadOnly Forms As New List(Of Form)
    ''' <summary>Captions of the message boxes that a step showed, closed by WhileModal.</summary>
    Private ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' Forms close first, then the shared files are put back, so the next test starts from the
    ''' saved config and only the Default skin.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Forms
            If Not f.IsDisposed Then f.Close()
        Next
        File.WriteAllText(ConfigFile, SavedConfig)
        For Each d As String In Directory.GetDirectories(Path.Combine(AppDir, "Skins"))
            ' MakeSkin copies without overwrite, so a leftover skin folder would make the same
            ' MakeSkin call fail in a later test.
            If Path.GetFileName(d) <> "Default" Then Directory.Delete(d, True)
        Next
    End Sub

    Private Function Open() As TestForm
        ' Under the invariant culture, numbers formatted on this thread use "." as the separator,
        ' which the asserted display texts expect.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim f As TestForm = Nothing
        ' Construction and Show run under WhileModal because loading a bad skin shows message
        ' boxes during startup; the timer closes them so Open can return.
        WhileModal(Sub()
                       f = New TestForm
                       f.Show()
                   End Sub)
        Forms.Add(f)
        ' Pending messages from Show are handled before the test reads the form.
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Runs a step that may open modal windows: the skin dialog is handed to onModal, and any other
    ''' window has its caption noted and is closed.
    ''' </summary>
    Private Sub WhileModal(ByVal stepToRun As Action, Optional ByVal onModal As Action(Of Form) = Nothing)
        ' This Windows Forms timer ticks on the UI thread. A modal dialog or message box keeps
        ' pumping that thread, so the tick can reach the window that is blocking stepToRun.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The list is copied because closing a form changes
                                   ' Application.OpenForms during the loop.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       ' The calculator forms themselves (TestForm derives from
                                       ' Form1) and hidden forms are left alone.
                                       If TypeOf f Is gCalc.Form1 OrElse Not f.Visible Then Continue For
                                       Try
                                           If onModal Is Nothing OrElse Not TypeOf f Is gCalc.ChooseSkin Then
                                               Messages.Add(f.Text)
                                               f.Close()
                                           Else
                                               onModal(f)
                                           End If
                                       Catch ex As Exception
                                           Messages.Add(ex.Message)
                                           f.Close()
                                       End Try
                                   Next
                               End Sub
        timer.Start()
        Try
            stepToRun()
        Finally
            ' Disposing in Finally stops the ticks even when the step throws; otherwise windows
            ' opened later in the test would be closed too.
            timer.Dispose()
        End Try
    End Sub

    Private Shared Sub Tap(ByVal box As PictureBox, ByVal x As Integer, ByVal y As Integer)
        ' OnMouseDown is protected, so it is invoked by reflection. This raises MouseDown with a
        ' single left click at client coordinates (x, y).
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic) _
            .Invoke(box, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    ''' <summary>Taps the middle of a cell of the Default skin's portrait keypad (6,60,132,200).</summary>
    Private Shared Sub TapKey(ByVal f As TestForm, ByVal column As Integer, ByVal row As Integer)
        ' Cells are 44 by 50 pixels, and the tap goes to their centre. For example, column 1, row
        ' 0 gives x = 6+44+22 = 72 and y = 60+0+25 = 85. PictureBox2 gets the tap while it is
        ' visible, otherwise PictureBox1.
        Tap(If(f.PictureBox2.Visible, f.PictureBox2, f.PictureBox1), 6 + 44 * column + 22, 60 + 50 * row + 25)
    End Sub

    ''' <summary>Taps a cell of the Default skin's portrait D-pad (150,120,84,84).</summary>
    Private Shared Sub TapPad(ByVal f As TestForm, ByVal column As Integer, ByVal row As Integer)
        ' Cells are 28 pixels square; cell (1,0) is tapped at (178,134).
        Tap(f.PictureBox1, 150 + 28 * column + 14, 120 + 28 * row + 14)
    End Sub

    ''' <summary>Runs a function of the shift layer by its key or by a tap on its cell.</summary>
    Private Shared Sub Shifted(ByVal f As TestForm, ByVal byTap As Boolean, ByVal key As Keys, ByVal column As Integer, ByVal row As Integer)
        f.mnuFunc.PerformClick()
        If byTap Then TapKey(f, column, row) Else f.Press(key)
    End Sub

    ''' <summary>Adds a skin folder: the Default skin with lines appended to its skin.ini.</summary>
    Private Sub MakeSkin(ByVal name As String, ByVal extraLines As String)
        Dim target As String = Path.Combine(AppDir, "Skins", name)
        Directory.CreateDirectory(target)
        For Each source As String In Directory.GetFiles(Path.Combine(AppDir, "Skins", "Default"))
            File.Copy(source, Path.Combine(target, Path.GetFileName(source)))
        Next
        ' The tests rely on these appended entries taking effect.
        File.AppendAllText(Path.Combine(target, "skin.ini"), extraLines & vbCrLf)
    End Sub

    <Fact>
    Public Sub Start_LoadsTheSkinAndPicksTheShapeBySize()
        Dim f = Open()
        Assert.Equal("0.", f.lblDisplay.Text)
        ' The Default skin starts with a 240 by 268 image. Each new client size then makes the
        ' image match it exactly.
        Assert.Equal(New Size(240, 268), f.PictureBox1.Image.Size)
        f.ClientSize = New Size(320, 188)
        Assert.Equal(New Size(320, 188), f.PictureBox1.Image.Size)
        f.ClientSize = New Size(240, 188)
        Assert.Equal(New Size(240, 188), f.PictureBox1.Image.Size)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub Entry_DigitsSeparatorAndSignByKeyAndByTap()
        Dim f = Open()
        f.TypeIn("1234567890.5")
        f.Press(Keys.F9)
        Assert.Equal("-1234567890.5", f.lblDisplay.Text)
        f.Press(Keys.Enter)
        ' These taps spell 1234567890, then (0,3) adds the separator, (1,1) adds 5 and (2,3) flips
        ' the sign. They must reproduce the keyed result.
        For Each cell As Point In {New Point(0, 0), New Point(1, 0), New Point(2, 0), New Point(0, 1), New Point(1, 1),
                                   New Point(2, 1), New Point(0, 2), New Point(1, 2), New Point(2, 2), New Point(1, 3),
                                   New Point(0, 3), New Point(1, 1), New Point(2, 3)}
            TapKey(f, cell.X, cell.Y)
        Next
        Assert.Equal("-1234567890.5", f.lblDisplay.Text)
    End Sub

    <Fact>
    Public Sub Entry_TakesOneSeparatorAndNoMoreThanFitsOrThe12DigitLimit()
        Dim f = Open()
        ' The first F8 gives "0.". The second F8 and OemPeriod add nothing.
        f.Press(Keys.F8, Keys.D1, Keys.F8, Keys.OemPeriod, Keys.D2)
        Assert.Equal("0.12", f.lblDisplay.Text)
        f.Press(Keys.Enter)
        f.TypeIn("1.23456789012345")
        ' The fraction stops at what fits: 1 plus 13 decimals. In the next entry, the integer part
        ' stops at 12 digits, so the 13th 9 is dropped.
        Assert.Equal("1.2345678901234", f.lblDisplay.Text)
        f.Press(Keys.Enter)
        f.TypeIn("9999999999999")
        Assert.Equal("999999999999.", f.lblDisplay.Text)
    End Sub

    <Fact>
    Public Sub Arithmetic_AppliesOperatorsLeftToRightByKeyAndByTap()
        Dim f = Open()
        ' Up is +, Left ×, Down −, Right ÷. Operators apply left to right, so 2+3 gives 5 and ×4
        ' gives 20, not 14. Likewise 9−3 gives 6 and ÷2 gives 3.
        f.TypeIn("2") : f.Press(Keys.Up) : f.TypeIn("3") : f.Press(Keys.Left) : f.TypeIn("4") : f.Press(Keys.Enter)
        Assert.Equal("20.", f.lblDisplay.Text)
        f.TypeIn("9") : f.Press(Keys.Down) : f.TypeIn("3") : f.Press(Keys.Right) : f.TypeIn("2") : f.Press(Keys.Enter)
        Assert.Equal("3.", f.lblDisplay.Text)
        Assert.Equal("=", f.lblOperator.Text)
        ' The D-pad cells (1,0), (0,1), (1,1), (1,2) and (2,1) stand in for Up, Left, Enter, Down
        ' and Right.
        f.TypeIn("2") : TapPad(f, 1, 0) : f.TypeIn("3") : TapPad(f, 0, 1) : f.TypeIn("4") : TapPad(f, 1, 1)
        Assert.Equal("20.", f.lblDisplay.Text)
        f.TypeIn("9") : TapPad(f, 1, 2) : f.TypeIn("3") : TapPad(f, 2, 1) : f.TypeIn("2") : TapPad(f, 1, 1)
        Assert.Equal("3.", f.lblDisplay.Text)
    End Sub

    <Fact>
    Public Sub DivisionByZero_ShowsItsMessageAndKeepsTheLeftOperand()
        Dim f = Open()
        ' 7 ÷ 0 shows a single box captioned "gCalc", and the display keeps the 7.
        WhileModal(Sub() f.Press(Keys.D7, Keys.Right, Keys.D0, Keys.Enter))
        Assert.Equal({"gCalc"}, Messages)
        Assert.Equal("7.", f.lblDisplay.Text)
    End Sub

    <Fact>
    Public Sub Backspace_EditsTheEntryButNothingAfterAnOperator()
        Dim f = Open()
        f.TypeIn("123")
        f.Press(Keys.Back)
        Assert.Equal("12.", f.lblDisplay.Text)
        ' Here mnuClear removes a digit as Back does (12. to 1.). After an operator it is
        ' disabled, and Back leaves the 5.
        f.mnuClear.PerformClick()
        Assert.Equal("1.", f.lblDisplay.Text)
        f.Press(Keys.Back)
        Assert.Equal("0.", f.lblDisplay.Text)
        f.TypeIn("12.")
        f.Press(Keys.Back)
        Assert.Equal("1.", f.lblDisplay.Text)
        f.Press(Keys.F9, Keys.Back)
        Assert.Equal("0.", f.lblDisplay.Text)
        f.TypeIn("5")
        f.Press(Keys.Up, Keys.Back)
        Assert.Equal("5.", f.lblDisplay.Text)
        Assert.False(f.mnuClear.Enabled)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ShiftLayer_RunsOneFunctionByKeyOrByTap(ByVal byTap As Boolean)
        Dim f = Open()
        ' Each shift runs one function: 4 to 0.25, 3 to 9, then 9 to 3. After a function,
        ' PictureBox2 is hidden again.
        f.TypeIn("4") : Shifted(f, byTap, Keys.D2, 1, 0)
        Assert.Equal("0.25", f.lblDisplay.Text)
        Assert.False(f.PictureBox2.Visible)
        f.TypeIn("3") : Shifted(f, byTap, Keys.D5, 1, 1)
        Assert.Equal("9.", f.lblDisplay.Text)
        Shifted(f, byTap, Keys.D7, 0, 2)
        Assert.Equal("3.", f.lblDisplay.Text)
        ' 200 + 10 followed by shift-F8 gives 220, that is 200 plus 10% of 200.
        f.TypeIn("200") : f.Press(Keys.Up) : f.TypeIn("10") : Shifted(f, byTap, Keys.F8, 0, 3)
        Assert.Equal("220.", f.lblDisplay.Text)
        ' Shift-4 shows 0. and then 2 Enter gives 9, so the 8 was dropped while "7 +" stayed
        ' pending. After "8 ×" the same steps give 17, and with Enter straight after it the
        ' display stays 7.
        f.TypeIn("7") : f.Press(Keys.Up) : f.TypeIn("8") : Shifted(f, byTap, Keys.D4, 0, 1)
        Assert.Equal("0.", f.lblDisplay.Text)
        f.TypeIn("2") : f.Press(Keys.Enter)
        Assert.Equal("9.", f.lblDisplay.Text)
        f.TypeIn("7") : f.Press(Keys.Up) : f.TypeIn("8") : f.Press(Keys.Left) : Shifted(f, byTap, Keys.D4, 0, 1)
        f.TypeIn("2") : f.Press(Keys.Enter)
        Assert.Equal("17.", f.lblDisplay.Text)
        f.TypeIn("7") : f.Press(Keys.Up) : f.TypeIn("8") : Shifted(f, byTap, Keys.D4, 0, 1) : f.Press(Keys.Enter)
        Assert.Equal("7.", f.lblDisplay.Text)
        ' Shift-1 clears both the display and the operator label.
        Shifted(f, byTap, Keys.D1, 0, 0)
        Assert.Equal("0.", f.lblDisplay.Text)
        Assert.Equal("", f.lblOperator.Text)
        f.TypeIn("4") : f.Press(Keys.F9)
        ' Shift-7 on −4 shows a "gCalc" box and keeps −4.
        WhileModal(Sub() Shifted(f, byTap, Keys.D7, 0, 2))
        Assert.Equal({"gCalc"}, Messages)
        Assert.Equal("-4.", f.lblDisplay.Text)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub Memory_AddsSubtractsRecallsAndClears(ByVal byTap As Boolean)
        Dim f = Open()
        Assert.Equal("", f.lblMem.Text)
        f.TypeIn("5") : Shifted(f, byTap, Keys.F9, 2, 3)
        Assert.Equal("M", f.lblMem.Text)
        ' Typing 2 after M+ extends the 5 to 52, so M− leaves 5 − 52 = −47 in memory, and recall
        ' shows it.
        f.TypeIn("2") : Shifted(f, byTap, Keys.D9, 2, 2)
        Shifted(f, byTap, Keys.D6, 2, 1)
        Assert.Equal("-47.", f.lblDisplay.Text)
        Shifted(f, byTap, Keys.D3, 2, 0)
        Assert.Equal("", f.lblMem.Text)
        ' Adding 999999999999 a second time shows a box. Memory keeps the first sum and the M
        ' stays on.
        f.Press(Keys.Enter) : f.TypeIn("999999999999") : Shifted(f, byTap, Keys.F9, 2, 3)
        WhileModal(Sub() Shifted(f, byTap, Keys.F9, 2, 3))
        Assert.Equal({"gCalc"}, Messages)
        f.Press(Keys.Enter) : Shifted(f, byTap, Keys.D6, 2, 1)
        Assert.Equal("999999999999.", f.lblDisplay.Text)
        Assert.Equal("M", f.lblMem.Text)
    End Sub

    <Fact>
    Public Sub ChooseSkin_CancelKeepsTheSkinAndSelectWritesConfigAndLoadsIt()
        MakeSkin("Dark.v2", "FONT_SIZE=9;")
        Dim f = Open()
        Dim listed As New List(Of String)
        ' Shift-8 opens the ChooseSkin dialog. Cancel must leave config.ini byte for byte as
        ' saved.
        WhileModal(Sub() Shifted(f, False, Keys.D8, 1, 2), Sub(dlg) DirectCast(dlg, gCalc.ChooseSkin).mnuCancel.PerformClick())
        Assert.Equal(SavedConfig, File.ReadAllText(ConfigFile))
        WhileModal(Sub() Shifted(f, False, Keys.D8, 1, 2),
                   Sub(dlg)
                       Dim chooser = DirectCast(dlg, gCalc.ChooseSkin)
                       Dim items = chooser.lstSkins.Items.Cast(Of ListViewItem)
                       listed.AddRange(items.Select(Function(i) i.Text))
                       ' The chosen item is marked by Focused before mnuSelect is clicked.
                       items.First(Function(i) i.Text = "Dark.v2").Focused = True
                       chooser.mnuSelect.PerformClick()
                   End Sub)
        ' Dispose left only Default, so the list is exactly Default and the skin this test made.
        Assert.Equal({"Dark.v2", "Default"}, listed.OrderBy(Function(n) n))
        Assert.EndsWith("CURRENT_SKIN=Dark.v2;", File.ReadAllText(ConfigFile))
        Assert.Equal(9.0F, f.lblDisplay.Font.Size)
    End Sub

    <Fact>
    Public Sub SkinFile_FontStyleAndClampedColoursAreApplied()
        MakeSkin("Test", "FONT_SIZE=9;" & vbCrLf & "FONT_STYLE=2;" & vbCrLf & "FORE_COLOR=300,-5,128;" & vbCrLf & "BACK_COLOR=0,0,255;")
        ' The config is written before Open, so startup loads the Test skin.
        File.WriteAllText(ConfigFile, "CURRENT_SKIN=Test;")
        Dim f = Open()
        Assert.Equal(9.0F, f.lblDisplay.Font.Size)
        Assert.Equal(FontStyle.Italic, f.lblDisplay.Font.Style)
        For Each label As Label In {f.lblDisplay, f.lblMem, f.lblOperator}
            ' FORE_COLOR 300,-5,128 is clamped to 255,0,128 and reaches all three labels.
            ' FONT_STYLE=2 is FontStyle.Italic.
            Assert.Equal(Color.FromArgb(255, 0, 128), label.ForeColor)
        Next
        Assert.Equal(Color.FromArgb(0, 0, 255), f.BackColor)
    End Sub

    <Fact>
    Public Sub SkinFile_AMissingSkinShowsItsMessageAndLoadsDefault()
        File.WriteAllText(ConfigFile, "CURRENT_SKIN=Missing;")
        Dim f = Open()
        ' Every box raised by the missing skin is captioned "Error". The Default skin's 240 by 268
        ' image is then loaded.
        Assert.Equal("Error", Messages.Distinct().Single())
        Assert.Equal(New Size(240, 268), f.PictureBox1.Image.Size)
    End Sub

    <Fact>
    Public Sub Exit_ShiftThenZeroEndsTheProgram()
        ' Application.Run returns only when the form's message loop ends, so it runs on its own
        ' background thread. The test passes if that thread ends within 20 seconds, and a hang
        ' cannot keep the process alive.
        Dim program As New Threading.Thread(
            Sub()
                Dim f As New TestForm
                AddHandler f.Shown, Sub()
                                        f.mnuFunc.PerformClick()
                                        f.Press(Keys.D0)
                                    End Sub
                Application.Run(f)
            End Sub) With {.IsBackground = True}
        program.Start()
        Assert.True(program.Join(20000))
    End Sub
End Class
