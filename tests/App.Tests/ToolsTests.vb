' Drives the main form's tool menu end to end: each test builds a fresh card with NewCard, opens
' frmMain and clicks a menu item whose handler blocks in a modal form or box. The work to do
' inside that modal form is set up beforehand through OnForm, DialogAnswers or WhenOrLater, whose
' timers keep ticking in the modal message loop and so run while the click has not yet returned.
' Suspend signals the process itself to reach the power handling while a form is open. Results are
' mostly checked after the Using blocks have closed the forms, often by reading the card's files
' again.
Imports System.Reflection

''' <summary>
''' Main-form tools: Tools > About, Tools > Request Clear > Clear, Exit, the menu keys, a tap
''' cancelling a download, and power events.
''' </summary>
Public Class ToolsTests

    ''' <summary>Runs Act once on the first shown form of type T, from a timer tick.</summary>
    Private Class OnForm(Of T As Form)
        Implements IDisposable
        ''' <summary>
        ''' The timer is created and started on the test's UI thread, so its ticks run inside
        ''' whatever modal loop the later click starts.
        ''' </summary>
        Private WithEvents Tick As New Timer With {.Interval = 150}
        Private ReadOnly Act As Action(Of T)
        Public Sub New(ByVal Act As Action(Of T))
            Me.Act = Act
            Tick.Start()
        End Sub
        Private Sub Tick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tick.Tick
            ' Only a visible form counts, so an instance that exists but is not yet shown is
            ' picked up on a later tick.
            Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible)
            If f Is Nothing Then Return
            ' Stopping before Act keeps Act to one run: if Act opens a modal form of its own, that
            ' loop would otherwise tick again and find the same form still open.
            Tick.Stop()
            Act(f)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Tick.Dispose()
        End Sub
    End Class

    ''' <summary>Runs Act on the UI thread once Cond holds, or after five seconds.</summary>
    Private Shared Sub WhenOrLater(ByVal Cond As Func(Of Boolean), ByVal Act As Action)
        ' n counts ticks; at 100 ms each, the cap of 50 ticks is the five seconds, after which Act
        ' runs even if Cond never holds.
        Dim n As Integer, t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
            n += 1
            If Not Cond() AndAlso n < 50 Then Return
            ' Disposed before Act, so Act runs once even when it starts a modal loop of its own.
            t.Dispose()
            Act()
        End Sub
        t.Start()
    End Sub

    ''' <summary>Calls a control's protected On... method, as its window would.</summary>
    Private Shared Sub Raise(ByVal c As Control, ByVal OnMethod As String, ByVal e As EventArgs)
        ' Invoking the MethodInfo found on Control still dispatches virtually, so a form's
        ' override of OnKeyDown or OnClick is the code that runs.
        GetType(Control).GetMethod(OnMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Signals a suspend to this process, which the device OS stand-in posts to the power queues.</summary>
    Private Shared Sub Suspend()
        ' WaitForExit makes sure the signal has been sent before the caller goes on.
        Process.Start("kill", "-USR1 " & Process.GetCurrentProcess.Id).WaitForExit()
    End Sub

    <Fact>
    Public Sub AboutShowsDeviceAndMemoryAndKeepsCustomIp()
        NewCard()
        ' The form shows the program's own device id, which the test compares against after the
        ' form closes.
        Main.gv.DeviceID = Main.GetDeviceID()
        Dim id As String = Nothing, mem As String = Nothing
        Using f As New frmMain, o As New OnForm(Of frmAbout)(Sub(a)
            id = a.lbDeviceID.Text
            mem = a.lbTPhysicalVal.Text
            a.radUseCustomIP.Checked = True
            a.txtCusIpAddress.Text = "127.0.0.9"
            a.Close()
        End Sub)
            f.mnuToolsAbout.PerformClick()
        End Using
        Assert.Equal(Main.gv.DeviceID, id)
        Assert.NotEqual("Unknown", id)
        ' The memory value must start with a digit and hold only digits, grouping marks and
        ' spaces, e.g. "1,024".
        Assert.Matches("^\d[\d,. ]*$", mem)
        ' The next start reads bsIni.txt again.
        Dim p As New PreferenceClass(Main.gv.Inifile, Main.gv.WoSentXml)
        ' A fresh PreferenceClass reads the files, so this proves the close wrote the custom
        ' address, not just gv's copy.
        Assert.Equal("127.0.0.9", p.CustomIpAddress)
        Assert.True(p.UseCustomIpAddress)
    End Sub

    <Fact>
    Public Sub AboutSettingsAreSavedAndShownAgain()
        NewCard()
        Dim shown As New List(Of Boolean)
        Using f As New frmMain
            Dim port As Integer = Main.gv.DraraDorServerIPPort
            Using o As New OnForm(Of frmAbout)(Sub(a)
                ' "abc" is not a port number; the assert below expects the old port to be kept.
                a.txtIpPort.Text = "abc"
                a.txtThisDeviceEmailAddressCus.Text = " Dev@Example.COM "
                a.radUseCustomEmailAddresses.Checked = True
                a.radUsb.Checked = True
                a.radUidAsnoWFields.Checked = True
                a.chkVerifyRelatedDataOnScan.Checked = True
                a.chkCompletedWmOnly.Checked = True
                a.Close()
            End Sub)
                f.mnuToolsAbout.PerformClick()
            End Using
            ' A port that is no number keeps the one before.
            Assert.Equal(port, Main.gv.DraraDorServerIPPort)
            ' Reloaded from the files so the checks see what About saved.
            Main.gv.Preferences = New PreferenceClass(Main.gv.Inifile, Main.gv.WoSentXml)
            With Main.gv.Preferences
                Assert.Equal("dev@example.com", .Email_CusSendFrom)
                Assert.True(.Email_UseCusEmailAccounts And .VerifyRelatedDataOnScan And .SendCompletedSosOnly)
                Assert.Equal(SyncMethod.Usb, .SyncMenu)
                Assert.Equal(GlobalVars.UIDInterpretAs.AssetAndFields, .UIDInterpretation)
            End With
            ' A second opening checks that About shows the saved choices again.
            Using o As New OnForm(Of frmAbout)(Sub(a)
                shown.AddRange({a.radUsb.Checked, a.radUidAsnoWFields.Checked, a.chkCompletedWmOnly.Checked, a.radUseCustomEmailAddresses.Checked})
                a.Close()
            End Sub)
                f.mnuToolsAbout.PerformClick()
            End Using
        End Using
        Assert.Equal({True, True, True, True}, shown)
    End Sub

    <Fact>
    Public Sub ClearAsksTwiceThenSaysAlreadyCleared()
        Dim card As String = NewCard("bsTransa.txt")
        ' Without bswoxml.txt, and with one-order wm and wd files, the clear has a known set of
        ' data to remove.
        File.Delete(card & "bswoxml.txt")
        File.WriteAllText(Main.gv.bsWmCsv, "l_movenum" & vbCrLf & "WO1" & vbCrLf)
        File.WriteAllText(Main.gv.bsWdCsv, "l_movenum,l_lineno" & vbCrLf & "WO1,1" & vbCrLf)
        ' Two Yes answers cover "Clear user data?" and "Really clear user data?"; any later box
        ' gets the default Yes.
        Using f As New frmMain, a As New DialogAnswers(DialogResult.Yes, DialogResult.Yes)
            f.mnuToolsRequestClearClear.PerformClick()
            ' The second click finds nothing to clear, which gives the fourth text.
            f.mnuToolsRequestClearClear.PerformClick()
            Assert.Equal({"Clear user data?", "Really clear user data?", "User data cleared.", "All user data already cleared."}, a.Shown)
            Assert.Contains("#Assets:0", f.lbNumScanned.Text)
        End Using
        Assert.Equal(1, File.ReadAllLines(Main.gv.bsTransaCsv).Length)
        Assert.False(File.Exists(Main.gv.bsWmCsv) Or File.Exists(Main.gv.bsWdCsv))
    End Sub

    <Fact>
    Public Sub ClearWithCompletedOnlyKeepsOpenOrders()
        NewCard("bsTransa.txt")
        Using f As New frmMain
            ' Service order edits saved as the Service form saves them; WO1001 went back to the PC.
            For Each t As String In {"wm", "wd"}
                ' Writes the loaded dsWM tables back into the wm and wd files, with header
                ' descriptions, so the clear works on saved edits.
                Dim ad As New DraraDor.DataAccess.CSV.CSVDataAdapter(If(t = "wm", Main.gv.bsWmCsv, Main.gv.bsWdCsv), True)
                ad.UseHeaderDescription = True
                ad.Update(Main.gv.dsWM, t, DraraDor.DataAccess.CSV.CsvWriting.WriteAll)
            Next
            Main.gv.Preferences.SendCompletedSosOnly = True
            ' Lowercase "wo1001" still removes "WO1001" below, so the test expects the sent-back
            ' list to match without regard to case.
            Main.gv.Preferences.WoAlreadySentBack.Add("wo1001")
            Using a As New DialogAnswers(DialogResult.Yes, DialogResult.Yes)
                f.mnuToolsRequestClearClear.PerformClick()
                Assert.Equal("User data cleared.", a.Shown.Last)
            End Using
        End Using
        For Each csv As String In {Main.gv.bsWmCsv, Main.gv.bsWdCsv}
            Dim s As String = File.ReadAllText(csv)
            Assert.DoesNotContain("WO1001", s)
            Assert.Contains("WO1002", s)
            Assert.Contains("WO1003", s)
        Next
        Assert.Equal(1, File.ReadAllLines(Main.gv.bsTransaCsv).Length)
    End Sub

    <Fact>
    Public Sub MenuKeysMoveAndRunAndExitCloses()
        NewCard()
        Dim texts As New List(Of String), aboutShown, enabledAfter As Boolean
        Using f As New frmMain, about As New OnForm(Of frmAbout)(Sub(a)
            aboutShown = True
            a.Close()
        End Sub)
            Dim Key As Action(Of Keys) = Sub(k) Raise(f, "OnKeyDown", New KeyEventArgs(k))
            ' Joins the menu item texts; the selected item is shown wrapped in angle brackets.
            Dim Menu As Func(Of String) = Function() String.Join("|", f.mnuMain.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
            Using run As New OnForm(Of frmMain)(Sub(m)
                ' From the start Up selects Tag, a second Up wraps round to Tools, and Down wraps
                ' back to Tag, as the three expected texts show.
                Key(Keys.Up) : texts.Add(Menu())
                Key(Keys.Up) : texts.Add(Menu())
                Key(Keys.Down) : texts.Add(Menu())
                Key(Keys.Up)
                ' Up moves to Tools again and Enter runs it; the test expects About to have been
                ' shown.
                Key(Keys.Enter)
                ' Mono disables a form it shows modally when it was visible before.
                enabledAfter = f.Enabled
                ' Exit closes f, which ends the ShowDialog below.
                f.mnuToolsExit.PerformClick()
            End Sub)
                ' As Sub main shows it.
                f.Visible = False
                ' Blocks until Exit; the OnForm timer does all the key work meanwhile.
                f.ShowDialog()
            End Using
        End Using
        Assert.Equal({"<Ta&g>|Ta&ke|&Service|&Tools", "Ta&g|Ta&ke|&Service|<&Tools>", "<Ta&g>|Ta&ke|&Service|&Tools"}, texts)
        Assert.True(aboutShown)
        Assert.True(enabledAfter)
    End Sub

    <Fact>
    Public Sub TapOnLogoCancelsDownload()
        NewCard()
        ' Port 0 lets the system pick a free port; nothing in the test writes to the connection,
        ' so the download waits for data until the tap.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Using c As New Net.Sockets.TcpClient("127.0.0.1", CType(l.LocalEndpoint, Net.IPEndPoint).Port), f As New frmMain, a As New DialogAnswers()
            ' The condition is always true, so the logo is tapped on the first tick, about 100 ms
            ' into the wait.
            WhenOrLater(Function() True, Sub() Raise(f.pbLogo, "OnClick", EventArgs.Empty))
            Dim r As frmMain.DownloadStatus = f.DownloadData(c.GetStream, "x", Path.GetTempPath, "", "test", 100, Net.IPAddress.Loopback, Path.GetTempFileName)
            Assert.Equal(frmMain.DownloadStatus.Canceled_ByUser, r)
            Assert.Contains("cancelled by User", a.Shown.Single)
        End Using
        l.Stop()
    End Sub

    <Fact>
    Public Sub SuspendAnswersMessageBoxNo()
        NewCard("bsTransa.txt")
        Dim shown As New List(Of String)
        ' A timer of its own instead of DialogAnswers, because the second box must be left open
        ' for the suspend to answer.
        Using f As New frmMain, t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                Dim m As frmMsgBoxWlist = Application.OpenForms.OfType(Of frmMsgBoxWlist).FirstOrDefault(Function(x) x.Visible)
                ' Boxes are told apart by their text, so each one is handled on a single tick
                ' only.
                If m Is Nothing OrElse shown.Contains(m.TextBox1.Text) Then Return
                shown.Add(m.TextBox1.Text)
                ' "Before" gets Yes; at "Clear user data?" the suspend comes instead, and the
                ' expected "User selected NOT to clear data." shows it counted as No.
                If shown.Count = 2 Then Suspend() Else m.DialogResult = DialogResult.Yes
            End Sub
            t.Start()
            ' A box answered before the suspend must not take it as its own.
            Main.bsMsgBox(f, 0, "Before")
            f.mnuToolsRequestClearClear.PerformClick()
        End Using
        Assert.Equal({"Before", "Clear user data?", "User selected NOT to clear data."}, shown)
        ' All four lines of the transaction file are kept, since the clear was refused.
        Assert.Equal(4, File.ReadAllLines(Main.gv.bsTransaCsv).Length)
    End Sub

    <Fact>
    Public Sub SuspendClosesTagLookupPopupAndKeepsTheForm()
        NewCard()
        Dim before, after, form As Boolean
        Using f As New frmMain, a As New DialogAnswers(), o As New OnForm(Of frmInput3)(Sub(t)
            ' F5 on Condition opens its lookup list.
            t.grdInput.CurrentCell = New DataGridCell(5, 1)
            Raise(t.grdInput, "OnKeyDown", New KeyEventArgs(Keys.F5))
            before = t.grdLookup.Visible
            Suspend()
            ' Waits up to five seconds for the suspend to hide the lookup list, then records the
            ' states and closes the form.
            WhenOrLater(Function() Not t.grdLookup.Visible, Sub()
                after = t.grdLookup.Visible
                form = t.Visible
                t.Close()
            End Sub)
        End Sub)
            Main.gv.Authorized = True
            f.mnuTag.PerformClick()
        End Using
        Assert.True(before)
        Assert.False(after)
        Assert.True(form)
    End Sub

    <Fact>
    Public Sub SuspendCancelsServiceFormWithItsPopup()
        NewCard()
        Dim popup As Boolean
        Using f As New frmMain, a As New DialogAnswers("AB"), o As New OnForm(Of frmParentChild)(Sub(p)
            p.mnuPcToolsViewAll.PerformClick()
            p.dgChild.CurrentCell = New DataGridCell(0, 2)
            ' Typing X in the cell opens its edit box, recorded as the popup.
            Raise(p.dgChild, "OnKeyDown", New KeyEventArgs(Keys.X))
            popup = p.dgChild.TextBox1.Visible
            Suspend()
            ' Closes the form only if the suspend has not already done so, so the test cannot
            ' hang.
            WhenOrLater(Function() Not p.Visible, Sub() If p.Visible Then p.Close())
        End Sub)
            Main.gv.Authorized = True
            f.mnuWork.PerformClick()
            ' Only the initials were asked: the form closed without the discard question.
            Assert.Equal(1, a.Shown.Count)
        End Using
        Assert.True(popup)
        ' No row with asset X was saved: the cancel dropped the typed value.
        Assert.Empty(Main.gv.bsWd.Select("asset_no = 'X'"))
    End Sub
End Class
