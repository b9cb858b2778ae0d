Imports System.io
Imports System.Data
Imports System.Text
Imports TeltaLio.DraraDor.DataAccess.CSV
Imports Symbol.ResourceCoordination
Imports Microsoft.Win32
Imports Symbol.Audio
Imports Symbol.StandardForms

Namespace TeltaLio
Partial Module Main

    ''' <summary>
    ''' Loads the READERSETTINGS table into gv.dsMain and copies its first row into the gv fields
    ''' and preferences. If the CSV is missing, empty or unreadable, it builds a one-row default
    ''' table from the current gv values. Either way it then adds any missing columns, so the later
    ''' reads of Rows(0) have their columns. Any exception in the copy step, such as a non-numeric
    ''' port or width, is reported through bsMsgBox. The fields after the failing one keep their
    ''' previous values.
    ''' </summary>
    Public Sub IniReaderSettings(ByVal fMain As frmMain)
        Dim sReadActivity As String = "Initializing Handheld Settings"
        ' fMain may be Nothing, for example when called before the main form exists, so the status
        ' update is optional.
        If fMain IsNot Nothing Then fMain.SetStatus(sReadActivity, 1)

        Dim reader As CSVDataAdapter
        Dim TableName As String
        Try
            TableName = "readersettings"
            ' Cleared first so that an early exit or a failure leaves no stale configuration name
            ' from a previous load.
            gv.CurrentConfigName = ""
            ' Removing the old table lets this routine run again to reload settings; otherwise
            ' Fill and the later Tables.Add would meet a table that already has this name.
            If gv.bsReaderSettings IsNot Nothing Then
                If gv.dsMain.Tables.Contains(TableName) Then gv.dsMain.Tables.Remove(TableName)
                gv.bsReaderSettings = Nothing
            End If


            '==>Begin AddNew22-05
            If Not NewToStdCsv(gv.ReaderSettingsCsv, gv.NewReaderSettingsCsv, "Handheld Settings") Then Exit Sub

            ' When the file is absent, bsReaderSettings stays Nothing here and the defaults block
            ' below builds the table.
            If File.Exists(gv.ReaderSettingsCsv) Then
                reader = New CSVDataAdapter(gv.ReaderSettingsCsv, True)
                Try
                    ' Fill creates the table in gv.dsMain under TableName, so it can be looked up
                    ' by name on the next line.
                    reader.Fill(gv.dsMain, TableName, sReadActivity, fMain)
                    gv.bsReaderSettings = gv.dsMain.Tables(TableName)

                    'Handle case in which we want to fill the dataset with the default values
                    If gv.bsReaderSettings.Rows.Count <= 0 Then
                        ' Dropping an empty table sends control to the defaults block, because the
                        ' reads below all use Rows(0).
                        gv.dsMain.Tables.Remove(TableName)
                        gv.bsReaderSettings = Nothing
                    End If
                Catch ex As Exception
                    ' Any failure while reading is treated like a missing file: the partial table
                    ' is discarded and the defaults are used.
                    If (gv.dsMain.Tables.Contains(TableName)) Then gv.dsMain.Tables.Remove(TableName)
                    gv.bsReaderSettings = Nothing
                End Try

                '<==End AddNew22-05
            End If

            If gv.bsReaderSettings Is Nothing Then
                'Handle case where bsReaderSettings is still uninitialized
                gv.bsReaderSettings = New DataTable(TableName)
                gv.bsReaderSettings.Columns.Add("tcpaddr", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("tcpport", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("tcpasave", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("pcbsversion", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("pcbuilddate", Type.GetType("System.String"))

                gv.bsReaderSettings.Columns.Add("usecuspups", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("configname", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("deveaddr", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("admeaddr", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("emailon", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("uidinterpretation", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("initialswidth", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("catcodewidth", Type.GetType("System.String"))
                gv.bsReaderSettings.Columns.Add("catnumwidth", Type.GetType("System.String"))
                ' Only the first eight columns get values: address, port, the autosave flag as Y
                ' or N, an empty version, build date "N", then empty usecuspups, configname and
                ' deveaddr. The other six cells stay DBNull, so the width checks below fall back
                ' to their minimums.
                gv.bsReaderSettings.Rows.Add( _
                    gv.DraraDorServerIPAddress, _
                    gv.DraraDorServerIPPort.ToString(), _
                    IIf(gv.AutoSave, "Y", "N"), _
                    "", _
                    "N", _
                    "", _
                    "", _
                    "" _
                )
                ' The default table is added to the dataset so that it is found by name just like
                ' a loaded table.
                gv.dsMain.Tables.Add(gv.bsReaderSettings)
            End If
            ' This is always true at this point, because one of the branches above has set the
            ' table.
            If gv.bsReaderSettings IsNot Nothing Then
                'We seem to have a bsReaderSettings, at least empty, but not zero columns
                'This code is to try to recover from BS installs which overwrote READERSETTINGS to 0 columns
                If Not gv.bsReaderSettings.Columns.Contains("pcbsversion") Then
                    gv.bsReaderSettings.Columns.Add("pcbsversion", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("pcbuilddate") Then
                    gv.bsReaderSettings.Columns.Add("pcbuilddate", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("usecuspups") Then
                    gv.bsReaderSettings.Columns.Add("usecuspups", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("configname") Then
                    gv.bsReaderSettings.Columns.Add("configname", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("deveaddr") Then
                    gv.bsReaderSettings.Columns.Add("deveaddr", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("admeaddr") Then
                    gv.bsReaderSettings.Columns.Add("admeaddr", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("emailon") Then
                    gv.bsReaderSettings.Columns.Add("emailon", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("uidinterpretation") Then
                    gv.bsReaderSettings.Columns.Add("uidinterpretation", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("initialswidth") Then
                    gv.bsReaderSettings.Columns.Add("initialswidth", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("catcodewidth") Then
                    gv.bsReaderSettings.Columns.Add("catcodewidth", Type.GetType("System.String"))
                End If
                If Not gv.bsReaderSettings.Columns.Contains("catnumwidth") Then
                    gv.bsReaderSettings.Columns.Add("catnumwidth", Type.GetType("System.String"))
                End If


                ' Commits every row so that the default row and any rows read in count as
                ' Unchanged rather than Added.
                gv.bsReaderSettings.AcceptChanges()
                If gv.bsReaderSettings.Columns.Contains("tcpaddr") Then _
                    gv.DraraDorServerIPAddress = gv.bsReaderSettings.Rows(0).Item("tcpaddr").ToString()

                ' CInt throws if the stored port is empty or not numeric, and that ends the whole
                ' routine in the outer Catch.
                If gv.bsReaderSettings.Columns.Contains("tcpport") Then _
                    gv.DraraDorServerIPPort = CInt(gv.bsReaderSettings.Rows(0).Item("tcpport"))

                If gv.bsReaderSettings.Columns.Contains("tcpasave") Then _
                    gv.AutoSave = (gv.bsReaderSettings.Rows(0).Item("tcpasave").ToString() = "Y")
                'Check for custom menu setting
                If gv.bsReaderSettings.Columns.Contains("usecuspups") Then
                    Dim PopupType As String = gv.bsReaderSettings.Rows(0).Item("usecuspups").ToString()
                    ' Values are compared exactly and are case-sensitive. Blank or unknown values,
                    ' including "y", map to Original, the same as "Y".
                    Select Case PopupType
                        Case "Y"
                            gv.UseCustomPopups = GlobalVars.CustomPopupType.Original
                        Case "N"
                            gv.UseCustomPopups = GlobalVars.CustomPopupType.None
                        Case "V2"
                            gv.UseCustomPopups = GlobalVars.CustomPopupType.V2
                        Case Else
                            gv.UseCustomPopups = GlobalVars.CustomPopupType.Original
                    End Select
                End If
                'Handling pcbsversion and pcbuilddate
                Dim sPcBsVersion As String = gv.bsReaderSettings.Rows(0).Item("pcbsversion").ToString()
                Dim sPcBuildDate As String = gv.bsReaderSettings.Rows(0).Item("pcbuilddate").ToString
                Dim builddate As Date = New Date()
                gv.PcBsVersion = sPcBsVersion
                Try
                    ' A date that cannot be parsed is ignored, and gv.PcBuildDate keeps whatever
                    ' value it had before.
                    If Not String.IsNullOrEmpty(sPcBuildDate) Then gv.PcBuildDate = CDate(sPcBuildDate)
                Catch ex As Exception
                End Try
                If Not String.IsNullOrEmpty(sPcBsVersion) Then
                    If sPcBsVersion >= "02.08.03.01" Then
                        ' Only the Original type is upgraded. An explicit "N" (None) setting is
                        ' left unchanged.
                        If gv.UseCustomPopups = GlobalVars.CustomPopupType.Original Then
                            gv.UseCustomPopups = GlobalVars.CustomPopupType.V2
                        End If
                    End If
                End If
                If gv.bsReaderSettings.Columns.Contains("configname") Then
                    ' Embedded double quotes are stripped, which removes any quote characters
                    ' carried over from the CSV text.
                    gv.CurrentConfigName = gv.bsReaderSettings.Rows(0).Item("configname").ToString().Replace("""", "")
                End If
                If gv.bsReaderSettings.Columns.Contains("deveaddr") Then
                    gv.Preferences.Email_DftSendFrom = gv.bsReaderSettings.Rows(0).Item("deveaddr").ToString().Replace("""", "")
                End If
                If gv.bsReaderSettings.Columns.Contains("admeaddr") Then
                    gv.Preferences.Email_DftSendTo = gv.bsReaderSettings.Rows(0).Item("admeaddr").ToString().Replace("""", "")
                End If
                If gv.bsReaderSettings.Columns.Contains("emailon") Then
                    gv.Preferences.Email_UseEmail = (gv.bsReaderSettings.Rows(0).Item("emailon").ToString() = "Y")
                End If
                'This UIDInterpretation stuff has to be done after everything else, particularly
                'to make sure that the tables have been opened, since it actually calls file routines
                If gv.bsReaderSettings.Rows(0).Item("uidinterpretation").ToString() = "aonly" Then
                    gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetOnly
                Else
                    gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetAndFields
                End If

                'Handle special width settings
                'InitialsWidth
                If (gv.bsReaderSettings.Columns.Contains("initialswidth")) AndAlso _
                    (Not IsDBNull(gv.bsReaderSettings.Rows(0).Item("initialswidth"))) Then
                    ' The quotes are stripped before CInt. For example, a cell holding "5" with
                    ' quotes becomes 5; a cell holding 2 is raised to 3. There is no upper limit
                    ' here.
                    gv.InitialsWidth = _
                        CInt(gv.bsReaderSettings.Rows(0).Item("initialswidth").ToString().Replace("""", ""))
                    If (gv.InitialsWidth < 3) Then gv.InitialsWidth = 3 'User can input 3-6

                Else
                    gv.InitialsWidth = 3
                End If
                'CatCodeWidth
                If (gv.bsReaderSettings.Columns.Contains("catcodewidth")) AndAlso _
                    (Not IsDBNull(gv.bsReaderSettings.Rows(0).Item("catcodewidth"))) Then
                    ' For example, 1 becomes 2 and 4 stays 4. Non-numeric text throws, which also
                    ' skips the CatNumWidth step.
                    gv.CatCodeWidth = _
                        CInt(gv.bsReaderSettings.Rows(0).Item("catcodewidth").ToString().Replace("""", ""))
                    If (gv.CatCodeWidth < 2) Then gv.CatCodeWidth = 2 'User can input 2-6

                Else
                    gv.CatCodeWidth = 2
                End If
                'CatNumWidth
                If (gv.bsReaderSettings.Columns.Contains("catnumwidth")) AndAlso _
                    (Not IsDBNull(gv.bsReaderSettings.Rows(0).Item("catnumwidth"))) Then
                    ' For example, 3 becomes 4. A DBNull cell, as in the default row, takes the
                    ' else branch and sets 4.
                    gv.CatNumWidth = _
                        CInt(gv.bsReaderSettings.Rows(0).Item("catnumwidth").ToString().Replace("""", ""))
                    If (gv.CatNumWidth < 4) Then gv.CatNumWidth = 4 'User can input 4-6

                Else
                    gv.CatNumWidth = 4
                End If
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, GlobalVars.msgNum.UnableToInitReaderSettings, _
                "Problem initializing READERSETTINGS table. " & vbCrLf & ex.Message, _
            vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line per exception to bserr.txt in gv.CardPath. The line is a sortable
    ''' timestamp, a colon, then the full exception text. The file name is joined directly to
    ''' CardPath, so CardPath must end with a path separator. When the folder is missing, nothing is
    ''' logged.
    ''' </summary>
    Public Sub LogErr(ByVal ex As Exception)
        Dim sw As StreamWriter
        If Directory.Exists(gv.CardPath) Then
            sw = File.AppendText(gv.CardPath & "bserr.txt")
            Try
                sw.WriteLine(Now.ToString("s") & ":" & ex.ToString)
                sw.Flush()
            Finally
                sw.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Program entry point. It checks the folder layout, claims a single instance, shows the splash
    ''' screen and loads the device ID. Next it renames old RDI files, prepares the card folder and
    ''' opens frmMain modally. After the form closes it saves preferences and disposes the globals.
    ''' On every path it ends at ReleaseClaim, so the instance claim is released.
    ''' </summary>
    Sub main()
        Dim sinst As SingleInstanceApplication = New SingleInstanceApplication
        Try
            ' On devices other than Pocket PC, the \application folder is missing while it is
            ' mounted as mass storage. The program stops before any other setup.
            If LCase(Symbol.Win32.PlatformType) <> "pocketpc" Then
                If Directory.Exists("\application") = False Then
                    Dim mStr As String = "You have mapped the Application folder as a Mass Storage device. " & _
                                         "You must undo this to run DraraDor."
                    bsMsgBox(Nothing, GlobalVars.msgNum.ApplicationCardMountedAsSD, mStr, vbCritical)
                    Exit Try
                End If
            End If
            ' gv and Preferences must exist before the instance check, because everything after it
            ' reads gv.
            gv = New GlobalVars
            gv.Preferences = New PreferenceClass

            'Check for existing instance of program
            If sinst.ClaimSingleInstance() = False Then
                bsMsgBox(Nothing, GlobalVars.msgNum.ProgramAlreadyRunning, _
                    "Bar|Scan® is already running. Only one instance is allowed at a time.")
            Else

                'Added to show the splash form
                gv.fSplash = New frmsplash
                ' DoEvents lets the splash form paint before the slower startup work below blocks
                ' the thread.
                With gv.fSplash
                    .WindowState = FormWindowState.Normal
                    .Visible = True
                    .Focus()
                    Application.DoEvents()
                End With

                Dim libPath As String

                Try
                    gv.DeviceID = GetDeviceID()
                Catch ex As Exception

                    ' Any failure to read the ID falls back to gv.DeviceIDUnknown, so the file
                    ' names built next always contain an ID.
                    gv.DeviceID = gv.DeviceIDUnknown
                End Try


                'Begin new RDI file method
                gv.RdiFile = gv.RdiFile & "_" & gv.DeviceID & "." & gv.RdiExtension
                ' Each base name becomes name_ID.extension. For example, a base "rd", ID "42" and
                ' extension "rdi" give "rd_42.rdi".
                gv.NewRdiFile = gv.NewRdiFile & "_" & gv.DeviceID & "." & gv.RdiExtension

                ' This is the same per-device name with an .ini extension, for example
                ' "rd_42.ini". Files found under that name are renamed to the current extension.
                Dim DeviceRdiName As String = Path.ChangeExtension(Path.GetFileName(gv.RdiFile), "ini")
                Dim ModernRDIName As String = Path.GetFileName(gv.RdiFile)


                Try
                    ' Select Case True stops at the first folder that holds the .ini file, so only
                    ' one copy is renamed. Errors, such as an existing target, are ignored.
                    Select Case True
                        Case File.Exists("\Program Files\DraraDor\" & DeviceRdiName)
                            File.Move("\Program Files\DraraDor\" & DeviceRdiName, _
                                      "\Program Files\DraraDor\" & ModernRDIName)
                        Case File.Exists("\Application\DraraDor\Data\" & DeviceRdiName)
                            File.Move("\Application\DraraDor\Data\" & DeviceRdiName, _
                                      "\Application\DraraDor\Data\" & ModernRDIName)
                        Case File.Exists(gv.CardPath & DeviceRdiName)
                            File.Move(gv.CardPath & DeviceRdiName, _
                                      gv.CardPath & ModernRDIName)
                    End Select
                Catch ex As Exception
                End Try
                Try
                    libPath = RemBs(gv.CardPath)
                    ' An existing folder matches the empty first case and is left as it is;
                    ' otherwise it is created.
                    Select Case True
                        Case Directory.Exists(libPath)
                        Case Else
                            Directory.CreateDirectory(libPath)
                    End Select

                    MoveFilesToCardFolder()

                Catch ex As Exception
                    bsMsgBox(Nothing, GlobalVars.msgNum.UnableToCreateFolder, _
                        "Unable to create Bar|Scan® data or card folder. Unable to start program.", vbCritical)
                    ' Jumps past all remaining startup straight to the release of the
                    ' single-instance claim.
                    GoTo ReleaseClaim
                End Try
                IniRdiFile()
                gv.fMainActive = True
                fMain = New frmMain
                fMain.Text() = "Bar|Scan®"
                fMain.SetToolsSendSyncMenu(True)

                ' The Tag and Take menus are enabled only when fields of that kind are configured.
                ' This is read after IniRdiFile, which runs first.
                fMain.mnuTag.Enabled = (gv.NumTagFields <> 0)
                fMain.mnuTake.Enabled = (gv.NumTakeFields <> 0)

                If CreateRdrIntroFile(False) = False Then
                    bsMsgBox(Nothing, GlobalVars.msgNum.UnableToCreateFile, _
                        "Unable to create " & gv.RdrIntro & " file. Unable to start program.", vbCritical)
                    Exit Try
                End If

                ' Blocks until the main form closes. Everything after this line is shutdown work.
                ' The form made itself visible while loading, and desktop WinForms shows only a
                ' hidden form as a dialog.
                fMain.Visible = False
                fMain.ShowDialog()
                ' Set before Dispose, so that code running while the form is disposed can tell
                ' that this is a shutdown.
                gv.ForceShutdown = True
                fMain.Dispose()
                fMain = Nothing
                ' Preferences are saved before they and gv are disposed; reversing this order
                ' would save from disposed objects.
                gv.Preferences.Save()
                gv.Preferences.Dispose()

                gv.Dispose()
                gv = Nothing
                Dim StrReg As String = "HKEY_LOCAL_MACHINE\SYSTEM\ErrorReporting\DumpSettings"
                Dim RegEn As String = "DumpEnabled"
                Dim objID As Object = Nothing
                objID = Microsoft.Win32.Registry.GetValue(StrReg, RegEn, Nothing)
                ' The value is written only when it already exists, so the key is never created on
                ' devices that lack it.
                If objID IsNot Nothing Then
                    Microsoft.Win32.Registry.SetValue(StrReg, RegEn, 0)
                End If

            End If
        Catch ex As Exception
            LogErr(ex)
        End Try
ReleaseClaim:
        sinst.ReleaseSingleInstanceClaim()
    End Sub

    ''' <summary>
    ''' Reads the USB function driver's EnableDMA value. A missing value (default 0) or any read
    ''' error gives False.
    ''' </summary>
    Public Function GetDmaEnabled() As Boolean
        Dim StrReg As String = "HKEY_LOCAL_MACHINE\Drivers\BuiltIn\MUSBOTG\USBFN"
        Dim RegEn As String = "EnableDMA"
        Dim rtrn As Boolean = False
        Try
            rtrn = CBool(Microsoft.Win32.Registry.GetValue(StrReg, RegEn, 0))
        Catch ex As Exception
        End Try
        Return rtrn
    End Function

    ''' <summary>
    ''' Writes EnableDMA only when the value already exists, and then returns the value read back
    ''' from the registry rather than NewValue. A caller can therefore see whether the change took
    ''' effect: a missing value returns False even when True was requested.
    ''' </summary>
    Public Function SetDmaEnabled(ByVal NewValue As Boolean) As Boolean
        Dim StrReg As String = "HKEY_LOCAL_MACHINE\Drivers\BuiltIn\MUSBOTG\USBFN"
        Dim RegEn As String = "EnableDMA"
        Dim objID As Object = Nothing
        Dim rtrn As Boolean = False
        Try
            objID = Microsoft.Win32.Registry.GetValue(StrReg, RegEn, Nothing)
            If objID IsNot Nothing Then
                If NewValue Then
                    Microsoft.Win32.Registry.SetValue(StrReg, RegEn, 1)
                Else
                    Microsoft.Win32.Registry.SetValue(StrReg, RegEn, 0)
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            rtrn = CBool(Microsoft.Win32.Registry.GetValue(StrReg, RegEn, 0))
        Catch ex As Exception
        End Try
        Return rtrn
    End Function

    ''' <summary>
    ''' Plays the sound for mBeepType, using the file, repetitions, duration and frequency supplied
    ''' by BeepInfo. Nothing plays when the file is Nothing or does not exist. All errors are
    ''' swallowed, so a sound failure never interrupts the caller.
    ''' </summary>
    Public Sub MakeBeep(ByVal mBeepType As GlobalVars.BeepType)
        Dim bi As BeepInfo
        Dim reps As Integer = 0

        Try
            bi = New BeepInfo(mBeepType)
            reps = 0
            With bi
                If Not .FileToPlay Is Nothing Then

                    reps = .BeepRepetitions
                    If File.Exists(.FileToPlay) Then
                        ' The simulator and Pocket PC devices play the WAV file once through
                        ' Sound, ignoring the repetition count.
                        If gv.SimulatingScanner OrElse LCase(Symbol.Win32.PlatformType) = "pocketpc" Then

                            Dim sp As New Sound(.FileToPlay)
                            sp.Play()
                            sp = Nothing

                        Else
                            Dim AudioDevice As Device = Nothing
                            Dim ComAudio As StandardAudio = Nothing
                            Dim i As Integer

                            Try
                                ' A Symbol audio device is selected and opened on every call, then
                                ' disposed at the end of the call.
                                AudioDevice = SelectDevice.Select(Controller.Title, Device.AvailableDevices)
                                ComAudio = New StandardAudio(AudioDevice)
                                If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then reps = 1
                                ' The file plays reps times back to back, with BeepDuration and
                                ' BeepFrequency passed alongside the file.
                                For i = 1 To reps
                                    ComAudio.PlayAudio(.BeepDuration, .BeepFrequency, .FileToPlay)
                                Next
                                ComAudio.Dispose()
                                ComAudio = Nothing
                                AudioDevice = Nothing
                            Catch ex As Exception
                                ' The audio object is disposed even when playback fails partway
                                ' through, so the device is not left held.
                                If ComAudio IsNot Nothing Then
                                    ComAudio.Dispose()
                                    ComAudio = Nothing
                                End If
                            End Try

                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hard-codes the file, duration, frequency and repetitions for each beep type. For example,
    ''' AssetSaved plays Saved.wav twice at 200 and 3500. It then uses the same two playback paths
    ''' as MakeBeep. Unlike MakeBeep, it has no outer Catch around the Select or the file check.
    ''' </summary>
    Public Sub MakeBeep_old(ByVal mBeepType As GlobalVars.BeepType)
        Dim i As Integer
        Dim duration As Integer
        Dim frequency As Integer
        Dim bfile As String
        Dim repetitions As Integer

        Select Case mBeepType
            Case GlobalVars.BeepType.AssetNotSaved
                bfile = "\Program Files\DraraDor\AssetNotSaved.wav"
                duration = 100
                frequency = 3000
                repetitions = 1
            Case GlobalVars.BeepType.AssetSaved
                bfile = "\Program Files\DraraDor\Saved.wav"
                duration = 200
                frequency = 3500
                repetitions = 2
            Case GlobalVars.BeepType.MsgBoxActive
                bfile = "\Program Files\DraraDor\CheckScreen.wav"
                duration = 100
                frequency = 3500
                repetitions = 1
            Case GlobalVars.BeepType.ScanRejected
                bfile = "\Program Files\DraraDor\BadScan.wav"
                duration = 200
                frequency = 2500
                repetitions = 1
            Case Else
                bfile = Nothing
        End Select
        If bfile IsNot Nothing Then
            If File.Exists(bfile) Then
                If gv.SimulatingScanner OrElse LCase(Symbol.Win32.PlatformType) = "pocketpc" Then
                    Dim s As New Sound(bfile)
                    s.Play()
                    s = Nothing
                Else
                    Dim AudioDevice As Device = Nothing
                    Dim ComAudio As StandardAudio = Nothing

                    Try
                        AudioDevice = SelectDevice.Select(Controller.Title, Device.AvailableDevices)
                        ComAudio = New StandardAudio(AudioDevice)
                        If LCase(Symbol.Win32.PlatformType) = "pocketpc" Then repetitions = 1
                        For i = 1 To repetitions
                            ComAudio.PlayAudio(duration, frequency, bfile)
                        Next
                        ComAudio.Dispose()
                        ComAudio = Nothing
                        AudioDevice = Nothing
                    Catch ex As Exception
                        If ComAudio IsNot Nothing Then
                            ComAudio.Dispose()
                            ComAudio = Nothing
                        End If
                    End Try

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each of these returns a fixed short piece of a literal. Mid counts from 1, so Mid("Ab", 1,
    ''' 1) returns its first character, and Right(s, n) returns the last n characters.
    ''' </summary>
    Public Function Mar01() As String
        Return Mid("Ab", 1, 1)
    End Function
    Public Function Mar02() As String
        Return Mid("aScii", 2, 2)
    End Function
    Public Function Mar03() As String
        Return Mid("tooth", 5, 1)
    End Function
    Public Function Mar04() As String
        Return "iff"
    End Function
    Public Function Mar05() As String
        Return Right("feather", 2)
    End Function
    Public Function Mar06() As String
        Return Right("Copyright (c) Bar|Scan, Inc. 2001", 4)
    End Function


    ''' <summary>
    ''' Returns True when the file did not exist or was deleted. Returns False only when the check
    ''' or the delete throws.
    ''' </summary>
    Public Function DeleteFile(ByVal filename As String) As Boolean
        Dim ResultOK As Boolean
        ResultOK = False
        Try
            If File.Exists(filename) Then File.Delete(filename)
            ResultOK = True
        Catch ex As Exception
        End Try
        Return ResultOK
    End Function

    ''' <summary>
    ''' Same as the three-argument form with OkToOverwrite False, so a file found in both places is
    ''' reported and left as it is.
    ''' </summary>
    Public Function MoveFile(ByVal OldFolder As String, ByVal NewFolderWName As String) As FileMoveResult
        Return MoveFile(OldFolder, NewFolderWName, False)
    End Function

    ''' <summary>
    ''' Moves a file from the path ForcePath builds from NewFolderWName and OldFolder to
    ''' NewFolderWName, and reports what happened. If both paths are the same, it does nothing and
    ''' returns NothingDone.
    ''' </summary>
    Public Function MoveFile(ByVal OldFolder As String, ByVal NewFolderWName As String, ByVal OkToOverwrite As Boolean) As FileMoveResult
        Dim FullNewFolderSpec As String
        Dim f As FileMoveResult
        FullNewFolderSpec = ForcePath(NewFolderWName, OldFolder)
        f = FileMoveResult.NothingDone
        If NewFolderWName <> FullNewFolderSpec Then
            'Need to have different old and new folder names or all file move functions fail due
            'to HP autocopy interference
            If OkToOverwrite And File.Exists(FullNewFolderSpec) And File.Exists(NewFolderWName) Then
                File.Delete(NewFolderWName)
            End If
            Select Case True
                ' The order of the cases matters: both present gives InBothPlaces, only the source
                ' gives Moved or NotMovedError, and only the destination or neither gives
                ' NothingDone.
                Case (File.Exists(FullNewFolderSpec) And File.Exists(NewFolderWName))
                    f = FileMoveResult.InBothPlaces
                Case File.Exists(FullNewFolderSpec)
                    ' Set before the move and replaced with NotMovedError if File.Move throws.
                    f = FileMoveResult.Moved
                    Try
                        File.Move(FullNewFolderSpec, NewFolderWName)
                    Catch ex As Exception
                        f = FileMoveResult.NotMovedError
                    End Try
                Case File.Exists(NewFolderWName)
                    f = FileMoveResult.NothingDone
                Case Else
                    f = FileMoveResult.NothingDone
            End Select
        End If
        Return f
    End Function


End Module
End Namespace
