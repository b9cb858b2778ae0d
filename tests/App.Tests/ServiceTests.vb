' Tests for the Service order screen (frmParentChild), which they reach through the main form's
' Service menu and drive as a user would, checking the screen, the shared tables in Main.gv and
' the files written to the card. RunService is the core: the menu click blocks while the screen is
' open, so a 100 ms timer runs the steps whenever the screen is showing and no box is open. Tap,
' TypeEnter and Raise fake stylus and keyboard input by calling the controls' protected On*
' handlers through reflection. FieldRow and Shown read the parent grid, which has one row per
' field, and Wm and Wd fetch order and line rows by key. Each test starts from NewCard, and some
' reload the card with UseCard to check what was saved.
Imports System.Reflection
Imports System.Drawing

''' <summary>
''' Job 4, Service orders: frmParentChild opened from the main form's Service menu.
''' </summary>
Public Class ServiceTests

#Region "Helpers"
    ''' <summary>
    ''' Opens the Service screen from the main form's menu (the boxes that open, the initials prompt
    ''' first, are answered by the caller's DialogAnswers) and runs the steps on it in turn, each
    ''' once no box is open; a screen still open after the last step is closed without a question.
    ''' </summary>
    Private Shared Sub RunService(ByVal f As frmMain, ByVal ParamArray Steps() As Action(Of frmParentChild))
        ' The tick handler catches a step's exception or the timeout and keeps the first one here;
        ' it is rethrown only after the menu click has returned.
        Dim Failure As Exception = Nothing
        ' A step that opens a box runs inside that box's message loop, so the timer can tick again
        ' before the step returns; Busy makes those ticks return. The timeout check comes first,
        ' so a box that nobody answers is still closed.
        Dim Busy As Boolean = False
        Dim BoxOpen As Boolean = False
        ' Counts the steps started and is raised before the step runs, so it is one-based in the
        ' failure message: a throw in the second step gives "Step 2 failed".
        Dim Done As Integer = 0
        Dim Started As Date = Now
        ' The ticks run while mnuWork's click is still running, because the screen and its boxes
        ' keep pumping messages; disposing the timer at End Using stops it once the click returns.
        Using Tick As New Timer With {.Interval = 100}
            AddHandler Tick.Tick,
                Sub()
                    ' Only visible forms count, so a form that is hidden but not yet disposed
                    ' neither blocks a step nor gets cancelled.
                    Dim Forms As List(Of Form) = Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible).ToList
                    If (Now - Started).TotalSeconds > 60 Then
                        ' Whatever is still open (a box nobody answers) is closed so the test ends.
                        If Failure Is Nothing Then Failure = New TimeoutException(String.Join(", ", Forms.Select(Function(x) x.Text)))
                        ' The main form and the splash screen are left alone, because the test
                        ' still needs them after RunService returns.
                        For Each x As Form In Forms.Where(Function(y) Not (TypeOf y Is frmMain OrElse TypeOf y Is frmsplash))
                            ' The LowPower exit source is what lets the Service screen close
                            ' without asking about unsaved input.
                            If TypeOf x Is frmParentChild Then DirectCast(x, frmParentChild).ExitMethod = GlobalVars.ExitSource.LowPower
                            x.DialogResult = DialogResult.Cancel
                        Next
                    End If
                    If Busy Then Return
                    ' A step waits one more tick after a box closes, so the code that opened it goes on first.
                    If Forms.Any(Function(x) TypeOf x Is frmMsgBoxWlist OrElse TypeOf x Is dlgInputBox) Then BoxOpen = True : Return
                    If BoxOpen Then BoxOpen = False : Return
                    ' Until the Service screen is showing, for example while the initials prompt
                    ' is open, ticks do nothing.
                    Dim p As frmParentChild = Forms.OfType(Of frmParentChild).FirstOrDefault
                    If p Is Nothing Then Return
                    Busy = True
                    Try
                        ' Once every step has run, or one has failed, the next idle tick closes
                        ' the screen. If a step closed the screen itself, p stays Nothing from
                        ' then on and no more steps run.
                        If Done < Steps.Length AndAlso Failure Is Nothing Then
                            Done += 1
                            Steps(Done - 1)(p)
                        Else
                            p.ExitMethod = GlobalVars.ExitSource.LowPower
                            p.DialogResult = DialogResult.Cancel
                        End If
                    Catch ex As Exception
                        Failure = ex
                    End Try
                    Busy = False
                End Sub
            Tick.Start()
            ' Blocks until the Service screen and every box it opened have closed.
            f.mnuWork.PerformClick()
        End Using
        ' A timeout reaches here as a TimeoutException whose message lists the titles of the forms
        ' that were still open.
        If Failure IsNot Nothing Then Throw New Exception("Step " & Done & " failed", Failure)
    End Sub

    ''' <summary>
    ''' A tap on a grid cell as the stylus makes it: press, release, click.
    ''' </summary>
    Private Shared Sub Tap(ByVal g As DataGrid, ByVal Row As Integer, ByVal Col As Integer)
        ' Aims at the cell's centre, as a stylus would: bounds of X=10, Width=100 give x = 10 +
        ' 100 \ 2 = 60.
        Dim r As Rectangle = g.GetCellBounds(Row, Col)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
        Raise(g, "OnMouseDown", e)
        Raise(g, "OnMouseUp", e)
        Raise(g, "OnClick", EventArgs.Empty)
        ' Lets messages posted by the handlers run before the caller's next assertion.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Types text into a grid's open edit box and presses Enter.
    ''' </summary>
    Private Shared Sub TypeEnter(ByVal g As bsBaseDataGridClass, ByVal Text As String)
        ' The edit box must already be open, normally from a Tap on the cell; ChrW(13) is the
        ' Enter key.
        Assert.True(g.TextBox1.Visible, "no edit box open")
        g.TextBox1.Text = Text
        Raise(g.TextBox1, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
        Application.DoEvents()
    End Sub

    Private Shared Sub Raise(ByVal c As Control, ByVal Method As String, ByVal e As EventArgs)
        ' The method is looked up with e's runtime type as its only parameter type, so e must be
        ' exactly the type the handler takes; otherwise GetMethod finds nothing and Invoke fails
        ' on Nothing.
        c.GetType.GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {e.GetType}, Nothing).Invoke(c, New Object() {e})
    End Sub

    ''' <summary>
    ''' The row of the parent grid (one row per field) showing the named field.
    ''' </summary>
    Private Shared Function FieldRow(ByVal p As frmParentChild, ByVal Field As String) As Integer
        ' Returns the index of the first row whose field column matches; a field with no row makes
        ' the (0) index throw.
        Return p.dgParentSingleton.dtInput.Rows.IndexOf(p.dgParentSingleton.dtInput.Select("field='" & Field & "'")(0))
    End Function

    Private Shared Function Col(ByVal g As bsBaseDataGridClass, ByVal Field As String) As Integer
        Return g.GetGridColumnNo(Field)
    End Function
    ''' <summary>
    ''' The order row of bsWm or line row of bsWd with the given key.
    ''' </summary>
    Private Shared Function Wm(ByVal MoveNum As String) As DataRow
        ' Rows.Find uses the table's primary key, the move number here and (move number, line
        ' number) in Wd; it returns Nothing when no row matches.
        Return Main.gv.bsWm.Rows.Find(MoveNum)
    End Function
    Private Shared Function Wd(ByVal MoveNum As String, ByVal LineNo As String) As DataRow
        Return Main.gv.bsWd.Rows.Find(New Object() {MoveNum, LineNo})
    End Function

    ''' <summary>
    ''' The value the parent grid shows for a field of the current order.
    ''' </summary>
    Private Shared Function Shown(ByVal p As frmParentChild, ByVal Field As String) As String
        Return p.dgParentSingleton.dtInput.Rows(FieldRow(p, Field))("value").ToString
    End Function
#End Region

#Region "Jobs"
    <Fact>
    Public Sub ServiceMenuShowsOrdersAndTheirLines()
        ' A card without bswoxml.txt gives a main menu without Service; the second card keeps the
        ' file, and the menu appears.
        Dim card As String = NewCard()
        File.Delete(card & "bswoxml.txt")
        Using f As New frmMain
            Assert.False(f.mnuMain.MenuItems.Contains(f.mnuWork))
        End Using
        NewCard()
        ' "AB" answers the initials prompt that opens before the screen.
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            Assert.True(f.mnuMain.MenuItems.Contains(f.mnuWork))
            RunService(f,
                Sub(p)
                    Assert.Equal(3, p.lstParent.RowCount)
                    Assert.Equal("Wo#WO1001", p.lbWoAs.Text)
                    Assert.Equal("WO1001", Shown(p, "l_movenum"))
                    Assert.Equal(2, p.dgChild.RowCount)
                    ' Row 2 of the order list is the third order, WO1003, which the next step
                    ' checks.
                    Tap(p.lstParent, 2, 1)
                End Sub,
                Sub(p)
                    Assert.Equal("Wo#WO1003", p.lbWoAs.Text)
                    Assert.Equal("INVENTORY PROJECTORS", Shown(p, "wm_desc"))
                    Assert.Equal("100302", p.dgChild.grdDataRow(1)("asset_no").ToString)
                    Assert.Equal("Check lamp hours on each unit.", p.txtInstructions.Text)
                End Sub)
            Assert.Equal("AB", Main.gv.Preferences.CurrentInitials)
        End Using
    End Sub

    <Fact>
    Public Sub ViewsByMenuAndArrows()
        NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p)
                    ' The arrow buttons step through the views in a ring: from All, right gives
                    ' List, then Parent, then LineItems, and right from LineItems returns to All.
                    p.mnuPcToolsViewAll.PerformClick()
                    Assert.True(p.lstParent.Visible AndAlso p.dgParentSingleton.Visible AndAlso p.dgChild.Visible)
                    p.btnWoAsRgt.PerformClick()
                    Assert.Equal(CurrentDisplay.List, p.DisplayState)
                    Assert.True(p.lstParent.Visible AndAlso Not p.dgChild.Visible)
                    p.btnWoAsRgt.PerformClick()
                    Assert.True(p.dgParentSingleton.Visible AndAlso Not p.lstParent.Visible)
                    p.btnWoAsRgt.PerformClick()
                    Assert.True(p.dgChild.Visible AndAlso Not p.dgParentSingleton.Visible)
                    p.btnWoAsLft.PerformClick()
                    Assert.Equal(CurrentDisplay.Parent, p.DisplayState)
                    p.mnuPcToolsViewChild.PerformClick()
                    Assert.Equal(CurrentDisplay.LineItems, p.DisplayState)
                    p.btnWoAsRgt.PerformClick()
                    Assert.Equal(CurrentDisplay.All, p.DisplayState)
                End Sub)
            ' The view last shown is kept in the preferences as the screen's opening view.
            Assert.Equal(CurrentDisplay.All, Main.gv.Preferences.InitialDisplayState)
        End Using
    End Sub

    <Fact>
    Public Sub OrderFieldsEditWithTextDateAndLookupPopups()
        Dim card As String = NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewParent.PerformClick(),
                Sub(p)
                    Tap(p.dgParentSingleton, FieldRow(p, "asset_no"), 1)
                    TypeEnter(p.dgParentSingleton, "123")
                    Assert.Equal("123", Shown(p, "asset_no"))
                    ' The calendar opens on July 2025; its fourth row, fourth column is the 16th.
                    Tap(p.dgParentSingleton, FieldRow(p, "wm_ddue"), 1)
                    Dim cal As Control = p.Controls.OfType(Of DraraDor.Popups.DayPickerPopup).Single
                    Assert.True(cal.Visible)
                    ' The point is inside the calendar cell that the existing comment names.
                    Raise(cal, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 81, 84, 0))
                    Assert.Equal(#7/16/2025#, CDate(Shown(p, "wm_ddue")))
                    Tap(p.dgParentSingleton, FieldRow(p, "l_rm_tag"), 1)
                    Assert.True(p.grdLookupWm.Visible)
                    ' Row 4 of the order lookup is the room R1301; choosing it also fills the
                    ' building and room area, as the asserts below show.
                    Tap(p.grdLookupWm, 4, 0)
                    Assert.False(p.grdLookupWm.Visible)
                    Assert.Equal("R1301", Shown(p, "l_rm_tag"))
                    Assert.Equal("B200", Shown(p, "l_bldg"))
                    Assert.Equal("301", Shown(p, "l_rm_area"))
                    p.mnuPcSave.PerformClick()
                End Sub)
            ' The description lies before the room tag's prompt, so the fill is shown for confirmation.
            Assert.Equal(New String() {"Your initials:", "Building=B200" & vbCrLf & "Floor=3" & vbCrLf & "Room=301" & vbCrLf & vbCrLf & "For your info only:" & vbCrLf & "Room Tag=R1301" & vbCrLf & "Description=STORAGE" & vbCrLf,
                "Unsaved: 1 Work Order." & vbCrLf & vbCrLf & "Save input before continuing?", "Saved."}, a.Shown.ToArray)
        End Using
        ' Index 2 of the saved file holds WO1001 with the typed asset number and the room-tag
        ' fill.
        Dim saved As String = File.ReadAllLines(card & "bsWm.txt")(2)
        Assert.StartsWith("WO1001,""MOVE DESKS TO ROOM 101"",123,MAIN,B200,3,301,R1301,,", saved)
        Assert.Contains(",2025-07-16,", saved)
    End Sub

    <Fact>
    Public Sub LineFieldsEditWithLookupAndText()
        ' The line's description is a user-defined field, ud_desc, that the catalog lookup's desc fills.
        Dim card As String = NewCard()
        ' Renames the desc field to ud_desc in every form it takes in the order XML: opening tags,
        ' closing tags, bare text and quoted names.
        File.WriteAllText(card & "bswoxml.txt", File.ReadAllText(card & "bswoxml.txt").Replace("<desc>", "<ud_desc>").Replace("/desc>", "/ud_desc>").Replace(">desc<", ">ud_desc<").Replace("""desc""", """ud_desc"""))
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewChild.PerformClick(),
                Sub(p)
                    Tap(p.dgChild, 0, Col(p.dgChild, "ca_no"))
                    Assert.True(p.grdLookupWd.Visible)
                    Tap(p.grdLookupWd, 3, 0)
                    Assert.Equal("MN0024", Wd("WO1001", "001")("ca_no"))
                    Assert.Equal("MONITOR 24IN", Wd("WO1001", "001")("ud_desc"))
                    Tap(p.dgChild, 0, Col(p.dgChild, "qty"))
                    TypeEnter(p.dgChild, "2")
                    Assert.Equal("2", Wd("WO1001", "001")("qty"))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub CompletingEveryLineCompletesTheOrder()
        NewCard()
        ' After "AB", the three answers go to the three "Complete?" questions in order: Yes, Yes,
        ' No.
        Using f As New frmMain, a As New DialogAnswers("AB", DialogResult.Yes, DialogResult.Yes, DialogResult.No)
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewChild.PerformClick(),
                Sub(p) Tap(p.dgChild, 0, Col(p.dgChild, "complete")),
                Sub(p)
                    Assert.True(CBool(Wd("WO1001", "001")("complete")))
                    ' With one of the two lines complete, the order is not yet complete.
                    Assert.False(IsTrue(Shown(p, "complete")))
                    Tap(p.dgChild, 1, Col(p.dgChild, "complete"))
                End Sub,
                Sub(p)
                    Assert.Equal("Y", Shown(p, "complete"))
                    p.mnuPcToolsViewList.PerformClick()
                    Assert.True(CBool(Wm("WO1001")("complete")))
                    p.mnuPcToolsViewChild.PerformClick()
                    Tap(p.dgChild, 1, Col(p.dgChild, "complete"))
                End Sub,
                Sub(p)
                    Assert.False(CBool(Wd("WO1001", "002")("complete")))
                    Assert.Equal("N", Shown(p, "complete"))
                End Sub)
            Assert.Equal(3, a.Shown.Where(Function(t) t = "Complete?").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AddsALineAndAnOrder()
        NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewChild.PerformClick(),
                Sub(p)
                    ' The first Add item follows the view: "Line Item" in the line view and
                    ' "Service Order" in the list view.
                    Assert.Equal("Line Item", p.mnuPcToolsAdd.MenuItems(0).Text)
                    p.mnuPcToolsAdd.MenuItems(0).PerformClick()
                    Assert.Equal(3, p.dgChild.RowCount)
                    ' The new line follows 001 and 002 as 003 and is marked with the action "A".
                    Assert.Equal("003", p.dgChild.grdDataRow(p.dgChild.CurrentRowIndex)("l_lineno"))
                    Assert.Equal("A", Wd("WO1001", "003")("tr_mvact"))
                    p.mnuPcToolsViewList.PerformClick()
                End Sub,
                Sub(p)
                    Assert.Equal("Service Order", p.mnuPcToolsAdd.MenuItems(0).Text)
                    p.mnuPcToolsAdd.MenuItems(0).PerformClick()
                    Assert.Equal(4, p.lstParent.RowCount)
                    Dim NewNum As String = p.lstParent.grdDataRow(p.lstParent.CurrentRowIndex)("l_movenum").ToString
                    Assert.Equal("A", Wm(NewNum)("tr_mvact"))
                    Assert.Equal("Wo#" & NewNum, p.lbWoAs.Text)
                    Assert.Equal(0, p.dgChild.RowCount)
                End Sub)
            ' Adding a line and an order asks nothing; the only box is the initials prompt.
            Assert.Equal(1, a.Shown.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NewOrderTakesALineInLineItems()
        Dim card As String = NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p)
                    p.mnuPcToolsViewList.PerformClick()
                    p.mnuPcToolsAddSvc.PerformClick()
                    p.mnuPcToolsViewChild.PerformClick()
                    Assert.Equal(0, p.dgChild.RowCount)
                    p.mnuPcToolsAddLine.PerformClick()
                    Tap(p.dgChild, 0, Col(p.dgChild, "qty"))
                    TypeEnter(p.dgChild, "7")
                    p.mnuPcSave.PerformClick()
                End Sub)
            Assert.Equal("Saved.", a.Shown.Last)
        End Using
        ' The order's first line is numbered 000: the numbering counts on from the highest line, -1.
        Assert.Matches("^\d{8},000,,,,7,", File.ReadAllLines(card & "bsWd.txt")(2))
    End Sub

    <Fact>
    Public Sub ScansFindFillAndComplete()
        NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) Symbol.Barcode.Reader.FeedScan("wo1002"),
                Sub(p)
                    Assert.Equal(CurrentDisplay.Parent, p.DisplayState)
                    Assert.Equal("WO1002", Shown(p, "l_movenum"))
                    p.dgParentSingleton.MoveToCell(FieldRow(p, "l_rm_tag"))
                    ' With the cursor on the room tag, the scanned tag fills it and its building,
                    ' just as the lookup does.
                    Symbol.Barcode.Reader.FeedScan("R1110")
                End Sub,
                Sub(p)
                    Assert.Equal("R1110", Shown(p, "l_rm_tag"))
                    Assert.Equal("B200", Shown(p, "l_bldg"))
                    p.mnuPcToolsViewChild.PerformClick()
                    ' Switches scans to completion mode, so the asset numbers scanned next mark
                    ' the matching lines complete.
                    p.mnuToolsSetScanCompletion.PerformClick()
                    Assert.Equal(ScanAction.AsCompletion, Main.gv.Preferences.ScanHow_C)
                    Symbol.Barcode.Reader.FeedScan("100201")
                End Sub,
                Sub(p) Symbol.Barcode.Reader.FeedScan("100202"),
                Sub(p)
                    Assert.True(CBool(Wd("WO1002", "001")("complete")) AndAlso CBool(Wd("WO1002", "002")("complete")))
                    Assert.Equal("Y", Shown(p, "complete"))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SavedWorkComesBackAfterARestart()
        Dim card As String = NewCard()
        ' The two Yes answers complete both lines of WO1001; the No answers the last box, which
        ' appears after "Saved.".
        Using f As New frmMain, a As New DialogAnswers("AB", DialogResult.Yes, DialogResult.Yes, DialogResult.No)
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewChild.PerformClick(),
                Sub(p) Tap(p.dgChild, 0, Col(p.dgChild, "complete")),
                Sub(p) Tap(p.dgChild, 1, Col(p.dgChild, "complete")),
                Sub(p)
                    p.mnuPcToolsViewList.PerformClick()
                    Tap(p.lstParent, 1, 1)
                End Sub,
                Sub(p)
                    p.mnuPcToolsViewParent.PerformClick()
                    Tap(p.dgParentSingleton, FieldRow(p, "l_floor"), 1)
                    TypeEnter(p.dgParentSingleton, "4")
                    p.mnuPcToolsViewChild.PerformClick()
                    p.mnuPcToolsAddLine.PerformClick()
                    p.mnuPcToolsViewList.PerformClick()
                    p.mnuPcToolsAddSvc.PerformClick()
                    ' A new order and a new line are saved together with the floor edit, so all
                    ' three come back from the card.
                    p.mnuPcSave.PerformClick()
                End Sub,
                Sub(p) p.mnuPcCancel.PerformClick())
            Assert.Equal("Saved.", a.Shown(a.Shown.Count - 2))
        End Using
        UseCard(card)
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            ' WO1001 is the one completed order among the three loaded and the one added.
            Assert.Contains("Completed Orders:1/4", f.lbNumScanned.Text)
            Assert.Equal(7, Main.gv.bsWd.Rows.Count)
            RunService(f,
                Sub(p)
                    ' The new order sorts first and has no lines yet.
                    Assert.Equal(4, p.lstParent.RowCount)
                    Assert.Equal("A", p.lstParent.grdDataRow(0)("tr_mvact"))
                    Assert.Equal(0, p.dgChild.RowCount)
                    ' The new order takes row 0, so WO1001 moves to row 1 and WO1002 to row 2.
                    Assert.True(CBool(p.lstParent.grdDataRow(1)("complete")))
                    Tap(p.lstParent, 2, 1)
                End Sub,
                Sub(p)
                    Assert.Equal("4", Shown(p, "l_floor"))
                    Assert.Equal(3, p.dgChild.RowCount)
                    Assert.Equal("A", p.dgChild.grdDataRow(2)("tr_mvact"))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub CancelAsksAndDiscards()
        Dim card As String = NewCard()
        ' The answers are, in order: initials, Yes to "Complete?", No, No, and then Yes to the
        ' discard question.
        Using f As New frmMain, a As New DialogAnswers("AB", DialogResult.Yes, DialogResult.No, DialogResult.No, DialogResult.Yes)
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewChild.PerformClick(),
                Sub(p) Tap(p.dgChild, 0, Col(p.dgChild, "complete")),
                Sub(p) p.mnuPcCancel.PerformClick(),
                Sub(p)
                    ' The first Cancel, answered No, leaves the screen open; the second one
                    ' discards.
                    Assert.True(p.Visible)
                    p.mnuPcCancel.PerformClick()
                End Sub)
            Assert.Equal("Please Save any input before returning to Main screen.", a.Shown(4))
            Assert.EndsWith("Really discard input before returning to Main screen?", a.Shown(6))
            Assert.False(CBool(Wd("WO1001", "001")("complete")))
        End Using
        ' The discarded work never reaches the card, and the completion is undone in memory as
        ' well.
        Assert.False(File.Exists(card & "bsWd.txt"))
    End Sub

    <Fact>
    Public Sub FontMenuResizesTheGrids()
        NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p)
                    p.mnuPcToolsViewChild.PerformClick()
                    Dim RowHeight As Integer = p.dgChild.GetCellBounds(0, 0).Height
                    ' One font item resizes the line grid, the parent grid and the lookup grid,
                    ' and the rows grow taller with it.
                    p.mnuPcFont12.PerformClick()
                    Assert.True(p.mnuPcFont12.Checked AndAlso Not p.mnuPcFont8.Checked)
                    Assert.Equal(12, p.dgChild.Font.Size)
                    Assert.Equal(12, p.dgParentSingleton.Font.Size)
                    Assert.Equal(12, p.grdLookupWd.Font.Size)
                    Assert.True(p.dgChild.GetCellBounds(0, 0).Height > RowHeight)
                End Sub)
            ' The chosen size is kept in the preferences.
            Assert.Equal(12, Main.gv.Preferences.FontHeight)
        End Using
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub InitialsAreRequired()
        NewCard()
        ' An empty answer to the initials prompt is refused, so the screen never opens and the
        ' step that would fail never runs.
        Using f As New frmMain, a As New DialogAnswers("")
            Main.gv.Authorized = True
            RunService(f, Sub(p) Assert.True(False, "the form opened"))
            Assert.Equal(New String() {"Your initials:", "You must enter valid initials."}, a.Shown.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ReloadMergesSavedRowsByKey()
        Dim card As String = NewCard()
        Using f As New frmMain, a As New DialogAnswers("AB")
            Main.gv.Authorized = True
            RunService(f,
                Sub(p) p.mnuPcToolsViewParent.PerformClick(),
                Sub(p)
                    Tap(p.dgParentSingleton, FieldRow(p, "l_floor"), 1)
                    TypeEnter(p.dgParentSingleton, "4")
                    p.mnuPcSave.PerformClick()
                End Sub,
                Sub(p)
                    Tap(p.dgParentSingleton, FieldRow(p, "l_floor"), 1)
                    TypeEnter(p.dgParentSingleton, "5")
                    p.mnuPcSave.PerformClick()
                End Sub)
        End Using
        ' Two saves of WO1001 leave four lines in the file.
        Assert.Equal(4, File.ReadAllLines(card & "bsWm.txt").Length)
        UseCard(card)
        Using f As New frmMain
            ' On reload the saved rows merge with the orders by key: three orders remain, the
            ' later floor 5 wins, and fields that were never edited keep their values.
            Assert.Equal(3, Main.gv.bsWm.Rows.Count)
            Assert.Equal("5", Wm("WO1001")("l_floor"))
            Assert.Equal("MAIN", Wm("WO1001")("l_prjreg"))
        End Using
    End Sub
#End Region
End Class
