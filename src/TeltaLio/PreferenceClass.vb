Imports TeltaLio.Main
Imports TeltaLio.GlobalVars
Imports System.Data
Imports System.IO
Namespace TeltaLio
Public Class PreferenceClass : Implements IDisposable

    Public ColumnWidthPreference As New Generic.Dictionary(Of String, Integer)
    ''' <summary>
    ''' Path of the XML settings file that Load reads and Save rewrites. Set only by the
    ''' constructors, before their call to Load.
    ''' </summary>
    Private m_file As String
    ''' <summary>
    ''' Path of a plain-text file holding one already-sent service order per line. LoadWoSent fills
    ''' WoAlreadySentBack from it and SaveWoSent writes it back.
    ''' </summary>
    Private m_WoSentFile As String
    Public CurrentInitials As String = Nothing
    ''' <summary>
    ''' Load clamps the stored value into the range 8 to 12, so any number saved outside that range
    ''' is pulled back in on the next load.
    ''' </summary>
    Public FontHeight As Integer = 8
    'set default ip address to empty string, 
    'if no custom ip, app should use the default.
    Public CustomIpAddress As String = ""
    Public UseCustomIpAddress As Boolean = False
    ''' <summary>
    ''' Persisted as a small integer through SetDstate and GetDstate, not as the enum's own value.
    ''' </summary>
    Public InitialDisplayState As CurrentDisplay

    Public SendCompletedSosOnly As Boolean = False
    Public Const f_SendCompletedSosOnly As String = "sccsosonly"

    ''' <summary>
    ''' Holds strings read from m_WoSentFile. It can grow without limit in memory, but SaveWoSent
    ''' writes only its last 100 entries.
    ''' </summary>
    Public WoAlreadySentBack As New ArrayList
    ''' <summary>
    ''' The Child, Parent and Lst groups each describe one screen area's position, size and docking.
    ''' Load and Save move all fifteen values together, and each Dock field goes through SetDock and
    ''' GetDock.
    ''' </summary>
    Public ChildX As Integer
    Public ChildY As Integer
    Public ChildWidth As Integer
    Public ChildHeight As Integer
    Public ChildDock As DockStyle

    Public ChildColumnWidths As String

    Public ParentX As Integer
    Public ParentY As Integer
    Public ParentWidth As Integer
    Public ParentHeight As Integer
    Public ParentDock As DockStyle

    Public LstX As Integer
    Public LstY As Integer
    Public LstWidth As Integer
    Public LstHeight As Integer
    Public LstDock As DockStyle

    ''' <summary>
    ''' These names are the XML column names in the settings file. Renaming one makes existing files
    ''' load that setting as empty.
    ''' </summary>
    Public Const f_CurrentInitials As String = "curinits"
    Public Const f_FontHeight As String = "fontheight"
    Public Const f_CustomIpAddress As String = "cusipaddr"
    Public Const f_UseCustomIpAddress As String = "usecusipaddr"
    Public Const f_InitialDisplayState As String = "inidstate"

    Public Const f_ChildX As String = "childx"
    Public Const f_ChildY As String = "childy"
    Public Const f_ChildWidth As String = "childwidth"
    Public Const f_ChildHeight As String = "childheight"
    Public Const f_ChildDock As String = "childdock"
    Public Const f_ChildColumnWidths As String = "childcolwidths"

    Public Const f_ParentX As String = "parentx"
    Public Const f_ParentY As String = "parenty"
    Public Const f_ParentWidth As String = "parentwidth"
    Public Const f_ParentHeight As String = "parentheight"
    Public Const f_ParentDock As String = "parentdock"

    Public Const f_LstX As String = "lstx"
    Public Const f_LstY As String = "lsty"
    Public Const f_LstWidth As String = "lstwidth"
    Public Const f_LstHeight As String = "lstheight"
    Public Const f_LstDock As String = "lstdock"

    Const f_wosent As String = "l_movenum"

    Const f_emailaddrdevice As String = "emailaddrdevice"
    Const f_emailaddradmin As String = "emailaddradmin"
    Const f_useemailaddr As String = "useemailaddr"

    Const f_email_cussendfrom As String = "email_cussendfrom"
    Const f_email_cussendto As String = "email_cussendto"
    Const f_email_usecus As String = "email_usecus"
    Const f_uidinterpretation As String = "uidinterpretation"
    Const f_verifyrelateddataonscan As String = "verifyrelateddataonscan"

    Const f_ScanAct_P As String = "scanact_p"
    Const f_ScanAct_C As String = "scanact_c"
    Const f_ScanAct_L As String = "scanact_l"
    Const f_SyncMenu As String = "syncmenu"

    ''' <summary>
    ''' These initial values matter beyond construction. Load passes each one to GetScanAction as
    ''' the fallback, so an unrecognised stored number leaves the value unchanged.
    ''' </summary>
    Public ScanHow_P As ScanAction = ScanAction.AsData
    Public ScanHow_C As ScanAction = ScanAction.AsFind
    Public ScanHow_L As ScanAction = ScanAction.AsFind

    Public Email_DftSendFrom As String = ""
    Public Email_DftSendTo As String = ""
    Public Email_UseEmail As Boolean = False
    Public Email_CusSendFrom As String = ""
    Public Email_CusSendTo As String = ""
    Public Email_UseCusEmailAccounts As Boolean = False
    Public VerifyRelatedDataOnScan As Boolean = False
    ''' <summary>
    ''' Load overwrites this only when the stored text is "aonly" or "af"; any other text keeps the
    ''' current value.
    ''' </summary>
    Public UIDInterpretation As UIDInterpretAs = UIDInterpretAs.AssetAndFields

    ''' <summary>
    ''' Load sets this through the property. A missing value becomes TcpIp and an unknown text
    ''' becomes PickByMenu.
    ''' </summary>
    Private mSyncMenu As SyncMethod = SyncMethod.TcpIp
    Public Property SyncMenu() As SyncMethod
        Get
            Return mSyncMenu
        End Get
        Set(ByVal value As SyncMethod)
            mSyncMenu = value
        End Set
    End Property


    ''' <summary>
    ''' Assigns the same layout numbers that Load writes into a new or layout-less row, but only to
    ''' the fields. Nothing reaches the file until Save runs.
    ''' </summary>
    Public Sub SetDefaultDisplayState()
        ChildX = 64
        ChildY = 80
        ChildWidth = 176
        ChildHeight = 268
        ChildDock = DockStyle.Fill

        ParentX = 64
        ParentY = 20
        ParentWidth = 176
        ParentHeight = 57
        ParentDock = DockStyle.Top

        LstX = 0
        LstY = 0
        LstWidth = 61
        LstHeight = 268
        LstDock = DockStyle.Left
        InitialDisplayState = CurrentDisplay.List
    End Sub

    ''' <summary>
    ''' Maps a display state to the number stored in the file: All 0, List 1, Parent 2, LineItems 3.
    ''' A value outside these four falls through with dasnum still 0.
    ''' </summary>
    Public Function SetDstate(ByVal dass As CurrentDisplay) As Integer
        Dim dasnum As Integer
        Select Case dass
            Case CurrentDisplay.All
                dasnum = 0
            Case CurrentDisplay.LineItems
                dasnum = 3
            Case CurrentDisplay.List
                dasnum = 1
            Case CurrentDisplay.Parent
                dasnum = 2
        End Select
        Return dasnum
    End Function
    ''' <summary>
    ''' Inverse of SetDstate. Any number other than 0 to 3 is read as All, so a damaged value still
    ''' yields a usable state.
    ''' </summary>
    Public Function GetDstate(ByVal dass As Integer) As CurrentDisplay
        Dim dasnum As CurrentDisplay
        Select Case dass
            Case 0
                dasnum = CurrentDisplay.All
            Case 1
                dasnum = CurrentDisplay.List
            Case 2
                dasnum = CurrentDisplay.Parent
            Case 3
                dasnum = CurrentDisplay.LineItems
            Case Else
                dasnum = CurrentDisplay.All
        End Select
        Return dasnum
    End Function
    ''' <summary>
    ''' Gives each dock style a fixed number (None 0, Top 1, Bottom 2, Left 3, Right 4, Fill 5),
    ''' independent of the enum's own values. An unlisted style returns 0, which GetDock reads back
    ''' as None.
    ''' </summary>
    Public Function SetDock(ByVal dass As DockStyle) As Integer
        Dim dasnum As Integer

        Select Case dass
            Case System.Windows.Forms.DockStyle.Bottom
                dasnum = 2
            Case System.Windows.Forms.DockStyle.Fill
                dasnum = 5
            Case System.Windows.Forms.DockStyle.Left
                dasnum = 3
            Case System.Windows.Forms.DockStyle.None
                dasnum = 0
            Case System.Windows.Forms.DockStyle.Right
                dasnum = 4
            Case System.Windows.Forms.DockStyle.Top
                dasnum = 1
        End Select
        Return dasnum
    End Function
    ''' <summary>
    ''' Inverse of SetDock. For example, a stored 5 becomes Fill, and 0 or any unknown number
    ''' becomes None.
    ''' </summary>
    Public Function GetDock(ByVal dasnum As Integer) As DockStyle
        Dim dass As DockStyle
        Select Case dasnum
            Case 1
                dass = System.Windows.Forms.DockStyle.Top
            Case 2
                dass = System.Windows.Forms.DockStyle.Bottom
            Case 3
                dass = System.Windows.Forms.DockStyle.Left
            Case 4
                dass = System.Windows.Forms.DockStyle.Right
            Case 5
                dass = System.Windows.Forms.DockStyle.Fill
            Case Else
                dass = System.Windows.Forms.DockStyle.None
        End Select
        Return dass
    End Function
    ''' <summary>
    ''' Returns False after showing a message if reading fails. In that case the list may hold only
    ''' the lines read before the failure. A missing file is not an error and just leaves the list
    ''' empty.
    ''' </summary>
    Public Function LoadWoSent() As Boolean
        LoadWoSent = True
        ' Cleared first so that calling this again replaces the list rather than appending
        ' duplicates.
        WoAlreadySentBack.Clear()
        Try
            If File.Exists(m_WoSentFile) = True Then
                Dim wofil As New StreamReader(m_WoSentFile, False)
                Dim workor As String
                Do While wofil.EndOfStream = False
                    workor = wofil.ReadLine
                    ' Lines that are empty or only whitespace are skipped. Kept lines are added
                    ' exactly as read, untrimmed.
                    If workor Is Nothing = False AndAlso workor.Trim.ToLower.Length <> 0 Then
                        WoAlreadySentBack.Add(workor)
                    End If
                Loop
                wofil.Close()
            End If
        Catch excpt As Exception
            bsMsgBox(Nothing, MsgBoxEnum.ProblemLoadingWorkOrderAlreadySent, "Problem loading Service Orders already uploaded." & vbCrLf & excpt.ToString)
            LoadWoSent = False
        End Try
    End Function
    ''' <summary>
    ''' Returns False after showing a message if writing fails. Nothing is written when the list or
    ''' the path is Nothing.
    ''' </summary>
    Public Function SaveWoSent() As Boolean
        SaveWoSent = True
        Try
            If WoAlreadySentBack Is Nothing = False AndAlso m_WoSentFile Is Nothing = False Then
                ' The old file is deleted before any check on Count. An empty list therefore
                ' leaves no file, and the next LoadWoSent yields an empty list.
                DeleteFile(m_WoSentFile)
                If WoAlreadySentBack.Count > 0 Then
                    Dim wofil As New StreamWriter(m_WoSentFile, False)
                    Dim startix As Integer = 0
                    ' Only the newest 100 orders are written. For example, with 130 entries
                    ' startix is 30 and indexes 30 to 129 are saved. The list in memory is not
                    ' trimmed.
                    If WoAlreadySentBack.Count > 100 Then
                        startix = WoAlreadySentBack.Count - 100
                    End If
                    For i As Integer = startix To WoAlreadySentBack.Count - 1
                        wofil.WriteLine(WoAlreadySentBack.Item(i))
                    Next
                    wofil.Close()
                End If
            End If
        Catch excpt As Exception
            bsMsgBox(Nothing, MsgBoxEnum.ProblemSavingWorkOrderAlreadySent, "Problem saving Service Orders already uploaded." & vbCrLf & excpt.ToString)
            SaveWoSent = False
        End Try
    End Function
    ''' <summary>
    ''' Turns a stored integer into a ScanAction. An empty field returns AsData whatever
    ''' DefaultValue is. A number matching none of the three cases returns DefaultValue.
    ''' </summary>
    Private Function GetScanAction(ByVal dtr As DataRow, ByVal FldName As String, ByVal DefaultValue As ScanAction) As ScanAction
        If dtr(FldName) Is System.DBNull.Value Then
            Return ScanAction.AsData
        End If
        Select Case CInt(dtr(FldName))
            Case ScanAction.AsCompletion
                Return ScanAction.AsCompletion
            Case ScanAction.AsData
                Return ScanAction.AsData
            Case ScanAction.AsFind
                Return ScanAction.AsFind
            Case Else
                Return DefaultValue
        End Select
    End Function
    ''' <summary>
    ''' Order matters here: the sent-orders list loads first, then the XML row fills every field,
    ''' then the separate column-width file fills ColumnWidthPreference. The constructors call this,
    ''' so fields hold loaded values as soon as the object exists.
    ''' </summary>
    Public Function Load() As Boolean
        Dim dt As New DataTable
        LoadWoSent()
        dt = NewTable()
        dt.TableName = "bsini"
        ' NewTable returns a table with one blank row. That row is removed so that, after ReadXml,
        ' the row count reflects only what the file contained.
        dt.Rows.Clear()
        dt.AcceptChanges()

        If File.Exists(m_file) = True Then
            Try
                ' A read failure is swallowed. The table then stays empty and the default row
                ' below is used, exactly as if no file existed.
                dt.ReadXml(m_file)
            Catch excpt As Exception
            End Try
        End If
        ' A first run, or an unreadable file, gets a complete default row. Its values match
        ' SetDefaultDisplayState, and list view is the starting display.
        If dt.Rows.Count = 0 Then
            Dim dtr As DataRow = dt.NewRow
            dtr(f_CustomIpAddress) = ""
            dtr(f_UseCustomIpAddress) = False
            dtr(f_FontHeight) = 8
            dtr(f_ChildX) = 64
            dtr(f_ChildY) = 80
            dtr(f_ChildWidth) = 176
            dtr(f_ChildHeight) = 268
            dtr(f_ChildDock) = SetDock(DockStyle.Fill)

            dtr(f_ParentX) = 64
            dtr(f_ParentY) = 20
            dtr(f_ParentWidth) = 176
            dtr(f_ParentHeight) = 57
            dtr(f_ParentDock) = SetDock(DockStyle.Top)

            dtr(f_LstX) = 0
            dtr(f_LstY) = 0
            dtr(f_LstWidth) = 61
            dtr(f_LstHeight) = 268
            dtr(f_LstDock) = SetDock(DockStyle.Left)

            dtr(f_InitialDisplayState) = SetDstate(CurrentDisplay.List)
            dtr(f_CurrentInitials) = CurrentInitials
            dtr(f_emailaddrdevice) = ""
            dtr(f_emailaddradmin) = ""
            dtr(f_useemailaddr) = False
            dtr(f_email_cussendfrom) = ""
            dtr(f_email_cussendto) = ""
            dtr(f_email_usecus) = False
            dtr(f_uidinterpretation) = "aonly"
            dtr(f_verifyrelateddataonscan) = False
            dtr(f_ScanAct_P) = ScanAction.AsIgnore
            dtr(f_ScanAct_C) = ScanAction.AsIgnore
            dtr(f_ScanAct_L) = ScanAction.AsIgnore

            dt.Rows.Add(dtr)
        End If
        ' A file row whose ChildX is empty gets the layout, display, initials, e-mail, 2D and scan
        ' defaults. This whole block is keyed on ChildX alone.
        If dt.Rows(0)(f_ChildX) Is System.DBNull.Value Then
            dt.Rows(0)(f_ChildX) = 64
            dt.Rows(0)(f_ChildY) = 80
            dt.Rows(0)(f_ChildWidth) = 176
            dt.Rows(0)(f_ChildHeight) = 268
            dt.Rows(0)(f_ChildDock) = SetDock(DockStyle.Fill)

            dt.Rows(0)(f_ParentX) = 64
            dt.Rows(0)(f_ParentY) = 20
            dt.Rows(0)(f_ParentWidth) = 176
            dt.Rows(0)(f_ParentHeight) = 57
            dt.Rows(0)(f_ParentDock) = SetDock(DockStyle.Top)

            dt.Rows(0)(f_LstX) = 0
            dt.Rows(0)(f_LstY) = 0
            dt.Rows(0)(f_LstWidth) = 61
            dt.Rows(0)(f_LstHeight) = 268
            dt.Rows(0)(f_LstDock) = SetDock(DockStyle.Left)

            dt.Rows(0)(f_InitialDisplayState) = SetDstate(CurrentDisplay.List)
            dt.Rows(0)(f_CurrentInitials) = CurrentInitials
            dt.Rows(0)(f_emailaddrdevice) = ""
            dt.Rows(0)(f_emailaddradmin) = ""
            dt.Rows(0)(f_useemailaddr) = False
            dt.Rows(0)(f_email_cussendfrom) = ""
            dt.Rows(0)(f_email_cussendto) = ""
            dt.Rows(0)(f_email_usecus) = False
            dt.Rows(0)(f_uidinterpretation) = "aonly"
            dt.Rows(0)(f_verifyrelateddataonscan) = False

            dt.Rows(0)(f_ScanAct_P) = ScanAction.AsIgnore
            dt.Rows(0)(f_ScanAct_C) = ScanAction.AsIgnore
            dt.Rows(0)(f_ScanAct_L) = ScanAction.AsIgnore

        End If
        ' ToString on an empty field gives an empty string, so a missing address reads as "".
        CustomIpAddress = dt.Rows(0)(f_CustomIpAddress).ToString
        UseCustomIpAddress = Cbool2(dt.Rows(0)(f_UseCustomIpAddress))
        FontHeight = CInt(dt.Rows(0)(f_FontHeight))
        ' For example, a stored 14 becomes 12 and a stored 6 becomes 8.
        If FontHeight < 8 Then FontHeight = 8
        If FontHeight > 12 Then FontHeight = 12
        ChildX = CInt(dt.Rows(0)(f_ChildX))
        ChildY = CInt(dt.Rows(0)(f_ChildY))
        ChildWidth = CInt(dt.Rows(0)(f_ChildWidth))
        ChildHeight = CInt(dt.Rows(0)(f_ChildHeight))
        ChildDock = GetDock(CInt(dt.Rows(0)(f_ChildDock)))

        ParentX = CInt(dt.Rows(0)(f_ParentX))
        ParentY = CInt(dt.Rows(0)(f_ParentY))
        ParentWidth = CInt(dt.Rows(0)(f_ParentWidth))
        ParentHeight = CInt(dt.Rows(0)(f_ParentHeight))
        ParentDock = GetDock(CInt(dt.Rows(0)(f_ParentDock)))

        LstX = CInt(dt.Rows(0)(f_LstX))
        LstY = CInt(dt.Rows(0)(f_LstY))
        LstWidth = CInt(dt.Rows(0)(f_LstWidth))
        LstHeight = CInt(dt.Rows(0)(f_LstHeight))
        LstDock = GetDock(CInt(dt.Rows(0)(f_LstDock)))
        ' An empty state falls back to List here. By contrast, GetDstate's own fallback for an
        ' unknown number is All.
        If dt.Rows(0)(f_InitialDisplayState) Is System.DBNull.Value Then
            InitialDisplayState = CurrentDisplay.List
        Else
            InitialDisplayState = GetDstate(CInt(dt.Rows(0)(f_InitialDisplayState)))
        End If
        If dt.Rows(0)(f_CurrentInitials) Is System.DBNull.Value Then
            CurrentInitials = ""
        Else
            CurrentInitials = CType(dt.Rows(0)(f_CurrentInitials), String)
        End If

        If dt.Rows(0)(f_ChildColumnWidths) Is System.DBNull.Value Then
            ChildColumnWidths = ""
        Else
            ChildColumnWidths = dt.Rows(0)(f_ChildColumnWidths).ToString
        End If

        ' Files written before this column existed read it as empty, which here means False.
        If dt.Rows(0)(f_SendCompletedSosOnly) Is System.DBNull.Value Then
            SendCompletedSosOnly = False
        Else
            SendCompletedSosOnly = Cbool2(dt.Rows(0)(f_SendCompletedSosOnly))
        End If

        ' Addresses are lower-cased on every load. Save writes the fields back exactly as they
        ' stand.
        Email_DftSendFrom = CStr2(dt.Rows(0)(f_emailaddrdevice)).ToLower
        Email_DftSendTo = CStr2(dt.Rows(0)(f_emailaddradmin)).ToLower
        Email_UseEmail = Cbool2(dt.Rows(0)(f_useemailaddr))
        Email_CusSendFrom = CStr2(dt.Rows(0)(f_email_cussendfrom)).ToLower
        Email_CusSendTo = CStr2(dt.Rows(0)(f_email_cussendto)).ToLower
        Email_UseCusEmailAccounts = Cbool2(dt.Rows(0)(f_email_usecus))
        VerifyRelatedDataOnScan = Cbool2(dt.Rows(0)(f_verifyrelateddataonscan))
        Dim UIDint As String = CStr2(dt.Rows(0)(f_uidinterpretation))
        ' The comparison ignores case and surrounding spaces, so " AF " and "af" both select
        ' AssetAndFields.
        If UIDint.ToLower.Trim = "aonly" Then
            UIDInterpretation = UIDInterpretAs.AssetOnly
        ElseIf CStr2(dt.Rows(0)(f_uidinterpretation)).ToLower.Trim = "af" Then
            UIDInterpretation = UIDInterpretAs.AssetAndFields
        End If
        ' Each current field value is passed as its own fallback, so an unknown stored number
        ' leaves that scan action unchanged.
        ScanHow_P = GetScanAction(dt.Rows(0), f_ScanAct_P, ScanHow_P)
        ScanHow_C = GetScanAction(dt.Rows(0), f_ScanAct_C, ScanHow_C)
        ScanHow_L = GetScanAction(dt.Rows(0), f_ScanAct_L, ScanHow_L)

        ' Column widths live in a separate text file of "name=width" lines, rebuilt from scratch
        ' on each load. Keys are upper-cased, so "colA=40" and "COLA=50" share one entry and the
        ' later line wins.
        ColumnWidthPreference.Clear()
        If File.Exists(gv.ColumnWidthFile) Then
            Using myreader As New StreamReader(gv.ColumnWidthFile)
                Dim str As String
                Dim ar As String()
                Do
                    str = myreader.ReadLine()
                    If str IsNot Nothing Then
                        ar = Split(str, "=")

                        ' Lines without "=" are skipped, and any text after a second "=" is
                        ' ignored. A width that is not numeric makes CInt throw, and nothing in
                        ' Load catches it.
                        If (ar IsNot Nothing) And ar.Length >= 2 Then
                            If Me.ColumnWidthPreference.ContainsKey(ar(0).ToUpper) Then
                                Me.ColumnWidthPreference(ar(0).ToUpper) = CInt(ar(1))
                            Else
                                Me.ColumnWidthPreference.Add(ar(0).ToUpper, CInt(ar(1)))
                            End If
                        End If
                    End If
                Loop Until str Is Nothing
                myreader.Close()
            End Using
        End If

        ' The sync method is stored as text. An empty field means TcpIp, while any unrecognised
        ' text means PickByMenu.
        If dt.Rows(0)(f_SyncMenu) Is System.DBNull.Value Then
            SyncMenu = SyncMethod.TcpIp
        Else
            Dim syncVal As String = CStr2(dt.Rows(0)(f_SyncMenu))

            If syncVal.ToLower.Trim = "tcpip" Then
                SyncMenu = SyncMethod.TcpIp
            ElseIf syncVal.ToLower.Trim = "usb" Then
                SyncMenu = SyncMethod.Usb
            ElseIf syncVal.ToLower.Trim = "email" Then
                SyncMenu = SyncMethod.Email
            ElseIf syncVal.ToLower.Trim = "pick" Then
                SyncMenu = SyncMethod.PickByMenu
            Else
                SyncMenu = SyncMethod.PickByMenu
            End If
        End If

        ' The table exists only for this conversion and is released once all fields are copied.
        dt.Clear()
        dt.Dispose()
        dt = Nothing
    End Function
    ''' <summary>
    ''' A Nothing type name defaults to System.String. The name must be one Type.GetType can
    ''' resolve, such as "System.Int32".
    ''' </summary>
    Public Function NewColumn(ByVal Fldname As String, ByVal FldCaption As String, ByVal TypeName As String) As DataColumn
        If TypeName Is Nothing Then TypeName = "System.String"
        Dim tmp As New DataColumn
        tmp.ColumnName = Fldname
        tmp.Caption = FldCaption
        tmp.DataType = System.Type.GetType(TypeName)
        Return tmp
    End Function

    ''' <summary>
    ''' This column set is the schema for both Load and Save. A setting missing here cannot be
    ''' stored, and a column missing from an older file reads as empty.
    ''' </summary>
    Public Function NewTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add(Me.NewColumn(f_FontHeight, "Font Height", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_CustomIpAddress, "Custom Ip Address", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_UseCustomIpAddress, "Custom Ip Address", "System.Boolean"))

        dt.Columns.Add(Me.NewColumn(f_ChildX, "Child.X", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ChildY, "Child.Y", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ChildWidth, "Child.Width", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ChildHeight, "Child.Height", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ChildDock, "Child.Dock", "System.Int32"))

        dt.Columns.Add(Me.NewColumn(f_ParentX, "parent.X", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ParentY, "parent.Y", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ParentWidth, "parent.Width", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ParentHeight, "parent.Height", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ParentDock, "parent.Dock", "System.Int32"))

        dt.Columns.Add(Me.NewColumn(f_LstX, "lst.X", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_LstY, "lst.Y", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_LstWidth, "lst.Width", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_LstHeight, "lst.Height", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_LstDock, "lst.Dock", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_InitialDisplayState, "Initial Display State", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_CurrentInitials, "Current Initials", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_ChildColumnWidths, "Child Column Widths", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_SendCompletedSosOnly, "Send Completed Service Orders Only", "System.Boolean"))
        dt.Columns.Add(Me.NewColumn(f_emailaddrdevice, "Email Addr: From", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_emailaddradmin, "Email Addr: To", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_useemailaddr, "Use Email", "System.Boolean"))
        dt.Columns.Add(Me.NewColumn(f_email_cussendfrom, "Email Addr: From (Custom)", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_email_cussendto, "Email Addr: To (Custom)", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_email_usecus, "Use Custom Email Address", "System.Boolean"))
        dt.Columns.Add(Me.NewColumn(f_uidinterpretation, "2D barcode interpretation", "System.String"))
        dt.Columns.Add(Me.NewColumn(f_verifyrelateddataonscan, "Verify Related Scan Data", "System.Boolean"))

        dt.Columns.Add(Me.NewColumn(f_ScanAct_P, "Parent Scan Action", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ScanAct_C, "Child Scan Action", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_ScanAct_L, "List Scan Action", "System.Int32"))
        dt.Columns.Add(Me.NewColumn(f_SyncMenu, "Sync Menu Method", "System.String"))

        ' One committed empty row is added so that Save can fill Rows(0) directly. Load removes
        ' this row before reading.
        Dim dtr As DataRow = dt.NewRow()
        dt.Rows.Add(dtr)
        dt.AcceptChanges()
        Return dt
    End Function
    ''' <summary>
    ''' Writes three files in order: the sent-orders list, the settings XML, then the column widths.
    ''' An existing settings file is deleted before writing, so a failed WriteXml shows the error
    ''' with the old file already gone.
    ''' </summary>
    Public Sub Save()
        Dim dt As New DataTable
        Dim dtr As DataRow
        SaveWoSent()
        dt = NewTable()
        dt.TableName = "bsini"
        dtr = dt.Rows(0)
        dtr(f_FontHeight) = FontHeight
        dtr(f_CustomIpAddress) = CustomIpAddress
        dtr(f_UseCustomIpAddress) = UseCustomIpAddress
        dtr(f_ChildX) = ChildX
        dtr(f_ChildY) = ChildY
        dtr(f_ChildWidth) = ChildWidth
        dtr(f_ChildHeight) = ChildHeight
        dtr(f_ChildDock) = SetDock(ChildDock)

        dtr(f_ParentX) = ParentX
        dtr(f_ParentY) = ParentY
        dtr(f_ParentWidth) = ParentWidth
        dtr(f_ParentHeight) = ParentHeight
        dtr(f_ParentDock) = SetDock(ParentDock)

        dtr(f_LstX) = LstX
        dtr(f_LstY) = LstY
        dtr(f_LstWidth) = LstWidth
        dtr(f_LstHeight) = LstHeight
        dtr(f_LstDock) = SetDock(LstDock)
        dtr(f_InitialDisplayState) = SetDstate(InitialDisplayState)
        dtr(f_CurrentInitials) = CurrentInitials
        dtr(f_ChildColumnWidths) = ChildColumnWidths
        dtr(f_SendCompletedSosOnly) = SendCompletedSosOnly
        dtr(f_emailaddrdevice) = Email_DftSendFrom
        dtr(f_emailaddradmin) = Email_DftSendTo
        dtr(f_useemailaddr) = Email_UseEmail
        dtr(f_email_cussendfrom) = Email_CusSendFrom
        dtr(f_email_cussendto) = Email_CusSendTo
        dtr(f_email_usecus) = Email_UseCusEmailAccounts
        ' Any value other than AssetOnly is written as "af", which Load reads back as
        ' AssetAndFields.
        If UIDInterpretation = UIDInterpretAs.AssetOnly Then
            dtr(f_uidinterpretation) = "aonly"
        Else
            dtr(f_uidinterpretation) = "af"
        End If
        dtr(f_verifyrelateddataonscan) = VerifyRelatedDataOnScan

        ' Scan actions go into Int32 columns as numbers, which GetScanAction maps back on load.
        dtr(f_ScanAct_P) = ScanHow_P
        dtr(f_ScanAct_C) = ScanHow_C
        dtr(f_ScanAct_L) = ScanHow_L

        ' These text values are the same tokens Load parses. An unlisted method is saved as
        ' "tcpip".
        Select Case SyncMenu
            Case SyncMethod.Email : dtr(f_SyncMenu) = "email"
            Case SyncMethod.PickByMenu : dtr(f_SyncMenu) = "pick"
            Case SyncMethod.TcpIp : dtr(f_SyncMenu) = "tcpip"
            Case SyncMethod.Usb : dtr(f_SyncMenu) = "usb"
            Case Else : dtr(f_SyncMenu) = "tcpip"
        End Select

        dt.AcceptChanges()
        DeleteFile(m_file)
        Try
            dt.WriteXml(m_file)
        Catch excpt As Exception
            MsgBox(excpt.ToString)
        End Try
        ' The widths file is rewritten only when entries exist. An empty dictionary leaves no
        ' file, which Load reads as no preferences.
        DeleteFile(gv.ColumnWidthFile)
        If ColumnWidthPreference.Count > 0 Then
            Using myw As New StreamWriter(gv.ColumnWidthFile)
                For Each kvp As Generic.KeyValuePair(Of String, Integer) In Me.ColumnWidthPreference
                    myw.WriteLine(kvp.Key & "=" & kvp.Value.ToString)
                Next
                myw.Close()
            End Using
        End If
        dt.Clear()
        dt.Dispose()
        dt = Nothing
    End Sub
    ''' <summary>
    ''' Uses the file paths from gv and loads immediately, so reading a field right after
    ''' construction gives stored values.
    ''' </summary>
    Public Sub New()
        m_file = gv.Inifile
        m_WoSentFile = gv.WoSentXml
        Load()
    End Sub
    ''' <summary>
    ''' Same as the default constructor, but with caller-supplied paths for the settings file and
    ''' the sent-orders file.
    ''' </summary>
    Public Sub New(ByVal IniFile As String, ByVal WoSentXml As String)
        m_file = IniFile
        m_WoSentFile = WoSentXml
        Load()
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first Dispose saves. The list is then set to Nothing, so a later Save skips
        ' writing the sent-orders file because of SaveWoSent's Nothing check.
        If Not Me.disposedValue Then

            Me.Save()
            WoAlreadySentBack.Clear()
            WoAlreadySentBack = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' An empty database field reads as False. Any other value goes through CBool. The argument is
    ''' passed ByRef but never changed.
    ''' </summary>
    Function Cbool2(ByRef Value As Object) As Boolean
        If IsDBNull(Value) Then
            Return False
        End If
        Return CBool(Value)
    End Function
    ''' <summary>
    ''' An empty database field reads as an empty string, so callers can call ToLower or Trim on the
    ''' result without a null check.
    ''' </summary>
    Function CStr2(ByRef Value As Object) As String
        If IsDBNull(Value) Then
            Return ""
        End If
        Return CStr(Value)
    End Function
End Class
End Namespace
