Option Explicit On 

Imports System.Runtime.InteropServices
Imports ppcomprxy = InTheHand.WindowsMobile.PocketOutlook

Namespace QuariTra
''' <summary>
''' PPcVsCe_Stuff collects platform-dependent helpers: a compile-time PlatformIsPPC constant, Pocket
''' Outlook email support, and tap-and-hold context menus for controls. EmailAvailable only probes
''' whether an Outlook session can be opened. SendByEmail reads the address pair from gv.Preferences
''' and lets fMain.OkToSendByEmail veto the send. It then picks an account, builds a message with
''' the gv.bsTransaXml attachment, sends it and synchronizes when a connection exists. For menus,
''' HookAllControls or HookOneControl attaches the one shared mousedelegate to controls that have a
''' ContextMenu. ControlMouseDown then asks the shell gesture recognizer whether the tap became a
''' hold, and the Unhook methods detach that same delegate.
''' </summary>
Public Class PPcVsCe_Stuff
    '   ---------------------------------------------------------------
    '   Summary of Differences between PPC vs CE builds of Bar|Scan:
    '
    '   All differences are within Bar|Scan classes, Sub Main() exists
    '   ONLY in Main.vb. Differences in Main should always be the same
    '   in both builds. There are different Project wide defines that
    '   declare a constant in the PPcVsCe_Stuff class. The value of the
    '   constant is used in 'If' blocks to "cut out the correct code.
    '
    '   Chief differences between CE and PPC builds are in areas of :
    '   Panels vs MessageBoxes
    '   "Tables" Custom vs Data.DataGrid (tables association removed)
    '   Availability of Email objects, person/appointment pickers
    '   Presence of Custom Scrollbars and labels
    '
    '   In theory both CE and PPC use orientation agnostic columns/rows
    '   layout of controls on panels, but PPC was tested in VGA and CE in NVGA
    '
    '   Unfortunately the assemblys MAX file has to be hand edited between
    '   releases to have components only release software that the device is 
    '   being build for. Specifically the Panels stuff.
    '
    '   In order to make PPC an datagrid into am NETCF 1.1 executable the 
    '   An manual edit to the generated .vb forms codefile is also needed to
    '   change the references from system.windows.forms.datagrid to
    '   System.Windows.Forms.DataGrid.dll (NETCF1.1 oddity). However
    '   System.Windows.Forms.DataGrid.dll is flagged as a PPC only DLL
    '   Bar|Scan.vbproj files (both v 7.0 and 7.1) will have to be edited to 
    '   remove PPC only flag - PLEASE REMEMBER TO PUT IT BACK FOR
    '   PPC ONLY BUILDS !!!!!!
    '---------------------------------------------------------------------
    '   Casing for the Constants like PPOC means that their Type is
    '   the same as VB macros (and generally also #define in C)
#If PPOC Then
    '   PPOC Version of Bar|Scan does not have the Custom Tables classes 
    '   it uses Data.DataGrid classes instead, associations with different
    '   Tables controls no longer working, just use the .Rows.Count method

    Public Const PlatformIsPPC As Boolean = True

#Else
    ''' <summary>
    ''' Because this is a Const and not a #If symbol, code in ordinary If blocks that test it must
    ''' still compile in both builds, even though only one branch ever runs.
    ''' </summary>
    Public Const PlatformIsPPC As Boolean = False
#End If

#Region "Handles PPC right mouse * Remove this region if you don't want PPC right mouse working * "
    '
    '   Handle PPC right mouse button support for RadioButtons and Commandbuttons 
    '   with Context Menus. For buttons with context menus handle context menu
    '   show within button mouse down events. There always has to be a
    '   way of selecting the button, either by tapping it using the RadioButton
    '   Group or the buttons themselves. Optionally you may include  a text label
    '   on the button form to extend permanent clue "use right mouse for options"
    '   There are no context menus for comboboxes. The labels rarely have
    '   context menus although that could probably be programmed in.

    'Structure to hold win32 call data
    Structure SHRGINFO
        ''' <summary>
        ''' Callers always set 20 here, which is five 4-byte fields on a 32-bit device; the field
        ''' order must match the native structure because it is passed ByRef to SHRecognizeGesture.
        ''' </summary>
        Dim cbSize As Integer
        ''' <summary>
        ''' Window of the control being tested; MouseHookIsValid passes a zero handle,
        ''' ControlMouseDown passes the tapped control's handle.
        ''' </summary>
        Dim hwndClient As IntPtr
        ''' <summary>
        ''' Tap point in the control's client coordinates, copied from MouseEventArgs X and Y.
        ''' </summary>
        Dim ptDownx As Integer
        Dim ptDowny As Integer
        Dim dwFlags As Integer
    End Structure
    'External declaration of the shell tap-and-hold gesture recognizer
    Private Declare Function SHRecognizeGesture Lib "aygshell.dll" Alias "SHRecognizeGesture" (ByRef shrg As SHRGINFO) As Integer
    ''' <summary>
    ''' One shared delegate instance is used everywhere, so RemoveHandler detaches exactly what
    ''' AddHandler attached; hooking the same control twice attaches it twice and then needs two
    ''' unhooks.
    ''' </summary>
    Private Shared mousedelegate As New System.Windows.Forms.MouseEventHandler(AddressOf ControlMouseDown)
