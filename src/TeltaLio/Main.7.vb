Option Strict On
Option Explicit On

Imports System.IO

Namespace TeltaLio
Partial Module Main

    ''' <summary>
    ''' What MoveFile did with a file.
    ''' </summary>
    Public Enum FileMoveResult
        NothingDone
        Moved
        InBothPlaces
        NotMovedError
    End Enum

    ''' <summary>
    ''' The USB function the device offers the PC: ActiveSync, or the card as mass storage.
    ''' </summary>
    Public Enum AllowedUSB
        ActiveSync
        MassStorage
    End Enum

    ''' <summary>
    ''' CPU power modes that the USB sync raises and restores.
    ''' </summary>
    Public Enum CpuPowerMode
        Automatic
        MaxPerformance
        MaxBatteryLife
    End Enum

    ''' <summary>
    ''' The sound that MakeBeep plays for one beep type: the same files, lengths, pitches and counts
    ''' as MakeBeep_old. A type with no sound has FileToPlay Nothing.
    ''' </summary>
    Public Class BeepInfo
        Public FileToPlay As String = Nothing
        Public BeepDuration As Integer
        Public BeepFrequency As Integer
        Public BeepRepetitions As Integer

        Public Sub New(ByVal mBeepType As GlobalVars.BeepType)
            Select Case mBeepType
                Case GlobalVars.BeepType.AssetNotSaved
                    SetBeep("\Program Files\DraraDor\AssetNotSaved.wav", 100, 3000, 1)
                Case GlobalVars.BeepType.AssetSaved
                    SetBeep("\Program Files\DraraDor\Saved.wav", 200, 3500, 2)
                Case GlobalVars.BeepType.MsgBoxActive
                    SetBeep("\Program Files\DraraDor\CheckScreen.wav", 100, 3500, 1)
                Case GlobalVars.BeepType.ScanRejected
                    SetBeep("\Program Files\DraraDor\BadScan.wav", 200, 2500, 1)
            End Select
        End Sub

        Private Sub SetBeep(ByVal bfile As String, ByVal duration As Integer, ByVal frequency As Integer, ByVal repetitions As Integer)
            FileToPlay = bfile
            BeepDuration = duration
            BeepFrequency = frequency
            BeepRepetitions = repetitions
        End Sub
    End Class

    ''' <summary>
    ''' Plays one WAV file through the system's sound player.
    ''' </summary>
    Public Class Sound
        Private m_File As String
        Public Sub New(ByVal FileName As String)
            m_File = FileName
        End Sub
        Public Sub Play()
            Using sp As New System.Media.SoundPlayer(m_File)
                sp.Play()
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Shows Prompt in a frmMsgBoxWlist over CallingForm (the main form, or the whole screen, when
    ''' there is none) and returns the answer. Yes/No styles answer Yes or No (a close by a power
    ''' event answers No); the other styles show one OK button, or OK and Cancel for OkCancel.
    ''' MsgId is shown above the text.
    ''' </summary>
    Public Function bsMsgBox(ByVal CallingForm As Form, ByVal MsgId As Integer, ByVal Prompt As String, _
                             Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
                             Optional ByVal Title As String = Nothing) As MsgBoxResult
        Dim Owner As Form = CallingForm
        If Owner Is Nothing Then Owner = fMain
        If Owner Is Nothing Then Owner = New Form With {.Bounds = Screen.PrimaryScreen.WorkingArea}
        Dim ButtonSet As MsgBoxStyle = Buttons And CType(7, MsgBoxStyle)
        Dim IsYesNo As Boolean = (ButtonSet = MsgBoxStyle.YesNo Or ButtonSet = MsgBoxStyle.YesNoCancel)
        MakeBeep(GlobalVars.BeepType.MsgBoxActive)
        Using frm As New frmMsgBoxWlist(Owner, Prompt, Title)
            frm.Label1.Text = "Message " & MsgId.ToString
            If Not IsYesNo Then
                frm.btnOk.Text = "&OK"
                frm.btnCancel.Text = "&Cancel"
                frm.btnCancel.Visible = (ButtonSet = MsgBoxStyle.OkCancel)
            End If
            Dim Answer As DialogResult = frm.ShowDialog()
            Select Case True
                Case IsYesNo
                    Return CType(IIf(Answer = DialogResult.Yes, MsgBoxResult.Yes, MsgBoxResult.No), MsgBoxResult)
                Case ButtonSet = MsgBoxStyle.OkCancel AndAlso Answer <> DialogResult.Yes
                    Return MsgBoxResult.Cancel
                Case Else
                    Return MsgBoxResult.Ok
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Asks for one line of text in a dlgInputBox. Returns the text on Ok, or an empty string on
    ''' Cancel. CancelCaption, when given, renames the Cancel button (e.g. "&amp;Clear").
    ''' </summary>
    Public Function bsInputBox(ByVal Prompt As String, ByVal Title As String, ByVal DefaultResponse As String, ByVal CancelCaption As String) As String
        Using dlg As New dlgInputBox
            dlg.lbInputBox.Text = Prompt
            If Title IsNot Nothing Then dlg.Text = Title
            dlg.txtInput.Text = DefaultResponse
            If CancelCaption IsNot Nothing Then dlg.btnInputBoxCancel.Text = CancelCaption
            If dlg.ShowDialog() = DialogResult.OK Then Return dlg.txtInput.Text
            Return ""
        End Using
    End Function

    ''' <summary>
    ''' Resolves a date keyword: NOW or TODAY, optionally followed by a day offset such as "+30" or
    ''' "-1", counted from BaseDate (from the current time when BaseDate is Nothing). Any other
    ''' text gives BaseDate itself.
    ''' </summary>
    Public Function NowX(ByVal Term As String, ByVal BaseDate As Date) As Date
        If BaseDate = Date.MinValue Then BaseDate = Now()
        Dim Rest As String = UCase(Trim(Term))
        If Rest.StartsWith("NOW") Then
            Rest = Rest.Substring(3)
        ElseIf Rest.StartsWith("TODAY") Then
            Rest = Rest.Substring(5)
        Else
            Return BaseDate
        End If
        Dim Days As Integer
        If Integer.TryParse(Rest.Replace(" ", ""), Days) Then Return BaseDate.AddDays(Days)
        Return BaseDate
    End Function

    ''' <summary>
    ''' The program's version, as its assembly carries it.
    ''' </summary>
    Public Function BsVersion() As String
        Return GetType(GlobalVars).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' The program's build date (the date of its file), as a short date that parses back.
    ''' </summary>
    Public Function BsInfoVersion() As String
        Return File.GetLastWriteTime(GetType(GlobalVars).Assembly.Location).ToShortDateString()
    End Function

    ''' <summary>
    ''' Puts the file name of FileWithPath into Folder, e.g. ("\A\x.txt", "\B\") gives "\B\x.txt".
    ''' </summary>
    Public Function ForcePath(ByVal FileWithPath As String, ByVal Folder As String) As String
        Return Path.Combine(Folder, Path.GetFileName(FileWithPath))
    End Function

    ''' <summary>
    ''' Stand-in for the licence decoder, which is not part of this build: it never yields licence
    ''' text, so IniRdiFile never authorises and the licence check stays in force.
    ''' </summary>
    Public Function DecryptString(ByVal Data() As Byte) As String
        Return ""
    End Function

    ''' <summary>
    ''' Name of this device on the network.
    ''' </summary>
    Public Function bsGetDeviceName() As String
        Return System.Net.Dns.GetHostName()
    End Function

    Private Declare Function SystemParametersInfo Lib "coredll" (ByVal uiAction As Integer, ByVal uiParam As Integer, ByVal pvParam As System.Text.StringBuilder, ByVal fWinIni As Integer) As Integer
    Private Const SPI_GETOEMINFO As Integer = 258

    ''' <summary>
    ''' The maker's name as the device's OS reports it, or "" when it reports none.
    ''' </summary>
    Public Function bsGetDeviceManufacturer() As String
        Dim sb As New System.Text.StringBuilder(128)
        If SystemParametersInfo(SPI_GETOEMINFO, sb.Capacity, sb, 0) = 0 Then Return ""
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The device's electronic serial number from the terminal information.
    ''' </summary>
    Public Function bsGetDeviceSerialNumber() As String
        Return New Symbol.ResourceCoordination.TerminalInfo().ESN
    End Function

    Private Const UsbDriversKey As String = "HKEY_LOCAL_MACHINE\Drivers\USB\FunctionDrivers"
    Private Const CpuPowerKey As String = "HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Power"

    ''' <summary>
    ''' Sets the USB function the device offers the PC, in the registry value that
    ''' frmMain.UsbState reads.
    ''' </summary>
    Public Sub SwithUsbStateTo(ByVal NewState As AllowedUSB)
        Microsoft.Win32.Registry.SetValue(UsbDriversKey, "DefaultClientDriver", _
            CStr(IIf(NewState = AllowedUSB.MassStorage, "mass_storage_class", "Serial_Class")))
    End Sub

    Public Function GetCpuPowerMode() As CpuPowerMode
        Return CType(CInt(Microsoft.Win32.Registry.GetValue(CpuPowerKey, "CpuPowerMode", 0)), CpuPowerMode)
    End Function

    Public Sub SetCpuPowerMode(ByVal Mode As CpuPowerMode)
        Microsoft.Win32.Registry.SetValue(CpuPowerKey, "CpuPowerMode", CInt(Mode))
    End Sub


    ''' <summary>
    ''' Adds the rdrintro table to a transfer data set: one row holding the device report that
    ''' CreateRdrIntro builds, replacing an rdrintro table already there.
    ''' </summary>
    Public Sub BuildRdrIntroTable(ByVal ds As DataSet)
        Dim dsIntro As New DataSet
        dsIntro.ReadXml(New StringReader("<rdrintros>" & CreateRdrIntro() & "</rdrintros>"))
        Dim dtIntro As DataTable = dsIntro.Tables("rdrintro")
        dsIntro.Tables.Remove(dtIntro)
        If ds.Tables.Contains("rdrintro") Then ds.Tables.Remove("rdrintro")
        ds.Tables.Add(dtIntro)
    End Sub

    ''' <summary>
    ''' Applies the options that the PC sets in its upload information file: each field of the
    ''' file's first row that is also a field of bsIni.txt replaces that preference, which is saved
    ''' and loaded back. The file is deleted afterwards when DeleteWhenDone is set (it is kept when
    ''' it is the copy shared with every PC in mass storage mode).
    ''' </summary>
    Public Sub ProcessUploadInfo(ByVal UploadInfoFile As String, ByVal DeleteWhenDone As Boolean)
        ' An empty answer from the PC leaves no file: then it sets no options.
        If Not File.Exists(UploadInfoFile) Then Exit Sub
        Try
            Dim dsUp As New DataSet
            dsUp.ReadXml(UploadInfoFile)
            If dsUp.Tables.Count > 0 AndAlso dsUp.Tables(0).Rows.Count > 0 Then
                gv.Preferences.Save()
                Dim dt As DataTable = gv.Preferences.NewTable()
                dt.TableName = "bsini"
                dt.Rows.Clear()
                dt.ReadXml(gv.Inifile)
                Dim drUp As DataRow = dsUp.Tables(0).Rows(0)
                For Each col As DataColumn In dsUp.Tables(0).Columns
                    If dt.Columns.Contains(col.ColumnName) AndAlso Not (drUp(col) Is DBNull.Value) Then
                        dt.Rows(0)(col.ColumnName) = drUp(col)
                    End If
                Next
                dt.WriteXml(gv.Inifile)
                gv.Preferences.Load()
            End If
        Catch ex As Exception
            bsMsgBox(Nothing, 1501, "Problem processing the upload information from the PC. " & ControlChars.NewLine & ex.Message, MsgBoxStyle.Critical)
        End Try
        If DeleteWhenDone Then DeleteFile(UploadInfoFile)
    End Sub

End Module
End Namespace
