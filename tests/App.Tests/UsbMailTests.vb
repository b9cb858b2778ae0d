''' <summary>
''' Sync by USB (ActiveSync folder handshake) and by email (through the mail stand-in).
''' </summary>
Public Class UsbMailTests

    ''' <summary>
    ''' A card folder whose program paths are written as on the handheld ("\tmp\x\name"; this host
    ''' maps them with MONO_IOMAP): the USB sync cuts the card path's last "\" to name its files.
    ''' Returns the folder in this host's form.
    ''' </summary>
    Private Function DeviceCard() As String
        Dim Card As String = NewCard("bsTransa.txt")
        For Each fi As Reflection.FieldInfo In GetType(GlobalVars).GetFields()
            Dim v As String = TryCast(fi.GetValue(Main.gv), String)
            If v IsNot Nothing AndAlso v.StartsWith(Card) Then fi.SetValue(Main.gv, v.Replace("/", "\"))
        Next
        Return Card
    End Function

    ''' <summary>The records in a bsTransa.xml the handheld sent.</summary>
    Private Shared Function Rows(ByVal XmlFile As String) As Integer
        Dim ds As New DataSet
        ds.ReadXml(XmlFile)
        Return ds.Tables("bstransa").Rows.Count
    End Function

    Private Shared Function NewTagFields(ByVal Card As String) As String
        Return File.ReadAllText(Card & "RdrTagFields.txt").Replace(",Description,", ",New Description,")
    End Function

    ''' <summary>
    ''' The PC's part of a USB sync, done while the handheld waits at its box: once rdrready.txt is
    ''' there it takes bsTransa.xml (leaving bstransa_saved2pc.txt) when PickUp is set, and drops
    ''' newRdrTagFields.txt.
    ''' </summary>
    Private Class UsbPc
        Implements IDisposable
        Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "barscan-pc-" & Guid.NewGuid.ToString("N")) & "/"
        Private ReadOnly Card As String, PickUp As Boolean
        Private WithEvents Tick As New Timer With {.Interval = 50}

        Public Sub New(ByVal Card As String, ByVal PickUp As Boolean)
            Me.Card = Card : Me.PickUp = PickUp
            Directory.CreateDirectory(Folder)
            Tick.Start()
        End Sub

        Private Sub Tick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tick.Tick
            If Not File.Exists(Card & "rdrready.txt") Then Return
            Tick.Stop()
            If PickUp Then
                File.Copy(Card & "bsTransa.xml", Folder & "bsTransa.xml")
                File.WriteAllText(Card & "bstransa_saved2pc.txt", "")
            End If
            File.WriteAllText(Card & "newRdrTagFields.txt", NewTagFields(Card))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Tick.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub UsbSyncHandsDataToPcAndLoadsNewFields()
        Dim Card As String = DeviceCard()
        Dim Fields As String = NewTagFields(Card)
        Using f As New frmMain, pc As New UsbPc(Card, True), answers As New DialogAnswers()
            f.mnuToolsSendDirectUSB.PerformClick()
            Assert.Equal(3, Rows(pc.Folder & "bsTransa.xml"))
            Assert.Equal(Fields, File.ReadAllText(Card & "RdrTagFields.txt"))
            Assert.Equal(0, Main.gv.bsTransa.Rows.Count)
            Assert.False(File.Exists(Card & "rdrready.txt"))
            Assert.Contains("Make sure this handheld device is in the cradle", answers.Shown(0))
        End Using
    End Sub

    <Fact>
    Public Sub UsbSyncNotPickedUpDiscardsNewFiles()
        Dim Card As String = DeviceCard()
        Dim Fields As String = File.ReadAllText(Card & "RdrTagFields.txt")
        Using f As New frmMain, pc As New UsbPc(Card, False), answers As New DialogAnswers()
            f.mnuToolsSendDirectUSB.PerformClick()
            Assert.False(File.Exists(Card & "newRdrTagFields.txt"))
            Assert.Equal(Fields, File.ReadAllText(Card & "RdrTagFields.txt"))
            Assert.Equal(3, Main.gv.bsTransa.Rows.Count)
            Assert.Contains("not picked up by the PC", answers.Shown(1))
        End Using
    End Sub

    ''' <summary>
    ''' A mail store of its own with the account "Work", and a configuration mail with new tag fields
    ''' in its inbox whose subject names handheld Id; email addresses set as About sets them (after
    ''' frmMain has loaded the preferences). Returns the account folder.
    ''' </summary>
    Private Function MailAccount(ByVal Card As String, ByVal Id As String) As String
        Dim Root As String = Card & "mail"
        Environment.SetEnvironmentVariable("BARSCAN_MAILROOT", Root)
        Directory.CreateDirectory(Root & "/Work/Inbox/1")
        Directory.CreateDirectory(Root & "/Work/Outbox")
        File.WriteAllText(Root & "/Work/Inbox/1/message.txt", "Subject: DraraDor: configuration handheld computer id:" & Id & vbLf & vbLf)
        File.WriteAllText(Root & "/Work/Inbox/1/newRdrTagFields.txt", NewTagFields(Card))
        Main.gv.DeviceID = "HH-7"
        Main.gv.Preferences.Email_DftSendFrom = "handheld@example.com"
        Main.gv.Preferences.Email_DftSendTo = "admin@example.com"
        Return Root & "/Work/"
    End Function

    <Fact>
    Public Sub EmailSyncSendsDataAndLoadsMailedConfiguration()
        Dim Card As String = NewCard("bsTransa.txt")
        Dim Fields As String = NewTagFields(Card)
        Using f As New frmMain, answers As New DialogAnswers()
            Dim Account As String = MailAccount(Card, "HH-7")
            Main.fMain = f
            f.mnuToolsSendEmail.PerformClick()
            Main.fMain = Nothing
            Assert.Contains("To: DraraDor Administrator <admin@example.com>", File.ReadAllText(Account & "Outbox/1/message.txt"))
            Assert.Equal(3, Rows(Account & "Outbox/1/bsTransa.xml"))
            Assert.Equal(Fields, File.ReadAllText(Card & "RdrTagFields.txt"))
            Assert.False(Directory.Exists(Account & "Inbox/1"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationMailForAnotherHandheldIsIgnored()
        Dim Card As String = NewCard()
        Using f As New frmMain
            Dim Account As String = MailAccount(Card, "HH-8")
            Assert.False(f.UpdateSettingsFromEmail())
            Assert.False(File.Exists(Card & "newRdrTagFields.txt"))
            Assert.True(Directory.Exists(Account & "Inbox/1"))
        End Using
    End Sub
End Class