#End Region

    ''' <summary>
    ''' Returns True only when both creating the session and reading its version succeed; any
    ''' exception on either step yields False.
    ''' </summary>
    Shared Function EmailAvailable() As Boolean
        'Can we access email by attempting to access outlook object
        'Trap errors if problems trying to access Email (as pertinent to the DraraDor Project)
        'If it fails, then there is no point in trying to send or receive EMails
        Dim olSession As ppcomprxy.OutlookSession = Nothing
        EmailAvailable = False
        Try
            olSession = New ppcomprxy.OutlookSession
            ' Reading the version forces a real call into the session, so a session that
            ' constructs but cannot be used is caught here.
            Dim MajorVersion As Integer = olSession.OutlookVersion.Major
            EmailAvailable = True
        Catch ex As Exception
            EmailAvailable = False
        End Try
        ' Disposal sits after the Try so it runs on both paths; olSession is still Nothing if the
        ' constructor itself threw.
        If Not olSession Is Nothing Then
            olSession.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Unlike the other members this is an instance method. It returns True once Send succeeds,
    ''' even if the message only reaches the Outbox, and False on veto, session failure, no usable
    ''' account or message failure.
    ''' </summary>
    Function SendByEmail() As Boolean
        'Send by email the bsTransaction.xml file
        SendByEmail = False
        Dim SendFrom As String = "", SendTo As String = "", FromType As String, fReturn As Boolean = True
        ' FromType records which preference pair was chosen, so OkToSendByEmail sees both the
        ' addresses and their source.
        If gv.Preferences.Email_UseCusEmailAccounts Then
            SendFrom = gv.Preferences.Email_CusSendFrom
            SendTo = gv.Preferences.Email_CusSendTo
            FromType = "Custom"
        Else
            SendFrom = gv.Preferences.Email_DftSendFrom
            SendTo = gv.Preferences.Email_DftSendTo
            FromType = "Default"
        End If

        ' No Outlook objects exist yet, so returning here needs no cleanup.
        If Not fMain.OkToSendByEmail(SendFrom, SendTo, FromType) Then
            Return False
        End If

        'Get an Outlook instance
        Dim olSession As ppcomprxy.OutlookSession = Nothing
        Dim olRecipient As ppcomprxy.Recipient = Nothing
        Dim olAccount As ppcomprxy.EmailAccount = Nothing
        Dim olMessage As ppcomprxy.EmailMessage = Nothing
        Dim olAttachment As ppcomprxy.Attachment = Nothing
        Try
            olSession = New ppcomprxy.OutlookSession
            ' The display name is fixed; only the address comes from preferences.
            olRecipient = New ppcomprxy.Recipient("DraraDor Administrator", SendTo)
        Catch ex As Exception
            bsMsgBox(Nothing, 302, "Unable to properly access the Pocket Outlook session or create Email message. The problem was as follows:" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

        'To send an email use the first account not called 'ActiveSync'
        For Each co As ppcomprxy.EmailAccount In olSession.EmailAccounts
            If co.Name <> "ActiveSync" Then
                olAccount = co
                Exit For
            End If
        Next
        If olAccount Is Nothing Then
            bsMsgBox(Nothing, 237, "There is no Email account that Bar|Scan can use to send Email. It cannot use the default ActiveSync account. Please create an account. Unable to send Email.")
            ' SendByEmail was already set to False, so this exit reports failure.
            olSession.Dispose()
            Exit Function
        End If

        'Create the email
        'Attachment is ALWAYS most recent bsTransaction.xml
        Try
            ' The message is created directly in the account's Outbox, which is why the Catch
            ' below deletes it on failure.
            olMessage = CType(olAccount.Outbox.AddNew(), ppcomprxy.EmailMessage)
            olAttachment = New ppcomprxy.Attachment(gv.bsTransaXml)
            ' Time parts use hyphens instead of colons, e.g. 14:05:09 becomes "T14-05-09" after
            ' the date.
            olMessage.Subject = "DraraDor Inventory file: " & gv.DeviceID & ": " & Now.ToString("yyyy-MM-ddTHH-mm-ss")
            olMessage.BodyText = "This is an inventory file to be used by Bar|Scan. Please do not remove or rename any attachments."
            olMessage.To.Add(olRecipient)
            olMessage.Attachments.Add(olAttachment)
            olMessage.Send(olAccount)
            ' Success is recorded before the connection check, so a message left queued in the
            ' Outbox still counts as sent.
            SendByEmail = True
        Catch ex As Exception
            If Not olMessage Is Nothing Then
                ' Removes the partly built message so it is not left in the Outbox.
                olMessage.Delete()
            End If
            bsMsgBox(Nothing, 302, "Unable to create Email message. The problem was as follows:" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            ' Skips synchronizing and the status messages, but still reaches disposal; the result
            ' stays False.
            GoTo CloseSession
        End Try

        ' With at least one active connection the account is synchronized at once; otherwise the
        ' message only waits in the Outbox.
        If InTheHand.WindowsMobile.Status.SystemState.ConnectionsCount > 0 Then
            'If we are connected, email gets dispatched immediately
            '(Even if sometimes it seems to get stuck in Outbox !!)
            ppcomprxy.MessagingApplication.Synchronize(olAccount)
            bsMsgBox(Nothing, 305, "Email sent using account '" & olAccount.Name & "'.")
        Else
            bsMsgBox(Nothing, 301, "The handheld is not connected so the inventory file has been placed in the '" & olAccount.Name & "' Outbox.")
        End If
' Reached both by the normal path and by the GoTo from a failed message build.
CloseSession:
        olSession.Dispose()

    End Function

    ''' <summary>
    ''' Walks the tree depth first and recurses into every control, with or without a menu, so
    ''' nested controls are hooked too. A control that gets a ContextMenu later is missed and needs
    ''' HookOneControl.
    ''' </summary>
    Shared Sub HookAllControls(ByVal thecontrols As Control.ControlCollection)
        'Method hooks into all controls, should be called from form_shown
        'It runs recursively through control tree
        Dim ctl As Control
        For Each ctl In thecontrols
            If Not ctl.ContextMenu Is Nothing Then
                AddHandler ctl.MouseDown, mousedelegate
            End If
            HookAllControls(ctl.Controls)
        Next
    End Sub
    ''' <summary>
    ''' Mirrors HookAllControls. A control whose ContextMenu was set to Nothing after hooking is
    ''' skipped here and keeps its handler.
    ''' </summary>
    Shared Sub UnHookAllControls(ByVal thecontrols As Control.ControlCollection)
        'Method unhooks all controls, should be called from form_closing
        'It runs recursively through control tree
        Dim ctl As Control
        For Each ctl In thecontrols
            If Not ctl.ContextMenu Is Nothing Then
                RemoveHandler ctl.MouseDown, mousedelegate
            End If
            UnHookAllControls(ctl.Controls)
        Next
    End Sub
    ''' <summary>
    ''' Uses the same ContextMenu test and shared delegate as HookAllControls, so UnHookOneControl
    ''' can reverse it.
    ''' </summary>
    Shared Sub HookOneControl(ByVal thecontrol As Control)
        'Method hooks into just one control, for use on dynamically manipulated controls
        If Not thecontrol.ContextMenu Is Nothing Then
            AddHandler thecontrol.MouseDown, mousedelegate
        End If
    End Sub
    Shared Sub UnHookOneControl(ByVal thecontrol As Control)
        'Method unhooks just one control, for use on dynamically manipulated controls
        If Not thecontrol.ContextMenu Is Nothing Then
            RemoveHandler thecontrol.MouseDown, mousedelegate
        End If
    End Sub
    ''' <summary>
    ''' Returns True whenever the native call can be made at all, whatever gesture result it gives.
    ''' An exception, such as aygshell.dll or its entry point not loading, gives False.
    ''' </summary>
    Shared Function MouseHookIsValid() As Boolean
        'Determines if mouse to context menu hook should work or be bypassed
        Dim ReturnCode As Integer = 0
        Dim RGInfo As New SHRGINFO
        RGInfo.cbSize = 20
        ' A zero handle and point make this a pure call test; no real control or tap is involved.
        RGInfo.hwndClient = Nothing
        RGInfo.dwFlags = 3
        RGInfo.ptDownx = 0
        RGInfo.ptDowny = 0
        Try
            ReturnCode = SHRecognizeGesture(RGInfo)
            MouseHookIsValid = True
        Catch ex As Exception
            MouseHookIsValid = False
            ReturnCode = 0
        End Try
    End Function
    ''' <summary>
    ''' Runs on every mouse down of a hooked control. SHRecognizeGesture follows the stylus from the
    ''' tap point, and the menu opens only when the call returns 1000. An exception is mapped to 0,
    ''' so no menu is shown.
    ''' </summary>
    Shared Sub ControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'Handles right mouse calls to context menus for mouse/text entry controls
        Dim ctl As Control = CType(sender, Control)
        MouseHookIsValid()
        ' Checked again because the menu may have been removed after the control was hooked.
        If Not ctl.ContextMenu Is Nothing Then
            'Has an ContextMenu
            Dim ReturnCode As Integer = 0
            Dim RGInfo As New SHRGINFO
            RGInfo.cbSize = 20
            RGInfo.hwndClient = ctl.Handle
            RGInfo.dwFlags = 3
            RGInfo.ptDownx = e.X
            RGInfo.ptDowny = e.Y
            Try
                ReturnCode = SHRecognizeGesture(RGInfo)
            Catch ex As Exception
                ReturnCode = 0
            End Try
            If ReturnCode = 1000 Then
                ' The point is relative to ctl, the same coordinate space as e.X and e.Y, so the
                ' menu opens where the stylus went down.
                ctl.ContextMenu.Show(ctl, New System.Drawing.Point(e.X, e.Y))
            End If
        End If
    End Sub

End Class
End Namespace
