' A skinnable four-function calculator form. Keypad and d-pad clicks on skin background images, or
' keyboard keys, are routed into a small calculation engine that keeps a running result, a pending
' operator and the text being edited. The shift menu swaps in a second background, so the same
' keypad cells run functions such as memory, square, root, inverse, percent, skin choice and exit
' instead of digits; shift is turned off again after each key. Form1_Resize records the folders
' and calls LoadGraphics. LoadGraphics reads config.ini to pick the skin, reads that skin's
' skin.ini for fonts, colours and keypad/d-pad rectangles, then loads the background bitmaps for a
' square, portrait or landscape client area. Pressed cells are highlighted by drawing into an
' 84x84 bitmap shown in picHL.
Option Explicit On

Public Class Form1

    ''' <summary>
    ''' Kind of the last input, kept in mLastInput. CalcNum_Click starts a fresh entry unless it is
    ''' Operand, CalcRes_Click counts a new operand only after Operand, and CalcCE_Click acts
    ''' differently for Operand and Operator.
    ''' </summary>
    Private Enum Operation
        None
        Operand
        [Operator]
        CE
        Cancel
        Percent
    End Enum

    ''' <summary>
    ''' Screen-shape-specific rectangles filled by LoadINI from skin.ini: KPrt, KLnd and KSqr are
    ''' keypad areas, DPrt, DLnd and DSqr d-pad areas. LoadGraphics copies one pair into KeyPadRect
    ''' and DPadRect.
    ''' </summary>
    Private Structure RectCollection
        Public KPrt As Rectangle
        Public DPrt As Rectangle
        Public KLnd As Rectangle
        Public DLnd As Rectangle
        Public KSqr As Rectangle
        Public DSqr As Rectangle
    End Structure

    ''' <summary>
    ''' Chosen by LoadGraphics from the client size; it selects which background files and which
    ''' rectangle pair are used.
    ''' </summary>
    Private Enum Screentype
        Portrait
        Landscape
        Square
    End Enum


    ''' <summary>
    ''' Folder of the running module, set in Form1_Resize; config.ini is read and written there.
    ''' </summary>
    Dim strAppDir As String

    ''''''''''''''''''''''''''''''
    ''''''''Calc-Engine''''''''''
    ''''''''''''''''''''''''''''''
    Dim mOp1 As Double
    ''' <summary>
    ''' mOp1 holds the running result or first operand; mOp2 holds the right-hand operand parsed
    ''' from CalcField when an operator or function is applied.
    ''' </summary>
    Dim mOp2 As Double
    ''' <summary>
    ''' Operand count. It is 1 after any operator press and reaches 2 only when a number was entered
    ''' after an operator, which is what makes CalcRes_Click evaluate.
    ''' </summary>
    Dim mNumOps As Integer
    Dim mLastInput As Operation
    ''' <summary>
    ''' mOpFlag is the pending operator ("+", "-", "x", "/", "=" or empty); mOpPrev is the one it
    ''' replaced, which CalcCE_Click restores.
    ''' </summary>
    Dim mOpFlag As String
    Dim mOpPrev As String
    ''' <summary>
    ''' Sign character put in front of CalcField by CalcSign_Click and checked by CalcBS_Click.
    ''' </summary>
    Dim mMinus As String
    ''' <summary>
    ''' Decimal separator of the current culture, set in Form1_Load before Reset. Double.Parse and
    ''' Format$ also follow the current culture, so typed and computed text agree.
    ''' </summary>
    Dim mDecValue As String
    ''' <summary>
    ''' True while a number is being typed. CalcRes_Click sets it to False so a computed result
    ''' cannot be backspaced; mnuClear.Enabled mirrors it.
    ''' </summary>
    Dim mAllowBackSpace As Boolean
    ''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''

    Dim ShiftFunc As Boolean
    ''' <summary>
    ''' Memory register. lblMem shows "M" whenever it is nonzero.
    ''' </summary>
    Dim Mem As Double = 0
    Dim CalcDec As String
    ''' <summary>
    ''' Text of the number being edited or the last result. It may lack the separator, which
    ''' UpdateDisplay appends for display only.
    ''' </summary>
    Dim CalcField As String

    ''' <summary>
    ''' b1 and b2 are the normal backgrounds of the digit and function layers; the pressed variants
    ''' are the source of keypad highlight pixels.
    ''' </summary>
    Dim b1 As Bitmap
    Dim b2 As Bitmap
    Dim b1_pressed As Bitmap
    Dim b2_pressed As Bitmap
    ''' <summary>
    ''' Scratch bitmap for every highlight. g_HL draws into it and it is shown through picHL. Being
    ''' 84x84, only that much of any drawn region lands in it.
    ''' </summary>
    Dim b_HL As Bitmap
    Dim g_HL As Graphics
    ''' <summary>
    ''' D-pad overlays drawn over the background crop, with magenta treated as transparent.
    ''' </summary>
    Dim up_pressed As Bitmap
    Dim down_pressed As Bitmap
    Dim left_pressed As Bitmap
    Dim right_pressed As Bitmap
    Dim enter_pressed As Bitmap

    ''' <summary>
    ''' Active keypad and d-pad areas in picture-box coordinates. The boxes sit at 0,0, so these
    ''' match the mouse positions in MouseDown.
    ''' </summary>
    Dim KeyPadRect As Rectangle
    Dim DPadRect As Rectangle
    ''' <summary>
    ''' Name of the skin folder under SkinDir, with CurSkinFile the path of its skin.ini.
    ''' </summary>
    Dim CurSkin As String
    Dim CurSkinFile As String
    Dim SkinDir As String
    Dim rects As RectCollection

    ''' <summary>
    ''' Entry point that runs the form's message loop.
    ''' </summary>
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Full clear: zeroes both operands and the count, drops any pending operator, shows "0",
    ''' leaves shift mode and re-enables backspace. Mem is not touched.
    ''' </summary>
    Private Sub Reset()
        mOp1 = 0
        mOp2 = 0
        mNumOps = 0
        mLastInput = Operation.None
        mOpFlag = ""
        mOpPrev = ""
        CalcField = "0"
        UpdateDisplay()
        ShiftFunc = False
        PictureBox2.Visible = ShiftFunc
        PictureBox1.Visible = Not ShiftFunc
        lblOperator.Text = ""
        mAllowBackSpace = True
        mnuClear.Enabled = True
    End Sub

    ''' <summary>
    ''' Appends one typed character to CalcField. The character is ignored when the display already
    ''' exceeds 14 characters, when it is a second separator, or when the result would exceed
    ''' 999999999999 in magnitude. A lone "0" is replaced rather than extended, so "0" plus "7"
    ''' gives "7" and "12" plus the separator gives "12.".
    ''' </summary>
    Private Sub FormatEditField(ByVal NewChar As String)
        If lblDisplay.Text.Length > 14 Then
            Exit Sub
        End If

        ' concatenate new character onto end
        Dim strEdit As String
        strEdit = CalcField

        ' Compared as a whole string, so a multi-character NewChar (MemRecall passes the whole
        ' memory value) takes the digit branch.
        If (NewChar = mDecValue) Then
            If InStr(strEdit, mDecValue) > 0 Then
                Exit Sub
            Else
                strEdit = strEdit & mDecValue
            End If
        Else
            If strEdit = "0" Then
                'replace 0 with number... don't allow leading 0's
                strEdit = NewChar
            Else
                strEdit &= NewChar
            End If
        End If

        ' Same magnitude limit as every other result in this form, which keeps values within the
        ' 12-digit display.
        If System.Math.Abs(Double.Parse(strEdit)) > 999999999999 Then
            Exit Sub
        End If
        ' update CalcField variable
        CalcField = strEdit

        UpdateDisplay()

    End Sub

    ''' <summary>
    ''' Always shows a separator: CalcField "12" displays as "12." and "1.5" as is.
    ''' </summary>
    Private Sub UpdateDisplay()
        ' always display CalcDec at end.  User education rules!!
        If InStr(CalcField, mDecValue) > 0 Then
            ' already have it
            lblDisplay.Text = CalcField
        Else
            lblDisplay.Text = CalcField & mDecValue
        End If
    End Sub

    ''' <summary>
    ''' Removes the last digit while typing. A trailing separator is dropped along with the digit
    ''' before it, so "12." becomes "1". A single character, or a lone "-", becomes "0". Nothing
    ''' happens once a result is showing.
    ''' </summary>
    Private Sub CalcBS_Click()
        ' Handle CalcBS presses

        Dim strEdit As String

        If mAllowBackSpace Then

            If Mid(CalcField, Len(CalcField), 1) = mDecValue Then
                strEdit = Mid(CalcField, 1, Len(CalcField) - 1)
            Else
                strEdit = CalcField
            End If

            If Len(strEdit) > 1 Then
                strEdit = Mid(strEdit, 1, Len(strEdit) - 1)
            Else
                strEdit = "0"
            End If
            ' Covers "-5": removing the digit leaves just the sign, which is reset to zero.
            If strEdit = mMinus Then strEdit = "0"

            CalcField = strEdit
            UpdateDisplay()

        End If

    End Sub

    ''' <summary>
    ''' Full clear, also bound to shifted key 1 and the top-left function cell.
    ''' </summary>
    Private Sub CalcCan_Click()
        Reset()
    End Sub

    ''' <summary>
    ''' With mLastInput CE afterwards, the next CalcRes_Click does not count a new operand and only
    ''' swaps the operator.
    ''' </summary>
    Private Sub CalcCE_Click()
        ' If current entry is an operand then clear it
        ' If current entry is an operator then replace the preceding 
        ' operator with this one.
        If mLastInput = Operation.Operand Then
            ' reset display; the cleared entry stays the operand, so "3 + 4 CE =" gives 3 + 0
            CalcField = "0"
            UpdateDisplay()
        ElseIf mLastInput = Operation.Operator Then
            ' Restores the operator that the last press replaced, so "3 + x CE 4 =" evaluates 3 +
            ' 4 = 7.
            mOpFlag = mOpPrev
            mLastInput = Operation.CE
        End If
    End Sub

    ''' <summary>
    ''' Squares the shown value into mOp2, replaces it with 0 after a message when it is too big,
    ''' shows it, then feeds it through CalcRes_Click("="). After "3 + 4" the 16 counts as the new
    ''' operand, giving 19. After "5 x" it is taken as the first operand and the pending "x" is
    ''' replaced by "=".
    ''' </summary>
    Private Sub CalcSquare()
        'squares the number currently on the screen

        'grab number on display
        mOp2 = Double.Parse(CalcField)

        'assign to mOp2 and square it
        mOp2 = mOp2 * mOp2
        'prevent creation of too big numbers
        If System.Math.Abs(mOp2) > 999999999999 Then
            picHL.Visible = False
            picHL.Visible = False
            MsgBox("Value too big to display.", MsgBoxStyle.Critical, "gCalc")
            mOp2 = 0
        End If

        ' Up to 11 decimals and no group separators, e.g. 0.1 squared gives "0.01" and 4 squared
        ' gives "16" without a trailing separator.
        CalcField = Format$(mOp2, "0.###########")
        UpdateDisplay()
        CalcRes_Click("=")
    End Sub

    ''' <summary>
    ''' Same flow as CalcSquare. A negative value only shows a message and changes no state.
    ''' </summary>
    Private Sub CalcSquareRoot()
        ' calculates the square root of number on the screen

        'grab value on display
        mOp2 = Double.Parse(CalcField)

        'check for neg number
        If mOp2 < 0 Then
            picHL.Visible = False
            MsgBox("Square root of negative numbers not allowed.", MsgBoxStyle.Critical, "gCalc")
        Else
            'square it
            mOp2 = System.Math.Sqrt(mOp2)
            If System.Math.Abs(mOp2) > 999999999999 Then
                picHL.Visible = False
                MsgBox("Value too big to display.", MsgBoxStyle.Critical, "gCalc")
                mOp2 = 0
            End If

            CalcField = Format$(mOp2, "0.###########")
            UpdateDisplay()
            CalcRes_Click("=")
        End If

    End Sub


    ''' <summary>
    ''' Same flow as CalcSquare. Dividing a Double by zero gives infinity, which fails the magnitude
    ''' check and becomes 0 after the message; "4" gives 0.25.
    ''' </summary>
    Private Sub CalcInverse()
        ' calculates the inverse of the number on the screen

        'grab value on display
        mOp2 = Double.Parse(CalcField)

        mOp2 = 1 / mOp2
        If System.Math.Abs(mOp2) > 999999999999 Then
            picHL.Visible = False
            MsgBox("Value too big to display.", MsgBoxStyle.Critical, "gCalc")
            mOp2 = 0
        End If
        CalcField = Format$(mOp2, "0.###########")
        UpdateDisplay()
        CalcRes_Click("=")

    End Sub


    ''' <summary>
    ''' Adds the shown value to Mem. On overflow Mem keeps its old value, because only the local
    ''' newMem is zeroed. Mem 5 plus a display of 3 gives 8 and shows "M".
    ''' </summary>
    Private Sub MemPlus()
        'adds the number on the display to the value in Mem

        Dim newMem As Double
        newMem = Me.Mem + Double.Parse(CalcField)

        'check for too big a number
        If System.Math.Abs(newMem) > 999999999999 Then
            picHL.Visible = False
            MsgBox("Value too big to display. Value will not be saved.", MsgBoxStyle.Critical, "gCalc")
            newMem = 0
        Else
            Me.Mem = newMem
            If Me.Mem = 0 Then
                Me.lblMem.Text = ""
            Else
                Me.lblMem.Text = "M"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MemPlus. Mem 5 minus a display of 5 gives 0 and clears the "M".
    ''' </summary>
    Private Sub MemMinus()
        'subtracts the number on the display from the value in Mem

        Dim newMem As Double
        newMem = Me.Mem - Double.Parse(CalcField)

        'check for too big a number
        If System.Math.Abs(newMem) > 999999999999 Then
            picHL.Visible = False
            MsgBox("Value too big to display. Value will not be saved.", MsgBoxStyle.Critical, "gCalc")
            newMem = 0
        Else
            Me.Mem = newMem
            If Me.Mem = 0 Then
                Me.lblMem.Text = ""
            Else
                Me.lblMem.Text = "M"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also run on load, so the indicator starts blank.
    ''' </summary>
    Private Sub MemClear()
        'clears the Mem value
        Me.Mem = 0
        Me.lblMem.Text = ""
    End Sub

    ''' <summary>
    ''' Replaces the entry with Mem by handing its text to CalcNum_Click, so it counts as a typed
    ''' operand.
    ''' </summary>
    Private Sub MemRecall()
        'replace number currently on screen with that in memory
        CalcField = ""
        UpdateDisplay()
        CalcNum_Click(CStr(Me.Mem))
    End Sub

    ''' <summary>
    ''' Operator engine. With one operand it captures CalcField as mOp1; with two it applies the
    ''' pending mOpFlag to mOp1 and the new mOp2, then shows the result. Then the new OpCode becomes
    ''' pending. "8 / 2 +" stores 8 on "/", computes 4 on "+" and leaves "+" pending. Two operators
    ''' in a row only swap the pending one, because mNumOps stays 1.
    ''' </summary>
    Private Sub CalcRes_Click(ByVal OpCode As String)
        ' Handle operator presses
        mAllowBackSpace = False
        mnuClear.Enabled = False
        If mLastInput = Operation.Operand Then
            ' if the previous operation was not an operator, increment mNumOps
            mNumOps += 1
        End If
        Select Case mNumOps
            Case 1
                ' First operand grab it
                mOp1 = Double.Parse(CalcField)
            Case 2
                mOp2 = Double.Parse(CalcField)
                Select Case mOpFlag
                    Case "+"
                        mOp1 = mOp1 + mOp2
                    Case "-"
                        mOp1 = mOp1 - mOp2
                    Case "x"
                        mOp1 = mOp1 * mOp2
                    Case "/"
                        ' Shows a message and keeps mOp1 unchanged; the new operator still becomes
                        ' pending.
                        If mOp2 = 0 Then
                            picHL.Visible = False
                            MsgBox("Division by zero is not allowed!", MsgBoxStyle.Critical, "gCalc")
                        Else
                            mOp1 = mOp1 / mOp2
                        End If
                    ' After "=", a typed number starts over: "= 5 +" makes 5 the running value.
                    Case "="
                        mOp1 = mOp2
                End Select

                If System.Math.Abs(mOp1) > 999999999999 Then
                    picHL.Visible = False
                    MsgBox("Value too big to display.", MsgBoxStyle.Critical, "gCalc")
                    mOp1 = 0
                End If
                CalcField = Format$(mOp1, "0.###########")
                UpdateDisplay()
        End Select

        ' A result always becomes the single operand for whatever comes next.
        mNumOps = 1
        mLastInput = Operation.Operator
        mOpPrev = mOpFlag
        mOpFlag = OpCode

        ' update operator display
        lblOperator.Text = OpCode
    End Sub

    ''' <summary>
    ''' Toggles the leading sign of CalcField; "0" is never negated. Setting Operand lets digits
    ''' continue the entry and makes the next operator count it as a new operand. After "3 + 4 =" a
    ''' sign change then "+" makes the running value -7.
    ''' </summary>
    Private Sub CalcSign_Click()
        ' Make the current operand positive or negative.

        If mOpFlag = "=" Then
            lblOperator.Text = ""
        End If

        If Mid(CalcField, 1, 1) = mMinus Then
            ' already negative, make positive by removing "-"
            CalcField = Mid(CalcField, 2)
        Else
            If CalcField <> "0" Then
                CalcField = mMinus & CalcField
            End If
        End If
        UpdateDisplay()
        mLastInput = Operation.Operand
    End Sub

    ''' <summary>
    ''' Applies the shown value as a percentage of mOp1 for the pending operator. "200 + 10 %" gives
    ''' 220, "200 x 10 %" gives 20, and "200 / 50 %" gives 400. A zero under "/" gives infinity,
    ''' which the limit check turns into 0. Afterwards "=" is pending, so the next number starts
    ''' fresh.
    ''' </summary>
    Private Sub Percent_Click()
        mOp2 = Double.Parse(CalcField)

        ' Same as operator stuff except we convert mOp2 to a percent
        Select Case mOpFlag
            Case "+"
                mOp1 = mOp1 + ((mOp1 * mOp2) / 100)
            Case "-"
                mOp1 = mOp1 - ((mOp1 * mOp2) / 100)
            Case "x"
                mOp1 = (mOp1 * mOp2) / 100
            Case "/"
                mOp1 = mOp1 / (mOp2 / 100)
        End Select
        If System.Math.Abs(mOp1) > 999999999999 Then
            picHL.Visible = False
            MsgBox("Value too big to display.", MsgBoxStyle.Critical, "gCalc")
            mOp1 = 0
        End If
        CalcField = Format$(mOp1, "0.###########")
        UpdateDisplay()

        mNumOps = 1
        mLastInput = Operation.Percent
        mOpPrev = mOpFlag
        mOpFlag = "="
        lblOperator.Text = "="
    End Sub

    ''' <summary>
    ''' Entry point for digits, the separator and recalled memory. Editing is re-enabled, and the
    ''' field restarts from "0" unless the previous input was also an operand.
    ''' </summary>
    Private Sub CalcNum_Click(ByVal DigitVal As String)
        ' Handle Numbers

        mAllowBackSpace = True
        mnuClear.Enabled = True

        If mOpFlag = "=" Then
            lblOperator.Text = ""
        End If

        ' If previous button wasn't a number then clear display.
        If mLastInput <> Operation.Operand Then
            CalcField = "0"
            UpdateDisplay()
        End If

        FormatEditField(DigitVal)

        ' Mark that we were here so up above we don't continue to clear.
        mLastInput = Operation.Operand

    End Sub

    ''' <summary>
    ''' Keyboard front end. Each key first draws the same highlight a click would, then runs the
    ''' same action. Digits map to the function grid when shift is on: 1 cancel, 2 inverse, 3 memory
    ''' clear, 4 CE, 5 square, 6 recall, 7 root, 8 skin chooser, 9 memory minus, 0 exit. Arrows and
    ''' Enter are the d-pad operators. Shift is cleared after every key, handled or not.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim intAction As Integer
        Select Case e.KeyCode
            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' D0 to D9 have consecutive key codes, so subtracting D0 gives the digit 0 to 9,
                ' which is also the keypad cell index.
                SimulateKeypadMouseDown(e.KeyValue - Keys.D0)
                If ShiftFunc = False Then
                    ' numbers only
                    intAction = e.KeyValue - Keys.D0
                    CalcNum_Click(intAction.ToString)
                Else
                    'shift numbers only
                    intAction = e.KeyValue - Keys.D0
                    Select Case intAction
                        Case 1
                            CalcCan_Click()
                        Case 2
                            CalcInverse()
                        Case 3
                            MemClear()
                        Case 4
                            CalcCE_Click()
                        Case 5
                            CalcSquare()
                        Case 6
                            MemRecall()
                        Case 7
                            CalcSquareRoot()
                        Case 8
                            ShowAbout()
                        Case 9
                            MemMinus()
                        Case 0
                            Application.Exit()
                    End Select
                End If

            Case Keys.Up
                ' up
                SimulateDPadMousedown("+")
                CalcRes_Click("+")
            Case Keys.Down
                ' down
                SimulateDPadMousedown("-")
                CalcRes_Click("-")
            Case Keys.Left
                'left
                SimulateDPadMousedown("x")
                CalcRes_Click("x")
            Case Keys.Right
                'right
                SimulateDPadMousedown("/")
                CalcRes_Click("/")
            Case Keys.Enter
                'enter
                SimulateDPadMousedown("=")
                CalcRes_Click("=")
            Case Keys.Back
                'BackSpace
                CalcBS_Click()
            ' F8 and F9 are the bottom-row keypad cells, index 11 and 12 in
            ' SimulateKeypadMouseDown.
            Case Keys.F8
                ' decimal in reg, percent in shift mode 
                If ShiftFunc = False Then
                    SimulateKeypadMouseDown(11)
                    CalcNum_Click(mDecValue)
                Else
                    SimulateKeypadMouseDown(11)
                    Percent_Click()
                End If
            Case Keys.OemPeriod
                ' decimal
                SimulateKeypadMouseDown(11)
                CalcNum_Click(mDecValue)
            Case Keys.F9
                ' sign change in reg, memplus in shift mode
                If ShiftFunc = False Then
                    Call SimulateKeypadMouseDown(12)
                    CalcSign_Click()
                Else
                    SimulateKeypadMouseDown(12)
                    MemPlus()
                End If
        End Select
        ' reset shiftfunc
        ShiftFunc = False
        ' Only one background layer is visible at a time; PictureBox2 is the function layer.
        PictureBox2.Visible = ShiftFunc
        PictureBox1.Visible = Not ShiftFunc
    End Sub

    ''' <summary>
    ''' Maps an operator to its d-pad cell as DpadAction does, then draws the pressed image there.
    ''' </summary>
    Private Sub SimulateDPadMousedown(ByVal action As String)
        Select Case action
            Case "+"
                ResizeDpadHL(1, 0)
            Case "x"
                ResizeDpadHL(0, 1)
            Case "="
                ResizeDpadHL(1, 1)
            Case "/"
                ResizeDpadHL(2, 1)
            Case "-"
                ResizeDpadHL(1, 2)
        End Select

        showDPadHighlight(action)

    End Sub

    ''' <summary>
    ''' Sizes picHL to one keypad cell (a 3 x 4 grid) and places it by key index. Index 5 lands in
    ''' column 1, row 1; 11, 0 and 12 are the bottom-left, bottom-middle and bottom-right cells,
    ''' matching row 3 of VirtualKeyClick. A 180-pixel-wide keypad gives 60-pixel cells.
    ''' </summary>
    Private Sub SimulateKeypadMouseDown(ByVal index As Integer)
        picHL.Width = KeyPadRect.Width / 3
        picHL.Height = KeyPadRect.Height / 4

        Select Case index
            Case 1, 2, 3 'first row
                picHL.Left = KeyPadRect.Left + (index - 1) * picHL.Width
                picHL.Top = KeyPadRect.Top
            Case 4, 5, 6 'second row
                picHL.Left = KeyPadRect.Left + (index - 1 - 3) * picHL.Width
                picHL.Top = KeyPadRect.Top + picHL.Height
            Case 7, 8, 9 'third row
                picHL.Left = KeyPadRect.Left + (index - 1 - 6) * picHL.Width
                picHL.Top = KeyPadRect.Top + 2 * picHL.Height
            Case 0 ' zero key
                picHL.Left = KeyPadRect.Left + picHL.Width
                picHL.Top = KeyPadRect.Top + 3 * picHL.Height
            Case 11 ' dec key
                picHL.Left = KeyPadRect.Left
                picHL.Top = KeyPadRect.Top + 3 * picHL.Height
            Case 12 ' sign change or MemPlus
                picHL.Left = KeyPadRect.Left + 2 * picHL.Width
                picHL.Top = KeyPadRect.Top + 3 * picHL.Height
        End Select

        ShowKeypadHighlight()

        ' In shift mode the highlight is painted, held for 200 ms on the UI thread and hidden here
        ' instead of on key release.
        If ShiftFunc Then
            Me.Refresh()
            System.Threading.Thread.Sleep(200)
            picHL.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' b_HL and g_HL must exist before any highlight is drawn. mDecValue must be set before Reset,
    ''' because Reset calls UpdateDisplay, which appends it.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        b_HL = New Bitmap(84, 84)
        g_HL = Graphics.FromImage(b_HL)

        MemClear()
        mDecValue = System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        CalcDec = mDecValue
        mMinus = "-"
        Reset()
    End Sub

    ''' <summary>
    ''' Opens ChooseSkin and saves and reloads only when a different skin was picked. Any exception
    ''' is shown in a message.
    ''' </summary>
    Private Sub ShowAbout()
        picHL.Visible = False

        Try
            Dim mDlg As New ChooseSkin(SkinDir)
            mDlg.ShowDialog()
            ' Dialog results are read from members of the ChooseSkin class itself, not from the
            ' mDlg instance.
            If ChooseSkin.response = MsgBoxResult.Ok Then
                Dim sName As String
                sName = ChooseSkin.SkinName
                If sName <> CurSkin Then
                    ' just in case compare
                    CurSkin = sName
                    CurSkinFile = SkinDir & sName & "/skin.ini"


                    ' The file is deleted so CreateNew can create it. The line written ends in ";"
                    ' because processIniString keeps only the text before it when LoadCFG reads
                    ' the file back.
                    System.IO.File.Delete(strAppDir & "/config.ini")
                    Dim fs As New System.IO.FileStream( _
                        strAppDir & "/config.ini", IO.FileMode.CreateNew)
                    Dim sw As New System.IO.StreamWriter(fs)
                    sw.Write("//Don't edit this file." & vbCrLf & vbCrLf & _
                    "CURRENT_SKIN=" & CurSkin & ";")
                    sw.Close()

                    ' LoadGraphics rereads config.ini, so the new skin.ini, rectangles and bitmaps
                    ' take effect.
                    LoadGraphics()
                    Me.Refresh()

                End If

            End If
            mDlg.Dispose()
        Catch ex As Exception
            MsgBox("Unable to load the skin. System returned:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles shift mode by swapping which background layer is visible; the layer decides what
    ''' keypad clicks do.
    ''' </summary>
    Private Sub mnuFunc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFunc.Click
        If ShiftFunc = True Then
            ShiftFunc = False
            PictureBox2.Visible = ShiftFunc
            PictureBox1.Visible = Not ShiftFunc
        Else
            ShiftFunc = True
            PictureBox2.Visible = ShiftFunc
            PictureBox1.Visible = Not ShiftFunc
        End If
    End Sub

    ''' <summary>
    ''' Menu version of backspace; it also leaves shift mode.
    ''' </summary>
    Private Sub mnuClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClear.Click
        CalcBS_Click()
        If ShiftFunc = True Then
            ShiftFunc = False
            PictureBox2.Visible = ShiftFunc
            PictureBox1.Visible = Not ShiftFunc
        End If
    End Sub

    ''' <summary>
    ''' Maximizing first means the ClientSize tested below is the maximized size. Square means both
    ''' sides are at most 240, portrait means width at most 240 and height above it, and anything
    ''' else is landscape: 240x240 is square, 240x320 portrait, 320x240 landscape.
    ''' </summary>
    Private Sub LoadGraphics()
        Me.WindowState = FormWindowState.Maximized

        ' Sets CurSkin and, through LoadINI, the rectangles, so it must run before the bitmap
        ' paths and rectangle pair are chosen.
        LoadCFG(strAppDir & "/config.ini")

        ' are we in landscape or portrait mode?
        Dim t As Screentype
        If Me.ClientSize.Width <= 240 And Me.ClientSize.Height <= 240 Then
            t = Screentype.Square
        ElseIf Me.ClientSize.Width <= 240 And Me.ClientSize.Height > 240 Then
            t = Screentype.Portrait
        Else
            t = Screentype.Landscape
        End If

        ' Stretches the display label to 5 pixels from the right edge of the client area.
        lblDisplay.Width = Me.ClientSize.Width - lblDisplay.Left - 5

        ' grab the skin dependent variables and rect collections
        Select Case t
            Case Screentype.Portrait
                b1 = New Bitmap(SkinDir & CurSkin & "/BG1_Prt.jpg")
                b2 = New Bitmap(SkinDir & CurSkin & "/BG2_Prt.jpg")
                b1_pressed = New Bitmap(SkinDir & CurSkin & "/BG1_Prt_pressed.jpg")
                b2_pressed = New Bitmap(SkinDir & CurSkin & "/BG2_Prt_pressed.jpg")
                KeyPadRect = rects.KPrt
                DPadRect = rects.DPrt

            Case Screentype.Square
                b1 = New Bitmap(SkinDir & CurSkin & "/BG1_Sqr.jpg")
                b2 = New Bitmap(SkinDir & CurSkin & "/BG2_Sqr.jpg")
                b1_pressed = New Bitmap(SkinDir & CurSkin & "/BG1_Sqr_pressed.jpg")
                b2_pressed = New Bitmap(SkinDir & CurSkin & "/BG2_Sqr_pressed.jpg")
                KeyPadRect = rects.KSqr
                DPadRect = rects.DSqr

            Case Screentype.Landscape
                b1 = New Bitmap(SkinDir & CurSkin & "/BG1_Lnd.jpg")
                b2 = New Bitmap(SkinDir & CurSkin & "/BG2_Lnd.jpg")
                b1_pressed = New Bitmap(SkinDir & CurSkin & "/BG1_Lnd_pressed.jpg")
                b2_pressed = New Bitmap(SkinDir & CurSkin & "/BG2_Lnd_pressed.jpg")
                KeyPadRect = rects.KLnd
                DPadRect = rects.DLnd

        End Select

        'common vars
        up_pressed = New Bitmap(SkinDir & CurSkin & "/up_pressed.bmp")
        down_pressed = New Bitmap(SkinDir & CurSkin & "/down_pressed.bmp")
        left_pressed = New Bitmap(SkinDir & CurSkin & "/left_pressed.bmp")
        right_pressed = New Bitmap(SkinDir & CurSkin & "/right_pressed.bmp")
        enter_pressed = New Bitmap(SkinDir & CurSkin & "/enter_pressed.bmp")

        ' Both layers are placed at the origin and sized to their images, so mouse coordinates in
        ' either one match KeyPadRect and DPadRect.
        PictureBox1.Size = b1.Size
        PictureBox1.Image = b1
        PictureBox1.Top = 0
        PictureBox1.Left = 0


        PictureBox2.Size = b2.Size
        PictureBox2.Image = b2
        PictureBox2.Top = 0
        PictureBox2.Left = 0
    End Sub

    ''' <summary>
    ''' strAppDir and SkinDir must be set before LoadGraphics builds file paths from them. SkinDir
    ''' ends in "/" so a skin name can be appended.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        'establish appdir as global
        'take out filename, keep directory
        strAppDir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        SkinDir = strAppDir & "/Skins/"

        ' Every resize rereads config.ini and skin.ini and reloads all bitmaps.
        LoadGraphics()
    End Sub

    ''' <summary>
    ''' Digit-layer grid: rows 0 to 2 hold 1 to 9, and row 3 holds separator, 0 and sign change.
    ''' Indices outside the grid do nothing.
    ''' </summary>
    Private Sub VirtualKeyClick(ByVal x, ByVal y)
        ' x is column (1-3 => 0-2), y is row. (1-4 => 0-3)
        Select Case y
            Case 0
                Select Case x
                    Case 0 'first row first column
                        CalcNum_Click("1")
                    Case 1 'first row second column
                        CalcNum_Click("2")
                    Case 2 'first row third column
                        CalcNum_Click("3")
                End Select
            Case 1
                Select Case x
                    Case 0 'second row first column
                        CalcNum_Click("4")
                    Case 1 'second row second column
                        CalcNum_Click("5")
                    Case 2 'second row third column
                        CalcNum_Click("6")
                End Select
            Case 2
                Select Case x
                    Case 0 'third row first column
                        CalcNum_Click("7")
                    Case 1 'third row second column
                        CalcNum_Click("8")
                    Case 2 'third row third column
                        CalcNum_Click("9")
                End Select
            Case 3
                Select Case x
                    Case 0
                        CalcNum_Click(mDecValue)
                    Case 1
                        CalcNum_Click("0")
                    Case 2
                        CalcSign_Click()
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Function-layer grid, laid out like the shifted digit keys in Form1_KeyDown. Row 3 holds
    ''' percent, exit and memory plus, which match shifted F8, 0 and F9. Any cell ends shift mode
    ''' and hides the highlight.
    ''' </summary>
    Private Sub VirtualFuncClick(ByVal x, ByVal y)
        ' x is column (1-3 => 0-2), y is row. (1-4 => 0-3)
        Select Case y
            Case 0
                Select Case x
                    Case 0 'first row first column
                        CalcCan_Click()
                    Case 1 'first row second column
                        CalcInverse()
                    Case 2 'first row third column
                        MemClear()
                End Select
            Case 1
                Select Case x
                    Case 0 'second row first column
                        CalcCE_Click()
                    Case 1 'second row second column
                        CalcSquare()
                    Case 2 'second row third column
                        MemRecall()
                End Select
            Case 2
                Select Case x
                    Case 0 'third row first column
                        CalcSquareRoot()
                    Case 1 'third row second column
                        ShowAbout()
                    Case 2 'third row third column
                        MemMinus()
                End Select
            Case 3
                Select Case x
                    Case 0
                        Percent_Click()
                    Case 1
                        Application.Exit()
                    Case 2
                        MemPlus()
                End Select
        End Select

        ' reset shiftfunc
        ShiftFunc = False
        PictureBox2.Visible = ShiftFunc
        PictureBox1.Visible = Not ShiftFunc
        picHL.Visible = False

    End Sub

    ''' <summary>
    ''' Converts a point inside KeyPadRect into a column and row by dividing by picHL's size, which
    ''' the caller has set to one cell. The bounds test in Keypad_Down includes the right and bottom
    ''' edges, so those can yield 3 or 4. With 60-pixel cells, an offset of 180 gives Int(3.0) = 3,
    ''' clamped to 2.
    ''' </summary>
    Private Function GetKeyPadIndex(ByVal px As Integer, ByVal py As Integer) As Point
        Dim rx, ry As Integer

        ' calculate the relative x and y  coordinates
        rx = px - KeyPadRect.X
        ry = py - KeyPadRect.Y
        'calculate the index (last indexes containers)
        GetKeyPadIndex = New Point(Int(rx / picHL.Width), Int(ry / picHL.Height))
        'deal with the edge cases
        If GetKeyPadIndex.X > 2 Then
            GetKeyPadIndex.X = 2
        End If
        If GetKeyPadIndex.Y > 3 Then
            GetKeyPadIndex.Y = 3
        End If
    End Function

    ''' <summary>
    ''' Same as GetKeyPadIndex for the 3 x 3 d-pad grid, so both axes are clamped to 2.
    ''' </summary>
    Private Function GetDPadIndex(ByVal px As Integer, ByVal py As Integer) As Point
        Dim rx, ry As Integer

        ' calculate the relative x and y  coordinates
        rx = px - DPadRect.X
        ry = py - DPadRect.Y
        'calculate the index (last indexes containers)
        GetDPadIndex = New Point(Int(rx / picHL.Width), Int(ry / picHL.Height))
        'deal with the edge cases
        If GetDPadIndex.X > 2 Then
            GetDPadIndex.X = 2
        End If
        If GetDPadIndex.Y > 2 Then
            GetDPadIndex.Y = 2
        End If
    End Function

    ''' <summary>
    ''' Reshapes the highlight over a d-pad cell. Up and down take full width and half height, left
    ''' and right full height and half width, and the centre its middle third. For a 90x90 pad at
    ''' (10,200), up is (10,200) 90x45 and centre is (40,230) 30x30. Corner cells leave picHL as the
    ''' caller set it.
    ''' </summary>
    Private Sub ResizeDpadHL(ByVal x, ByVal y)
        If (x = 1 And y = 0) Then
            picHL.Left = DPadRect.Left
            picHL.Top = DPadRect.Top
            picHL.Height = DPadRect.Height / 2
            picHL.Width = DPadRect.Width
        ElseIf (x = 0 And y = 1) Then
            picHL.Left = DPadRect.Left
            picHL.Top = DPadRect.Top
            picHL.Height = DPadRect.Height
            picHL.Width = DPadRect.Width / 2
        ElseIf (x = 1 And y = 1) Then
            picHL.Left = DPadRect.Left + DPadRect.Width / 3
            picHL.Top = DPadRect.Top + DPadRect.Height / 3
            picHL.Height = DPadRect.Height / 3
            picHL.Width = DPadRect.Width / 3
        ElseIf (x = 2 And y = 1) Then
            picHL.Left = DPadRect.Left + DPadRect.Width / 2
            picHL.Top = DPadRect.Top
            picHL.Height = DPadRect.Height
            picHL.Width = DPadRect.Width / 2
        ElseIf (x = 1 And y = 2) Then
            picHL.Left = DPadRect.Left
            picHL.Top = DPadRect.Top + DPadRect.Height / 2
            picHL.Height = DPadRect.Height / 2
            picHL.Width = DPadRect.Width
        End If
    End Sub

    ''' <summary>
    ''' Highlights the clicked d-pad cell, then runs its operator. A corner cell matches no branch,
    ''' so only the background crop is shown and no operator runs. The highlight is painted before
    ''' CalcRes_Click, so it is visible during any message box.
    ''' </summary>
    Private Function DpadAction(ByVal x, ByVal y) As String
        Dim action As String

        ResizeDpadHL(x, y)

        If (x = 1 And y = 0) Then
            action = "+"
        ElseIf (x = 0 And y = 1) Then
            action = "x"
        ElseIf (x = 1 And y = 1) Then
            action = "="
        ElseIf (x = 2 And y = 1) Then
            action = "/"
        ElseIf (x = 1 And y = 2) Then
            action = "-"
        End If

        showDPadHighlight(action)

        ' then execute the action
        If (x = 1 And y = 0) Then
            CalcRes_Click("+")
        ElseIf (x = 0 And y = 1) Then
            CalcRes_Click("x")
        ElseIf (x = 1 And y = 1) Then
            CalcRes_Click("=")
        ElseIf (x = 2 And y = 1) Then
            CalcRes_Click("/")
        ElseIf (x = 1 And y = 2) Then
            CalcRes_Click("-")
        End If
    End Function


    ''' <summary>
    ''' Builds the d-pad highlight in b_HL. The background under picHL is copied from b1, then the
    ''' pressed overlay is drawn over it with magenta keyed out so the background shows through.
    ''' </summary>
    Private Sub showDPadHighlight(ByVal opcode As String)
        Dim rDest As Rectangle
        Dim ia As Imaging.ImageAttributes
        ia = New Imaging.ImageAttributes
        ia.SetColorKey(Color.Magenta, Color.Magenta)

        ' show nice highlight
        rDest = New Rectangle(0, 0, picHL.Width, picHL.Height)

        g_HL.DrawImage(b1, rDest, _
                        New Rectangle(picHL.Left, picHL.Top, picHL.Width, picHL.Height), GraphicsUnit.Pixel)
        Select Case opcode
            Case "+"
                ' Overlays are read from their own top-left corner, not from picHL's position on
                ' the form.
                g_HL.DrawImage(up_pressed, rDest, 0, 0, picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
            Case "-"
                g_HL.DrawImage(down_pressed, rDest, 0, 0, picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
            Case "x"
                g_HL.DrawImage(left_pressed, rDest, 0, 0, picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
            Case "/"
                g_HL.DrawImage(right_pressed, rDest, 0, 0, picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
            Case "="
                g_HL.DrawImage(enter_pressed, rDest, 0, 0, picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
        End Select

        ' always bring up an image....
        picHL.Image = b_HL
        picHL.Visible = True

        ' Forces an immediate paint so the highlight appears before the operator's work runs.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Copies the pressed-image pixels under picHL into b_HL, taken from b2_pressed in shift mode
    ''' and b1_pressed otherwise, and shows them.
    ''' </summary>
    Private Sub ShowKeypadHighlight()
        Dim rDest As Rectangle
        Dim ia As Imaging.ImageAttributes
        ia = New Imaging.ImageAttributes
        ia.SetColorKey(Color.Magenta, Color.Magenta)

        ' show nice highlight
        rDest = New Rectangle(0, 0, picHL.Width, picHL.Height)
        If ShiftFunc = False Then
            g_HL.DrawImage(b1_pressed, rDest, picHL.Left, picHL.Top, _
                            picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
        Else
            g_HL.DrawImage(b2_pressed, rDest, picHL.Left, picHL.Top, _
                            picHL.Width, picHL.Height, GraphicsUnit.Pixel, ia)
        End If

        ' always bring up an image....
        picHL.Image = b_HL
        picHL.Visible = True

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Mouse hit test. The keypad area is checked first, then the d-pad, and a click elsewhere only
    ''' hides the highlight. picHL is sized to one cell before computing the index, because the
    ''' index functions divide by picHL's size.
    ''' </summary>
    Private Sub Keypad_Down(ByVal e As System.Drawing.Point)
        Dim ip As Drawing.Point
        ip = New Point(0, 0)

        If e.X >= KeyPadRect.X And _
            e.X <= KeyPadRect.X + KeyPadRect.Width And _
            e.Y >= KeyPadRect.Y And _
            e.Y <= KeyPadRect.Y + KeyPadRect.Height Then

            picHL.Width = KeyPadRect.Width / 3
            picHL.Height = KeyPadRect.Height / 4

            ip = GetKeyPadIndex(e.X, e.Y)

            picHL.Left = KeyPadRect.X + ip.X * picHL.Width
            picHL.Top = KeyPadRect.Y + ip.Y * picHL.Height

            ShowKeypadHighlight()

            If ShiftFunc = False Then
                VirtualKeyClick(ip.X, ip.Y)
            Else
                ' do funcs
                Me.Refresh()
                System.Threading.Thread.Sleep(200)
                VirtualFuncClick(ip.X, ip.Y)
                picHL.Visible = False
            End If
        ElseIf e.X >= DPadRect.X And _
            e.X <= DPadRect.X + DPadRect.Width And _
            e.Y >= DPadRect.Y And _
            e.Y <= DPadRect.Y + DPadRect.Height Then

            ' One third of the pad feeds GetDPadIndex; DpadAction then reshapes the highlight to
            ' the arrow's real size.
            picHL.Width = DPadRect.Width / 3
            picHL.Height = DPadRect.Height / 3

            ip = GetDPadIndex(e.X, e.Y)
            DpadAction(ip.X, ip.Y)

        Else
            picHL.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Both layers route clicks the same way; the shift state decides the action.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        Keypad_Down(New Drawing.Point(e.X, e.Y))
    End Sub

    Private Sub PictureBox2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown
        Keypad_Down(New Drawing.Point(e.X, e.Y))
    End Sub

    ''' <summary>
    ''' Releasing the mouse hides whatever highlight the press showed.
    ''' </summary>
    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        picHL.Visible = False
    End Sub

    Private Sub PictureBox2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        picHL.Visible = False
    End Sub

    ''' <summary>
    ''' Releases every bitmap and the highlight graphics created by Form1_Load and LoadGraphics.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        b1.Dispose()
        b2.Dispose()
        b1_pressed.Dispose()
        b2_pressed.Dispose()
        b_HL.Dispose()
        g_HL.Dispose()
        up_pressed.Dispose()
        down_pressed.Dispose()
        left_pressed.Dispose()
        right_pressed.Dispose()
        enter_pressed.Dispose()
    End Sub

    ''' <summary>
    ''' Normalizes one ini line. Blank lines and lines starting with "//" give "". Otherwise the
    ''' text before the first ";" is kept with all spaces removed, so " CURRENT_SKIN = Blue ; x"
    ''' becomes "CURRENT_SKIN=Blue". A line without ";", or a one-character line, makes Substring
    ''' throw, which the callers' Catch turns into a message that stops reading.
    ''' </summary>
    Private Function processIniString(ByVal str As String) As String
        If str Is Nothing Or str.Trim(New Char() {" "c}) = "" Then
            Return ""
        End If

        str = str.Trim

        If str.Substring(0, 2) = "//" Then
            Return ""
        End If

        processIniString = str.Substring(0, str.IndexOf(";")).Replace(" ", "")

    End Function


    ''' <summary>
    ''' Key/value pair reused for each parsed line.
    ''' </summary>
    Private Structure CFGtag
        Dim key As String
        Dim value As String
    End Structure

    ''' <summary>
    ''' Reads config.ini; only CURRENT_SKIN is acted on. If that skin's skin.ini is missing or
    ''' LoadINI returns False, the "Default" skin is loaded instead. A missing config.ini shows a
    ''' message and exits the application.
    ''' </summary>
    Private Sub LoadCFG(ByVal cfgFile As String)
        If System.IO.File.Exists(cfgFile) Then
            Dim sr As New System.IO.StreamReader(cfgFile)
            Dim cfg As CFGtag
            Dim txt As String = ""
            Try
                While sr.Peek <> -1
                    txt = processIniString(sr.ReadLine)
                    ' Also skips the empty results that processIniString returns for blank and
                    ' comment lines.
                    If txt.IndexOf("=") < 0 Then Continue While
                    cfg.key = txt.Substring(0, txt.IndexOf("=")).Replace(" ", "")
                    ' The value is everything after the first "=". Keys are matched
                    ' case-insensitively through ToUpper.
                    cfg.value = txt.Substring(txt.IndexOf("=") + 1, txt.Length - (txt.IndexOf("=") + 1)).Replace(" ", "")
                    If cfg.key <> "" Then
                        Select Case cfg.key.ToUpper
                            Case "CURRENT_SKIN"
                                CurSkin = cfg.value
                                CurSkinFile = SkinDir & CurSkin & "/skin.ini"
                                If Not System.IO.File.Exists(CurSkinFile) Then
                                    ' the current skin doesn't exist, must load up the default
                                    MsgBox("Unable to locate the skin file," & vbCrLf & _
                                           CurSkinFile & ".", MsgBoxStyle.Critical, "Error")
                                    CurSkin = "Default"
                                    CurSkinFile = SkinDir & CurSkin & "/skin.ini"
                                    LoadINI(CurSkinFile)
                                Else
                                    If Not LoadINI(CurSkinFile) Then
                                        ' there was a problem accessing it
                                        CurSkin = "Default"
                                        CurSkinFile = SkinDir & CurSkin & "/skin.ini"
                                        LoadINI(CurSkinFile)
                                    End If
                                End If
                        End Select
                    End If

                End While
            Catch err As Exception
                MsgBox("Error in reading the configuration file. System returned:" & vbCrLf & err.Message, MsgBoxStyle.Critical, "Error")
            Finally
                sr.Close()
            End Try
        Else
            MsgBox("Unable to locate configuration file, " & cfgFile & ".  Please reinstall the application.", MsgBoxStyle.Critical, "Error")
            Application.Exit()

        End If
    End Sub


    ''' <summary>
    ''' Parses "r,g,b" and clamps each part to 0..255, so "300,-5,128" gives (255,0,128). CInt
    ''' rounds fractional parts. Fewer than three parts throws, which LoadINI's Catch reports.
    ''' </summary>
    Private Function ConvertToColor(ByVal RGBstring As String) As Color
        Dim rgbsplit() As String
        rgbsplit = RGBstring.Split(",")
        Dim i As Integer = 0
        For i = 0 To 2
            If CDbl(rgbsplit(i)) < 0 Then
                rgbsplit(i) = CStr(0)
            End If
            If CDbl(rgbsplit(i)) > 255 Then
                rgbsplit(i) = CStr(255)
            End If
        Next
        ConvertToColor = Color.FromArgb(CInt(rgbsplit(0)), CInt(rgbsplit(1)), CInt(rgbsplit(2)))
    End Function

    ''' <summary>
    ''' Parses "x,y,width,height" into a Rectangle; a missing part throws into LoadINI's Catch.
    ''' </summary>
    Private Function ConvertToRect(ByVal RectString As String) As Rectangle
        Dim rectsplit() As String
        rectsplit = RectString.Split(",")
        ConvertToRect = New Rectangle(CInt(rectsplit(0)), CInt(rectsplit(1)), CInt(rectsplit(2)), CInt(rectsplit(3)))
    End Function


    ''' <summary>
    ''' Reads one skin.ini. Font settings start from built-in defaults and are applied only after
    ''' the whole file is read. The rects entries are overwritten as their lines are read, so a
    ''' failure partway can leave some updated. Returns False on any read or parse error or a
    ''' missing file, which LoadCFG uses to fall back to the default skin.
    ''' </summary>
    Private Function LoadINI(ByVal iniFile As String) As Boolean
        If System.IO.File.Exists(iniFile) Then
            Dim sr As New System.IO.StreamReader(iniFile)
            Dim ini As CFGtag
            Dim txt As String = ""
            Dim fntName As String = "Nina"
            Dim fntSize As Double = 15.75
            Dim FontColor As Color = Color.White
            Dim FontStyle As FontStyle = Drawing.FontStyle.Bold
            Dim BackColor As Color = Color.Black

            Try
                While sr.Peek <> -1
                    txt = processIniString(sr.ReadLine)
                    If txt.IndexOf("=") < 0 Then Continue While
                    ini.key = txt.Substring(0, txt.IndexOf("=")).Replace(" ", "")
                    ini.value = txt.Substring(txt.IndexOf("=") + 1, txt.Length - (txt.IndexOf("=") + 1)).Replace(" ", "")
                    If ini.key <> "" Then
                        Select Case ini.key.ToUpper
                            Case "FONT_NAME"
                                fntName = ini.value
                            Case "FONT_SIZE"
                                fntSize = CDbl(ini.value)
                            Case "FORE_COLOR"
                                FontColor = ConvertToColor(ini.value)
                            Case "BACK_COLOR"
                                BackColor = ConvertToColor(ini.value)
                            Case "FONT_STYLE"
                                ' Values other than 0, 1 and 2 keep the previous style, bold by
                                ' default.
                                Select Case CInt(ini.value)
                                    Case 0
                                        FontStyle = Drawing.FontStyle.Regular
                                    Case 1
                                        FontStyle = Drawing.FontStyle.Bold
                                    Case 2
                                        FontStyle = Drawing.FontStyle.Italic
                                End Select
                            Case "KEYPAD_RECTANGLE_PORTRAIT"
                                rects.KPrt = ConvertToRect(ini.value)
                            Case "D-PAD_RECTANGLE_PORTRAIT"
                                rects.DPrt = ConvertToRect(ini.value)
                            Case "KEYPAD_RECTANGLE_LANDSCAPE"
                                rects.KLnd = ConvertToRect(ini.value)
                            Case "D-PAD_RECTANGLE_LANDSCAPE"
                                rects.DLnd = ConvertToRect(ini.value)
                            Case "KEYPAD_RECTANGLE_SQUARE"
                                rects.KSqr = ConvertToRect(ini.value)
                            Case "D-PAD_RECTANGLE_SQUARE"
                                rects.DSqr = ConvertToRect(ini.value)
                        End Select
                    End If
                End While
                ' The same foreground colour is applied to the display, memory and operator
                ' labels; the background colour goes to the form.
                lblDisplay.Font = New Font(fntName, CSng(fntSize) _
                    , FontStyle)
                lblDisplay.ForeColor = FontColor
                Me.BackColor = BackColor
                lblMem.ForeColor = FontColor
                lblOperator.ForeColor = FontColor
                Return True
            Catch err As Exception
                MsgBox("Error in reading the configuration file. System returned:" & vbCrLf & err.Message, MsgBoxStyle.Critical, "Error")
                Return False
            Finally
                sr.Close()
            End Try
        Else
            MsgBox("Unable to locate initialization file, " & iniFile & ".  Please reinstall the application.", MsgBoxStyle.Critical, "Error")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Releasing any key hides the highlight that Form1_KeyDown showed.
    ''' </summary>
    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        picHL.Visible = False
    End Sub
End Class
