Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' Sync over the network (Tools > Sync -> Send2 -> Send) against the PC server stand-in on
''' 127.0.0.1. Each test starts its own stand-in, built by the test project, on a port of its own.
''' </summary>
Public Class NetSyncTests
    ''' <summary>
    ''' The PC server stand-in (stubs/PcServer) running in its own process; Dispose stops it.
    ''' </summary>
    Private Class PcServer
        Implements IDisposable
        Public ReadOnly Received As String = Path.Combine(Path.GetTempPath(), "barscan-pc-" & Guid.NewGuid.ToString("N")) & "/"
        Public ReadOnly Config As String = Received & "config/"
        Private ReadOnly Proc As Process

        ''' <summary>
        ''' Serves a copy of the sample configuration whose RdrSettings.txt fields are changed as
        ''' given ("field=value", ...), on 127.0.0.1:Port; the program's card is pointed at it.
        ''' </summary>
        Public Sub New(ByVal Port As Integer, ByVal ParamArray Settings() As String)
            Directory.CreateDirectory(Config)
            For Each f As String In Directory.GetFiles(RepoPath("stubs/PcServer/config"))
                File.Copy(f, Config & Path.GetFileName(f))
            Next
            Dim Lines() As String = File.ReadAllLines(Config & "RdrSettings.txt")
            Dim Names As List(Of String) = Lines(0).Split(","c).ToList
            Dim Values() As String = Lines(1).Split(","c)
            For Each s As String In Settings
                Values(Names.IndexOf(s.Split("="c)(0))) = s.Split("="c)(1)
            Next
            Values(Names.IndexOf("tcpport")) = Port.ToString
            File.WriteAllLines(Config & "RdrSettings.txt", {Lines(0), String.Join(",", Values)})
            ' Built beside the tests by the ProjectReference, in the same configuration.
            Dim Exe As String = RepoPath("stubs/PcServer/bin/" & New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name & "/net48/PcServer.exe")
            Proc = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}"" {3}", Exe, Config, Received, Port)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Proc.StandardOutput.ReadLine() ' "listening on 127.0.0.1:port ..."
            Main.gv.DraraDorServerIPAddress = "127.0.0.1"
            Main.gv.DraraDorServerIPPort = Port
        End Sub

        ''' <summary>
        ''' Stops the stand-in and returns the ids the handheld requested, in order.
        ''' </summary>
        Public Function Requests() As List(Of String)
            Dispose()
            Return Proc.StandardOutput.ReadToEnd.Split(ControlChars.Lf).Where(Function(l) l.Contains(" request ")).Select(Function(l) l.Split(" "c)(2)).ToList
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Proc.HasExited Then Proc.Kill() : Proc.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' Runs Tools > Sync on the main form, answering the boxes it shows.
    ''' </summary>
    Private Shared Function Sync(ByVal f As frmMain, ByVal ParamArray Answers() As Object) As List(Of String)
        Using a As New DialogAnswers(Answers)
            f.mnuToolsSend.PerformClick()
            Return a.Shown
        End Using
    End Function

    <Fact>
    Public Sub SyncUploadsRecordsAndOrdersThenLoadsTheNewConfiguration()
        Dim Card As String = NewCard("bsTransa.txt")
        Using f As New frmMain, Pc As New PcServer(10251, "configname=Server Config")
            Main.gv.bsWm.Rows.Find("WO1002")("complete") = True
            Dim Shown As List(Of String) = Sync(f, DialogResult.Yes, DialogResult.Yes)
            Pc.Dispose()
            ' Uploaded: the three records and the edited order.
            Dim Up As New DataSet
            Up.ReadXml(Pc.Received & "bsTransa.xml")
            Assert.Equal({"1001", "1002", "1003"}, Up.Tables("bstransa").Rows.Cast(Of DataRow).Select(Function(r) r("asset_no").ToString))
            Assert.Equal("true", Up.Tables("wm").Select("l_movenum='WO1002'")(0)("complete").ToString)
            ' Then the clear question, and the new configuration swapped in and loaded.
            Assert.Equal("Clear user data?", Shown(0))
            Assert.Contains("unlicensed copy", Shown.Last)
            Assert.Equal(0, Main.gv.bsTransa.Rows.Count)
            Assert.Equal("Server Config", Main.gv.bsReaderSettings.Rows(0)("configname").ToString)
            Assert.True(f.mnuTag.Enabled AndAlso f.mnuTake.Enabled AndAlso f.mnuMain.MenuItems.Contains(f.mnuWork))
            Assert.Equal(GlobalVars.CustomPopupType.V2, Main.gv.UseCustomPopups)
            Assert.Equal(3, Main.gv.bsWm.Rows.Count)
            Assert.Empty(Directory.GetFiles(Card, "new*"))
            ' Fast lookups are stored raw: the announced size plus the two tokens.
            Dim V2 As String = File.ReadAllText(Card & "bslookupsv2.txt")
            Assert.Equal(New FileInfo(RepoPath("stubs/PcServer/config/bslookupsv2.txt")).Length + 37, V2.Length)
            Assert.StartsWith("<!--bslookupsv2-->", V2)
        End Using
    End Sub

    <Theory>
    <InlineData("03.05.00.01", "V2", "bslookupsv2info bslookupsv2 uploadinfo readertagfields readertakfields bswoxml bshrules")>
    <InlineData("02.08.00.00", "Y", "bslookupscsv readertagfields readertakfields")>
    <InlineData("02.03.03.13", "N", "bscondcsv bsstatcsv bsorgcsv bscatalogcsv bsloccsv bsownercsv readertagfields readertakfields")>
    Public Sub FilesRequestedFollowPcVersionAndPopupType(ByVal Version As String, ByVal Popups As String, ByVal Expected As String)
        NewCard()
        Using f As New frmMain, Pc As New PcServer(10252, "pcbsversion=" & Version, "usecuspups=" & Popups)
            Sync(f)
            Assert.Equal("readersettings rdifile " & Expected, String.Join(" ", Pc.Requests()))
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub FailedOrCancelledTransferKeepsTheOldFiles(ByVal Cancel As Boolean)
        Dim Card As String = NewCard()
        Dim OldSettings As String = File.ReadAllText(Card & "RdrSettings.txt")
        Using f As New frmMain, Pc As New PcServer(10253, "configname=Server Config"), Tap As New Timer With {.Interval = 10}
            If Cancel Then
                ' The user taps the logo while the service orders come in.
                AddHandler Tap.Tick, Sub()
                                         If f.lbSendStatus.Text.StartsWith("Downloading Service Order") Then GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.pbLogo, {EventArgs.Empty})
                                     End Sub
                Tap.Start()
            Else
                ' The PC cannot read its service order file and aborts the transfer.
                File.Delete(Pc.Config & "bswoxml.txt")
                Process.Start("ln", "-s /nonexistent " & Pc.Config & "bswoxml.txt").WaitForExit()
            End If
            Dim Shown As List(Of String) = Sync(f)
            Assert.DoesNotContain("bshrules", Pc.Requests())
            If Cancel Then Assert.StartsWith("File transfer cancelled by User", Shown(0))
            Assert.EndsWith("All downloaded data was discarded.", Shown.Last)
            Assert.Empty(Directory.GetFiles(Card, "new*"))
            Assert.Equal(OldSettings, File.ReadAllText(Card & "RdrSettings.txt"))
            Assert.Equal("Sample Config", Main.gv.bsReaderSettings.Rows(0)("configname").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub KeepingTheDataKeepsTheOldConfiguration()
        Dim Card As String = NewCard("bsTransa.txt")
        Using f As New frmMain, Pc As New PcServer(10256, "configname=Server Config")
            Dim Shown As List(Of String) = Sync(f, DialogResult.No)
            Assert.True(File.Exists(Pc.Received & "bsTransa.xml"))
            Assert.StartsWith("Prior data still present. Prior Popups remain.", Shown.Last)
            Assert.Equal(3, Main.gv.bsTransa.Rows.Count)
            Assert.Equal("Sample Config", Main.gv.bsReaderSettings.Rows(0)("configname").ToString)
            Assert.Empty(Directory.GetFiles(Card, "new*"))
        End Using
    End Sub

    <Fact>
    Public Sub NoServerFailsAndKeepsTheData()
        NewCard("bsTransa.txt")
        Using f As New frmMain
            Main.gv.DraraDorServerIPAddress = "127.0.0.1"
            Main.gv.DraraDorServerIPPort = 10259
            Dim Shown As List(Of String) = Sync(f)
            Assert.StartsWith("Unable to connect to the PC.", Shown.Single)
            Assert.Equal(3, Main.gv.bsTransa.Rows.Count)
            Assert.Equal("Sample Config", Main.gv.bsReaderSettings.Rows(0)("configname").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub FastLookupsNeedTheirSize()
        NewCard()
        Using f As New frmMain, Pc As New PcServer(10255)
            File.WriteAllText(Pc.Config & "bslookupsv2info.txt", File.ReadAllText(Pc.Config & "bslookupsv2info.txt").Replace("filesize>", "size>"))
            Dim Shown As List(Of String) = Sync(f)
            Assert.StartsWith("Unable to determine file size for the Fast lookup", Shown(0))
            Assert.DoesNotContain("bslookupsv2", Pc.Requests())
        End Using
    End Sub
End Class
