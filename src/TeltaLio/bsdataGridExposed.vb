Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Namespace TeltaLio
''' <summary>
''' Grid subclass that exposes the visible row and column indices and the built-in scroll bars
''' through the base DataGrid's own members, and layout sizes read from its private fields by name
''' through reflection (with fixed fallbacks when a field is absent). It routes every font change
''' through SetFont so that OnFontChange is raised only when the font really changed.
''' </summary>
Public Class DataGridExposed
    Inherits DataGrid
    ''' <summary>
    ''' Name used by SetFont only when no name is passed and the grid has no font yet. Changing it
    ''' later leaves an existing font alone.
    ''' </summary>
    Public Property FontDefaultName() As String
        Get
            Return m_FontDefaultName
        End Get
        Set(value As String)
            m_FontDefaultName = Value
        End Set
    End Property
    Private m_FontDefaultName As String = "Tacoma"
    ''' <summary>
    ''' Fallback size for the same case. SetFont uses it when the requested size is 0, NaN or below
    ''' 6 and the grid has no font.
    ''' </summary>
    Public Property FontDefaultSize() As Single
        Get
            Return m_fontDefaultSize
        End Get
        Set(value As Single)
            m_fontDefaultSize = Value
        End Set
    End Property
    Private m_fontDefaultSize As Single = 8
    ''' <summary>
    ''' Fallback style, used by SetFont only while the grid has no font and the requested style is
    ''' Nothing.
    ''' </summary>
    Public Property FontDefaultStyle() As FontStyle
        Get
            Return m_FontDefaultStyle
        End Get
        Set(value As System.Drawing.FontStyle)
            m_FontDefaultStyle = Value
        End Set
    End Property
    Private m_FontDefaultStyle As FontStyle = FontStyle.Bold
    Public ReadOnly Property FirstVisibleRow As Integer
            Get
                ' The desktop grid scrolls its vertical bar in whole rows, so the bar's value is
                ' the first visible row; with the bar hidden every row fits and row 0 is first.
                If Me.VertScrollBar Is Nothing OrElse Not Me.VertScrollBar.Visible Then Return 0
                Return Me.VertScrollBar.Value
            End Get
    End Property
    ''' <summary>
    ''' Searches instance and static, public and non-public fields up the hierarchy. When no such
    ''' field is found, a fixed 2 is returned, so callers such as AvailableColumnAreaWidth always
    ''' get a number.
    ''' </summary>
    Public ReadOnly Property DefaultBorderWidth As Integer
        '  ' .Net 3.7 "v_cxyDefaultBorderWidth"
        Get
            Dim bf As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
            Dim fi As FieldInfo = Me.GetType.GetField("v_cxyDefaultBorderWidth", bf)
            If fi Is Nothing Then Return 2
            Return CInt(fi.GetValue(Me))
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as DefaultBorderWidth, returning 20 when the field is absent.
    ''' </summary>
    Public ReadOnly Property DefaultColumnHeaderHeight As Integer
        '  ' .Net 3.7 "m_cyColumnHeader"
        Get
            Dim bf As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
            Dim fi As FieldInfo = Me.GetType.GetField("m_cyColumnHeader", bf)
            If fi Is Nothing Then Return 20
            Return CInt(fi.GetValue(Me))
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as DefaultBorderWidth, returning 40 when the field is absent;
    ''' AvailableColumnAreaWidth subtracts it only while row headers show.
    ''' </summary>
    Public ReadOnly Property DefaultRowHeaderWidth As Integer
        '  ' .Net 3.7 "v_cxDefaultRowHdrWidth"
        Get
            Dim bf As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
            Dim fi As FieldInfo = Me.GetType.GetField("v_cxDefaultRowHdrWidth", bf)
            If fi Is Nothing Then Return 40
            Return CInt(fi.GetValue(Me))
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as DefaultBorderWidth, returning 2 when the field is absent.
    ''' </summary>
    Public ReadOnly Property DefaultGridLineWidth As Integer
        '  ' .Net 3.7 "v_cxyDefaultGridLineWidth"
        Get
            Dim bf As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy
            Dim fi As FieldInfo = Me.GetType.GetField("v_cxyDefaultGridLineWidth", bf)
            If fi Is Nothing Then Return 2
            Return CInt(fi.GetValue(Me))
        End Get
    End Property
    Public ReadOnly Property LastVisibleRow As Integer
        Get
            ' Counted on from FirstVisibleRow by the grid's visible row count.
            Return Me.FirstVisibleRow + Me.VisibleRowCount - 1
        End Get
    End Property

    Public ReadOnly Property LastVisibleColumn As Integer
        Get
            ' Last visible column index, read the same way; together with the row indices it lets
            ' a caller tell which cells are on screen.
            Return Me.FirstVisibleColumn + Me.VisibleColumnCount - 1
        End Get
    End Property

    '''' Allows the scroll bar to deliver changes in it's value
    Public Delegate Sub OnVsbValueChangeEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised from vsb_ValueChanged with the grid, not the scroll bar, as sender.
    ''' </summary>
    Public Event OnVsbValueChange As OnVsbValueChangeEventHandler
    Public Delegate Sub OnHsbValueChangeEventHandler(sender As Object, e As EventArgs)
    Public Event OnHsbValueChange As OnHsbValueChangeEventHandler
    Public Delegate Sub OnFontChangeEventHandler(sender As Object, e As FontChange2EventArgs)
    ''' <summary>
    ''' Raised only by the Font and FontSize setters, and only when SetFont reports a change;
    ''' FontTemplate never raises it.
    ''' </summary>
    Public Event OnFontChange As OnFontChangeEventHandler
    Private Function VsbRef() As VScrollBar
        ' Takes the grid's own vertical scroll bar from the base grid's protected VertScrollBar so
        ' its ValueChanged can be hooked. It is called once by the field initializer and again
        ' lazily if the cached copy is Nothing.
        Dim vsb As VScrollBar = CType(MyBase.VertScrollBar, VScrollBar)
        Return vsb
    End Function
    Private Function HsbRef() As HScrollBar
        Dim hsb As HScrollBar = CType(MyBase.HorizScrollBar, HScrollBar)
        Return hsb
    End Function

    ''' <summary>
    ''' VB runs field initializers after the base constructor, so the base grid already holds its
    ''' scroll bars here. New relies on this field being filled before its AddHandler.
    ''' </summary>
    Private m_vsb As VScrollBar = VsbRef()
    ''' <summary>
    ''' Returns the cached bar and fetches the bar again if the cache is empty, e.g. after
    ''' Dispose set it to Nothing.
    ''' </summary>
    Public ReadOnly Property VertScrollBar() As VScrollBar
        Get
            If m_vsb Is Nothing Then
                m_vsb = VsbRef()
            End If
            Return m_vsb
        End Get
    End Property
    Private m_hsb As HScrollBar = HsbRef()
    Public ReadOnly Property HorizScrollBar() As HScrollBar
        Get
            If m_hsb Is Nothing Then
                m_hsb = HsbRef()
            End If
            Return m_hsb
        End Get
    End Property
    ''' <summary>
    ''' Relays the inner scroll bar's change under the grid's identity, so handlers can cast sender
    ''' to DataGridExposed.
    ''' </summary>
    Private Sub vsb_ValueChanged(sender As Object, e As EventArgs)
        RaiseEvent OnVsbValueChange(Me, e)
    End Sub

    Private Sub hsb_ValueChanged(sender As Object, e As EventArgs)
        RaiseEvent OnHsbValueChange(Me, e)
    End Sub
    ''' <summary>
    ''' Hooks both scroll bars captured by the field initializers, so every scroll is reported
    ''' through OnVsbValueChange and OnHsbValueChange.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The Compact Framework grid shows no row for new records, and sorts nothing on header taps
        ' (the forms sort for themselves).
        Me.ReadOnly = True : Me.AllowSorting = False
        ' It has no caption bar either, and its row and column headers follow the grid, where the
        ' desktop grid takes them from each table style.
        Me.CaptionVisible = False
        AddHandler Me.TableStyles.CollectionChanged, AddressOf TableStyles_CollectionChanged
        AddHandler m_vsb.ValueChanged, AddressOf vsb_ValueChanged
        AddHandler m_hsb.ValueChanged, AddressOf hsb_ValueChanged
    End Sub
    ''' <summary>
    ''' The Compact Framework grid never edits a cell in place: the grids open their own editors.
    ''' The desktop grid's columns would show (and focus) their editing boxes over the current
    ''' cell, so those boxes are kept out of the grid.
    ''' </summary>
    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        If TypeOf e.Control Is DataGridTextBox Then Me.Controls.Remove(e.Control)
    End Sub
    ''' <summary>
    ''' The Compact Framework grid sizes its rows from its font; the desktop grid keeps the height
    ''' each row had when it was bound, so the rows are bound again and put back on the same cell.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        MyBase.OnFontChanged(e)
        If MyBase.DataSource Is Nothing OrElse Not Me.IsHandleCreated Then Return
        Dim ds As Object = MyBase.DataSource, cc As DataGridCell = MyBase.CurrentCell
        MyBase.DataSource = Nothing
        MyBase.DataSource = ds
        m_ReportedCell = cc
        If cc.RowNumber > 0 Then MyBase.CurrentCell = cc
    End Sub
    ''' <summary>
    ''' The cell last reported as current, none after a new source is bound. The desktop grid
    ''' reports a change of cell also each time its list is reset (for example when the table's
    ''' changes are accepted) though the cell stays; the Compact Framework grid does not.
    ''' </summary>
    Private m_ReportedCell As New DataGridCell(-1, -1)
    Protected Overrides Sub OnCurrentCellChanged(ByVal e As EventArgs)
        If MyBase.CurrentCell.Equals(m_ReportedCell) Then Return
        m_ReportedCell = MyBase.CurrentCell
        MyBase.OnCurrentCellChanged(e)
    End Sub
    ''' <summary>
    ''' The desktop grid, having no row for new records, fails (and stays stuck) when the first row
    ''' goes into an empty list: it moves to that row before it has made a place for it. So a
    ''' handler is hooked to the list ahead of the grid's own, and binds the rows again first.
    ''' </summary>
    Public Shadows Property DataSource() As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal value As Object)
            Dim cm As CurrencyManager = Nothing
            If value IsNot Nothing AndAlso Me.BindingContext IsNot Nothing Then cm = TryCast(Me.BindingContext(value), CurrencyManager)
            If cm IsNot Nothing Then RemoveHandler cm.PositionChanged, AddressOf List_PositionChanged : AddHandler cm.PositionChanged, AddressOf List_PositionChanged
            MyBase.DataSource = value
        End Set
    End Property
    Private Sub List_PositionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot Me.ListManager OrElse Me.ListManager.Count <> 1 OrElse Me.ListManager.Position <> 0 Then Return
        Dim ds As Object = MyBase.DataSource
        MyBase.DataSource = Nothing
        MyBase.DataSource = ds
    End Sub
    Protected Overrides Sub OnDataSourceChanged(ByVal e As EventArgs)
        m_ReportedCell = New DataGridCell(-1, -1)
        MyBase.OnDataSourceChanged(e)
    End Sub
    ''' <summary>
    ''' The Compact Framework grid takes Enter and Escape as ordinary keys (the grids open, save and
    ''' close their editors on them); the desktop grid would use them up as dialog keys, for itself
    ''' and for the edit box on it.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If (keyData And Keys.KeyCode) = Keys.Enter OrElse (keyData And Keys.KeyCode) = Keys.Escape Then Return False
        Return MyBase.ProcessDialogKey(keyData)
    End Function
    ''' <summary>
    ''' The grid's row in its list, -1 when the list is empty, as the Compact Framework grid gives
    ''' it; the desktop grid here would still give row 0.
    ''' </summary>
    Public Shadows Property CurrentRowIndex() As Integer
        Get
            If Me.ListManager Is Nothing OrElse Me.ListManager.Count = 0 Then Return -1
            Return MyBase.CurrentRowIndex
        End Get
        Set(ByVal value As Integer)
            MyBase.CurrentRowIndex = value
        End Set
    End Property
    ''' <summary>
    ''' The desktop grid commits its current row when it loses the focus, which fails once a lookup
    ''' list has been emptied while still bound; the Compact Framework grid commits nothing.
    ''' </summary>
    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        Try
            MyBase.OnLeave(e)
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub
    ''' <summary>
    ''' The desktop grid starts editing its current cell when it takes the focus, which with an
    ''' empty list fails on row 0; the Compact Framework grid has no cell to edit then.
    ''' </summary>
    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        If Me.ListManager IsNot Nothing AndAlso Me.ListManager.Count = 0 Then Return
        MyBase.OnEnter(e)
    End Sub
    ''' <summary>
    ''' The grid's header flags, passed on to the table styles it already has as well (an added style
    ''' takes them in TableStyles_CollectionChanged), since the desktop grid reads them from its
    ''' current style.
    ''' </summary>
    Public Shadows Property RowHeadersVisible() As Boolean
        Get
            Return MyBase.RowHeadersVisible
        End Get
        Set(ByVal value As Boolean)
            MyBase.RowHeadersVisible = value
            For Each ts As DataGridTableStyle In Me.TableStyles : ts.RowHeadersVisible = value : Next
        End Set
    End Property
    Public Shadows Property ColumnHeadersVisible() As Boolean
        Get
            Return MyBase.ColumnHeadersVisible
        End Get
        Set(ByVal value As Boolean)
            MyBase.ColumnHeadersVisible = value
            For Each ts As DataGridTableStyle In Me.TableStyles : ts.ColumnHeadersVisible = value : Next
        End Set
    End Property
    Private Sub TableStyles_CollectionChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        Dim ts As DataGridTableStyle = TryCast(e.Element, DataGridTableStyle)
        If e.Action = System.ComponentModel.CollectionChangeAction.Add AndAlso ts IsNot Nothing Then
            ts.RowHeadersVisible = Me.RowHeadersVisible
            ts.ColumnHeadersVisible = Me.ColumnHeadersVisible
        End If
    End Sub
    ''' <summary>
    ''' The desktop DataGrid refuses CurrentCell until its window exists, which the Compact
    ''' Framework's grid does not; forms set it up before they are shown, so the window (and its
    ''' parent's first, so that it is made inside it) is made here when missing. With an empty list
    ''' it has no cell to move to, where the desktop grid would scroll to row 0 and fail.
    ''' </summary>
    Public Shadows Property CurrentCell() As DataGridCell
        Get
            Return MyBase.CurrentCell
        End Get
        Set(ByVal value As DataGridCell)
            If Me.ListManager IsNot Nothing AndAlso Me.ListManager.Count = 0 Then Return
            If Not Me.IsHandleCreated AndAlso Me.Parent IsNot Nothing Then Dim h As IntPtr = Me.Parent.Handle
            If Not Me.IsHandleCreated Then Me.CreateHandle()
            MyBase.CurrentCell = value
        End Set
    End Property
    ''' <summary>
    ''' Unhooks the relays and drops the cached bars before the base grid disposes, so the bars keep
    ''' no delegate pointing back at this grid. The Nothing checks let Dispose run more than once.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_hsb Is Nothing Then
            RemoveHandler m_hsb.ValueChanged, AddressOf hsb_ValueChanged
            m_hsb = Nothing
        End If
        If Not m_vsb Is Nothing Then
            RemoveHandler m_vsb.ValueChanged, AddressOf vsb_ValueChanged
            m_vsb = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
#Region "Column tool"
    ''' <summary>
    ''' Width left for data columns: the grid width, less both borders, the row header width when
    ''' row headers show, and the vertical bar width when it is enabled. Example: width 240, border
    ''' 2, headers 40 and a 13-wide bar give 240 - 4 - 40 - 13 = 183.
    ''' </summary>
    Public ReadOnly Property AvailableColumnAreaWidth() As Integer
        Get
            Dim ret As Integer = Me.Width - (2 * Me.DefaultBorderWidth)
            ret -= CType(IIf(Me.RowHeadersVisible, DefaultRowHeaderWidth, 0), Integer)
            ret -= CType(IIf(Me.VertScrollBar.Enabled, Me.VertScrollBar.Width, 0), Integer)
            Return ret
        End Get
    End Property
#End Region
#Region "Font tool"
    'Requirements: Font
    'the only way an easy way (through a darn persistant cache, grr) to set row height is through the font.

    ' | I want this class to be able to set something as simple as a font size without a Font creator there, then re-cal all grid settings
    Private Function SetFont(ByVal Name As String, ByVal Size As Single, ByVal Style As FontStyle) As Boolean
        ' Each missing part is filled from the current font when there is one, otherwise from the
        ' FontDefault properties. This lets FontSize change the size alone while keeping the name
        ' and style.
        If String.IsNullOrEmpty(Name) Then
            If Me.Font Is Nothing Then
                Name = Me.FontDefaultName
            Else
                Name = Me.Font.Name
            End If
        End If
        ' Sizes of 0, NaN or under 6 count as not given. For example, setting FontSize to 4 keeps
        ' the current size, or 8 by default on a grid with no font.
        If Size = 0 OrElse Single.IsNaN(Size) OrElse Size < 6 Then
            If Me.Font Is Nothing Then
                Size = Me.FontDefaultSize
            Else
                Size = Me.Font.Size
            End If
        End If
        ' FontStyle.Regular is 0, the same as Nothing, so a request for Regular is replaced by the
        ' current or default style just like an omitted one.
        If Style = Nothing Then
            If Me.Font Is Nothing Then
                Style = Me.FontDefaultStyle
            Else
                Style = Me.Font.Style
            End If
        End If
        Dim ReturnValue As Boolean = False
        ' With no font, the new font is assigned directly and True is returned. Otherwise the font
        ' is built and handed to the Font overload, which decides whether it differs.
        If Me.Font Is Nothing Then
            MyBase.Font = New System.Drawing.Font(Name, Size, Style)
            ReturnValue = True
            SetGridDefaultRowHeaderHeight(MyBase.Font)
        Else
            SetFont(New System.Drawing.Font(Name, Size, Style))
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Compares the name without regard to letter case, plus the size and style, against the base
    ''' font. It assigns only when something differs or exactly one side is Nothing, and the result
    ''' tells callers whether to raise OnFontChange; e.g. the same name in other letter case with
    ''' equal size and style returns False.
    ''' </summary>
    Private Function SetFont(ByVal Font As Font) As Boolean
        Dim ReturnValue As Boolean = False
        If Me.Font Is Nothing AndAlso Font Is Nothing Then
            ' same
        ElseIf Me.Font Is Nothing Then
            ' mybase's font may be nothing 
            MyBase.Font = Font
            ReturnValue = True
        ElseIf Font Is Nothing Then
            MyBase.Font = Nothing
            ReturnValue = True
        ElseIf Font.Name.ToUpper = MyBase.Font.Name.ToUpper AndAlso _
                    Font.Size = MyBase.Font.Size AndAlso _
                    Font.Style = MyBase.Font.Style Then
            ' same 
        Else
            MyBase.Font = Font
            ReturnValue = True
        End If
        ' Runs on every path, even when nothing changed.
        SetGridDefaultRowHeaderHeight(MyBase.Font)
        Return ReturnValue
    End Function
    ' 20081103
    Public Overrides Property Font() As Font
        Get
            ' Returns the base font, which may be Nothing; SetFont reads through this getter to
            ' test for that.
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            ' Only a real change raises OnFontChange, carrying the passed font's name, size and
            ' style.
            If SetFont(value) Then
                Dim e As FontChange2EventArgs = New FontChange2EventArgs(value)
                RaiseEvent OnFontChange(Me, e)
            End If
        End Set
    End Property
    ''' <summary>
    ''' NaN from the getter marks a grid with no font. The setter passes Nothing for name and style
    ''' so that SetFont keeps the current ones.
    ''' </summary>
    Public Property FontSize() As Single
        Get
            If MyBase.Font Is Nothing Then
                Return Single.NaN
            Else
                Return MyBase.Font.Size
            End If
        End Get
        Set(ByVal value As Single)
            If SetFont(Nothing, value, Nothing) Then
                Dim e As FontChange2EventArgs = New FontChange2EventArgs(MyBase.Font)
                RaiseEvent OnFontChange(Me, e)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Copies a template's name, size and style into a new font rather than storing the template
    ''' itself, while a Nothing template goes through the Font overload to clear the font. No event
    ''' is raised either way.
    ''' </summary>
    Public Property FontTemplate() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            If value Is Nothing Then
                SetFont(CType(Nothing, Font))
            Else
                SetFont(value.Name, value.Size, value.Style)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the grid's private renderer field, then the header-font field on the GridRenderer
    ''' type from the grid's assembly. Every step is guarded, so a missing field or renderer ends
    ''' the method without an exception.
    ''' </summary>
    Public Sub SetGridDefaultRowHeaderHeight(ByVal fnt As Font)
        Dim fi As FieldInfo
        fi = Me.GetType.GetField("m_renderer", BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic)
        Dim v As Object
        Dim t As Type
        If Not fi Is Nothing Then
            v = fi.GetValue(Me)
            If Not v Is Nothing Then
                t = Me.GetType.Assembly.GetType("System.Windows.Forms.GridRenderer")
                If Not t Is Nothing Then
                    fi = t.GetField("m_fntHeader", BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic)
                End If
            End If
        End If
    End Sub
#End Region

End Class
''' <summary>
''' Copy of a font's name, size and style taken when the event is raised, so handlers read plain
''' values rather than the font object.
''' </summary>
Public Class FontChange2EventArgs
    Inherits EventArgs
    Private m_Name As String
    Private m_Size As Single
    Private m_Style As System.Drawing.FontStyle
    Public Sub New(ByVal TheFont As Font)
        MyBase.New()
        ' A Nothing font yields a null name, size 0 and a style of Nothing (Regular), the same
        ' values SetFont treats as not given.
        If TheFont Is Nothing Then
            Me.m_Name = vbNullString
            Me.m_Size = 0
            Me.m_Style = Nothing
        Else
            With TheFont
                Me.m_Name = .Name
                Me.m_Size = .Size
                Me.m_Style = .Style
            End With
        End If
    End Sub
    ''' <summary>
    ''' Stores the values as passed, without checks.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Size As Single, ByVal Style As FontStyle)
        MyBase.New()
        Me.m_Name = Name
        Me.m_Size = Size
        Me.m_Style = Style
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property Size() As Single
        Get
            Return m_Size
        End Get
    End Property
    Public ReadOnly Property Style() As FontStyle
        Get
            Return m_Style
        End Get
    End Property
End Class
End Namespace
