Imports System.IO

Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves a text highlight through the top-level menu with Up/Down and runs the highlighted
    ''' entry on Enter. The highlighted item is marked only by wrapping its text in "&lt;" and
    ''' "&gt;", so the text itself is the state that is searched. StartCount, EndCount and Direction
    ''' describe a walk from one end of the menu to the other. Any key other than Up, Down or Enter
    ''' leaves Direction at 0, so no highlight changes.
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim EndCount As Integer
        Dim StartCount As Integer
        Dim Counter As Integer
        Dim Direction As Integer
        Dim OldString As String

        Dim KeyPressTime As Date

        KeyPressTime = Now
        Direction = 0

        'scroll through options one at a time
        Select Case e.KeyCode
            ' Down walks from the first item (StartCount 0) towards the last (EndCount = Count -
            ' 1), one step forward.
            Case Keys.Down
                StartCount = 0
                EndCount = mnuMain.MenuItems.Count() - 1
                Direction = 1
            ' Up mirrors Down: the walk starts at the last item, ends at the first, and steps
            ' backward.
            Case Keys.Up
                StartCount = mnuMain.MenuItems.Count() - 1
                EndCount = 0
                Direction = -1
            Case Keys.Enter
                ' The indices assume the menu order tag, take, send, about. Reordering
                ' mnuMain.MenuItems changes which action Enter runs.
                Select Case CurrentMenuItem
                    Case 0
                        'inventory menu selected
                        mnuTag_Click(mnuTag, New System.EventArgs)
                    Case 1
                        'transactions
                        mnuTake_Click(mnuTake, New System.EventArgs)
                    Case 2
                        'tools
                        mnuToolsSend_Click(mnuToolsSend, New System.EventArgs)
                    Case 3
                        'Help
                        mnuToolsAbout_Click(mnuToolsAbout, New System.EventArgs)
                End Select
        End Select

        'only mark selected menu if a change is being made
        If Direction <> 0 Then
            ' The item at the far end of the walk is checked first. If it holds the highlight,
            ' moving on wraps round to StartCount. Example with four items and "<About>" at index
            ' 3: Down makes it "About", makes index 0 "<Tag>" and sets CurrentMenuItem to 0.
            OldString = mnuMain.MenuItems(EndCount).Text
            If OldString.StartsWith("<") Then
                'this was previously active

                'unhighlight the old one
                OldString = OldString.Substring(1, OldString.Length - 2)
                mnuMain.MenuItems(EndCount).Text = OldString

                'highlight the new one
                OldString = mnuMain.MenuItems(StartCount).Text
                mnuMain.MenuItems(StartCount).Text = "<" & OldString & ">"

                CurrentMenuItem = StartCount
            Else
                'this was not the active menu item, find the active one
                For Counter = StartCount To EndCount - Direction Step Direction

                    OldString = mnuMain.MenuItems(Counter).Text
                    If OldString.StartsWith("<") Then
                        'found the active menu item

                        'unhighlight the old one
                        OldString = OldString.Substring(1, OldString.Length - 2)
                        mnuMain.MenuItems(Counter).Text = OldString

                        'highlight the new one
                        OldString = mnuMain.MenuItems(Counter + Direction).Text
                        ' The item one step along the walk direction receives the marker.
                        mnuMain.MenuItems(Counter + Direction).Text = "<" & OldString & ">"

                        CurrentMenuItem = Counter + Direction

                        ' Jumps past the fallback below, which would otherwise also highlight item
                        ' 0.
                        GoTo DoUpdate
                    End If

                Next
                'didn't find active one, highlight first one
                OldString = mnuMain.MenuItems(0).Text
                mnuMain.MenuItems(0).Text = "<" & OldString & ">"
                CurrentMenuItem = 0

            End If
        End If

