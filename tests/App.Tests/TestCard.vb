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
