Imports System.Runtime.InteropServices
Imports Microsoft.WindowsMobile.PocketOutlook

Namespace TeltaLio
    ''' <summary>
    ''' Pocket PC helpers that mail the inventory file through Pocket Outlook and open a control's
    ''' ContextMenu on tap-and-hold by passing stylus-down positions to SHRecognizeGesture.
    ''' </summary>
    Public Class PPcVsCe_Stuff

        Public Const PlatformIsPPC As Boolean = True
        ''' <summary>
        ''' Passed by reference to SHRecognizeGesture; it holds five 4-byte fields on this 32-bit
        ''' platform, which is why callers set cbSize to 20.
        ''' </summary>
        Public Structure SHRGINFO
            Dim cbSize As Integer
            Dim hwndClient As System.IntPtr
            Dim ptDownx As Integer
            Dim ptDowny As Integer
            Dim dwFlags As Integer
        End Structure

        <DllImport("aygshell.dll")> Private Shared Function SHRecognizeGesture(ByRef shrg As SHRGINFO) As Integer
        End Function

        '~~~>****************************************************************************
        Private Shared mousedelegate As New System.Windows.Forms.MouseEventHandler( _
                                         AddressOf ControlMouseDown)
        '~~~>****************************************************************************

        Public Shared Function EmailAvailable() As Boolean
            ' Availability is probed by constructing an OutlookSession, and any exception means
            ' False. The session is disposed in both cases, so nothing stays open after the check.
            Dim olSess As OutlookSession = Nothing
            Dim bResult As Boolean = False

            '<
            ' Purpose: Determine if PIM and Email are available in this handheld.
            ' Calls:   None
            ' Forms:    None
            ' Modules:  None
            ' Tables:   None
            '>
            Try
                olSess = New OutlookSession()
                bResult = True
            Catch ex As Exception
                bResult = False
            End Try

            If Not (olSess Is Nothing) Then
                olSess.Dispose()
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unlike the other members, this is an instance method. It returns True only when the
        ''' message was created and handed to the account by Send. False covers a refused address
        ''' check, a failed session, no usable account or a failed send, and each case is reported
        ''' to the user with its own bsMsgBox number.
        ''' </summary>
        Public Function SendByEmail() As Boolean
            Dim bResult As Boolean = False
            Dim strSendFrom As String = ""
            Dim strSendTo As String = ""
            Dim strEmailAddress As String
            Dim thisAccount As EmailAccount
            Dim theAccount As EmailAccount
            Dim anEmailMessage As EmailMessage = Nothing
            Dim anAttachment As Attachment = Nothing
            Dim aRecipient As Recipient
            Dim olSess As OutlookSession
            Dim bOkToSendMail As Boolean
            Dim bCanUsePcSync As Boolean = True

            '<
            ' Purpose: Send the inventory file by Email.
            '
            ' Calls:    bsMsgBox, LogErr
            '           Recipient.New
            '           InTheHand.WindowsMobile.Status.SystemState.ConnectionsCount
            ' Forms:    None
            ' Modules:  None
            ' Tables:   None
            '>
            If gv.Preferences.Email_UseCusEmailAccounts Then
                ' The custom pair replaces the default pair as a whole; strEmailAddress only
                ' labels which pair was used when passed to fMain.OkToSendByEmail.
                strSendFrom = gv.Preferences.Email_CusSendFrom
                strSendTo = gv.Preferences.Email_CusSendTo
                strEmailAddress = "Custom"
            Else
                strSendFrom = gv.Preferences.Email_DftSendFrom
                strSendTo = gv.Preferences.Email_DftSendTo
                strEmailAddress = "Default"
            End If

            ' If the check refuses, nothing has been created yet, so returning directly needs no
            ' cleanup.
            bOkToSendMail = fMain.OkToSendByEmail(strSendFrom, strSendTo, strEmailAddress)
            If Not bOkToSendMail Then
                Return False
            End If

            olSess = Nothing
            aRecipient = Nothing
            theAccount = Nothing
            anEmailMessage = Nothing
            anAttachment = Nothing

            Try
                olSess = New OutlookSession()
                ' The recipient is built inside the same Try, so a failure here is reported under
                ' the same 302 message as a failed session.
                aRecipient = New Recipient("DraraDor Administrator", strSendTo)
            Catch exOlook As Exception
                LogErr(exOlook)
                bsMsgBox(Nothing, 302,
                         "Unable to properly access the Pocket Outlook session or create Email " &
                         "message. The problem was as follows:" & ControlChars.CrLf &
                         exOlook.Message, MsgBoxStyle.Critical)
                Return False
            End Try

            ' Find an email account. If found and it is not ActiveSync, we know we have an account
            ' that can be used.
            For Each thisAccount In olSess.EmailAccounts
                ' Takes the first account, in the order EmailAccounts returns them, whose name is
                ' not "ActiveSync"; when there are several other accounts, that order decides
                ' which one sends.
                If Not thisAccount.Name = "ActiveSync" Then
                    theAccount = thisAccount
                    Exit For
                End If
            Next
            If theAccount Is Nothing Then
                bsMsgBox(Nothing, 910, "There is no Email account that Bar|Scan can use to send Email. It cannot use the default ActiveSync account. Please create an account. Unable to send Email.")
                olSess.Dispose()
                Return False
            End If

            'An Email account was found, create the message.
            Try
                anEmailMessage = New EmailMessage()
                ' Attaches the file at the path held in gv.bsTransaXml.
                anAttachment = New Attachment(gv.bsTransaXml)

                ' The subject carries the device ID and the current local time, with dashes in
                ' place of colons between the time parts.
                anEmailMessage.Subject = "DraraDor Inventory file: " & gv.DeviceID & ": " & _
                         Now.ToString("yyyy-MM-ddThh-mm-ss")

                anEmailMessage.BodyText = "This is an inventory file to be used by Bar|Scan. Please do not remove " & _
                        "or rename any attachments."
                anEmailMessage.To.Add(aRecipient)
                anEmailMessage.Attachments.Add(anAttachment)
                ' Send hands the message to the chosen account; whether it leaves the device now
                ' depends on the connection check below.
                anEmailMessage.Send(theAccount)

                bResult = True
            Catch exEmail As Exception
                LogErr(exEmail)
                anEmailMessage = Nothing
                bsMsgBox(Nothing, 302,
                         "Unable to create Email message. The problem was as follows:" & ControlChars.CrLf &
                         exEmail.Message, MsgBoxStyle.Critical)
                ' On failure bResult stays False, and the jump skips the connection check and its
                ' success messages, going straight to disposing the session.
                GoTo Clean_Up
            End Try

            ' With at least one active connection, a synchronize of the account is started;
            ' otherwise the message stays in that account's Outbox until a later synchronize.
            If InTheHand.WindowsMobile.Status.SystemState.ConnectionsCount > 0 Then
                MessagingApplication.Synchronize(theAccount)
                bsMsgBox(Nothing, 915, "Email sent using account '" & theAccount.Name & "'.")
            Else
                bsMsgBox(Nothing, 920, "The handheld is not connected so the inventory file has been placed in the '" & _
                    theAccount.Name & "' Outbox.")
            End If