' Common exit for every path; it records the key time.
DoUpdate:

        LastKeyPressTime = KeyPressTime

    End Sub

    ''' <summary>
    ''' Clears the status text and hides the soft input panel when the main form first loads. A
    ''' failure to change the panel is only reported through bsMsgBox, so loading still completes.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SetStatus(Nothing)

        Try
            InpPanelMain.Enabled = False
        Catch ex As Exception
            bsMsgBox(Me, 2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Mono's ShowDialog disables every form already open, this one too when its constructor has
    ''' shown it, and a disabled form never takes the keyboard back after a dialog closes.
    ''' </summary>
    Private Sub frmMain_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Visible Then Enabled = True
    End Sub

    ''' <summary>
    ''' Every resize re-applies the screen orientation layout through SetOrientation.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        SetOrientation()

    End Sub

    ''' <summary>
    ''' Keeps the soft input panel closed while the main screen is the active one. The check returns
    ''' early when any of the input, about, signature or work screens is flagged active, because
    ''' those screens need the panel. Setting Enabled to False raises this event again. The inner If
    ''' stops that second pass from setting it again.
    ''' </summary>
    Private Sub InpPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InpPanelMain.EnabledChanged
        'if window is main
        '   if inputpanel is enabled then 
        '       input panel should not be visible on main form

        If gv.fInputActive Then Exit Sub
        If gv.fAboutActive Then Exit Sub
        If gv.fSignatureActive Then Exit Sub
        If gv.fWorkActive Then Exit Sub

        If gv.fMainActive Then
            Try
                If InpPanelMain.Enabled Then
                    InpPanelMain.Enabled = False
                End If
            Catch ex As Exception
                bsMsgBox(Me, 3, ex.ToString, MsgBoxStyle.Critical)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Opens the shared operation flow in tagging mode. mnuTake_Click uses the same AllOps with
    ''' Take.
    ''' </summary>
    Private Sub mnuTag_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTag.Click
        AllOps(GlobalVars.TagOrTakeType.Tag)
    End Sub

    Private Sub mnuTake_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTake.Click
        AllOps(GlobalVars.TagOrTakeType.Take)
    End Sub

    ''' <summary>
    ''' Shows the About dialog modally. While the dialog is open, gv.fAboutActive is True so
    ''' InpPanelMain_EnabledChanged leaves the input panel alone. If showing the dialog throws, the
    ''' form is still closed and the flag is still cleared. Afterwards the panel is disabled again,
    ''' and the main window is brought back to the foreground and given focus.
    ''' </summary>
    Private Sub mnuToolsAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsAbout.Click
        Dim frmx As frmAbout

        frmx = Nothing
        Try
            gv.fAboutActive = True
            frmx = New frmAbout
            frmx.Text = "Asset|Track®-About"
            ' On the PocketPC platform type the dialog is forced to a normal (non-maximised)
            ' window state. Other platforms keep the designer's setting.
            If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then
                frmx.WindowState = FormWindowState.Normal
            End If
            frmx.ShowDialog()
            frmx.Close()
            frmx = Nothing
        Catch ex As Exception
            If Not frmx Is Nothing Then
                frmx.Close()
                frmx = Nothing
            End If
        End Try
        gv.fAboutActive = False
        'in case dock sep
        Try
            ' Any error while changing the panel here is ignored on purpose, so returning to the
            ' main screen cannot fail on it.
            If InpPanelMain.Enabled = True Then InpPanelMain.Enabled = False
        Catch ex As Exception
        End Try


        WinApi.IsRunning(Me.Text)
        Me.Focus()
        BringToFront()
        Show()

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Routes the single Send menu entry to the TCP/IP, USB or e-mail handler chosen in
    ''' gv.Preferences.SyncMenu. Any other value does nothing.
    ''' </summary>
    Private Sub mnuToolsSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsSend.Click
        If gv.Preferences.SyncMenu = SyncMethod.TcpIp Then
            mnuToolsSendTcpIp_Click(Me, New System.EventArgs)
        ElseIf gv.Preferences.SyncMenu = SyncMethod.Usb Then
            mnuToolsSendDirectUSB_Click(Me, New System.EventArgs)
        ElseIf gv.Preferences.SyncMenu = SyncMethod.Email Then
            mnuToolsSendEmail_Click(Me, New System.EventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Tapping the logo requests cancellation of a download. The tap can be processed mid-transfer
    ''' because DownloadData calls Application.DoEvents on every pass.
    ''' </summary>
    Private Sub pbLogo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbLogo.Click
        CancelFileRetrieval = True
    End Sub

    ''' <summary>
    ''' True as soon as any file in the new-file set exists, and False otherwise. The licence file
    ''' is left out, because flLicence is False. An exception while checking one path counts that
    ''' path as missing and checking continues.
    ''' </summary>
    Public Function AnyNewFilesExist() As Boolean
        Dim sFile As String
        Dim Result As Boolean

        Dim flLicence As Boolean
        Dim flists As List(Of String)

        flLicence = False
        flists = NewFilesetList(flLicence)
        Result = False
        Try

            For Each sFile In flists
                Try
                    If System.IO.File.Exists(sFile) Then
                        Result = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

        Finally

        End Try
        AnyNewFilesExist = Result
    End Function
    ''' <summary>
    ''' Deletes every path in the new-file set exactly as NewFilesetList returns it. The licence
    ''' file is included only when asked.
    ''' </summary>
    Public Sub DeleteAllNewFiles(ByVal IncludeLicenseFile As Boolean)
        Dim flists As List(Of String)
        Dim nFile As String

        flists = NewFilesetList(IncludeLicenseFile)
        For Each nFile In flists
            DeleteFile(nFile)
        Next
    End Sub


    ''' <summary>
    ''' Builds the fixed list of "new" data-file paths from gv. The same list drives the existence
    ''' check, the deletions and the move, so adding a file here adds it to all of them. The licence
    ''' file is always appended last, and only when IncludeLicenseFile is True.
    ''' </summary>
    Public Function NewFilesetList(ByVal IncludeLicenseFile As Boolean) As List(Of String)
        Dim flists As List(Of String)
        flists = New List(Of String)
        flists.Add(gv.NewReaderTagFieldsCsv)
        flists.Add(gv.NewReaderTakeFieldsCsv)
        flists.Add(gv.NewbsTransaCsv)
        flists.Add(gv.NewReaderSettingsCsv)
        flists.Add(gv.NewbsCondCsv)
        flists.Add(gv.NewbsStatCsv)
        flists.Add(gv.NewbsOrgCsv)
        flists.Add(gv.NewbsHrulesPath)
        flists.Add(gv.NewbsCatalogCsv)
        flists.Add(gv.NewbsLocCsv)
        flists.Add(gv.NewbsOwnerCsv)
        flists.Add(gv.NewbsLookupsCsv)
        flists.Add(gv.NewbsLookupsV2)
        flists.Add(gv.NewbsLookupsV2Info)
        flists.Add(gv.NewUploadInfoXml)

        flists.Add(gv.NewbsWmCsv)
        flists.Add(gv.NewbsWdCsv)
        flists.Add(gv.NewbsWoXml)


        If IncludeLicenseFile Then flists.Add(gv.NewRdiFile)

        Return flists
    End Function
    ''' <summary>
    ''' Calls MoveFile(SrcFolder, file, True) for each path in the new-file set, in the order
    ''' NewFilesetList gives.
    ''' </summary>
    Public Sub MoveAllNewFilesToWorkingFolder(ByVal SrcFolder As String, ByVal IncludeLicenseFile As Boolean)
        Dim flists As List(Of String)
        Dim nFile As String
        Dim aFile As String
        flists = NewFilesetList(IncludeLicenseFile)
        For Each nFile In flists
            aFile = ForcePath(nFile, SrcFolder)
            MoveFile(SrcFolder, nFile, True)
        Next
    End Sub
    ''' <summary>
    ''' Deletes the copies of the new-file set that lie under SrcFolder. Each name is combined with
    ''' the folder through ForcePath before deleting.
    ''' </summary>
    Public Sub DeleteNewPlatformFiles(ByVal SrcFolder As String, ByVal IncludeLicenseFile As Boolean)
        Dim flists As List(Of String)
        Dim nFile As String
        Dim aFile As String
        flists = NewFilesetList(IncludeLicenseFile)
        For Each nFile In flists
            aFile = ForcePath(nFile, SrcFolder)
            DeleteFile(aFile)
        Next

    End Sub

    ''' <summary>
    ''' Removes the working copies of the lookup-style files: condition, status, organisation,
    ''' rules, catalog, location, owner, lookups and the Wm/Wd files. Reader fields, reader
    ''' settings, transactions, upload info, work-order XML and the licence file are not touched
    ''' here.
    ''' </summary>
    Public Sub DeleteMostOldFiles(ByVal IncludeLicenseFile As Boolean)
        DeleteFile(gv.bsCondCsv)
        DeleteFile(gv.bsStatCsv)
        DeleteFile(gv.bsOrgCsv)
        DeleteFile(gv.bsHrulesPath)
        DeleteFile(gv.bsCatalogCsv)
        DeleteFile(gv.bsLocCsv)
        DeleteFile(gv.bsOwnerCsv)
        DeleteFile(gv.bsLookupsCsv)
        DeleteFile(gv.bsLookupsV2)
        DeleteFile(gv.bsLookupsV2Info)
        DeleteFile(gv.bsWmCsv)
        DeleteFile(gv.bsWdCsv)

    End Sub

    ''' <summary>
    ''' Returns True only when the device is authorised, reader settings are loaded, and at least
    ''' one of bsTransa or bsWm is loaded. Otherwise it returns False. Unless HidePrompts is set, it
    ''' shows either the unauthorised message or a request to synchronise first.
    ''' </summary>
    Public Function OkToShowPrompts(ByVal HidePrompts As Boolean) As Boolean

        If gv.Authorized Then
            If gv.bsReaderSettings Is Nothing OrElse (gv.bsTransa Is Nothing And gv.bsWm Is Nothing) Then
                GoTo MsgApology
            End If

            OkToShowPrompts = True
            Exit Function
        End If


