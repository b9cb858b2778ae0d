Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A card folder of the tests' own: a temporary folder holding the sample configuration that the
''' PC server stand-in serves, with every path of the program's GlobalVars pointed into it.
''' </summary>
Public Module TestCard
    ''' <summary>
    ''' The repository's root, found from the test assembly's folder.
    ''' </summary>
    Public Function RepoPath(ByVal RelativePath As String) As String
        Dim Dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Dir, "stubs"))
            Dir = Path.GetDirectoryName(Dir)
        Loop
        Return Path.Combine(Dir, RelativePath)
    End Function

    ''' <summary>
    ''' Makes a new card folder with the sample configuration (and the named files of the tests'
    ''' Data folder), and a fresh gv pointing at it. Returns the folder, ending in "/".
    ''' </summary>
    Public Function NewCard(ByVal ParamArray DataFiles() As String) As String
        Dim Card As String = Path.Combine(Path.GetTempPath(), "barscan-" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(Card)
        For Each f As String In Directory.GetFiles(RepoPath("stubs/PcServer/config"))
            File.Copy(f, Card & Path.GetFileName(f))
        Next
        For Each f As String In DataFiles
            File.Copy(RepoPath("tests/App.Tests/Data/" & f), Card & f, True)
        Next
        Return UseCard(Card)
    End Function

    ''' <summary>
    ''' A fresh gv (as at a new start of the program) pointing at an existing card folder.
    ''' </summary>
    Public Function UseCard(ByVal Card As String) As String
        Main.gv = New GlobalVars
        Dim OldCard As String = Main.gv.CardPath
        For Each fi As FieldInfo In GetType(GlobalVars).GetFields()
            If fi.FieldType Is GetType(String) AndAlso Not fi.IsLiteral AndAlso Not fi.IsInitOnly Then
                Dim v As String = CStr(fi.GetValue(Main.gv))
                If v IsNot Nothing AndAlso v.StartsWith(OldCard) Then fi.SetValue(Main.gv, Card & v.Substring(OldCard.Length))
            End If
        Next
        Main.gv.Preferences = New PreferenceClass(Main.gv.Inifile, Main.gv.WoSentXml)
        ' Sub main shows the splash before the main form loads; the loaders report to it.
        Main.gv.fSplash = New frmsplash
        Return Card
    End Function
End Module

''' <summary>
''' Answers the program's message boxes (frmMsgBoxWlist) and input boxes (dlgInputBox) while a call
''' runs: a timer on the UI thread gives each box that opens the next answer, a DialogResult or,
''' for an input box, the text to enter. With no answer left it answers Yes (OK). The texts of the
''' boxes answered are kept in Shown.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable
    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly Answers As New Queue(Of Object)
    Private ReadOnly SeenOpen As New List(Of Form)
    Private WithEvents Tick As New Timer With {.Interval = 100}

    Public Sub New(ByVal ParamArray Answers() As Object)
        For Each a As Object In Answers
            Me.Answers.Enqueue(a)
        Next
        Tick.Start()
    End Sub

    Private Function NextAnswer(ByVal Otherwise As Object) As Object
        If Answers.Count = 0 Then Return Otherwise
        Return Answers.Dequeue()
    End Function

    Private Sub Tick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tick.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' A box is answered on the tick after the one that saw it open, once it is fully shown.
            If Not (f.Visible AndAlso f.IsHandleCreated) Then Continue For
            If Not SeenOpen.Contains(f) Then SeenOpen.Add(f) : Continue For
            If TypeOf f Is frmMsgBoxWlist Then
                Dim m As frmMsgBoxWlist = DirectCast(f, frmMsgBoxWlist)
                Shown.Add(m.TextBox1.Text)
                m.HowExited = frmMsgBoxWlist.ExitType.ByClick
                m.DialogResult = CType(NextAnswer(DialogResult.Yes), DialogResult)
            ElseIf TypeOf f Is dlgInputBox Then
                Dim d As dlgInputBox = DirectCast(f, dlgInputBox)
                Shown.Add(d.lbInputBox.Text)
                Dim a As Object = NextAnswer("")
                If TypeOf a Is String Then
                    d.txtInput.Text = CStr(a)
                    d.DialogResult = DialogResult.OK
                Else
                    d.DialogResult = CType(a, DialogResult)
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Dispose()
    End Sub
End Class
