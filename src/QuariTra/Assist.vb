Namespace QuariTra
	''' <summary>
	''' ContextMenu offering Yes, No, Cancel and Sort for a cell of a DataGridExposed. Every click
	''' becomes one OnSelection event carrying the grid, the cell and the choice, so a listener
	''' needs only one handler.
	''' </summary>
	Public Class ContextMenuClass_YncSort
		Inherits ContextMenu

		Friend WithEvents mnuPopupYes As MenuItem
		Friend WithEvents mnuPopupNo As MenuItem
		Friend WithEvents mnuPopupCancel As MenuItem
		Friend WithEvents mnuPopupSort As MenuItem
		''' <summary>
		''' Must be set before Show is called, because Show uses the grid's top-level control as the
		''' menu's owner.
		''' </summary>
		Public CallingGrid As DataGridExposed = Nothing
		Public CallingCell As DataGridCell = Nothing
		''' <summary>
		''' Position relative to CallingGrid's top-level control, not to the grid itself, because
		''' that control is what Show passes to ContextMenu.Show.
		''' </summary>
		Public CallingPoint As Point = Nothing
		''' <summary>
		''' Raised once per click. The args are built from CallingGrid and CallingCell at click
		''' time, so changing those fields after Show changes what the listener receives.
		''' </summary>
		Event OnSelection(ByVal sender As Object, ByVal e As EventArgs_YncSort)

		''' <summary>
		''' Builds the four items in the fixed order Yes, No, Cancel, Sort, and the ampersands give
		''' each an accelerator letter. The other constructors chain here, so the items always
		''' exist.
		''' </summary>
		Sub New()
			MyBase.New()
			mnuPopupYes = New MenuItem
			mnuPopupNo = New MenuItem
			mnuPopupCancel = New MenuItem
			mnuPopupSort = New MenuItem

			mnuPopupYes.Text = "&Yes"
			mnuPopupNo.Text = "&No"
			mnuPopupCancel.Text = "&Cancel"
			mnuPopupSort.Text = "&Sort"

			MenuItems.Add(mnuPopupYes)
			MenuItems.Add(mnuPopupNo)
			MenuItems.Add(mnuPopupCancel)
			MenuItems.Add(mnuPopupSort)
		End Sub

		''' <summary>
		''' Keeps only the grid. The menu is shown later with Show(cell, point) for each cell.
		''' </summary>
		Sub New(ByVal CallingGrid As DataGridExposed)
			Me.New()
			Me.CallingGrid = CallingGrid
		End Sub

		''' <summary>
		''' Stores all three values and pops the menu up at once, so creating the menu is enough to
		''' show it.
		''' </summary>
		Sub New(ByVal CallingGrid As DataGridExposed, ByVal CallingCell As DataGridCell, ByVal CallingPoint As Point)
			Me.New()
			Me.CallingGrid = CallingGrid
			Me.CallingCell = CallingCell
			Me.CallingPoint = CallingPoint

			Me.Show()
		End Sub

		''' <summary>
		''' Drops the grid, cell and point so the disposed menu no longer references them. The items
		''' are cleared only when disposing is True.
		''' </summary>
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			MyBase.Dispose(disposing)
			If disposing Then
				CallingGrid = Nothing
				CallingCell = Nothing
				CallingPoint = Nothing
				MenuItems.Clear()
			End If
		End Sub

		Private Sub mnuPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Popup

		End Sub

		Private Sub mnuPopupCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupCancel.Click
			IssueOnSelectEvent(YncSortEnum.Cancel)
		End Sub

		Private Sub mnuPopupNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupNo.Click
			IssueOnSelectEvent(YncSortEnum.No)
		End Sub

		Private Sub mnuPopupSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupSort.Click
			IssueOnSelectEvent(YncSortEnum.Sort)
		End Sub

		Private Sub mnuPopupYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupYes.Click
			IssueOnSelectEvent(YncSortEnum.Yes)
		End Sub

		''' <summary>
		''' Shared by all four click handlers, so the args and the event are built the same way for
		''' every choice.
		''' </summary>
		Private Sub IssueOnSelectEvent(ByVal pSelection As YncSortEnum)
			Dim args As New EventArgs_YncSort(CallingGrid, CallingCell, pSelection)

			RaiseEvent OnSelection(Me, args)
		End Sub

		Overloads Sub Show()
			' Uses whatever cell and point are stored. If CallingGrid is Nothing, reading
			' TopLevelControl fails here.
			MyBase.Show(CallingGrid.TopLevelControl, CallingPoint)
		End Sub

		''' <summary>
		''' Lets one menu instance be reused for different cells: it updates the stored cell and
		''' point, then shows the menu.
		''' </summary>
		Overloads Sub Show(ByVal CallingCell As DataGridCell, ByVal CallingPoint As Point)
			Me.CallingCell = CallingCell
			Me.CallingPoint = CallingPoint
			Show()
		End Sub
	End Class

	''' <summary>
	''' Carries the grid, the cell and the choice to OnSelection listeners, with SelectionText
	''' giving the choice as a word.
	''' </summary>
	Public Class EventArgs_YncSort
		Inherits EventArgs
		Implements IDisposable

		Public Grid As DataGridExposed
		Public Cell As DataGridCell
		''' <summary>
		''' Unknown is kept when the constructor gets a value outside the four choices, and it is
		''' restored on dispose.
		''' </summary>
		Public Selection As YncSortEnum = YncSortEnum.Unknown
		Public SelectionText As String = "Unknown"

		Public Sub New(ByVal pGrid As DataGridExposed, ByVal pCell As DataGridCell, ByVal pSelection As YncSortEnum)
			Cell = pCell
			Grid = pGrid
			Selection = pSelection
			' Maps each choice to its display word. Any other value, including Unknown, gives
			' "Unknown".
			Select Case pSelection
				Case YncSortEnum.Cancel : SelectionText = "Cancel"
				Case YncSortEnum.No : SelectionText = "No"
				Case YncSortEnum.Sort : SelectionText = "Sort"
				Case YncSortEnum.Yes : SelectionText = "Yes"
				Case Else : SelectionText = "Unknown"
			End Select
		End Sub

#Region "IDisposable Support"
		Private disposedValue As Boolean = False        ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' Only the first call clears the fields, and later calls leave them alone.
			If Not Me.disposedValue Then
				If disposing Then
					Cell = Nothing
					Grid = Nothing
					Selection = YncSortEnum.Unknown
					SelectionText = Nothing
				End If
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

#End Region

	End Class

	''' <summary>
	''' DataGrid that reads non-public fields of its own runtime type by reflection. This exposes
	''' the visible row and column range, layout sizes and the scroll bars. It re-raises scroll bar
	''' changes as its own events, and it routes font changes through one value comparison so
	''' OnFontChange fires only when the name, size or style differ.
	''' </summary>
	Public Class DataGridExposed
		Inherits DataGrid

		''' <summary>
		''' Used only when the grid has no font yet and SetFont is given no name.
		''' </summary>
		Dim m_FontDefaultName As String = "Tacoma"
		Public Property FontDefaultName() As String
			Get
				Return m_FontDefaultName
			End Get
			Set(ByVal Value As String)
				m_FontDefaultName = Value
			End Set
		End Property

		Dim m_fontDefaultSize As Single = 8
		Public Property FontDefaultSize() As Single
			Get
				Return m_fontDefaultSize
			End Get
			Set(ByVal Value As Single)
				m_fontDefaultSize = Value
			End Set
		End Property

		Dim m_FontDefaultStyle As FontStyle = FontStyle.Bold
		Public Property FontDefaultStyle() As FontStyle
			Get
				Return m_FontDefaultStyle
			End Get
			Set(ByVal Value As FontStyle)
				m_FontDefaultStyle = Value
			End Set
		End Property

		''' <summary>
		''' Reads the field m_irowVisibleFirst by reflection on every access, with nothing cached.
		''' </summary>
		Public ReadOnly Property FirstVisibleRow() As Integer
			Get
				Dim objType As System.Type = GetType(DataGrid)
				Return objType.GetField("m_irowVisibleFirst", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField).GetValue(Me)
			End Get
		End Property

		''' <summary>
		''' Falls back to 2 when the field is not found, so width arithmetic such as
		''' AvailableColumnAreaWidth still gets a number.
		''' </summary>
		Public ReadOnly Property DefaultBorderWidth() As Integer
			Get
				Dim TheBindFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.FlattenHierarchy
				Dim objField As Reflection.FieldInfo = Me.GetType().GetField("v_cxyDefaultBorderWidth", TheBindFlags)
				If objField Is Nothing Then
					Return 2
				Else
					Return objField.GetValue(Me)
				End If
			End Get
		End Property

		''' <summary>
		''' Fallback of 20 when m_cyColumnHeader is not found.
		''' </summary>
		Public ReadOnly Property DefaultColumnHeaderHeight() As Integer
			Get
				Dim TheBindFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.FlattenHierarchy
				Dim objField As Reflection.FieldInfo = Me.GetType().GetField("m_cyColumnHeader", TheBindFlags)
				If objField Is Nothing Then
					Return 20
				Else
					Return objField.GetValue(Me)
				End If
			End Get
		End Property

		''' <summary>
		''' Fallback of 40 when v_cxDefaultRowHdrWidth is not found.
		''' </summary>
		Public ReadOnly Property DefaultRowHeaderWidth() As Integer
			Get
				Dim TheBindFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.FlattenHierarchy
				Dim objField As Reflection.FieldInfo = Me.GetType().GetField("v_cxDefaultRowHdrWidth", TheBindFlags)
				If objField Is Nothing Then
					Return 40
				Else
					Return objField.GetValue(Me)
				End If
			End Get
		End Property

		Public ReadOnly Property DefaultGridLineWidth() As Integer
			Get
				Dim TheBindFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.FlattenHierarchy
				Dim objField As Reflection.FieldInfo = Me.GetType().GetField("v_cxyDefaultGridLineWidth", TheBindFlags)
				If objField Is Nothing Then
					Return 2
				Else
					Return objField.GetValue(Me)
				End If
			End Get
		End Property

		Public ReadOnly Property LastVisibleRow() As Integer
			Get
				Dim objType As System.Type = GetType(DataGrid)
				Return objType.GetField("m_irowVisibleLast", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField).GetValue(Me)
			End Get
		End Property

		Public ReadOnly Property LastVisibleColumn() As Integer
			Get
				Dim objType As System.Type = GetType(DataGrid)
				Return objType.GetField("m_icolVisibleLast", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField).GetValue(Me)
			End Get
		End Property

		Event OnVsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs)
		Event OnHsbValueChange(ByVal sender As Object, ByVal e As System.EventArgs)
		Event OnFontChange(ByVal sender As Object, ByVal e As FontChange2EventArgs)

		''' <summary>
		''' Fetches the grid's own vertical bar through the field m_sbVert, so the ValueChanged
		''' handler is attached to that same bar.
		''' </summary>
		Private Function VsbRef() As VScrollBar
			Dim vsb As VScrollBar
			vsb = GetType(DataGrid).GetField("m_sbVert", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField).GetValue(Me)
			Return vsb
		End Function


		Private Function HsbRef() As HScrollBar
			Dim hsb As HScrollBar
			hsb = GetType(DataGrid).GetField("m_sbHorz", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField).GetValue(Me)
			Return hsb
		End Function

		Dim m_vsb As VScrollBar
		''' <summary>
		''' Fetches the bar again when the cached reference is Nothing, as it is after Dispose.
		''' </summary>
		ReadOnly Property VertScrollBar() As VScrollBar
			Get
				If m_vsb Is Nothing Then
					m_vsb = VsbRef()
				End If
				Return m_vsb
			End Get
		End Property

		Dim m_hsb As HScrollBar
		ReadOnly Property HorizScrollBar() As HScrollBar
			Get
				If m_hsb Is Nothing Then
					m_hsb = HsbRef()
				End If
				Return m_hsb
			End Get
		End Property

		''' <summary>
		''' Re-raises the change with the grid as sender, so listeners know which grid scrolled
		''' without touching the inner bar.
		''' </summary>
		Private Sub vsb_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
			RaiseEvent OnVsbValueChange(Me, e)
		End Sub
		Private Sub hsb_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
			RaiseEvent OnHsbValueChange(Me, e)
		End Sub

		''' <summary>
		''' Fetches and hooks both bars once per grid. Dispose removes exactly these handlers.
		''' </summary>
		Public Sub New()
			MyBase.New()

			m_vsb = VsbRef()
			m_hsb = HsbRef()

			AddHandler m_vsb.ValueChanged, AddressOf vsb_ValueChanged
			AddHandler m_hsb.ValueChanged, AddressOf hsb_ValueChanged
		End Sub

		''' <summary>
		''' Handlers are removed before MyBase.Dispose, so the bars hold no delegate back to this
		''' grid.
		''' </summary>
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If Not (m_hsb Is Nothing) Then
				RemoveHandler m_hsb.ValueChanged, AddressOf hsb_ValueChanged
				m_hsb = Nothing
			End If
			If Not (m_vsb Is Nothing) Then
				RemoveHandler m_vsb.ValueChanged, AddressOf vsb_ValueChanged
				m_vsb = Nothing
			End If
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' Width left for data columns: the grid width minus one border per side, minus the row
		''' header and the vertical bar when they are shown. For example, width 240 minus two
		''' borders of 2 gives 236, minus visible row headers of 40 gives 196, and minus an enabled
		''' bar 13 wide leaves 183.
		''' </summary>
		ReadOnly Property AvailableColumnAreaWidth() As Integer
			Get
				Dim currWidth As Integer = Me.Width - 2 * DefaultBorderWidth
				currWidth -= IIf(Me.RowHeadersVisible, DefaultRowHeaderWidth, 0)
				currWidth -= IIf(Me.VertScrollBar.Enabled, Me.VertScrollBar.Width, 0)

				Return currWidth
			End Get
		End Property

		''' <summary>
		''' Fills in missing parts from the current font, or from the FontDefault properties when
		''' there is no font, then applies the result. Size 0, NaN or under 6 counts as missing, and
		''' Regular style counts as missing, so an existing font's style is kept. For example, with
		''' a current font of 8 pt Bold, a call with Nothing, 10 and Regular gives 10 pt Bold.
		''' </summary>
		Private Function SetFont(ByVal Name As String, ByVal Size As Single, ByVal Style As FontStyle) As Boolean	' returns true if something was changed
			Const MinAllowableFontSize As Single = 6
			Dim rVal As Boolean = False
			' Name
			If String.IsNullOrEmpty(Name) Then
				If MyBase.Font Is Nothing Then
					Name = FontDefaultName
				Else
					Name = MyBase.Font.Name
				End If
			End If
			' Size
			If Size = 0.0F OrElse Single.IsNaN(Size) OrElse Size < MinAllowableFontSize Then
				If MyBase.Font Is Nothing Then
					Size = FontDefaultSize
				Else
					Size = MyBase.Font.Size
				End If
			End If
			' Style
			If Style = FontStyle.Regular Then
				If MyBase.Font Is Nothing Then
					Style = FontDefaultStyle
				Else
					Style = MyBase.Font.Style
				End If
			End If
			' Now just make the assignment
			If MyBase.Font Is Nothing Then
				' With no current font the new one is always a change, so no comparison is made.
				MyBase.Font = New Font(Name, Size, Style)
				rVal = True
				SetGridDefaultRowHeaderHeight(MyBase.Font)
			Else
				' Hands over to the Font overload, which decides whether anything differs.
				Dim newFont As New Font(Name, Size, Style)
				rVal = SetFont(newFont)	' this will set rVal if the font was newly assigned
				If Not rVal Then newFont.Dispose()
			End If
			Return rVal
		End Function
		''' <summary>
		''' Compares by value: names ignoring case, then size and style. A new Font equal to the
		''' current one counts as no change, so the Font and FontSize setters raise OnFontChange
		''' only on real differences.
		''' </summary>
		Private Function SetFont(ByVal Font As Font) As Boolean	' returns true if something was changed
			Dim rVal As Boolean = False
			If MyBase.Font Is Nothing AndAlso Font Is Nothing Then
				' do nothing - same item
			ElseIf MyBase.Font Is Nothing Then	' has none but new does
				MyBase.Font = Font
				rVal = True
			ElseIf Font Is Nothing Then	' has one but new does not
				MyBase.Font = Nothing
				rVal = True
			ElseIf Font.Name.ToUpper = MyBase.Font.Name.ToUpper AndAlso Font.Size = MyBase.Font.Size AndAlso Font.Style = MyBase.Font.Style Then
				' Both exist but contain the same data - consider this to be no change
			Else
				' Both exist and have different data
				MyBase.Font = Font
				rVal = True
			End If
			SetGridDefaultRowHeaderHeight(MyBase.Font)
			Return rVal
		End Function

		Public Overrides Property Font() As System.Drawing.Font
			Get
				Return MyBase.Font
			End Get
			Set(ByVal Value As System.Drawing.Font)
				' The event carries Value itself. For Nothing, the args hold a Nothing name, size
				' 0 and Regular style.
				If SetFont(Value) Then RaiseEvent OnFontChange(Me, New FontChange2EventArgs(Value))
			End Set
		End Property

		''' <summary>
		''' Returns NaN when no font is set, which is the same value SetFont treats as a missing
		''' size.
		''' </summary>
		Property FontSize() As Single
			Get
				If MyBase.Font Is Nothing Then
					Return Single.NaN
				Else
					Return MyBase.Font.Size
				End If
			End Get
			Set(ByVal Value As Single)
				' Passes a Nothing name and Regular style so that only the size changes. A size
				' under 6 is replaced by the current size, which gives no change and no event.
				If SetFont(Nothing, Value, FontStyle.Regular) Then RaiseEvent OnFontChange(Me, New FontChange2EventArgs(MyBase.Font))
			End Set
		End Property

		''' <summary>
		''' Unlike Font, setting this never raises OnFontChange. Its parts go through SetFont's
		''' filling rules, so a Regular template keeps the current style.
		''' </summary>
		Property FontTemplate() As System.Drawing.Font
			Get
				Return MyBase.Font
			End Get
			Set(ByVal Value As Font)
				If Value Is Nothing Then
					SetFont(Nothing)	' this handles the default situation
				Else
					SetFont(Value.Name, Value.Size, Value.Style)
				End If
			End Set
		End Property

		Public Sub SetGridDefaultRowHeaderHeight(ByVal fnt As Font)
			Dim fieldInfo As Reflection.FieldInfo
			Dim grdRenderer As Object
			Dim typ As Type
			Dim bindFlags As System.Reflection.BindingFlags

			bindFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
			fieldInfo = Me.GetType().GetField("m_renderer", bindFlags)
			If fieldInfo IsNot Nothing Then
				grdRenderer = fieldInfo.GetValue(Me)
				If grdRenderer IsNot Nothing Then
					typ = Me.GetType().Assembly().GetType("System.Windows.Forms.GridRenderer")
					If typ IsNot Nothing Then
						fieldInfo = typ.GetField("m_fntHeader", bindFlags)
					End If
				End If
			End If


		End Sub
	End Class

	''' <summary>
	''' Snapshot of a font's name, size and style, so listeners can read the values without the Font
	''' object.
	''' </summary>
	Public Class FontChange2EventArgs
		Inherits EventArgs

		Private m_Name As String
		Private m_Size As Single
		Private m_Style As FontStyle

		Public Sub New(ByVal TheFont As Font)
			' A missing font is recorded as a Nothing name, size 0 and Regular style.
			If TheFont Is Nothing Then
				m_Name = Nothing
				m_Size = CSng(0)
				m_Style = FontStyle.Regular
			Else
				With TheFont
					m_Name = .Name
					m_Size = .Size
					m_Style = .Style
				End With
			End If
		End Sub

		Public Sub New(ByVal Name As String, ByVal Size As Single, ByVal Style As FontStyle)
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

	''' <summary>
	''' Text column that colours each cell's background by state. Current and selected cells get
	''' highlight colours, and Boolean cells get green tones for True and red tones for False in
	''' every state.
	''' </summary>
	Public Class bsDataGridTextBoxColumn
		Inherits DataGridTextBoxColumn

		Private _dg As DataGrid = Nothing
		''' <summary>
		''' -1 means the index has not been found yet. ColumnNumber caches the index once it is
		''' found.
		''' </summary>
		Private _columnOrdinal As Integer = -1

		Sub New(ByVal Owner As DataGrid)
			MyBase.New()
			_dg = Owner
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			_dg = Nothing
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' Searches the owner's table styles for this column and caches the first index found.
		''' While nothing is found the value stays -1 and the search repeats on each access.
		''' </summary>
		ReadOnly Property ColumnNumber() As Integer
			Get
				If _columnOrdinal = -1 And Not _dg Is Nothing Then
					Dim t As DataGridTableStyle
					For Each t In _dg.TableStyles
						_columnOrdinal = t.GridColumnStyles.IndexOf(Me)
						If _columnOrdinal <> -1 Then Exit For
					Next
				End If
				Return _columnOrdinal
			End Get
		End Property

		''' <summary>
		''' Only the background brush is replaced. The base Paint in Finally always draws the cell,
		''' even when reading the value throws, using whichever brush had been chosen by then.
		''' </summary>
		Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, ByVal alignToRight As Boolean)
			Dim passedBrush As System.Drawing.Brush = backBrush
			Try
				Dim CellContents As Object
				' have to figure out what type of object is in the source
				If TypeOf source.List(rowNum) Is DataRowView Then
					CellContents = CType(source.List(rowNum), DataRowView).Row(Me.MappingName)
				ElseIf TypeOf source.List(rowNum) Is DataRow Then
					CellContents = CType(source.List(rowNum), DataRow)(Me.MappingName)
				ElseIf TypeOf source.List(rowNum) Is vBindingList Then
					CellContents = CType(source.List(rowNum), vBindingList).CellValue(rowNum, Me.MappingName)
				Else
					CellContents = Nothing
				End If
				If CellContents IsNot Nothing AndAlso Not _dg Is Nothing Then
					Dim bIsSelected As Boolean = _dg.IsSelected(rowNum)
					' Current means the grid's current cell is in this row and its column number
					' equals this column's index within its table style.
					Dim bIsCurrent As Boolean = (_dg.CurrentCell.ColumnNumber = Me.ColumnNumber) And (_dg.CurrentCell.RowNumber = rowNum)
					' A non-Boolean cell that is neither selected nor current keeps the passed
					' brush.
					If Not TypeOf CellContents Is Boolean Then
						If bIsSelected And bIsCurrent Then
							backBrush = New SolidBrush(System.Drawing.SystemColors.HotTrack)
						ElseIf bIsSelected Then
							backBrush = New SolidBrush(System.Drawing.SystemColors.Highlight)
						ElseIf bIsCurrent Then
							backBrush = New SolidBrush(Color.PowderBlue)
						End If
					Else
						Dim cB As Boolean = CellContents
						' Select Case True takes the first matching case, so selected-and-current
						' is tested before either state alone.
						Select Case True
							Case bIsSelected And bIsCurrent
								If cB Then
									backBrush = New SolidBrush(Color.Green)
								Else
									backBrush = New SolidBrush(Color.DarkRed)
								End If
							Case bIsSelected
								If cB Then
									backBrush = New SolidBrush(Color.DarkOliveGreen)
								Else
									backBrush = New SolidBrush(Color.RosyBrown)
								End If
							Case bIsCurrent
								If cB Then
									backBrush = New SolidBrush(Color.LightGreen)
								Else
									backBrush = New SolidBrush(Color.LightSalmon)
								End If
							Case Else
								If cB Then
									backBrush = New SolidBrush(Color.LightGreen)
								Else
									backBrush = New SolidBrush(Color.LightSalmon)
								End If
						End Select
					End If
				End If
			Catch ex As Exception
			Finally
				MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
				If backBrush IsNot passedBrush Then backBrush.Dispose()
			End Try
		End Sub
	End Class
End Namespace