MsgApology:
        If Not HidePrompts Then
            If gv.Authorized = False Then
                UnauthorizedMsg(True)
            Else
                bsMsgBox(Me, 4, "Handheld prompts have not been initialized. Please use SYNCH menu option to exchange data with server.", MsgBoxStyle.Information)
            End If
        End If
        OkToShowPrompts = False
    End Function
    Public Sub PushStreamHis(ByVal NewEntry As String)
    End Sub

    ''' <summary>
    ''' Removes every table except the one named TableName. It walks from the last index down, so a
    ''' removal never shifts a table that has not been visited yet. Tables for which CanRemove is
    ''' False stay in place. If no table has the given name, every removable table goes.
    ''' </summary>
    Public Sub RemoveAllButTable(ByVal dsSender As DataSet, ByVal TableName As String)

        Dim dt As DataTable
        For i As Integer = dsSender.Tables.Count - 1 To 0 Step -1
            dt = dsSender.Tables(i)
            If dt.TableName <> TableName Then
                If dsSender.Tables.CanRemove(dt) Then
                    dsSender.Tables.Remove(dt)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Identifies which known header starts at BufPos, trying each gv token in a fixed order where
    ''' the first match wins. It returns a new Token built from the match's Value and Type, so the
    ''' caller's LoadFullToken works on that new object and not on the shared gv instance. It
    ''' returns Nothing when no header matches.
    ''' </summary>
    Public Function TokenHere(ByVal DataBuffer As Byte(), ByVal BufPos As Integer, ByVal BufSize As Integer) As Token

        If gv.tok_BsCatalogCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bscatalog.csv length="322259"<
            TokenHere = gv.tok_BsCatalogCsv
        ElseIf gv.tok_BsCondCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bscondition.csv length="2034"<
            TokenHere = gv.tok_BsCondCsv
        ElseIf gv.tok_BsLocCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsloccode.csv length="1321"<
            TokenHere = gv.tok_BsLocCsv
        ElseIf gv.tok_BsLookupsCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bslistitems.csv length="95335"<
            TokenHere = gv.tok_BsLookupsCsv
        ElseIf gv.tok_BsLookupsV2.Matches(DataBuffer, BufPos, BufSize) Then
            TokenHere = gv.tok_BsLookupsV2
        ElseIf gv.tok_BsOrgCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsorgcode.csv length="12008"<
            TokenHere = gv.tok_BsOrgCsv
        ElseIf gv.tok_Hrules.Matches(DataBuffer, BufPos, BufSize) Then
            TokenHere = gv.tok_Hrules
        ElseIf gv.tok_BsOwnerCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsowner.csv length="398"<
            TokenHere = gv.tok_BsOwnerCsv
        ElseIf gv.tok_BsReaderTagFieldsCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsreadertagfields.csv length="0">
            TokenHere = gv.tok_BsReaderTagFieldsCsv
        ElseIf gv.tok_BsReaderTakFieldsCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsreadertakfields.csv length="0">
            TokenHere = gv.tok_BsReaderTakFieldsCsv
        ElseIf gv.tok_BsStatCsv.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsstatuscode.csv length="910"<
            TokenHere = gv.tok_BsStatCsv
        ElseIf gv.tok_RdiFile.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader rdi.txt length="3836"<
            TokenHere = gv.tok_RdiFile
        ElseIf gv.tok_ReaderSettings.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bsreadersettings.csv length="14622">
            TokenHere = gv.tok_ReaderSettings
        ElseIf gv.tok_BsWoXml.Matches(DataBuffer, BufPos, BufSize) Then
            'tempfileheader bswophase.xml length="55538"<
            TokenHere = gv.tok_BsWoXml

        ElseIf gv.tok_InlineFile.Matches(DataBuffer, BufPos, BufSize) Then
            ' Inline-file and start headers are accepted only if a ">" appears within the next 50
            ' bytes, or within BufSize bytes if fewer remain. Otherwise they are treated as
            ' unknown so that a header cut off at the buffer end is not misread.
            TokenHere = gv.tok_InlineFile

            'make sure token does not cause a misread of an embedded header
            Dim CloseTagChar As Byte
            Dim SearchCount As Integer
            CloseTagChar = Asc(">")
            SearchCount = BufSize
            ' Caps the search window. For example, BufSize 30 searches 30 bytes and BufSize 400
            ' searches 50.
            If SearchCount > 50 Then SearchCount = 50
            If System.Array.IndexOf(DataBuffer, CloseTagChar, BufPos, SearchCount) = -1 Then TokenHere = Nothing

        ElseIf gv.tok_StartPrefix.Matches(DataBuffer, BufPos, BufSize) Then
            'send process uses start header
            'startbufftoclient length="2000">
            TokenHere = gv.tok_StartPrefix

            'make sure token does not cause a misread of an embedded header
            Dim CloseTagChar As Byte
            Dim SearchCount As Integer
            CloseTagChar = Asc(">")
            SearchCount = BufSize
            If SearchCount > 50 Then SearchCount = 50
            If System.Array.IndexOf(DataBuffer, CloseTagChar, BufPos, SearchCount) = -1 Then TokenHere = Nothing

        Else
            TokenHere = Nothing
        End If
        If Not TokenHere Is Nothing Then
            Return New Token(TokenHere.Value, TokenHere.Type)
        Else
            Return TokenHere
        End If
    End Function

    ''' <summary>
    ''' Writes the given slice of the buffer to fin. No result is assigned, so it returns 0, and
    ''' callers ignore it.
    ''' </summary>
    Public Function WriteData(ByRef fin As FileStream, ByRef buffer As Byte(), ByVal position As Integer, ByVal length As Integer) As Integer
        Dim CloseTagChar As Byte

        'section 1: this could do something else depending on type of file or data

        fin.Write(buffer, position, length)

        'section 2: search embedded file
        'need also to make sure that parsetoothers closing tag isn't in this part

        CloseTagChar = Asc("<")

    End Function


    ''' <summary>
    ''' Scans DataBuffer from BufPos for BufSize bytes. It writes plain bytes to fin and splits the
    ''' stream into separate files at each recognised "&lt;" header. It returns where unprocessed
    ''' data starts: MaxBufPos once everything is consumed, the position of an undecidable "&lt;"
    ''' near the end, or -1 when the exit token's closing tag is found or an error occurs. fin is
    ''' ByRef, so files it opens or closes replace the caller's stream.
    ''' </summary>
    Public Function DrainAsMuchDataToFileAsPossible(ByRef fin As FileStream, _
        ByRef tcpStream As System.Net.Sockets.NetworkStream, _
        ByRef DownloadStatus As DownloadStatus, _
        ByRef DataBuffer As Byte(), _
        ByVal BufPos As Integer, _
        ByVal BufSize As Integer, _
        ByVal MasterToken As String, _
        ByVal FilePrefix As String, _
        ByVal TargetFolder As String, _
        ByVal IgnoreEmbeddedTokens As Boolean _
        ) As Integer

        Dim CurBufCount As Integer

        Dim StartingBufPos As Integer
        Dim EndingBufPos As Integer

        Dim EndTagChar As Byte
        Dim StartNewFileTagChar As Byte

        Dim CurToken As Token
        Dim PreviousToken As Token


        StartingBufPos = BufPos
        EndingBufPos = BufSize
        Dim MaxBufPos As Integer
        ' End of the valid data, exclusive. For example, BufPos 0 with BufSize 1460 gives 1460.
        MaxBufPos = BufPos + BufSize

        Dim MatchStart As Integer
        Dim TargetBuf As Byte()

        Dim NextCloseArrayPos As Integer

        Dim LastDumpPos As Integer
        Dim OldBufPos As Integer

        ' OldBufPos marks the first byte not yet written to a file. BufPos may run ahead of it
        ' past "<" characters that turn out not to be headers.
        OldBufPos = BufPos

        CurBufCount = 0
        ' Starts at -1. When IgnoreEmbeddedTokens is True it is never searched again, so every
        ' pass takes the all-data branch and the whole buffer goes to fin.
        NextCloseArrayPos = -1

        PreviousToken = Nothing
        CurToken = Nothing

        Dim ByteCount As Integer

        '2-byte array- Size
        ByteCount = 0

        StartNewFileTagChar = Asc("<")
        Dim gexitToken As Token

        Dim tokenFiles As List(Of String)
        Dim LastEnteredToken As Token
        Dim StartOfLastEnteredToken As Integer

        Dim filename As String



        'all of these should be passed as constrained.
        'then I'll know for sure if a token I found is really a token

        gexitToken = New Token(MasterToken)

        tokenFiles = New List(Of String)

        'historically we did not transmit the LastEnteredToken
        'tempfileheader bscatalog.csv length="322259"<
        'For the graph file, we had a tempfileheader and an exit token

        StartOfLastEnteredToken = StartingBufPos

        Dim newFileName As String
        Dim sex, sex2 As Exception

        Try
            'overall loop ends: (1) with no more tokens OK;  0-2 with a token.length> avail tokens
            'a token is: a byte-array that has some length 

            Do While BufPos > -1 And BufPos < MaxBufPos

                CurBufCount = (MaxBufPos) - BufPos

                'check for endtagchar
                If IgnoreEmbeddedTokens = False Then
                    NextCloseArrayPos = System.Array.IndexOf(DataBuffer, StartNewFileTagChar, BufPos, CurBufCount)
                End If

                ' No "<" remains, so everything from OldBufPos to the end is written. Setting
                ' BufPos to MaxBufPos ends the loop. For example, OldBufPos 100 and MaxBufPos 1460
                ' writes 1360 bytes and returns 1460.
                If NextCloseArrayPos < 0 Then
                    'this buffer is all data-- no starttagchar
                    ByteCount = (MaxBufPos) - OldBufPos

                    If ByteCount > 0 AndAlso (Not fin Is Nothing) Then
                        'removes array dependency on large data
                        WriteData(fin, DataBuffer, OldBufPos, ByteCount)
                    End If

                    'where, in file, will dataBuffer(0) go next loop?
                    BufPos = OldBufPos + ByteCount
                    OldBufPos = BufPos

                    'loop ends (1)-- no more data
                Else
                    'there is a startfile mark in here
                    'e.g. <
                    BufPos = NextCloseArrayPos '(this did not include an offset of -1!)

                    ' The remaining byte count, not BufSize, is passed so that the header check
                    ' never reads past the valid data.
                    CurToken = TokenHere(DataBuffer, BufPos, MaxBufPos - BufPos)

                    'this is a first approximation only. We'll come back if not complete
                    If CurToken Is Nothing Then

                        'unknown token
                        If BufPos > (MaxBufPos) - 50 Then
                            'save this data for later
                            'loop ends (2)= can't determine type of object
                            'we can't even tell what kind of item this is!
                            'there is more data available in this packet

                            ByteCount = BufPos - OldBufPos
                            If ByteCount > 0 AndAlso (Not fin Is Nothing) Then
                                'removes array dependency on large data
                                WriteData(fin, DataBuffer, OldBufPos, ByteCount)
                            End If

                            'where, in file, will dataBuffer(0) go next loop?
                            BufPos = OldBufPos + ByteCount
                            OldBufPos = BufPos

                            Exit Try

                        Else
                            ' Skips a "<" that is not a header. OldBufPos does not move, so that
                            ' byte is written later with the surrounding data.
                            BufPos = NextCloseArrayPos + 1                'skip this token -- not recognized
                        End If
                    Else
                        'the correct token type
                        'read the entire token from the file so we can compare exact values
                        CurToken.LoadFullToken(DataBuffer, BufPos, MaxBufPos - BufPos)
                        tokenFiles.Add(CurToken.Value)

                        ' Bytes between OldBufPos and the header belong to the file being written.
                        ' Every recognised header closes that file.
                        ByteCount = NextCloseArrayPos - OldBufPos
                        'write the data we have before the token start
                        If Not fin Is Nothing Then
                            If ByteCount > 0 Then WriteData(fin, DataBuffer, OldBufPos, ByteCount)
                            fin.Flush()
                            fin.Close()
                            fin = Nothing
                        End If

                        ' Reaching the master exit token's closing tag ends the transfer. The -1
                        ' return tells DownloadData to stop.
                        If CurToken.Value = gexitToken.Closing Then
                            'we report we hit the token -- but all the known data has been analyzed
                            'there may be more data in buffer, but we won't check until next situation
                            'loop ends: (3)-- success
                            BufPos = -1
                            Exit Try
                        End If

                        ' The closing tag of the header that opened the current file needs no
                        ' action. A closing tag with no opening header before it is skipped
                        ' through UnEmbed.
                        If True = (PreviousToken IsNot Nothing AndAlso CurToken.Value = PreviousToken.Closing) Then
                            'loop has started-- this token is the end of sendfile token but DataBufferTooSmall= true
                        ElseIf True = (PreviousToken Is Nothing AndAlso CurToken.IsClosing) Then
                            GoTo UnEmbed
                        Else
                            'it is a new complete token
                            filename = CurToken.Filename
                            ' A name from the stream is used only if IsRelativeInnerPath accepts
                            ' it. The prefix, then TargetFolder, are added. For example,
                            ' "bsloccode.csv" with prefix "x_" and folder "\Temp" becomes
                            ' "\Temp\x_bsloccode.csv".
                            If IsRelativeInnerPath(filename) Then
                                If FilePrefix IsNot Nothing Then filename = FilePrefix & filename
                                If TargetFolder IsNot Nothing Then filename = TargetFolder & "\" & filename
                                ' Every opened file's full path is recorded in
                                ' gv.NewbsLookupsFile.
                                gv.NewbsLookupsFile.Add(New LookupListItem(filename, Nothing))

                                'New file is beginning
                                Try
                                    ' Replaces the closed stream. Because fin is ByRef, the
                                    ' caller's next writes go into this new file.
                                    fin = New BsFileStream(Main.FsTracker, filename, FileMode.Create, FileAccess.Write, FileShare.Write)
                                Catch sex2
                                    bsMsgBox(Me, 5, "Unable to create temp file. " & vbCrLf & sex2.Message, MsgBoxStyle.Critical)
                                    ' Leaves the loop with fin Nothing. BufPos is still at the
                                    ' header's "<", and that position is returned.
                                    Exit Try
                                End Try
                            Else
                                ' A rejected name opens no file. With fin Nothing, data up to the
                                ' next header is dropped, because every write checks that fin
                                ' exists.
                                bsMsgBox(Me, 5, "Unable to create temp file. " & vbCrLf & filename, MsgBoxStyle.Critical)
                            End If
