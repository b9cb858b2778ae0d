' Stand-in for the handheld's Pocket Outlook message store, shared by the two PocketOutlook
' stand-ins (Microsoft.WindowsMobile.PocketOutlook, InTheHand.WindowsMobile.PocketOutlook), which
' no registry serves. The store is plain folders and files under a root folder (environment
' variable BARSCAN_MAILROOT, default /tmp/barscan/mail):
'   <root>/<account>/                 each subfolder is an account ("ActiveSync" is made when
'                                     there is none)
'   <root>/<account>/Outbox/<n>/      a message sent through that account
'   <root>/<account>/Inbox/<n>/       a received message (fill by hand)
'   <root>/<account>/Deleted/<n>/     an inbox message the program deleted
' A message folder holds message.txt and one file per attachment. message.txt is header lines
' "Name: value" (From, To, Subject, Date, and for inbox messages optionally Read: yes and
' DownloadState: Partial), an empty line, then the body.
Imports System.IO
Imports System.Text

Namespace DeviceStubs

    Friend Module MailStore

        Public Const MessageFile As String = "message.txt"
        Public Const DefaultAccount As String = "ActiveSync"

        Public Function Root() As String
            Dim p As String = Environment.GetEnvironmentVariable("BARSCAN_MAILROOT")
            If String.IsNullOrEmpty(p) Then p = "/tmp/barscan/mail"
            Directory.CreateDirectory(p)
            Return p
        End Function

        ''' <summary>The account folders, sorted by name; makes the default account when there is none.</summary>
        Public Function AccountFolders() As List(Of String)
            Dim r As String = Root()
            Dim list As New List(Of String)(Directory.GetDirectories(r))
            If list.Count = 0 Then
                Dim d As String = Path.Combine(r, DefaultAccount)
                Directory.CreateDirectory(Path.Combine(d, "Inbox"))
                Directory.CreateDirectory(Path.Combine(d, "Outbox"))
                list.Add(d)
            End If
            list.Sort(StringComparer.OrdinalIgnoreCase)
            Return list
        End Function

        ''' <summary>The message folders of a mail folder: numbered ones in number order, then the rest by name.</summary>
        Public Function MessageFolders(ByVal mailFolder As String) As List(Of String)
            Dim list As New List(Of String)
            If Directory.Exists(mailFolder) Then list.AddRange(Directory.GetDirectories(mailFolder))
            list.Sort(AddressOf CompareMessageFolders)
            Return list
        End Function

        Private Function CompareMessageFolders(ByVal a As String, ByVal b As String) As Integer
            Dim na, nb As Long
            Dim ia As Boolean = Long.TryParse(Path.GetFileName(a), na)
            Dim ib As Boolean = Long.TryParse(Path.GetFileName(b), nb)
            If ia AndAlso ib Then Return na.CompareTo(nb)
            If ia Then Return -1
            If ib Then Return 1
            Return StringComparer.OrdinalIgnoreCase.Compare(Path.GetFileName(a), Path.GetFileName(b))
        End Function

        ''' <summary>Creates and returns the next numbered message folder of a mail folder.</summary>
        Public Function NewMessageFolder(ByVal mailFolder As String) As String
            Directory.CreateDirectory(mailFolder)
            Dim n As Long = 0
            For Each d As String In Directory.GetDirectories(mailFolder)
                Dim k As Long
                If Long.TryParse(Path.GetFileName(d), k) AndAlso k > n Then n = k
            Next
            Do
                n += 1
                Dim d As String = Path.Combine(mailFolder, n.ToString())
                If Not Directory.Exists(d) Then
                    Directory.CreateDirectory(d)
                    Return d
                End If
            Loop
        End Function

        ''' <summary>Writes message.txt and copies the attachments into a new message folder.</summary>
        Public Function WriteMessage(ByVal mailFolder As String, ByVal headers As List(Of KeyValuePair(Of String, String)), _
                                     ByVal body As String, ByVal attachmentFiles As List(Of String)) As String
            Dim d As String = NewMessageFolder(mailFolder)
            Try
                Dim sb As New StringBuilder
                For Each h As KeyValuePair(Of String, String) In headers
                    sb.Append(h.Key).Append(": ").Append(h.Value.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c)).Append(ControlChars.Lf)
                Next
                sb.Append(ControlChars.Lf).Append(body)
                File.WriteAllText(Path.Combine(d, MessageFile), sb.ToString(), New UTF8Encoding(False))
                For Each f As String In attachmentFiles
                    File.Copy(f, Path.Combine(d, Path.GetFileName(f)), True)
                Next
            Catch
                Try
                    Directory.Delete(d, True)
                Catch
                End Try
                Throw
            End Try
            Return d
        End Function

        ''' <summary>Reads the header lines of a message.txt (names in any case) and its body.</summary>
        Public Function ReadMessage(ByVal messageFolder As String, ByRef body As String) As Dictionary(Of String, String)
            Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            body = ""
            Dim f As String = Path.Combine(messageFolder, MessageFile)
            If Not File.Exists(f) Then Return headers
            Dim lines() As String = File.ReadAllText(f).Replace(ControlChars.CrLf, ControlChars.Lf).Split(ControlChars.Lf)
            Dim i As Integer = 0
            While i < lines.Length AndAlso lines(i).Length > 0
                Dim colon As Integer = lines(i).IndexOf(":"c)
                If colon > 0 Then headers(lines(i).Substring(0, colon).Trim()) = lines(i).Substring(colon + 1).Trim()
                i += 1
            End While
            If i + 1 < lines.Length Then body = String.Join(ControlChars.Lf, lines, i + 1, lines.Length - i - 1)
            Return headers
        End Function

        ''' <summary>The attachment files of a message folder (every file but message.txt), by name.</summary>
        Public Function AttachmentFiles(ByVal messageFolder As String) As List(Of String)
            Dim list As New List(Of String)
            If Not Directory.Exists(messageFolder) Then Return list
            For Each f As String In Directory.GetFiles(messageFolder)
                If Not String.Equals(Path.GetFileName(f), MessageFile, StringComparison.OrdinalIgnoreCase) Then list.Add(f)
            Next
            list.Sort(StringComparer.OrdinalIgnoreCase)
            Return list
        End Function

    End Module

End Namespace
