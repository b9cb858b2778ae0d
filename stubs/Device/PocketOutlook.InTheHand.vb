' Stand-in for InTheHand.WindowsMobile.PocketOutlook (In The Hand's Pocket Outlook library), which
' no registry serves. Written from the program's calls only (reading the inbox). The message store
' is folders and files (see MailStore.vb): the messages of EmailAccount.Inbox are the folders
' <root>/<account>/Inbox/<n>/, each with message.txt (Subject, Date, optional "Read: yes" and
' "DownloadState: Partial" headers) and its attachment files, so the inbox can be filled by hand.
' EmailMessage.Delete moves the message folder to <root>/<account>/Deleted/.
Imports System.IO

Namespace InTheHand.WindowsMobile.PocketOutlook

    ''' <summary>How much of a message has been downloaded.</summary>
    Public Enum DownloadState
        Complete = 0
        [Partial] = 1
        HeaderOnly = 2
    End Enum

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
        Private ReadOnly m_Folder As String

        Friend Sub New(ByVal accountFolder As String)
            m_Folder = accountFolder
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileName(m_Folder)
            End Get
        End Property

        ''' <summary>The account's Inbox as it is on disk now.</summary>
        Public ReadOnly Property Inbox() As MessageFolder
            Get
                Return New MessageFolder(Path.Combine(m_Folder, "Inbox"), Path.Combine(m_Folder, "Deleted"))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The messages of one mail folder, oldest-numbered first.</summary>
    Public Class MessageFolder
        Inherits System.Collections.ObjectModel.Collection(Of EmailMessage)

        Friend Sub New(ByVal folder As String, ByVal deletedFolder As String)
            For Each d As String In Global.DeviceStubs.MailStore.MessageFolders(folder)
                Add(New EmailMessage(d, deletedFolder))
            Next
        End Sub
    End Class

    ''' <summary>A received message (a message folder).</summary>
    Public Class EmailMessage
        Private ReadOnly m_Folder As String
        Private ReadOnly m_DeletedFolder As String
        Private ReadOnly m_Headers As Dictionary(Of String, String)
        Private ReadOnly m_Body As String

        Friend Sub New(ByVal messageFolder As String, ByVal deletedFolder As String)
            m_Folder = messageFolder
            m_DeletedFolder = deletedFolder
            Dim body As String = Nothing
            m_Headers = Global.DeviceStubs.MailStore.ReadMessage(messageFolder, body)
            m_Body = body
        End Sub

        Private Function Header(ByVal name As String) As String
            Dim v As String = Nothing
            If m_Headers.TryGetValue(name, v) Then Return v
            Return ""
        End Function

        Public ReadOnly Property Subject() As String
            Get
                Return Header("Subject")
            End Get
        End Property

        Public ReadOnly Property BodyText() As String
            Get
                Return m_Body
            End Get
        End Property

        ''' <summary>True when message.txt says "Read: yes" (or true, 1).</summary>
        Public ReadOnly Property Read() As Boolean
            Get
                Dim v As String = Header("Read").ToLowerInvariant()
                Return v = "yes" OrElse v = "true" OrElse v = "1"
            End Get
        End Property

        ''' <summary>The Date header, else the time message.txt (or the folder) was last written.</summary>
        Public ReadOnly Property LastModified() As DateTime
            Get
                Dim d As DateTime
                If DateTime.TryParse(Header("Date"), d) Then Return d
                Dim f As String = Path.Combine(m_Folder, Global.DeviceStubs.MailStore.MessageFile)
                If File.Exists(f) Then Return File.GetLastWriteTime(f)
                Return Directory.GetLastWriteTime(m_Folder)
            End Get
        End Property

        ''' <summary>Complete unless message.txt names another state ("DownloadState: Partial").</summary>
        Public ReadOnly Property DownloadState() As DownloadState
            Get
                Dim v As String = Header("DownloadState")
                For Each n As String In [Enum].GetNames(GetType(DownloadState))
                    If String.Equals(n, v, StringComparison.OrdinalIgnoreCase) Then
                        Return CType([Enum].Parse(GetType(DownloadState), n), DownloadState)
                    End If
                Next
                Return PocketOutlook.DownloadState.Complete
            End Get
        End Property

        Public ReadOnly Property Attachments() As AttachmentCollection
            Get
                Dim c As New AttachmentCollection
                For Each f As String In Global.DeviceStubs.MailStore.AttachmentFiles(m_Folder)
                    c.Add(New Attachment(f))
                Next
                Return c
            End Get
        End Property

        ''' <summary>Moves the message folder to the account's Deleted folder.</summary>
        Public Sub Delete()
            If Not Directory.Exists(m_Folder) Then Return
            Dim target As String = Global.DeviceStubs.MailStore.NewMessageFolder(m_DeletedFolder)
            Directory.Delete(target)
            Directory.Move(m_Folder, target)
        End Sub
    End Class

    ''' <summary>An attachment of a received message (a file of its folder).</summary>
    Public Class Attachment
        Private ReadOnly m_File As String

        Friend Sub New(ByVal file As String)
            m_File = file
        End Sub

        ''' <summary>The attachment's file name.</summary>
        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileName(m_File)
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return CInt(New FileInfo(m_File).Length)
            End Get
        End Property

        ''' <summary>The attachment's content, read into memory (seekable; the file is not held open).</summary>
        Public ReadOnly Property AttachmentData() As Stream
            Get
                Return New MemoryStream(File.ReadAllBytes(m_File), False)
            End Get
        End Property

        ''' <summary>Writes the attachment to a file.</summary>
        Public Sub Save(ByVal fileName As String)
            File.Copy(m_File, fileName, True)
        End Sub
    End Class

    Public Class AttachmentCollection
        Inherits System.Collections.ObjectModel.Collection(Of Attachment)
    End Class

End Namespace
