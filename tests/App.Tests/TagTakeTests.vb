' Drives the Tag and Take input form through whole sessions and then checks what reached the
' card's bsTransa.txt and which message boxes appeared. Each test queues steps, each tied to the
' form type that must be on top. Run clicks a main-form menu item, and a 60 ms timer dispatches
' each step through BeginInvoke once its form is on top. Steps call Post-based helpers that send
' raw window messages, so keys, characters and taps pass through the controls' own handlers.
' Shared fields hold the queue, the first failure and the context-menu flag, so each test must go
' through Run to reset them.
Imports System.Reflection
Imports System.Drawing

''' <summary>
''' Tag and Take (frmInput3) from the main form's menus, driven as a user would: keys and taps are
''' delivered to the focused control as the message loop delivers them, scans come through the
''' barcode reader stand-in, and boxes are answered by DialogAnswers.
''' </summary>
Public Class TagTakeTests
    ''' <summary>
    ''' Control.WndProc is protected, so it is fetched once by reflection and invoked directly to
    ''' hand a message to a control without the message queue.
    ''' </summary>
    Private Shared ReadOnly WndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
    ''' <summary>
    ''' Each entry pairs the form type that must be on top with the action run against it; the timer
    ''' in Run dequeues them in order.
    ''' </summary>
    Private Shared Steps As New Queue(Of Tuple(Of Type, Action(Of Form)))
    ''' <summary>
    ''' Holds only the first exception raised by a step or by a stall; Run rethrows it after the
    ''' forms have closed.
    ''' </summary>
    Private Shared Failure As Exception

    ''' <summary>Delivers one window message as the message loop would (pre-processing first).</summary>
    Private Shared Sub Post(c As Control, msg As Integer, w As Integer, Optional x As Integer = 0, Optional y As Integer = 0)
        ' The lParam packs the point as y in the high word and x in the low word, so x=10, y=5
        ' gives &H5000A; key messages pass 0 for both.
        Dim m As Message = Message.Create(c.Handle, msg, New IntPtr(w), New IntPtr(y << 16 Or x))
        ' Only keyboard messages (WM_KEYDOWN to WM_CHAR, up to &H102) go through
        ' PreProcessMessage, which may consume them as dialog or menu keys and then WndProc is
        ' skipped; mouse messages go straight to WndProc.
        If msg > &H102 OrElse Not c.PreProcessMessage(m) Then WndProc.Invoke(c, New Object() {m})
        ' Lets handlers queued by the message, such as focus changes and BeginInvoke calls, run
        ' before the next message is sent.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Depth-first search that returns the control itself when focused, otherwise the first focused
    ''' descendant, or Nothing if no control in the tree has focus.
    ''' </summary>
    Private Shared Function Focused(c As Control) As Control
        If c.Focused Then Return c
        For Each ch As Control In c.Controls
            If Focused(ch) IsNot Nothing Then Return Focused(ch)
        Next
        Return Nothing
    End Function
    Private Shared Function Top() As Form
        ' OpenForms keeps forms in the order they were opened, so the last visible one is the
        ' newest, usually the modal dialog currently showing.
        Return Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible)
    End Function
    Private Shared Function Target() As Control
        ' Falls back to the form itself when no control on it has focus.
        Return If(Focused(Top), Top)
    End Function
    ''' <summary>Presses a key on the focused control; hold (ms) makes a long press.</summary>
    Private Shared Sub Key(k As Keys, Optional hold As Integer = 0)
        ' The target is looked up again for the key-up because handling the key-down, such as
        ' Enter moving to the next field, can shift focus.
        Post(Target, &H100, k)
        ' Sleeping on the UI thread between down and up is what makes a long press; the lookup
        ' tests hold Enter for 750 ms to raise the popup menu.
        If hold > 0 Then Threading.Thread.Sleep(hold)
        Post(Target, &H101, k)
    End Sub
    ''' <summary>Types text; each character goes where its key went down, as on the device.</summary>
    Private Shared Sub Type(text As String)
        For Each ch As Char In text
            ' The control is captured so that WM_CHAR goes to the control that received the
            ' key-down, even if the key-down moved focus.
            Dim c As Control = Target()
            ' The virtual-key code is taken as the upper-case character code, which matches the
            ' key codes of letters and digits.
            Post(c, &H100, AscW(Char.ToUpper(ch)))
            Post(c, &H102, AscW(ch))
            Post(Target, &H101, AscW(Char.ToUpper(ch)))
        Next
    End Sub
    Private Shared Sub Tap(c As Control, p As Point)
        ' WM_LBUTTONDOWN carries wParam 1 (left button held) and WM_LBUTTONUP carries 0, both at
        ' the same client point.
        Post(c, &H201, 1, p.X, p.Y)
        Post(c, &H202, 0, p.X, p.Y)
    End Sub
    ''' <summary>Taps the value cell of the field whose caption starts with the given text.</summary>
    Private Shared Sub TapField(fi As frmInput3, caption As String)
        ' Column 1 is the value column; the tap lands in the middle of the cell, so a cell at
        ' X=100 with Width=80 is tapped at X=140.
        Dim r As Rectangle = fi.grdInput.GetCellBounds(Row(fi, caption), 1)
        Tap(fi.grdInput, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
    End Sub
    Private Shared Function Row(fi As frmInput3, caption As String) As Integer
        ' Rows are searched in the grid's DataView order, which is the on-screen row order that
        ' GetCellBounds expects.
        Dim v As DataView = CType(fi.grdInput.DataSource, DataView)
        For i As Integer = 0 To v.Count - 1
            ' The first caption starting with the prefix wins, so "Received" matches "Received
            ' By"; no match throws, which fails the running step.
            If v(i)("caption").ToString.StartsWith(caption) Then Return i
        Next
        Throw New ArgumentException("no field " & caption)
    End Function
    Private Shared Function Value(fi As frmInput3, caption As String) As String
        ' Reads the bound "value" column rather than the grid's displayed text.
        Return CType(fi.grdInput.DataSource, DataView)(Row(fi, caption))("value").ToString
    End Function
    Private Shared Sub Scan(text As String, Optional type As Symbol.Barcode.DecoderTypes = Symbol.Barcode.DecoderTypes.CODE128)
        ' The scan is fed to the reader with the given symbology, and DoEvents lets the form's
        ' reader handler fill the field before the step ends.
        Symbol.Barcode.Reader.FeedScan(text, type)
        Application.DoEvents()
    End Sub
    ''' <summary>Draws one stroke in the signature pad's box and taps Ok.</summary>
    Private Shared Sub Sign(fs As frmSignature)
        ' A y midway between the prompt label's bottom and the Ok/Clear panel's top falls inside
        ' the drawing area.
        Dim y As Integer = (fs.lbPleaseSignBelow.Bottom + fs.pnOkClear.Top) \ 2
        ' Down at x=40, a move to (80, y-20) and an up at (120, y+20) make one stroke with three
        ' points, sent to the form itself.
        Post(fs, &H201, 1, 40, y)
        Post(fs, &H200, 1, 80, y - 20)
        Post(fs, &H202, 0, 120, y + 20)
        fs.btnOk.PerformClick()
    End Sub

    ''' <summary>
    ''' Set by a Popup handler the lookup tests add; a ContextMenu is not a Form, so Top never finds
    ''' it and Run uses this flag to know the menu is showing.
    ''' </summary>
    Private Shared MenuUp As Boolean
    ''' <summary>
    ''' Chooses an item of the lookup list's Yes/No/Cancel/Sort menu while a long press holds it
    ''' open: the menu closes, then the item acts, as a tap on it does.
    ''' </summary>
    Private Shared Function Choose(item As Func(Of frmInput3, MenuItem)) As Tuple(Of Type, Action(Of Form))
        ' Keyed by the ContextMenu type so Run can match it while the menu is up, even though a
        ' step is still running on the input form underneath.
        Return Tuple.Create(GetType(ContextMenu), New Action(Of Form)(
            Sub(f)
                Dim fi As frmInput3 = DirectCast(f, frmInput3)
                ' Hide is not public, so it is reached by reflection; closing the menu first lets
                ' the long-press step that opened it return before the item acts.
                GetType(ContextMenu).GetMethod("Hide", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fi.mnuPopup, Nothing)
                MenuUp = False
                item(fi).PerformClick()
            End Sub))
    End Function
    ''' <summary>A step run when a form of type T is the one on top.</summary>
    Private Shared Function S(Of T As Form)(a As Action(Of T)) As Tuple(Of Type, Action(Of Form))
        ' The cast is safe because Run only calls the action when the top form's type equals T.
        Return Tuple.Create(GetType(T), New Action(Of Form)(Sub(f) a(DirectCast(f, T))))
    End Function
    ''' <summary>
    ''' Most steps target the input form, so this overload spares them the type argument.
    ''' </summary>
    Private Shared Function S(a As Action(Of frmInput3)) As Tuple(Of Type, Action(Of Form))
        Return S(Of frmInput3)(a)
    End Function

    ''' <summary>
    ''' Clicks the main form's menu item behind the licence and runs the steps in turn, each when
    ''' its form is on top (and no earlier step is still busy on that same form). A step that fails
    ''' or a run that stalls closes the open forms, and the failure is thrown here.
    ''' </summary>
    Private Shared Sub Run(menu As MenuItem, ParamArray todo() As Tuple(Of Type, Action(Of Form)))
        ' A fresh queue and cleared failure keep one test's leftovers out of the next, since both
        ' fields are shared.
        Steps = New Queue(Of Tuple(Of Type, Action(Of Form)))(todo)
        Failure = Nothing
        ' running holds the forms whose steps are executing, newest on top; pending is True from
        ' dequeue until the queued call starts; idle counts ticks since the last step was
        ' dispatched.
        Dim running As New Stack(Of Form), pending As Boolean, idle As Integer
        ' Setting DialogResult on a modal form closes it, so cancelling them newest first unwinds
        ' every ShowDialog and lets menu.PerformClick return; ForceShutdown is set before that.
        Dim Abort = Sub(ex As Exception)
                        If Failure Is Nothing Then Failure = ex
                        Steps.Clear()
                        Main.gv.ForceShutdown = True
                        For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse.ToList
                            If f.Modal Then f.DialogResult = DialogResult.Cancel
                        Next
                    End Sub
        ' A WinForms timer ticks from whichever message loop is pumping, including the nested
        ' loops of modal forms, so steps keep running while PerformClick is blocked.
        Using t As New Timer With {.Interval = 60}
            AddHandler t.Tick, Sub()
                                   Dim f As Form = Top()
                                   idle += 1
                                   ' 150 ticks of 60 ms is about 9 seconds without a new step
                                   ' starting; the message names the form type awaited, or reports
                                   ' that a form stayed open after the last step.
                                   If idle > 150 Then Abort(New TimeoutException(If(Steps.Count > 0, "stalled before a step on " & Steps.Peek.Item1.Name, "form left open")))
                                   If pending OrElse Steps.Count = 0 OrElse f Is Nothing Then Return
                                   ' A ContextMenu step matches whatever form is on top while
                                   ' MenuUp is True; any other step waits for its exact form type.
                                   If f.GetType IsNot Steps.Peek.Item1 AndAlso Not (Steps.Peek.Item1 Is GetType(ContextMenu) AndAlso MenuUp) Then Return
                                   ' If a step on this same form is still executing (for instance
                                   ' blocked in the menu it opened), later steps wait, except a
                                   ' ContextMenu step, which must run inside that step.
                                   If running.Count > 0 AndAlso running.Peek Is f AndAlso Steps.Peek.Item1 IsNot GetType(ContextMenu) Then Return
                                   Dim st = Steps.Dequeue()
                                   pending = True : idle = 0
                                   ' BeginInvoke makes the step run from the form's message queue
                                   ' rather than inside Tick, so a step may itself open modal
                                   ' forms while the timer keeps dispatching.
                                   f.BeginInvoke(New Action(Sub()
                                                                pending = False
                                                                running.Push(f)
                                                                Try
                                                                    st.Item2.Invoke(f)
                                                                Catch ex As Exception
                                                                    ' Abort records the exception and closes the forms;
                                                                    ' the stack is still popped below so nesting stays
                                                                    ' balanced.
                                                                    Abort(ex)
                                                                End Try
                                                                running.Pop()
                                                            End Sub))
                               End Sub
            ' Run sets the authorization flag before clicking; UnlicensedCopyOpensNothing clicks
            ' its menu without Run.
            Main.gv.Authorized = True
            MenuUp = False
            t.Start()
            ' Every step runs inside this call, in the message loops of the forms it opens; it
            ' returns once the input form has closed.
            menu.PerformClick()
        End Using
        ' Cleared so that later tests see forms close normally.
        Main.gv.ForceShutdown = False
        If Failure IsNot Nothing Then Throw New Exception("step failed", Failure)
        ' A run that ends while steps remain fails here even when no step threw.
        Assert.Empty(Steps)
    End Sub

    ''' <summary>
    ''' Reads the card's transaction file as CSV: the first record gives the column names, every
    ''' value stays a string, and rows come back in file order; card is a path prefix.
    ''' </summary>
    Private Shared Function Transa(card As String) As DataRow()
        Dim t As New DataTable
        Using r As New Microsoft.VisualBasic.FileIO.TextFieldParser(card & "bsTransa.txt")
            r.SetDelimiters(",")
            For Each c As String In r.ReadFields() : t.Columns.Add(c) : Next
            Do Until r.EndOfData : t.Rows.Add(r.ReadFields()) : Loop
        End Using
        Return t.Select()
    End Function

    ''' <summary>The input form's Save and Cancel menu items; the boxes they raise are answered by DialogAnswers.</summary>
    Private Shared ReadOnly Save As Tuple(Of Type, Action(Of Form)) = S(Sub(fi) fi.mnuInputSave.PerformClick())
    ''' <summary>
    ''' Save and Cancel are shared step objects reused by the tests, since a step only holds an
    ''' action.
    ''' </summary>
    Private Shared ReadOnly Cancel As Tuple(Of Type, Action(Of Form)) = S(Sub(fi) fi.mnuInputCancel.PerformClick())

    ''' <summary>
    ''' Tags three assets in one session: one by scans, one by typed lookups with arrow keys, one
    ''' with a typed name followed by a signature; then checks the written rows and the counts.
    ''' </summary>
    <Fact>
    Public Sub TagThreeRecords()
        Dim card As String = NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTag,
                S(Sub(fi) Scan("00001001")),
                S(Sub(fi) Scan("CH0001")),
                S(Sub(fi) TapField(fi, "Room Tag")),
                S(Sub(fi) Scan("R0101")),
                Save,
                S(Sub(fi) Type("1002")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) Type("m")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) TapField(fi, "Room Tag")), S(Sub(fi) Key(Keys.Down)), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) TapField(fi, "Acquired")), S(Sub(fi) Key(Keys.Left)), S(Sub(fi) Key(Keys.Enter)),
                Save,
                S(Sub(fi) Type("1003")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) Type("de")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) TapField(fi, "Room Tag")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) TapField(fi, "Received")), S(Sub(fi) Type("jo")), S(Sub(fi) Key(Keys.Enter)),
                S(Of frmSignature)(AddressOf Sign),
                S(Sub(fi) Assert.Equal({"Received By [Signed]", "0"}, {fi.grdInput(Row(fi, "Received"), 0), CStr(fi.grdInput.FirstVisibleColumn)})),
                Save, Cancel)
            ' Row order follows the save order, so r(0) to r(2) are the three assets as entered.
            Dim r() As DataRow = Transa(card)
            Assert.Equal(3, r.Length)
            Assert.Equal({"1001", "CH0001", "CHAIR TASK BLACK", "R0101", "B100", "TAG"}, {r(0)("asset_no"), r(0)("ca_no"), r(0)("desc"), r(0)("l_rm_tag"), r(0)("l_bldg"), r(0)("tr_tagtak")})
            ' Pressing Left on Acquired, starting from the default date, gives yesterday; Down on
            ' the Room Tag lookup gives R0102 and its area 102.
            Assert.Equal({"1002", "MN0024", "DELL", "R0102", "102", Today.AddDays(-1).ToString("yyyy-MM-dd")}, {r(1)("asset_no"), r(1)("ca_no"), r(1)("mv_name"), r(1)("l_rm_tag"), r(1)("l_rm_area"), r(1)("acq_date")})
            Assert.Equal({"1003", "DE0002", "JO"}, {r(2)("asset_no"), r(2)("ca_no"), r(2)("received_by")})
            Assert.Contains("<fldname>received_by</fldname><fldvalue>JO</fldvalue><strokes>", Net.WebUtility.HtmlDecode(r(2)("signatures").ToString))
            Assert.StartsWith("#Assets:3   Tags:3   Takes:0", f.lbNumScanned.Text)
            ' Each of the three saves asks "Save new Asset?" once.
            Assert.Equal(3, answers.Shown.Where(Function(x) x = "Save new Asset?").Count)
            ' The first box is the related-data prompt raised when room tag R0101 is scanned,
            ' listing the location it fills in.
            Assert.StartsWith("Building=B100" & vbCrLf & "Floor=1" & vbCrLf & "Room=101", answers.Shown(0))
        End Using
    End Sub

    ''' <summary>
    ''' Takes two assets; for the second, label replacement records OLD77, the text the
    ''' DialogAnswers were given after Yes, as the old label, and the row is marked Y.
    ''' </summary>
    <Fact>
    Public Sub TakeTwoRecordsOneWithLabelReplacement()
        Dim card As String = NewCard()
        Using f As New frmMain, answers As New DialogAnswers(DialogResult.Yes, "OLD77")
            Run(f.mnuTake,
                S(Sub(fi) Assert.Equal("Take (Reinventory)", fi.lbTagTake.Text)),
                S(Sub(fi) Scan("2001")), S(Sub(fi) Scan("R1110")),
                Save,
                S(Sub(fi) Type("2002")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) fi.mnuInputToolsLabelReplacement.PerformClick()),
                S(Sub(fi) Assert.Equal("Asset # (New) Old=OLD77", fi.grdInput(0, 0))),
                Save, Cancel)
            Dim r() As DataRow = Transa(card)
            Assert.Equal({"2001", "R1110", "B200", "TAKE", "", "N"}, {r(0)("asset_no"), r(0)("l_rm_tag"), r(0)("l_bldg"), r(0)("tr_tagtak"), r(0)("rm_as_gs"), r(0)("tr_repas")})
            Assert.Equal({"2002", "R1110", "TAKE", "OLD77", "Y"}, {r(1)("asset_no"), r(1)("l_rm_tag"), r(1)("tr_tagtak"), r(1)("rm_as_gs"), r(1)("tr_repas")})
            Assert.Contains("Label [OLD77] will be replaced.", answers.Shown)
            Assert.StartsWith("#Assets:2   Tags:0   Takes:2", f.lbNumScanned.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A tag with a catalog and room but no asset number is refused on save; the edit row returns
    ''' to the Asset # row and nothing is written.
    ''' </summary>
    <Fact>
    Public Sub EmptyRequiredFieldIsRefused()
        Dim card As String = NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTag,
                S(Sub(fi) TapField(fi, "Catalog")), S(Sub(fi) Scan("CH0001")),
                S(Sub(fi) TapField(fi, "Room Tag")), S(Sub(fi) Scan("R0101")),
                Save,
                S(Sub(fi) Assert.Equal(0, fi.grdEditRow)),
                Cancel)
            Assert.Contains(vbCrLf & "Asset # cannot be empty." & vbCrLf & "Tags require an Asset # or Qty.", answers.Shown)
            Assert.Empty(Transa(card))
            Assert.Equal("Cancel input?", answers.Shown.Last)
        End Using
    End Sub

    ''' <summary>
    ''' Clicked without Run, so no timer and no steps; the only box is the licence message and the
    ''' launch count stays 0.
    ''' </summary>
    <Fact>
    Public Sub UnlicensedCopyOpensNothing()
        NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            f.mnuTake.PerformClick()
            Assert.Equal({"This appears to be an unlicensed copy of Bar|Scan®. Please contact your Bar|Scan® dealer for support."}, answers.Shown)
            Assert.Equal(0, Main.gv.LaunchCount)
        End Using
    End Sub

    ''' <summary>Taps a text or number field and scans a value into it (the form moves on).</summary>
    Private Shared Function Fill(caption As String, text As String) As Tuple(Of Type, Action(Of Form))
        ' Tapping the field first makes the scan go into it instead of the field the form would
        ' choose.
        Return S(Sub(fi)
                     TapField(fi, caption)
                     Scan(text)
                 End Sub)
    End Function
    ''' <summary>A card whose lookups are of the given mode: N standard lists, Y bslookups.txt, V2.</summary>
    Private Shared Function CardWithLookups(mode As String) As String
        Dim card As String = NewCard()
        ' Swaps the ",V2," setting in RdrSettings.txt for the given mode; N then removes
        ' bslookups.txt, Y removes bslookupsv2.txt, and V2 keeps both files.
        File.WriteAllText(card & "RdrSettings.txt", File.ReadAllText(card & "RdrSettings.txt").Replace(",V2,", "," & mode & ","))
        If mode = "N" Then File.Delete(card & "bslookups.txt")
        If mode = "Y" Then File.Delete(card & "bslookupsv2.txt")
        Return card
    End Function

    ''' <summary>
    ''' Checks 2D scans: a DataMatrix of ASCII record-separated fields fills asset and catalog; a
    ''' PDF417 with a [)&gt; header fills Serial with the leading 25S dropped; a plain DataMatrix
    ''' fills it unchanged.
    ''' </summary>
    <Fact>
    Public Sub ScansFillFieldsIn1DAnd2D()
        NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            ' With AssetAndFields, 00001002 fills Asset as 1002, MN0024 fills Catalog and pulls
            ' its description, and editing moves to row 2.
            Main.gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetAndFields
            Run(f.mnuTag,
                S(Sub(fi) Scan("HDR" & ChrW(30) & "00001002" & ChrW(30) & "MN0024" & ChrW(29) & ChrW(4), Symbol.Barcode.DecoderTypes.DATAMATRIX)),
                S(Sub(fi) Assert.Equal({"1002", "MN0024", "MONITOR 24IN", "2"}, {Value(fi, "Asset"), Value(fi, "Catalog"), Value(fi, "Description"), CStr(fi.grdEditRow)})),
                S(Sub(fi) TapField(fi, "Serial")),
                S(Sub(fi) Scan("[)>" & ChrW(30) & "06" & ChrW(29) & "25SUN123456789" & ChrW(30) & ChrW(4), Symbol.Barcode.DecoderTypes.PDF417)),
                S(Sub(fi) Assert.Equal("UN123456789", Value(fi, "Serial"))),
                S(Sub(fi) TapField(fi, "Serial")),
                S(Sub(fi) Scan("SN777", Symbol.Barcode.DecoderTypes.DATAMATRIX)),
                S(Sub(fi) Assert.Equal("SN777", Value(fi, "Serial"))),
                Cancel)
        End Using
    End Sub

    <Fact>
    Public Sub YesNoAndNumberFields()
        ' The single No answers the "Insured?" box raised by tapping the field, so it keeps N;
        ' typing y then sets Y, x is refused on Cost, and 12.5 is kept.
        NewCard()
        Using f As New frmMain, answers As New DialogAnswers(DialogResult.No)
            Run(f.mnuTag,
                S(Sub(fi) TapField(fi, "Insured")),
                S(Sub(fi) Assert.Equal({"N", "17"}, {Value(fi, "Insured"), CStr(fi.grdEditRow)})),
                S(Sub(fi) Key(Keys.Up)), S(Sub(fi) Type("y")),
                S(Sub(fi) Assert.Equal("Y", Value(fi, "Insured"))),
                S(Sub(fi) Key(Keys.Up)), S(Sub(fi) Key(Keys.Up)), S(Sub(fi) Key(Keys.Up)), S(Sub(fi) Type("x")),
                S(Sub(fi) Assert.Equal("", fi.TextBox1.Text)),
                S(Sub(fi) Type("12.5")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) Assert.Equal("12.5", Value(fi, "Cost"))),
                Cancel)
            Assert.Equal({"Insured?", "Cancel input?"}, answers.Shown)
        End Using
    End Sub

    <Theory>
    <InlineData("N", "PJ0001", "", "")>
    <InlineData("Y", "PJ0001", "MONITOR 24IN", "DELL")>
    <InlineData("V2", "CH0001", "MONITOR 24IN", "DELL")>
    Public Sub LookupSearchSortAndPick(mode As String, firstAfterHeaderTap As String, description As String, maker As String)
        ' For each lookup mode the test types "mn" into Catalog, taps the lookup header to sort,
        ' long-presses Enter and picks Yes; the expected first row, description and maker differ
        ' by mode.
        Dim card As String = CardWithLookups(mode)
        ' The maker's column and field differ by a ud_ prefix and an underscore: ud_mvname is the
        ' lookup's column in bslookups.txt, the screen's field otherwise.
        Dim Named As String = If(mode = "Y", "bslookups.txt", "RdrTagFields.txt")
        File.WriteAllText(card & Named, File.ReadAllText(card & Named).Replace(",mv_name", ",ud_mvname"))
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTag,
                S(Sub(fi) AddHandler fi.mnuPopup.Popup, Sub() MenuUp = True),
                S(Sub(fi) TapField(fi, "Catalog")), S(Sub(fi) Type("mn")),
                S(Sub(fi) Assert.Equal("MN0024", fi.grdLookup(fi.grdLookup.CurrentRowIndex, 0).ToString.Trim)),
                S(Sub(fi) Tap(fi.grdLookup, New Point(10, 5))),
                S(Sub(fi) Assert.Equal({firstAfterHeaderTap, "MN0024"}, {fi.grdLookup(0, 0).ToString.Trim, fi.grdLookup(fi.grdLookup.CurrentRowIndex, 0).ToString.Trim})),
                S(Sub(fi) Key(Keys.Enter, 750)), Choose(Function(fi) fi.mnuPopupYes),
                S(Sub(fi) Assert.Equal({"MN0024", description, maker, "False"}, {Value(fi, "Catalog"), Value(fi, "Description"), Value(fi, "Manufacturer"), CStr(fi.grdLookup.Visible)})),
                Cancel)
        End Using
    End Sub

    <Fact>
    Public Sub LookupMenuNoSortCancelThenTapPick()
        NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTake,
                S(Sub(fi) AddHandler fi.mnuPopup.Popup, Sub() MenuUp = True),
                S(Sub(fi) TapField(fi, "Owner")), S(Sub(fi) Key(Keys.Down)),
                S(Sub(fi) Key(Keys.Enter, 750)), Choose(Function(fi) fi.mnuPopupNo),
                S(Sub(fi) Assert.True(fi.grdLookup.Visible)),
                S(Sub(fi) Key(Keys.Enter, 750)), Choose(Function(fi) fi.mnuPopupSort),
                S(Sub(fi) Key(Keys.Enter, 750)), Choose(Function(fi) fi.mnuPopupSort),
                S(Sub(fi) Assert.Equal({"EVANS SAM", "BAKER TOM"}, {fi.grdLookup(0, 0).ToString.Trim, fi.grdLookup(fi.grdLookup.CurrentRowIndex, 0).ToString.Trim})),
                S(Sub(fi) Key(Keys.Enter, 750)), Choose(Function(fi) fi.mnuPopupCancel),
                S(Sub(fi) Assert.Equal({"False", ""}, {CStr(fi.grdLookup.Visible), Value(fi, "Owner")})),
                S(Sub(fi) Key(Keys.Enter, 750)),
                S(Sub(fi)
                      ' Tapping 5 pixels inside the top-left of row 2, column 1 selects that row.
                      Dim r As Rectangle = fi.grdLookup.GetCellBounds(2, 1)
                      Tap(fi.grdLookup, New Point(r.X + 5, r.Y + 5))
                  End Sub),
                S(Sub(fi) Assert.Equal("CHEN LI", Value(fi, "Owner"))),
                Cancel)
        End Using
    End Sub

    ''' <summary>
    ''' Runs the Tools menu items: the previous asset summary, validation, reset to blanks and to
    ''' defaults, and the 12-point font, which must enlarge the rows and be saved to preferences.
    ''' </summary>
    <Fact>
    Public Sub ToolsSummaryValidateResetFont()
        NewCard("bsTransa.txt")
        Dim h As Integer
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTag,
                S(Sub(fi) fi.mnuInputToolsPrevAssetSummary.PerformClick()),
                S(Sub(fi) Scan("1004")), S(Sub(fi) Scan("CH0001")), Fill("Room Tag", "R0101"),
                S(Sub(fi) fi.mnuInputToolsValidation.PerformClick()),
                S(Sub(fi) fi.mnuInputToolsResetBlanks.PerformClick()),
                S(Sub(fi) Assert.Equal({"", "", ""}, {Value(fi, "Asset"), Value(fi, "Condition"), Value(fi, "Room Tag")})),
                S(Sub(fi) fi.mnuInputToolsResetDefaults.PerformClick()),
                S(Sub(fi) Assert.Equal({"", "G", "IU", "TAG"}, {Value(fi, "Asset"), Value(fi, "Condition"), Value(fi, "Status"), Value(fi, "Tag/Take")})),
                S(Sub(fi) h = fi.grdInput.GetCellBounds(0, 1).Height),
                S(Sub(fi) fi.mnuInputFont12.PerformClick()),
                S(Sub(fi) Assert.True(fi.grdInput.Font.Size = 12 AndAlso fi.mnuInputFont12.Checked AndAlso fi.grdInput.GetCellBounds(0, 1).Height > h)),
                Cancel)
            ' The summary box is the first one shown and describes the last row of the loaded
            ' card, a take of asset 1003.
            Assert.Equal("Previous Asset:TAKE" & vbCrLf & "Asset #:1003" & vbCrLf & "Quantity:" & vbCrLf & "Catalog:", answers.Shown(0))
            Assert.Contains("All field values are valid", answers.Shown)
            Assert.Equal(12, Main.gv.Preferences.FontHeight)
        End Using
    End Sub

    ''' <summary>
    ''' The first "Cancel input?" is answered No, so the scanned asset stays; the second one closes
    ''' the form, and nothing is written.
    ''' </summary>
    <Fact>
    Public Sub CancelAsksAndDiscards()
        Dim card As String = NewCard()
        Using f As New frmMain, answers As New DialogAnswers(DialogResult.No)
            Run(f.mnuTake, S(Sub(fi) Scan("2001")), Cancel, S(Sub(fi) Assert.Equal("2001", Value(fi, "Asset"))), Cancel)
            Assert.Equal({"Cancel input?", "Cancel input?"}, answers.Shown)
            Assert.Empty(Transa(card))
            Assert.StartsWith("#Assets:0", f.lbNumScanned.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ValidationListsEveryRuleBrokenInOneBox()
        Dim card As String = NewCard()
        ' A location type of PROJECT (on screen by default) leaves the fields it does not limit alone.
        Dim LocType() As String = {"l_xltyp", "1", "8", "C", "Loc Type", "PROJECT", "", "0", "21", "", "N", "N", "", "N"}
        File.WriteAllLines(card & "RdrTagFields.txt", File.ReadAllLines(card & "RdrTagFields.txt").Select(Function(l, i) l & "," & LocType(i)))
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTag,
                S(Sub(fi) Scan("1001")), S(Sub(fi) Scan("CHAIR1")),
                S(Sub(fi)
                      TapField(fi, "Status")
                      ' Clears Status so the empty-required rule is broken too.
                      fi.mnuInputPopupClear.PerformClick()
                  End Sub),
                Fill("Condition", "P"), Fill("Floor", "12345"), Fill("Color", "PINK"), Fill("Cost", "9000"),
                Save, Cancel)
            ' The third box lists every broken rule together, each on its own line after a leading
            ' line break.
            Assert.Equal(vbCrLf & "Catalogs must be in XX9999 format" & vbCrLf & "Status cannot be empty." &
                         vbCrLf & "Floor '12345' exceeds 4 characters." & vbCrLf & "Color [PINK] not in popup." &
                         vbCrLf & "Cost [9000] must be 5000 or less.", answers.Shown(2))
            Assert.Empty(Transa(card))
        End Using
    End Sub

    <Fact>
    Public Sub HrulesDefaultForcesValueOnTake()
        Dim card As String = NewCard()
        Using f As New frmMain, answers As New DialogAnswers()
            ' Condition NA makes the field rules offer to force Status from IU to NA, and the
            ' default answer accepts, so both columns are saved as NA.
            Run(f.mnuTake, S(Sub(fi) Scan("2001")), S(Sub(fi) Scan("R1110")), Fill("Condition", "NA"), Save, Cancel)
            Assert.Contains("Advanced validation wants to force Status from [IU] to [NA]. Is this Ok?", answers.Shown)
            Assert.Equal({"2001", "NA", "NA"}, {Transa(card)(0)("asset_no"), Transa(card)(0)("cond"), Transa(card)(0)("status")})
        End Using
    End Sub

    <Fact>
    Public Sub RequiredNewSignatureIsEnforced()
        Dim card As String = NewCard()
        ' Changing the O in this flag run to A in the take field definitions makes the first save
        ' fail with the required new signature message; after a name is typed and signed, the
        ' second save succeeds.
        File.WriteAllText(card & "RdrTakFields.txt", File.ReadAllText(card & "RdrTakFields.txt").Replace("N,N,N,O,N,N", "N,N,N,A,N,N"))
        Using f As New frmMain, answers As New DialogAnswers()
            Run(f.mnuTake, S(Sub(fi) Scan("2001")), S(Sub(fi) Scan("R1110")), Save,
                S(Sub(fi) TapField(fi, "Received")), S(Sub(fi) Type("al")), S(Sub(fi) Key(Keys.Enter)),
                S(Of frmSignature)(AddressOf Sign), Save, Cancel)
            Assert.Contains(vbCrLf & "Received By [Sign] does not have a required new signature.", answers.Shown)
            Dim r() As DataRow = Transa(card)
            Assert.Equal({"2001", "AL"}, {r(0)("asset_no"), r(0)("received_by")})
            Assert.Contains("<fldname>received_by</fldname>", Net.WebUtility.HtmlDecode(r(0)("signatures").ToString))
        End Using
    End Sub

    <Fact>
    Public Sub RelatedDataAskedOnScanAndDeclined()
        NewCard()
        ' Both No answers decline the related data offered for the catalog scan and for the room
        ' tag, so Description and Building stay empty.
        Using f As New frmMain, answers As New DialogAnswers(DialogResult.No, DialogResult.No)
            Main.gv.Preferences.VerifyRelatedDataOnScan = True
            Run(f.mnuTag, S(Sub(fi) TapField(fi, "Catalog")), S(Sub(fi) Scan("CH0001")),
                S(Sub(fi) TapField(fi, "Room Tag")), S(Sub(fi) Key(Keys.Enter)),
                S(Sub(fi) Assert.Equal({"CH0001", "", "R0101", ""}, {Value(fi, "Catalog"), Value(fi, "Description"), Value(fi, "Room Tag"), Value(fi, "Building")})),
                Cancel)
            ' The catalog box lists the values it would fill, then the scanned value under "For
            ' your info only".
            Assert.Equal("Description=CHAIR TASK BLACK" & vbCrLf & "Manufacturer=STEELCASE" & vbCrLf & vbCrLf & "For your info only:" & vbCrLf & "Catalog=CH0001" & vbCrLf, answers.Shown(0))
            Assert.StartsWith("Building=B100", answers.Shown(1))
        End Using
    End Sub
End Class