UnEmbed:
                        End If

                        ' An opening header is remembered so that its matching closing tag can be
                        ' recognised. A closing tag clears it.
                        If CurToken.IsClosing Then
                            PreviousToken = Nothing
                        Else
                            PreviousToken = CurToken
                        End If
                        ' Moves past the header. For example, "<" at 200 with a 45-byte header
                        ' continues at 245.
                        BufPos = OldBufPos + ByteCount + CurToken.Length
                        OldBufPos = BufPos
                    End If
                End If
            Loop
            'loop ends: (1) with no more tokens OK;  0-2 above
        Catch sex
            If Not fin Is Nothing Then
                fin.Flush()
                fin.Close()
                fin = Nothing
            End If
            bsMsgBox(Me, 6, "Unable to continue downloading. " & vbCrLf & sex.Message, MsgBoxStyle.Critical)
            BufPos = -1
        End Try

        'loop ends: (4)-- complete buffer of data
ExitRoutine:

        Return BufPos
    End Function
    ''' <summary>
    ''' Receives a server stream into TargetFile until it completes, the user cancels, 30 seconds
    ''' pass without data, or an exception occurs. It polls tcpStream, passes each buffer to
    ''' DrainAsMuchDataToFileAsPossible and keeps any unconsumed tail for the next read.
    ''' Application.DoEvents keeps the form responsive during the loop. The progress bar's state is
    ''' saved and restored.
    ''' </summary>
    Public Function DownloadData(ByRef tcpStream As System.Net.Sockets.NetworkStream, _
        ByVal ExitToken As String, _
        ByVal TargetFolder As String, _
      ByVal FilePrefix As String, _
        ByVal FileDesc As String, _
        ByVal KnownFilesize As Integer, _
        ByVal ServerIP As System.Net.IPAddress, _
        ByVal TargetFile As String) As DownloadStatus

        ' A VB array bound of 20000 gives 20001 bytes. This is the whole receive window, including
        ' any carried-over tail.
        Dim CurData(20000) As Byte
        Dim BufPos As Integer = 0
        Dim BufSize As Integer = 0
        Dim DownloadStatus As DownloadStatus
        Dim fin As FileStream

        ' Running total of bytes received. It drives the status text and the progress percentage.
        Dim millsize As Integer = 0

        'there must be overlap in this mechanism-- i.e previous header could have been truncated
        Dim LastNewFileMsgTime As DateTime
        Dim LastNewFileTimeout As Integer

        Dim NewTaskDescription As String

        LastNewFileMsgTime = Now()
        ' Seconds without new data before the download is abandoned. LastNewFileMsgTime is
        ' refreshed on every successful read.
        LastNewFileTimeout = 30
        fin = Nothing
        DownloadStatus = DownloadStatus.LookingForStartToken

        NewTaskDescription = "Downloading '" & FileDesc & "' from " & ServerIP.ToString & ". Total Bytes=" & Format(millsize, "###,###,###")
        SetStatus(NewTaskDescription)

        Array.Clear(CurData, 0, CurData.Length)
        Dim OldMaximum As Integer
        Dim OldMinimum As Integer
        Dim OldValue As Integer
        Dim OldVisible As Boolean

        ' Saved so that the progress bar looks the same after the download as before it.
        OldMaximum = ProgressBar1.Maximum
        OldMinimum = ProgressBar1.Minimum
        OldVisible = ProgressBar1.Visible
        OldValue = ProgressBar1.Value
        ' A KnownFilesize of -1 means the size is unknown, so the percentage bar is hidden.
        If KnownFilesize > -1 Then
            ProgressBar1.Maximum = 100
            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True
        Else
            ProgressBar1.Visible = False
        End If

        Do While True

            Application.DoEvents()

            If CancelFileRetrieval Then
                DownloadData = DownloadStatus.Canceled_ByUser
                bsMsgBox(Me, 7, "File transfer cancelled by User. Abandoning transfer.", MsgBoxStyle.Critical)
                Exit Do
            End If

            Try
                If fin Is Nothing Then
                    ' TargetFile is created, or overwritten, on the first pass. The stream is then
                    ' kept until the end because the drain call below ignores embedded headers.
                    fin = New BsFileStream(Main.FsTracker, TargetFile, FileMode.Create, FileAccess.Write, FileShare.Write) ' overwrite existing file if it's there
                End If

                ' Moves any kept bytes to the front of the buffer, so new data is appended right
                ' after them.
                If BufSize > 0 Then
                    'we don't set tds: this must be done >outside< from caller
                    Array.Copy(CurData, BufPos, CurData, 0, BufSize)
                    BufPos = 0
                End If

                If tcpStream.DataAvailable Then

                    Dim DesiredStartPosition As Integer
                    Dim TotalNeededForBuff As Integer

                    ' New bytes go right after the pending ones. For example, with 40 bytes
                    ' pending, the read starts at index 40 and asks for up to 20001 - 40 = 19961
                    ' bytes.
                    DesiredStartPosition = BufPos + BufSize
                    TotalNeededForBuff = CurData.Length - DesiredStartPosition
                    Dim aval As Integer 'do we want a socket error here or just quit?
                    aval = 0

                    If TotalNeededForBuff > 0 Then
                        aval = tcpStream.Read(CurData, DesiredStartPosition, TotalNeededForBuff)
                        'see if we have traffic
                        BufSize += aval
                        millsize += aval
                        LastNewFileMsgTime = Now()
                        If KnownFilesize > -1 Then
                            ' Percentage of the expected size. For example, 5000 of 20000 bytes
                            ' gives 25.
                            ProgressBar1.Value = CInt((millsize / KnownFilesize) * 100)
                        End If
                    End If


                    NewTaskDescription = "Downloading '" & FileDesc & "' from " & ServerIP.ToString & ". Total Bytes=" & Format(millsize, "###,###,###")
                    SetStatus(NewTaskDescription)
                End If

            Catch obs As ObjectDisposedException
                DownloadData = DownloadStatus.Canceled_ByError
                bsMsgBox(Me, 8, obs.Message, MsgBoxStyle.Critical)
                Exit Do
            Catch fileerr As System.IO.IOException
                DownloadData = DownloadStatus.Canceled_ByError
                bsMsgBox(Me, 9, fileerr.Message, MsgBoxStyle.Critical)
                Exit Do
            Catch useErr As System.Net.Sockets.SocketException
                DownloadData = DownloadStatus.Canceled_ByError
                bsMsgBox(Me, 10, useErr.Message, MsgBoxStyle.Critical)
                Exit Do
            Catch Esx As Exception
                DownloadData = DownloadStatus.Canceled_ByError
                bsMsgBox(Me, 11, Esx.Message, MsgBoxStyle.Critical)
                Exit Do
            End Try

            ' Compares the Seconds component of the time since the last read against
            ' LastNewFileTimeout.
            If Now.Subtract(LastNewFileMsgTime).Seconds > LastNewFileTimeout Then
                ' With an unknown size, a stream that has sent data and then stays quiet is
                ' taken as finished. Everything buffered has already been written by the drain.
                If KnownFilesize < 0 AndAlso millsize > 0 Then
                    DownloadData = DownloadStatus.DownloadComplete
                    Exit Do
                End If
                'if we are expecting another file but havent heard from the server
                'CurStreams.tcpStream.DataAvailable is only measured on whole packets
                'if we haven't heard from the server but expect data, log out
                DownloadData = DownloadStatus.Canceled_ByTimeout
                bsMsgBox(Me, 12, "Download stream has timed out. No data has arrived for " & LastNewFileTimeout & " seconds.", MsgBoxStyle.Critical)
                Exit Do
            End If

            Dim NewStartPos As Integer
            ' Runs with IgnoreEmbeddedTokens True, so all buffered bytes go straight into
            ' TargetFile and the return value is BufPos + BufSize.
            NewStartPos = DrainAsMuchDataToFileAsPossible(fin, tcpStream, DownloadStatus, CurData, BufPos, BufSize, ExitToken, FilePrefix, TargetFolder, True)

            ' BufPos is 0 here, so NewStartPos is 0 only when nothing was buffered on this pass.
            ' This test applies only to a known size. With KnownFilesize -1 the download ends
            ' through the quiet period above.
            If KnownFilesize > -1 AndAlso millsize >= KnownFilesize AndAlso NewStartPos = 0 Then
                DownloadData = DownloadStatus.DownloadComplete
                Exit Do
            End If

            'newstartpos is just beyond the token
            If NewStartPos >= BufPos + BufSize Then
                'cleared the entire packet out
                'used entire buffer
                BufPos = 0
                BufSize = 0
            Else
                ' -1 from the drain means the exit token was found or an error occurred, and
                ' either way the loop stops.
                If NewStartPos = -1 Then
                    DownloadData = DownloadStatus.DownloadComplete
                    Exit Do
                End If

                'used some of the buffer
                'reduce the buffer data by number used

                BufSize = BufSize - (NewStartPos - BufPos)
                Array.Copy(CurData, NewStartPos, CurData, 0, BufSize)
                BufPos = 0
            End If
        Loop

        ' Closes the output file on every exit path. Errors while closing are ignored.
        If Not fin Is Nothing Then
            Try
                fin.Flush()
                fin.Close()
                fin = Nothing
            Catch ex As Exception
            End Try
        End If


        ProgressBar1.Maximum = OldMaximum
        ProgressBar1.Minimum = OldMinimum
        ProgressBar1.Value = OldValue
        ProgressBar1.Visible = OldVisible

        NewTaskDescription = "Downloading '" & FileDesc & "' from " & ServerIP.ToString & ". Total Bytes=" & Format(millsize, "###,###,###")
        SetStatus(NewTaskDescription)

        Return DownloadData
    End Function
    ''' <summary>
    ''' Accepts only a relative name that stays inside the target folder. Rooted paths, names
    ''' containing ":" and any ".." segment, even with spaces around it, are refused. Null or empty
    ''' returns True. For example, "a\..\b" and "C:\x" return False, and "sub/file.csv" returns
    ''' True.
    ''' </summary>
    Private Shared Function IsRelativeInnerPath(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return True
        If Path.IsPathRooted(name) OrElse name.IndexOf(":"c) >= 0 Then Return False
        For Each part As String In name.Split(New Char() {"\"c, "/"c})
            If part.Trim() = ".." Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' True when TokenToFind's bytes appear at StartPos. It returns False for a negative StartPos,
    ''' or when StartPos plus the token length exceeds BufCount. Any exception, such as an index
    ''' outside the array, also gives False.
    ''' </summary>
    Public Function TokenAtArrayPos(ByRef ArraySearched As Byte(), ByRef TokenToFind As Byte(), ByVal StartPos As Integer, ByVal BufCount As Integer) As Boolean
        Dim ArrayIndex As Integer

        Try
            If StartPos < 0 Then Return False
            If StartPos + TokenToFind.Length > BufCount Then Return False

            TokenAtArrayPos = True
            For ArrayIndex = 0 To TokenToFind.Length - 1

                If ArraySearched(StartPos + ArrayIndex) <> TokenToFind(ArrayIndex) Then
                    TokenAtArrayPos = False
                    Exit For
                End If
            Next
        Catch
            TokenAtArrayPos = False
        End Try
    End Function

    ''' <summary>
    ''' Finds the first position at or after StartPos, and before RawBufSize, where ArrayToFind
    ''' occurs. IndexOf finds each candidate first byte, and TokenAtArrayPos checks the rest. It
    ''' returns -1 when nothing matches or on any exception.
    ''' </summary>
    Public Function GetArrayPos(ByVal ArraySearched As Byte(), ByVal ArrayToFind As Byte(), ByVal StartPos As Integer, ByVal RawBufSize As Integer) As Integer
        Dim ArrayPos As Integer
        Dim bufPos As Integer

        ArrayPos = -1
        bufPos = StartPos
        Dim BufSize As Integer

        BufSize = (RawBufSize) - bufPos
        Try
            ArrayPos = System.Array.IndexOf(ArraySearched, ArrayToFind(0), bufPos, BufSize)
            Do While (ArrayPos > -1)
                'search for rest of array
                BufSize = (RawBufSize) - ArrayPos
                If TokenAtArrayPos(ArraySearched, ArrayToFind, ArrayPos, BufSize) Then GoTo ExitRoutine
                bufPos = ArrayPos + 1
                BufSize = (RawBufSize) - bufPos
                ArrayPos = System.Array.IndexOf(ArraySearched, ArrayToFind(0), bufPos, BufSize)
            Loop
            'returns only when has exhausted array
        Catch ex As Exception
            ArrayPos = -1
        End Try

ExitRoutine:
        Return ArrayPos
    End Function


    ''' <summary>
    ''' Passes the request on to the longer RqstFile overload, with -1 as the final argument.
    ''' </summary>
    Public Function RqstFile(ByVal tcpStream As System.Net.Sockets.NetworkStream, _
       ByVal ServerIP As System.Net.IPAddress, _
       ByVal FileID As String, _
       ByVal TargetFile As String, _
       ByVal FileDesc As String, _
       ByVal FileType As GlobalVars.CustomPopupType) As Boolean

        Return RqstFile(tcpStream, ServerIP, FileID, TargetFile, FileDesc, FileType, -1)


    End Function

End Class
End Namespace
