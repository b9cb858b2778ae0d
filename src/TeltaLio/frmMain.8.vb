Option Explicit On
Imports System.IO

Namespace TeltaLio
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#If Not DATA_COLLECTOR_ONLY Then
    '----------------------------------------------------------------------------
    'Partial for Data Collector
    '----------------------------------------------------------------------------

    '----------------------------------------------------------------------------
    Public Function ClearData(ByVal CurrentOp As String, ByVal WoAlreadySentBack As System.Collections.ArrayList) As MsgBoxResult
        ' ClearData is both the return value and the running state. Starting at Yes means that
        ' when memory is empty but the operation is not "CLEAR", the prompts are skipped and the
        ' deletions below run at once. Results: Yes means cleared and reloaded, Cancel means a
        ' "CLEAR" with nothing to clear, No means the user declined or the reload failed, and
        ' Ignore means a deletion step failed.
        ClearData = MsgBoxResult.Yes
        ' This check comes before any prompt, so a "CLEAR" on empty memory returns Cancel without
        ' asking and without touching files or the status line.
        If NothingToClear() And CurrentOp = "CLEAR" Then
            'User did a clear with nothing there. We'll let him do another clear. 
            'This clear will always work.
            Return MsgBoxResult.Cancel
        ElseIf NothingToClear() Then
            'What we have in main memory for data is cleared.
            'We'll do the remainder deletions and exit.
        Else
            'Something is in memory. Delete all the transactions and work orders
            ClearData = bsMsgBox(Me, 77, "Clear user data?", 36) 'vbQuestion + vbYesNo
            ' The second confirmation is asked only after a Yes to the first. Any other answer
            ' leaves ClearData not Yes and falls through to return No.
            If ClearData = MsgBoxResult.Yes Then
                ClearData = bsMsgBox(Me, 78, "Really clear user data?", 36) 'vbQuestion + vbYesNo
            End If
        End If
        If ClearData = MsgBoxResult.Yes Then
            'User chose to clear all data
            If ClearData = MsgBoxResult.Yes Then ClearData = ClearBsTransa()
            ' The caller's list of work orders already sent back is handed to the work order
            ' deletion.
            If ClearData = MsgBoxResult.Yes Then ClearData = ClearWorkOrders(WoAlreadySentBack)
            ' The reload runs in this order: fields, then transaction settings, then service order
            ' data.
            If ClearData = MsgBoxResult.Yes Then
                Try
                    SetTagTakeLabel()
                    SetStatus("Loading Fields", 1)
                    IniReaderFields(Me)
                    'Reload transactions
                    SetStatus("Loading Transaction Settings", 1)
                    InibsTransa(Me, True)
                    'Reload Service Orders 
                    SetStatus("Loading Service Order data", 1)
                    IniWmXml()
                    ' Set explicitly so that Yes is returned only when every reload call finished
                    ' without an exception.
                    ClearData = MsgBoxResult.Yes
                Catch ex As Exception
                    bsMsgBox(Me, 79, "Unable to properly reload all data." & vbNewLine & ex.Message, vbCritical)
                    ' Any exception from the reload turns the result into No, which the code below
                    ' returns early.
                    ClearData = MsgBoxResult.No
                End Try
                ' A failed reload leaves here with No, after clearing the status. It does not
                ' reach the temporary file deletion below.
                If ClearData <> MsgBoxResult.Yes Then
                    SetStatus(Nothing)
                    Exit Function
                End If
            End If
            ' Reached only when ClearBsTransa or ClearWorkOrders returned something other than
            ' Yes. New files are deleted and the caller gets Ignore.
            If ClearData <> MsgBoxResult.Yes Then
                'Attempt to delete all the temporary files regardless of success above
                DeleteAllNewFiles(False)
                ClearData = MsgBoxResult.Ignore
            End If
        Else
            ' The user answered No to one of the two confirmation prompts.
            ClearData = MsgBoxResult.No
        End If
        ' The status line is cleared on every path past the early Cancel return.
        SetStatus(Nothing)
    End Function

    '------------------------------------------------------------------------
    Private Sub mnuWork_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWork.Click
        ' Opens the shared operations screen in Service mode.
        AllOps(GlobalVars.TagOrTakeType.Service)
    End Sub

    '-------------------------------------------------------------------------
    Private Sub lbLicense_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbLicense.TextChanged
        ' A change in the license label text triggers the orientation and layout routine again.
        SetOrientation()
    End Sub

    '-------------------------------------------------------------------------
    Private Sub lbNumScanned_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbNumScanned.TextChanged
        ' Same as for the license label: a change in the scanned count label text re-runs the
        ' orientation routine.
        SetOrientation()
    End Sub

    '--------------------------------------------------------------------------------------------------------------------------
    Private Sub mnuToolsRequestClearClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsRequestClearClear.Click
        'Ask user if they are sure about a clear
        Select Case ClearData("CLEAR", gv.Preferences.WoAlreadySentBack)
            ' Each of the four ClearData results is mapped to its own message, all using message
            ' id 999. A reload failure also returns No, so it shows this same No message.
            Case MsgBoxResult.Yes
                bsMsgBox(Me, 999, "User data cleared.", vbOKOnly)
            Case MsgBoxResult.Cancel
                bsMsgBox(Me, 999, "All user data already cleared.", vbOKOnly)
            Case MsgBoxResult.No
                bsMsgBox(Me, 999, "User selected NOT to clear data.", vbOKOnly)
            Case MsgBoxResult.Ignore
                bsMsgBox(Me, 999, "There were problems clearing user data. Please try again. If the issue continues please contact support.", vbCritical)
        End Select
    End Sub

    '---------------------------------------------------------------------------------------------------------------
    Private Sub mnuToolsSendTcpIp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsSendTcpIp.Click
        ' Afterwards the status is reset with the same call that the email handler uses.
        Send2()
        SetStatus(Nothing, 0, True)
    End Sub

    '==================================================================================
    '    USB WO SEND
    '==================================================================================

    '------------------------------------------------------------------------------
    Private Function UsbState() As AllowedUSB
        ' Any value other than "mass_storage_class" (compared without regard to case) is treated
        ' as ActiveSync mode.
        Dim StateUsb As String = CType(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Drivers\USB\FunctionDrivers", "DefaultClientDriver", ""), String)
        If StateUsb.ToLower = "mass_storage_class" Then Return AllowedUSB.MassStorage
        Return AllowedUSB.ActiveSync
    End Function

    '------------------------------------------------------------------------------
    '   USB SYNC method for transferring to/from desktop
    '------------------------------------------------------------------------------
    Private Sub mnuToolsSendDirectUSB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsSendDirectUSB.Click
        ' USB sync runs in these steps: build transfer files in the sync folder, wait while the PC
        ' syncs, then read back what the PC left. In mass storage mode the USB mode is switched
        ' back and forth around the wait.
        Dim CpuMode As CpuPowerMode
        Dim ActiveSyncFolder As String 'Always points to desktop PC main copy
        Dim DeviceSyncFolder As String 'If in 'mass storage state', this folder is the main copy
        Dim MstrBstransaFile As String
        Dim MstrRdrIntroFile As String
        Dim MstrRdiFile As String
        Dim MstrBstransaSentBackFile As String
        Dim ReadyFile As String
        Dim MstrUploadInfoFile As String

        ' Passed to CreateTransferFiles and read afterwards to decide whether the PC picked
        ' anything up.
        Dim SyncMustBeRestarted As Boolean = False
        ' Tells whether a data file was placed for the PC. It is cleared when there is no working
        ' data file to copy in mass storage mode.
        Dim Step2IsRequired As Boolean = True

        ' The USB state is captured once. Every later branch keys on this value, and the cleanup
        ' restores it.
        Dim CurrentUsbState As AllowedUSB = UsbState()
        ' The CPU mode is saved before it is raised, so the cleanup can put it back.
        CpuMode = GetCpuPowerMode()

        If CurrentUsbState = AllowedUSB.ActiveSync Then
            ActiveSyncFolder = gv.CardPath
        Else
            ActiveSyncFolder = "\Platform\DraraDor"
        End If
        ' The trailing backslash is removed so that appending "\name" gives one separator and
        ' GetDirectoryName returns the parent. Example: "\Platform\DraraDor\" becomes
        ' "\Platform\DraraDor", whose parent is "\Platform".
        ActiveSyncFolder = (IIf(ActiveSyncFolder.EndsWith("\"), ActiveSyncFolder.Substring(0, ActiveSyncFolder.Length - 1), ActiveSyncFolder))
        ' The parent folder is used only to check that the file system is visible after the USB
        ' mode switch.
        DeviceSyncFolder = Path.GetDirectoryName(ActiveSyncFolder)
        ' Only the file name is kept here. It is rebuilt under ActiveSyncFolder a few lines below.
        MstrRdiFile = Path.GetFileName(gv.RdiFile)

        ' Spelled as gv.bsTransaXml: the device's file names ignore case, this host's do not.
        MstrBstransaFile = ActiveSyncFolder & "\bsTransa.xml" 'this file is always in the platform folder on the device
        MstrRdrIntroFile = ActiveSyncFolder & "\rdrintro.xml" 'this is always in the platform folder to sync with all computers
        MstrBstransaSentBackFile = ActiveSyncFolder & "\bstransa_saved2pc.txt" 'this file IS handled by the sync and is on the desktop
        ReadyFile = ActiveSyncFolder & "\rdrready.txt" 'this is always in the platform folder to sync with all computers
        MstrRdiFile = ActiveSyncFolder & "\" & MstrRdiFile 'this is always in the platform folder to sync with all computers
        MstrUploadInfoFile = ActiveSyncFolder & "\newuploadinfo.xml" 'this is always in the platform folder to sync with all computers

        If CurrentUsbState = AllowedUSB.MassStorage Then
            'Need to sync back to PC folder
            SetCpuPowerMode(CpuPowerMode.MaxPerformance)

            'USB is in MS state --- try to switch to ActiveSync state
            SwithUsbStateTo(AllowedUSB.ActiveSync)
            ' The user gets one chance to pull the device from the cradle. A second failed check
            ' cancels through the cleanup.
            If Not Directory.Exists(DeviceSyncFolder) Then
                bsMsgBox(Me, 698, "Please remove the handheld device from the cradle then select 'Ok'.", vbOKOnly)
            End If
            If Not Directory.Exists(DeviceSyncFolder) Then
                bsMsgBox(Me, 698, "Unable to start Direct USB sync with handheld device in the cradle. Canceling sync.", vbOKOnly)
                GoTo CleanupLbl
            End If
            ' Sync is refused when the transfer data file is the working data file itself, because
            ' the steps below delete the transfer file.
            If MstrBstransaFile.ToLower = gv.bsTransaXml.ToLower Then
                bsMsgBox(Me, 696, "Unable to peform sync. Platform folder used to transfer files is being used as the data folder.", vbOKOnly)
                GoTo CleanupLbl
            End If
            ' The folder is created if it is missing and then checked again, since creation can
            ' fail without throwing.
            If Not Directory.Exists(ActiveSyncFolder) Then Directory.CreateDirectory(ActiveSyncFolder)
            If Not Directory.Exists(ActiveSyncFolder) Then
                bsMsgBox(Me, 701, "Unable to create folder '" & ActiveSyncFolder & "'. Canceling sync.", vbOKOnly)
                GoTo CleanupLbl
            End If
        End If

        'If we are in MassStorage mode, delete only NEW files in the 'ActiveSyncFolder' otherwise delete the NEW files in the regular data folder
        If CurrentUsbState = AllowedUSB.MassStorage Then
            ' Leftover new files are cleared from the folder this mode uses, so earlier runs do
            ' not mix into this transfer.
            DeleteNewPlatformFiles(ActiveSyncFolder, True)
        Else
            DeleteAllNewFiles(False)
        End If

        'Delete old transfer files
        DeleteFile(MstrBstransaSentBackFile)
        DeleteFile(MstrRdrIntroFile)
        DeleteFile(MstrBstransaFile)

        'Make fresh rdrintro file
        CreateRdrIntroFile(True)
        'Create new transaction file with data for bar
        Dim AddFilesCreated As Boolean = CreateTransferFiles(UsbWoSend, SyncMustBeRestarted, True)

        If AddFilesCreated Then
            ' The transfer copy is deleted unless it is the working data file. The copy step below
            ' recreates it when needed.
            If MstrBstransaFile.ToLower <> gv.bsTransaXml.ToLower Then DeleteFile(MstrBstransaFile)
            ' The ready file must be gone because File.Copy below does not overwrite an existing
            ' file.
            DeleteFile(ReadyFile)

            'Put all needed files in platform folder for upload to PC
            If CurrentUsbState = AllowedUSB.MassStorage Then
                'Copy PC data back to 'ActiveSyncFolder' when the regular data folder is seperate
                If File.Exists(gv.bsTransaXml) Then
                    If gv.bsTransaXml.ToLower <> MstrBstransaFile.ToLower Then
                        File.Copy(gv.bsTransaXml, MstrBstransaFile)
                        If Not File.Exists(MstrBstransaFile) Then
                            bsMsgBox(Me, 702, "Unable to create data transfer file '" & MstrBstransaFile & "'. Canceling sync.", vbOKOnly)
                            GoTo CleanupLbl
                        End If
                    End If
                Else
                    Step2IsRequired = False
                End If
                'Copy PC intro to 'ActiveSyncFolder' when the regular data folder is seperate
                If gv.RdrIntro.ToLower <> MstrRdrIntroFile.ToLower Then File.Copy(gv.RdrIntro, MstrRdrIntroFile)
                If Not File.Exists(MstrRdrIntroFile) Then
                    bsMsgBox(Me, 702, "Unable to create RdrIntro file '" & MstrRdrIntroFile & "'. Canceling sync.", vbOKOnly)
                    GoTo CleanupLbl
                End If
                'In the normal mode the regular data folder is on the platform's ActiveSync folder
            Else
                ' In ActiveSync mode the transfer folder is the card path. The data file survives
                ' the deletion above only when it is the working data file, and step 2 depends on
                ' it being there.
                Step2IsRequired = File.Exists(MstrBstransaFile)
            End If
            'Copy the updated intro file into the platform folder to be copied over with the other stuff
            File.Copy(gv.RdrIntro, ReadyFile)

            ' Switching to mass storage exposes the transfer folder to the PC during the wait.
            If CurrentUsbState = AllowedUSB.MassStorage Then SwithUsbStateTo(AllowedUSB.MassStorage)

            ' This modal prompt blocks until the user confirms the PC sync is done. Everything
            ' after it reads what the PC left behind.
            bsMsgBox(Me, 699, "Make sure this handheld device is in the cradle. Once it is in the cradle, start the Sync on your PC." & vbNewLine & vbNewLine & _
                "Please do that NOW." & vbNewLine & vbNewLine & _
                "When done on the PC, press OK on this device.", vbOKOnly)

            ' The device switches back to ActiveSync to read the results, with the same two-chance
            ' check, this time on the transfer folder itself.
            If CurrentUsbState = AllowedUSB.MassStorage Then
                'Leave files in platform folder (waiting to be copied after pressing OK)
                'Make sure active sync is set up
                SwithUsbStateTo(AllowedUSB.ActiveSync)
                If Not Directory.Exists(ActiveSyncFolder) Then
                    bsMsgBox(Me, 698, "Please remove the handheld device from the cradle then select 'Ok'.", vbOKOnly)
                End If
                If Not Directory.Exists(ActiveSyncFolder) Then
                    bsMsgBox(Me, 698, "You must remove the handheld device from the cradle to continue, then select 'Ok'. Canceling sync.", vbOKOnly)
                    GoTo CleanupLbl
                End If
            End If
            'Reload from pc data
            Dim PcBstransaSentBackExist As Boolean = File.Exists(MstrBstransaSentBackFile)
            Dim AnyNewFilesRemaining As Boolean = AnyNewFilesExist()
            'No files were transferred to PC if the sync must be restarted and the data was not both required and saved back
            Dim NoFilesWereTransferred As Boolean = False
            ' Example: with SyncMustBeRestarted True, Step2IsRequired True and the marker present,
            ' the transfer counts as done. If Step2IsRequired is False, it counts as not done
            ' whether or not the marker exists. If SyncMustBeRestarted is False, it always counts
            ' as done.
            If SyncMustBeRestarted AndAlso Not (Step2IsRequired And PcBstransaSentBackExist) Then NoFilesWereTransferred = True

            ' The second argument is True only when the device was not in mass storage mode.
            If File.Exists(MstrUploadInfoFile) Then ProcessUploadInfo(MstrUploadInfoFile, CurrentUsbState <> AllowedUSB.MassStorage)
            ' The marker has already been read into PcBstransaSentBackExist, so it can be removed
            ' now.
            DeleteFile(MstrBstransaSentBackFile)
            ' Rollback path: files from the PC are discarded and the previous data is reloaded,
            ' with the given reason.
            If NoFilesWereTransferred Then
                'Reload old data and delete new data files
                If CurrentUsbState = AllowedUSB.MassStorage Then
                    DeleteNewPlatformFiles(ActiveSyncFolder, True)
                Else
                    DeleteAllNewFiles(False)
                End If
                Reload_New_Files(False, "inventory data was not picked up by the PC")
            Else
                If CurrentUsbState = AllowedUSB.MassStorage Then
                    ' PC results are moved from the platform folder into the working folder,
                    ' unless the two folders are the same.
                    If ActiveSyncFolder.ToLower <> gv.CardPath.ToLower Then MoveAllNewFilesToWorkingFolder(ActiveSyncFolder, True)
                End If
                ' The working file is deleted before File.Copy because Copy does not overwrite.
                ' The transfer copy is then removed.
                If MstrRdiFile.ToLower <> gv.RdiFile.ToLower Then
                    If File.Exists(MstrRdiFile) Then
                        DeleteFile(gv.RdiFile)
                        File.Copy(MstrRdiFile, gv.RdiFile)
                        File.Delete(MstrRdiFile)
                    End If
                End If
                Dim I As Integer
                'Do not send the work orders back that were just received from the pc or previously sent back
                For I = 0 To UsbWoSend.Count - 1
                    If Not gv.Preferences.WoAlreadySentBack.Contains(UsbWoSend(I)) Then
                        gv.Preferences.WoAlreadySentBack.Add(UsbWoSend(I))
                    End If
                Next
                Reload_New_Files(True, Nothing)
            End If
        Else
            bsMsgBox(Me, 696, "There was a problem creating the files to be picked up by your PC. Unable to continue.")
        End If

        'Clean up and delete all files from active sync and massstorage folders (gv.cardPath and platform\drarador)
        If CurrentUsbState = AllowedUSB.MassStorage Then DeleteNewPlatformFiles(ActiveSyncFolder, True) Else DeleteAllNewFiles(False)
CleanupLbl:
        ' Runs on every path, including cancellations. In mass storage mode the saved CPU mode and
        ' the original USB mode are restored.
        DeleteFile(ReadyFile)
        If CurrentUsbState = AllowedUSB.MassStorage Then
            SetCpuPowerMode(CpuMode)
            SwithUsbStateTo(CurrentUsbState)
        End If
    End Sub

    '------------------------------------------------------------------------------
    Public Sub SetToolsSendSyncMenu(ByVal ForceIt As Boolean)
        ' PickByMenu shows a submenu of sync methods. Every other setting shows a single "Sync"
        ' item with no children.
        Select Case gv.Preferences.SyncMenu
            Case SyncMethod.PickByMenu
                'If multiple transfer methods are supported, the 'Sync' menu creates a submenu 
                'that is displayed as "Sync using -- TcpIp  -  Active Sync/Direct USB  -  Email"
                If ForceIt Or mnuToolsSend.MenuItems.Count < 2 Then
                    mnuToolsSend.Text = "&Sync using"
                    mnuToolsSend.MenuItems.Clear()
                    mnuToolsSend.MenuItems.Add(mnuToolsSendTcpIp)
                    mnuToolsSend.MenuItems.Add(mnuToolsSendDirectUSB)
                    If gv.EmailSupported Then mnuToolsSend.MenuItems.Add(mnuToolsSendEmail)
                End If
            Case SyncMethod.TcpIp
                'If only one transfer method is supported, the 'Sync' menu displays as "Sync"
                mnuToolsSend.Text = "&Sync"
                If mnuToolsSend.MenuItems.Count > 0 Then mnuToolsSend.MenuItems.Clear()
            Case SyncMethod.Usb
                mnuToolsSend.Text = "&Sync"
                If mnuToolsSend.MenuItems.Count > 0 Then mnuToolsSend.MenuItems.Clear()
            Case SyncMethod.Email
                mnuToolsSend.Text = "&Sync"
                If mnuToolsSend.MenuItems.Count > 0 Then mnuToolsSend.MenuItems.Clear()
        End Select
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------------
    '   This sub controls weither the display is with a single Sync item or a Sync item and submenu for each type of sync
    '-------------------------------------------------------------------------------------------------------------------------------
    Private Sub mnuTools_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTools.Popup
        ' Runs every time the Tools menu opens, without forcing, so the mode check happens cheaply
        ' on each popup.
        SetToolsSendSyncMenu(False)
    End Sub

#End If

    '---------------------------------------------------------------------------------------------------------------------------
    Private Sub mnuToolsSendEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsSendEmail.Click
        ' Email_UseEmail is set to True only for the length of Send2 and then restored to its
        ' saved value. When email is not supported nothing is sent, but the status is still reset.
        If gv.EmailSupported Then
            Dim tmpSetting As Boolean = gv.Preferences.Email_UseEmail
            gv.Preferences.Email_UseEmail = True
            Send2()
            gv.Preferences.Email_UseEmail = tmpSetting
        End If
        SetStatus(Nothing, 0, True)
    End Sub

#If Not DATA_COLLECTOR_ONLY Then
    '----------------------------------------------------------------------------------------------------------------------------------
    '   USB COMM STATUS CODES
    '----------------------------------------------------------------------------------------------------------------------------------
    Enum DownloadStatus
        ''' <summary>
        ''' The values run in order from 0. The first five name stages of a download, and the
        ''' Canceled_ values name the ways it can stop early.
        ''' </summary>
        LookingForStartToken = 0
        StartTokenFound = 1
        Downloading = 2
        EndTokenFound = 3
        DownloadComplete = 4
        Canceled_ByUser = 5
        Canceled_ByServer = 6
        Canceled_ByTimeout = 7
        Canceled_ByError = 8
    End Enum

    ''' <summary>
    ''' The values run from 0 to 8 and name the outcomes of one read from the stream, including the
    ''' start and stop markers for multiple files.
    ''' </summary>
    Enum StreamReadStatus
        DataFound = 0
        StartFound = 1
        StopFound = 2
        ErrorFound = 3
        TimeOut = 4
        CanceledByUser = 5
        CanceledByServer = 6
        MultiFileStartFound = 7
        MultiFileStopFound = 8
    End Enum
#End If

End Class
End Namespace