Clean_Up:
            ' Reached by both the success path and the GoTo; the earlier Return False paths leave
            ' before this point.
            olSess.Dispose()
            Return bResult

        End Function

        ''' <summary>
        ''' Checks whether SHRecognizeGesture can be called at all. A call with no window and point
        ''' 0,0 either returns, giving True, or throws, for example when aygshell.dll or the entry
        ''' point cannot be loaded, giving False. The gesture result itself is not used.
        ''' </summary>
        Public Shared Function MouseHookIsValid() As Boolean
            Dim res As Integer = 0
            MouseHookIsValid = False
            Try
                Dim shrg As SHRGINFO
                shrg.cbSize = 20
                shrg.hwndClient = IntPtr.Zero
                ' Same flag value as ControlMouseDown, so the probe uses the same call shape.
                shrg.dwFlags = 1 Or 2
                shrg.ptDownx = 0
                shrg.ptDowny = 0
                res = SHRecognizeGesture(shrg)
                MouseHookIsValid = True
            Catch ex As Exception
                MouseHookIsValid = False
                res = 0
            End Try
        End Function

        ''' <summary>
        ''' Walks the whole control tree recursively, so children are reached even when their parent
        ''' has no ContextMenu. Only controls that have a ContextMenu at the time of the call are
        ''' hooked. Calling it twice attaches the handler twice, and ControlMouseDown then runs
        ''' twice per tap.
        ''' </summary>
        Public Shared Sub HookAllControls(ByVal thecontrols As System.Windows.Forms.Control.ControlCollection)
            For Each ctl As System.Windows.Forms.Control In thecontrols
                If Not (ctl.ContextMenu Is Nothing) Then
                    '  try to hook below
                    AddHandler ctl.MouseDown, mousedelegate
                End If
                HookAllControls(ctl.Controls)
            Next
        End Sub

        ''' <summary>
        ''' Mirror of HookAllControls; each control is matched on its current ContextMenu, not on
        ''' its state at hook time.
        ''' </summary>
        Public Shared Sub UnHookAllControls(ByVal thecontrols As System.Windows.Forms.Control.ControlCollection)
            For Each ctl As System.Windows.Forms.Control In thecontrols
                If Not (ctl.ContextMenu Is Nothing) Then
                    RemoveHandler ctl.MouseDown, mousedelegate
                End If
                UnHookAllControls(ctl.Controls)
            Next
        End Sub


        ''' <summary>
        ''' Single-control form of HookAllControls, without recursion into child controls.
        ''' </summary>
        Public Shared Sub HookOneControl(ByVal thecontrol As System.Windows.Forms.Control)
            If Not (thecontrol.ContextMenu Is Nothing) Then
                '  try to hook below
                AddHandler thecontrol.MouseDown, mousedelegate
            End If
        End Sub

        Public Shared Sub UnHookOneControl(ByVal thecontrol As System.Windows.Forms.Control)
            If Not (thecontrol.ContextMenu Is Nothing) Then
                RemoveHandler thecontrol.MouseDown, mousedelegate
            End If
        End Sub

        ''' <summary>
        ''' Runs on every stylus-down on a hooked control. It passes the control's window and the
        ''' down point, in the control's own coordinates, to SHRecognizeGesture. The ContextMenu is
        ''' shown at that same point only when the result is 1000; 0, which is also used when the
        ''' call throws, and any other result leave the tap alone.
        ''' </summary>
        Public Shared Sub ControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim ThisControl As System.Windows.Forms.Control = CType(sender, System.Windows.Forms.Control)
            ' Re-checked here because the menu may have been removed after the control was hooked.
            If Not (ThisControl.ContextMenu Is Nothing) Then
                Dim res As Integer = 0

                Dim shrg As SHRGINFO
                shrg.cbSize = 20
                shrg.hwndClient = ThisControl.Handle
                shrg.dwFlags = 1 Or 2
                shrg.ptDownx = e.X
                shrg.ptDowny = e.Y

                Try
                    res = SHRecognizeGesture(shrg)
                Catch ex As Exception
                    res = 0
                End Try

                If res = 1000 Then
                    ThisControl.ContextMenu.Show(ThisControl, New System.Drawing.Point(e.X, e.Y))
                End If
            End If
        End Sub
    End Class
End Namespace
