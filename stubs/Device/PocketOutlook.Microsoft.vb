' Stand-in for Microsoft.WindowsMobile.PocketOutlook (the Windows Mobile managed Pocket Outlook
' API), which no registry serves. Written from the program's calls only (sending mail). The
' message store is folders and files (see MailStore.vb): EmailMessage.Send(account) writes the
' message into <root>/<account>/Outbox/<n>/ as message.txt plus a copy of each attachment file.
' MessagingApplication.Synchronize leaves the Outbox as it is (there is no mail server) and only
' notes the time in <root>/<account>/sync.log.
Imports System.IO

Namespace Microsoft.WindowsMobile.PocketOutlook

    ''' <summary>A session on the message store.</summary>
    Public Class OutlookSession
        Implements IDisposable

        Private ReadOnly m_Accounts As EmailAccountCollection

        Public Sub New()
            m_Accounts = New EmailAccountCollection(Global.DeviceStubs.MailStore.AccountFolders())
        End Sub

        Public ReadOnly Property EmailAccounts() As EmailAccountCollection
            Get
                Return m_Accounts
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The e-mail accounts of the device.</summary>
    Public Class EmailAccountCollection
        Inherits System.Collections.ObjectModel.Collection(Of EmailAccount)

        Friend Sub New(ByVal folders As List(Of String))
            For Each f As String In folders
                Add(New EmailAccount(f))
            Next
        End Sub

        ''' <summary>The account of that name (any case), or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As EmailAccount
            Get
                For Each a As EmailAccount In Me
                    If String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) Then Return a
                Next
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>An e-mail account (a folder of the store).</summary>
    Public Class EmailAccount
        Friend ReadOnly Folder As String

        Friend Sub New(ByVal accountFolder As String)
            Folder = accountFolder
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileName(Folder)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>A person the message goes to.</summary>
    Public Class Recipient
        Private ReadOnly m_Name As String
        Private ReadOnly m_Address As String

        Public Sub New(ByVal name As String, ByVal address As String)
            m_Name = name
            m_Address = address
        End Sub

        Public Sub New(ByVal address As String)
            Me.New("", address)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Address() As String
            Get
                Return m_Address
            End Get
        End Property

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(m_Name) Then Return m_Address
            Return m_Name & " <" & m_Address & ">"
        End Function
    End Class

    Public Class RecipientCollection
        Inherits System.Collections.ObjectModel.Collection(Of Recipient)
    End Class

    ''' <summary>A file attached to a message.</summary>
    Public Class Attachment
        Private ReadOnly m_FileName As String

        Public Sub New(ByVal fileName As String)
            If fileName Is Nothing Then Throw New ArgumentNullException("fileName")
            m_FileName = fileName
        End Sub

        ''' <summary>The path of the attached file.</summary>
        Public ReadOnly Property FileName() As String
            Get
                Return m_FileName
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String
            Get
                Return Path.GetFileName(m_FileName)
            End Get
        End Property
    End Class

    Public Class AttachmentCollection
        Inherits System.Collections.ObjectModel.Collection(Of Attachment)
    End Class

    ''' <summary>An e-mail message to send.</summary>
    Public Class EmailMessage
        Public Subject As String = ""
        Public BodyText As String = ""
        Private ReadOnly m_To As New RecipientCollection
        Private ReadOnly m_Attachments As New AttachmentCollection

        Public ReadOnly Property [To]() As RecipientCollection
            Get
                Return m_To
            End Get
        End Property

        Public ReadOnly Property Attachments() As AttachmentCollection
            Get
                Return m_Attachments
            End Get
        End Property

        ''' <summary>Puts the message in the account's Outbox (a new numbered folder).</summary>
        Public Sub Send(ByVal account As EmailAccount)
            If account Is Nothing Then Throw New ArgumentNullException("account")
            Dim toList As New List(Of String)
            For Each r As Recipient In m_To
                toList.Add(r.ToString())
            Next
            Dim files As New List(Of String)
            Dim names As New List(Of String)
            For Each a As Attachment In m_Attachments
                If Not File.Exists(a.FileName) Then Throw New FileNotFoundException("Attachment not found.", a.FileName)
                files.Add(a.FileName)
                names.Add(a.DisplayName)
            Next
            Dim headers As New List(Of KeyValuePair(Of String, String))
            headers.Add(New KeyValuePair(Of String, String)("From", account.Name))
            headers.Add(New KeyValuePair(Of String, String)("To", String.Join("; ", toList.ToArray())))
            headers.Add(New KeyValuePair(Of String, String)("Subject", If(Subject, "")))
            headers.Add(New KeyValuePair(Of String, String)("Date", DateTime.Now.ToString("s")))
            headers.Add(New KeyValuePair(Of String, String)("Attachments", String.Join("; ", names.ToArray())))
            Global.DeviceStubs.MailStore.WriteMessage(Path.Combine(account.Folder, "Outbox"), headers, If(BodyText, ""), files)
        End Sub
    End Class

    ''' <summary>The messaging application of the device.</summary>
    Public NotInheritable Class MessagingApplication
        Private Sub New()
        End Sub

        ''' <summary>No mail server here: the Outbox stays as it is; the request is logged.</summary>
        Public Shared Sub Synchronize(ByVal account As EmailAccount)
            If account Is Nothing Then Throw New ArgumentNullException("account")
            File.AppendAllText(Path.Combine(account.Folder, "sync.log"), DateTime.Now.ToString("s") & " Synchronize" & ControlChars.Lf)
        End Sub
    End Class

End Namespace
