Option Strict On
Option Explicit On
Option Infer On
Imports System.ComponentModel
Imports TeltaLio.DraraDor

Namespace TeltaLio
    ''' <summary>
    ''' IBindingList implementation for vFileHelper class.
    ''' provides sorting and searching for a Data File - limited to 2048 columns and 16,777,215 records.
    ''' Also "Merges" file and index of vFileHelper.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class vBindingList
        Implements IBindingList
        Implements IDisposable
        ''' <summary>
        ''' Holds the column number that ApplySort parsed from the sort descriptor's name. A value
        ''' of -1 means there is no sort column; the constructor, Clear, RemoveSort and Dispose all
        ''' put it back to -1.
        ''' </summary>
        Public ReadOnly Property SortColumn() As Integer
            Get
                Return m_SortColumn
            End Get
        End Property
        ''' <summary>
        ''' Exposes the same vFileHelper instance that every lookup in this list uses. Changing its
        ''' file through this property changes what Count, Item and the searches see.
        ''' </summary>
        Public ReadOnly Property FileHelper() As vFileHelper
            Get
                Return m_FileHelper
            End Get
        End Property

        ''' <summary>
        ''' Created with the list and never replaced. It supplies m_RecCount, Columns, IdxItem and
        ''' an indexer that returns raw record text.
        ''' </summary>
        Private m_FileHelper As New vFileHelper
        ''' <summary>
        ''' Both this flag and m_SortColumn must show a sort before rows are remapped. DataRecordOf
        ''' treats the list as unsorted when the flag is False or the column is negative.
        ''' </summary>
        Private m_IsSorted As Boolean = False
        Private m_SortDirection As ListSortDirection = ListSortDirection.Ascending
        Private m_SortDescriptor As PropertyDescriptor
        Private m_SortColumn As Integer
        ''' <summary>
        ''' Raised only through OnListChanged. ApplySort and RemoveSort raise it with a Reset.
        ''' </summary>
        Public Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged


        ''' <summary>vBinding List Constructor</summary>
        ''' <remarks>By Design the File Name and Path must be set by SetFileName
        '''  immediately after creation of a new instance of this class</remarks>
        Public Sub New()
            MyBase.New()
            'Must do following to create collection
            m_FileHelper.CloseFile()

            ' A sort column of -1 makes every row number equal its record number.
            m_SortColumn = -1
        End Sub
        ''' <summary>
        ''' Calls the parameterless constructor first, so the helper is closed and the sort is
        ''' cleared before the file name is taken from LookupItem.
        ''' </summary>
        Public Sub New(ByVal LookupItem As LookupListItem)
            Me.New()
            With LookupItem
                m_FileHelper.SetFilename(LookupItem) 'Set File Name
            End With
        End Sub
        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            Throw New NotImplementedException()
        End Sub
        ''' <summary>
        ''' Reads the helper's record count on every call, so the count follows whatever file the
        ''' helper currently has open.
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return m_FileHelper.m_RecCount
            End Get
        End Property
        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property
        ''' <summary>
        ''' Each call returns a new vEnumerator2 bound to this list. It walks rows through Item, so
        ''' it follows the current sort order.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New vEnumerator2(Me)
        End Function
        Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Throw New NotSupportedException()
        End Function
        ''' <summary>
        ''' Closes the file and clears the sort column and flag. m_SortDescriptor and
        ''' m_SortDirection are left as they were, and no ListChanged is raised.
        ''' </summary>
        Public Sub Clear() Implements System.Collections.IList.Clear
            Me.m_FileHelper.CloseFile()
            m_SortColumn = -1
            Me.m_IsSorted = False
        End Sub
        Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Throw New NotImplementedException()
        End Function
        Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Throw New NotImplementedException()
        End Function
        Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            Throw New NotSupportedException()
        End Sub
        Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                ' The list is fixed-size and read-only: Add, Insert, Remove, RemoveAt, AddNew and
                ' the Item setter all throw NotSupportedException.
                Return True
            End Get
        End Property
        Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Maps a displayed row to its record number, using the list's own current sort state.
        ''' </summary>
        Public Function CurrentRecordOf(ByVal DesiredRowIndex As Integer) As Integer
            Return Me.DataRecordOf(DesiredRowIndex, Me.m_IsSorted, Me.m_SortDirection, Me.m_SortColumn)
        End Function

        ''' <summary>
        ''' Return Current Row Number for requested Record ('raw' function)
        '''  no checking of valid column performed..
        ''' </summary>
        ''' <param name="RecordIndex">Record number</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CurrentRowOf(ByVal RecordIndex As Integer) As Integer
            ' Returns -1 for any index outside 0 to m_RecCount - 1, which includes every index
            ' when the file is empty.
            If RecordIndex < 0 OrElse RecordIndex >= m_FileHelper.m_RecCount Then Return -1
            ' Without a sort column, the record number is already the row number.
            If m_SortColumn < 0 Then Return RecordIndex
            ' Each index entry is made of 6-character numeric fields. The first Columns.Count
            ' fields are read by DataRecordOf as record numbers, one per sort column. The fields
            ' after them hold this record's rank in each column's order. Example: with 3 columns
            ' and sort column 1, the rank is read from characters 24 to 29, because (3 + 1) * 6 =
            ' 24.
            Dim IdxItem As String = m_FileHelper.IdxItem(RecordIndex)
            ' Get Sort column item, compute current RowNumber
            Dim SortColumnOffset As Integer = CType(IdxItem.Substring((m_FileHelper.Columns.Count + m_SortColumn) * 6, 6), Integer)

            ' A descending row mirrors the ascending rank. With 10 records, rank 2 becomes row 10
            ' - 2 - 1 = 7.
            If m_SortDirection = System.ComponentModel.ListSortDirection.Descending Then
                Return m_FileHelper.m_RecCount - SortColumnOffset - 1
            Else
                Return CType(SortColumnOffset, Integer)
            End If
        End Function
        ''' <summary>
        ''' Return record num based on Selection Variables. Force static 
        '''   selection variables to be passed, if we just use shared Sort
        '''   properties they can be disposed.
        ''' </summary>
        ''' <param name="DesiredRowIndex">Desired row index, range 0...
        '''   Record count</param>
        ''' <param name="Sorted">Sorted TRUE/FALSE</param>
        ''' <param name="SortDirectin">Sort Direction if Sorted TRUE</param>
        ''' <param name="SortColumn">Sort column number if Sorted TRUE,
        '''  range 0 Col count - 1</param>
        ''' <returns>Record index if OK, -1 if error</returns>
        ''' <remarks></remarks>
        Public Function DataRecordOf(ByVal DesiredRowIndex As Integer, ByVal Sorted As Boolean, _
                                            ByVal SortDirectin As ListSortDirection, _
                                            ByVal SortColumn As Integer) As Integer
            Dim RecordIndex As Integer
            ' Returns -1 when the row is outside the record range.
            If DesiredRowIndex < 0 OrElse _
               DesiredRowIndex >= m_FileHelper.m_RecCount Then Return -1

            ' When unsorted, rows and records coincide.
            If Sorted = False OrElse _
                     SortColumn < 0 Then Return DesiredRowIndex

            ' If Direction is Descending, entries are stored in
            '  reverse order
            Dim IndexData As String = Nothing
            ' For a descending sort the entry is read from the opposite end. With 10 records, row
            ' 0 reads entry 9 and row 9 reads entry 0.
            If SortDirectin = ListSortDirection.Descending Then
                IndexData = m_FileHelper.IdxItem(m_FileHelper.m_RecCount - _
                                    DesiredRowIndex - 1)
            Else
                IndexData = m_FileHelper.IdxItem(DesiredRowIndex)
            End If
            ' The SortColumn-th 6-digit field of the entry is the record number. For column 2 this
            ' is characters 12 to 17. CType throws InvalidCastException if that text is not
            ' numeric.
            RecordIndex = CType(IndexData.
               Substring(SortColumn * 6, 6), Integer)

            Return RecordIndex
        End Function
        ''' <summary>
        ''' Returns the raw record text for a row in the current order, or Nothing for an
        ''' out-of-range row.
        ''' </summary>
        Private Function RawItem(ByVal DesiredRowIndex As Integer) As String
            Dim RecordIndex As Integer = DataRecordOf(DesiredRowIndex, _
                        m_IsSorted, m_SortDirection, m_SortColumn)

            If RecordIndex > -1 Then Return m_FileHelper(RecordIndex) Else Return Nothing
        End Function
        ''' <summary>
        ''' Builds a new vRecord on every read. It passes the row's raw text, the row index itself
        ''' and a new list of each column's CopyOf. An out-of-range row passes Nothing as the raw
        ''' text.
        ''' </summary>
        Default Public Property Item(ByVal RowIndex As Integer) As Object Implements System.Collections.IList.Item
            Get
                Dim Record As vRecord
                Dim Flds As New List(Of vColumn)
                For Each Fld As vColumn In m_FileHelper.Columns
                    Flds.Add(Fld.CopyOf)
                Next
                Record = New vRecord(RawItem(RowIndex), RowIndex, Flds)
                Return Record
            End Get
            Set(ByVal value As Object)
                Throw New NotSupportedException() 'Can't set item
            End Set
        End Property
        ''' <summary>Return Cell contents with Rowindex
        ''' based on current sort position</summary>
        ''' <param name="Rowindex">Base 0, range 0-(Less than record count)</param>
        ''' <param name="ColIndex">column index of column to return</param>
        ''' <returns></returns>
        Public Function CellValue(ByVal Rowindex As Integer, ByVal ColIndex As Integer) As String
            ' Any exception, or a Nothing column value, results in an empty string rather than an
            ' error.
            Dim cVal As String = ""
            Try
                Dim Rec As vRecord = DirectCast(Me(Rowindex), vRecord)
                cVal = Rec.ColValue(ColIndex)
                If cVal Is Nothing Then cVal = ""
            Catch ex As Exception
            End Try
            Return cVal
        End Function
        ''' <summary>Return Cell contents with Rowindex
        ''' based on current sort position</summary>
        ''' <param name="Rowindex">Base 0, range 0-(Less than record count)</param>
        ''' <param name="FieldName">Name of field to find cell in</param>
        ''' <returns></returns>
        Public Function CellValue(ByVal Rowindex As Integer, ByVal FieldName As String) As String
            Dim cVal As String = ""
            Try
                Dim Rec As vRecord = DirectCast(Me(Rowindex), vRecord)
                ' Column names are compared with exact, case-sensitive equality. The first
                ' matching column wins, and if no column matches, an empty string is returned.
                For Ndx As Integer = 0 To m_FileHelper.Columns.Count
                    If m_FileHelper.Columns(Ndx).FldName = FieldName Then
                        cVal = Rec.ColValue(Ndx)
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
            Return cVal
        End Function
        Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Throw New NotSupportedException() 'Can't remove from or add to collection
        End Sub
        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            Throw New NotSupportedException() 'Can't remove item or add to collection
        End Sub
        Public Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex
            Throw New NotImplementedException()
        End Sub
        Public Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
            Throw New NotSupportedException()
        End Function
        Public ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' The column number comes from the last two characters of the descriptor's Name. A name
        ''' ending in "07" sorts column 7, so only columns 0 to 99 can be reached this way. A name
        ''' shorter than two characters, a non-numeric ending or a Nothing descriptor throws before
        ''' any sort state changes.
        ''' </summary>
        Public Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort
            Dim ColumnNoStr As String
            If SupportsSorting = False Then Throw New NotSupportedException
            ColumnNoStr = [property].Name
            ColumnNoStr = ColumnNoStr.Substring(ColumnNoStr.Length - 2, 2)
            m_SortColumn = CType(ColumnNoStr, Integer)
            m_SortDirection = direction
            m_SortDescriptor = [property]
            m_IsSorted = True
            If m_SortDescriptor Is Nothing Then Exit Sub
            If SupportsSearching Then
            End If
            ' A Reset with index -1 tells bound grids to reread every row, because every
            ' row-to-record mapping has changed.
            OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub
        ''' <summary>
        ''' Searching is done through BinarySearch instead.
        ''' </summary>
        Public Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
            Get
                Return m_IsSorted
            End Get
        End Property
        Public Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex
            Throw New NotImplementedException()
        End Sub
        ''' <summary>
        ''' Clears the descriptor, the flag and the column, but keeps m_SortDirection.
        ''' </summary>
        Public Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort
            If SupportsSorting = False Then Throw New NotSupportedException
            m_SortDescriptor = Nothing
            m_IsSorted = False
            m_SortColumn = -1
            If SupportsSearching Then
            End If
            OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Sub
        Public ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
            Get
                ' SupportsSorting always returns True, so these getters never throw.
                If SupportsSorting Then Return m_SortDirection Else Throw New NotSupportedException
            End Get
        End Property
        Public ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
            Get
                If SupportsSorting Then Return m_SortDescriptor Else Throw New NotSupportedException
            End Get
        End Property
        Public ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The handler is copied into a local variable before it is tested and called, so an
        ''' unsubscribe between the test and the call cannot leave a Nothing delegate to invoke.
        ''' ListChangedEvent is the hidden field that Visual Basic generates for the ListChanged
        ''' event.
        ''' </summary>
        Public Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            Dim Temp As ListChangedEventHandler
            If SupportsChangeNotification = False Then Exit Sub
            Temp = ListChangedEvent
            If Temp IsNot Nothing Then
                Temp(Me, e)
            End If
        End Sub
        ''' <summary>
        ''' Given the Column and record number , check wether the Prior record (Middle -1) matches
        '''  Assume Sort Direction or Prior = Ascending
        ''' Handles all cases where prior records is out of bounds or where ValtoFind
        '''   is longer than the record value in the Prior record.
        ''' </summary>
        ''' <param name="Colno">Column number</param>
        ''' <param name="ValtoFind">Validated Value to find, partials will be extended with spaces</param>
        ''' <param name="Middle">Check for prior value match given the Middle Record index</param>
        ''' <returns>True if we have a prior value match, False if None</returns>
        ''' <remarks></remarks>
        Public Function PriorValueMatches(ByVal Colno As Integer, ByVal ValtoFind As String, ByVal Middle As Integer) As Boolean
            ' BinarySearch uses this check to decide whether a partially matching row is the first
            ' of a run of matching rows. Row 0 has no prior row, so the result is False for it.
            Dim PriorVal As String
            Dim Result As Boolean = False
            If Middle - 1 >= 0 AndAlso Middle - 1 <= FileHelper.m_RecCount - 1 Then 'Prior record within Memory
                PriorVal = CType(Me(Middle - 1), vRecord).ColValue(Colno) 'prior record column value
                ' StartsWith compares the prior row's value as stored, ignoring case.
                If PriorVal.StartsWith(ValtoFind, StringComparison.CurrentCultureIgnoreCase) Then Result = True
            End If
            Return Result
        End Function
        ''' <summary>
        ''' Find position of item using Binary Search
        ''' </summary>
        ''' <param name="Colno">Column number to searchusing</param>
        ''' <param name="ValtoFind">Character string to find in recX
        ''' to substitute for column as delimits data</param>
        ''' <param name="AllowPartialfind">TRUE of we are to find a record
        '''  beginning with ValtoFind</param>
        ''' <returns>Record index of matching index or value </returns>
        Public Function BinarySearch(ByVal Colno As Integer, ByVal ValtoFind As String, ByVal AllowPartialfind As Boolean) As Integer
            ' The first and last rows are read before anything else, so the list must hold at
            ' least one record.
            Dim Left As Integer = 0 'Current First rec number
            Dim Right As Integer = m_FileHelper.m_RecCount - 1 ' End Rec Number
            Dim LeftVal As String = CType(Me(Left), vRecord).ColValue(Colno).ToUpper
            Dim RightVal As String = CType(Me(Right), vRecord).ColValue(Colno).ToUpper
            Dim MidVal As String = Nothing
            ' Ascending is True when the first row's value sorts after the last row's. Rows
            ' running Z..A give True and rows running A..Z give False. The branches below pick the
            ' search direction from this flag.
            Dim Ascending As Boolean = LeftVal > RightVal
            Dim PartialMatch As Boolean = False
            Dim Middle As Integer

            ' Only the current sort column can be searched. An unsorted list allows column 0 as
            ' well. Any other column shows a message and returns -1.
            If m_SortColumn <> Colno AndAlso Not (m_SortColumn = -1 And Colno = 0) Then
                bsMsgBox(Nothing, MsgRef.CantSearch, "You can only search a sorted column. Please sort this column first.", MsgBoxStyle.Information)
                Return -1
            End If
            ' The key is uppercased here and every column value is uppercased when read, so the
            ' comparison ignores case.
            If ValtoFind IsNot Nothing Then ValtoFind = ValtoFind.ToUpper 'save changing an unsorted file..
            ' A Nothing or empty key becomes spaces as wide as the first row's value, so the
            ' search looks for a blank value.
            If String.IsNullOrEmpty(ValtoFind) Then ValtoFind = Space(LeftVal.Length)

            ' An exact search pads or cuts the key to the first row's value width. With width 6,
            ' "AB" becomes "AB    " and "ABCDEFGH" becomes "ABCDEF". This assumes all values in
            ' the column have the same width.
            If AllowPartialfind = False Then ValtoFind = _
               (ValtoFind & Space(LeftVal.Length)).Substring(0, LeftVal.Length)

            ' If partialfind is allowed, then Val to Find can be shorter than range value.
            '  It must all match Leftmost part of range value to be a match
            Dim Result As Integer = Left - 1
            Do
                ' Integer division: with Left 0 and Right 9, Middle is 4.
                Middle = (Left + Right) \ 2  ' Define Middle 
                MidVal = CType(Me(Middle), vRecord).ColValue(Colno).ToUpper
                PartialMatch = (AllowPartialfind AndAlso _
                                            MidVal.StartsWith(ValtoFind))
                ' A partial match ends the search only when the prior row does not also match.
                ' This returns the first row of the matching run. Otherwise the search keeps
                ' moving toward lower rows.
                Dim PartMatch As Boolean = PartialMatch And _
                                              Not PriorValueMatches(Colno, ValtoFind, Middle)
                If PartMatch Then
                    Result = Middle
                    Exit Do
                End If
                If MidVal = ValtoFind Then
                    Result = Middle
                    Exit Do
                Else
                    ' Rows here run from high values to low. A later partial match or a smaller
                    ' middle value means the key lies at lower row numbers. Example: with rows
                    ' Z..A, key "M" and middle value "K", Right moves below the middle.
                    If Ascending Then ' HL>LL 
                        If PartialMatch Then
                            Right = Middle - 1
                            RightVal = MidVal
                        ElseIf MidVal < ValtoFind Then ' HL > LL = mV < vF
                            Right = Middle - 1
                            RightVal = MidVal
                        Else
                            Left = Middle + 1
                            LeftVal = MidVal
                        End If
                    ElseIf MidVal < ValtoFind Then ' descending hl<ll
                        Left = Middle + 1
                        LeftVal = MidVal
                    Else
                        Right = Middle - 1
                        RightVal = MidVal
                    End If
                End If
            Loop Until Left > Right
            ' The returned number is a row position in the current sort order. CurrentRecordOf
            ' turns it into a record number.
            Return Result
        End Function
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Closes the file and clears the sort column once. Later calls do nothing, and the
            ' disposing flag is not consulted.
            If Not Me.disposedValue Then
                m_FileHelper.CloseFile()
                m_SortColumn = -1
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region " vBindingList.VEnumerator2 Class "
        ''' <summary>
        ''' Enumeration class for vCollection
        ''' </summary>
        ''' <remarks>
        ''' Iterates current sort order in stored collection.
        ''' Used for imports. By design, each instance of this class is created for
        '''   a mathcing vCollection and has a reference to that collection.
        ''' </remarks>
        Public Class vEnumerator2
            Implements IEnumerator
            Implements IDisposable
            ''' <summary>
            ''' Marks both the position before the first MoveNext and the position after the last
            ''' row.
            ''' </summary>
            Private Const Undefined As Integer = -1 ' The Current Record has "run off the end"
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Dim Record As vRecord
                    ' Current is Nothing in both undefined positions. Otherwise the record is
                    ' fetched through the outer list's Item, so it reflects the sort in force at
                    ' the moment of each read.
                    If _Index = Undefined Then
                        Record = Nothing
                    Else
                        Record = CType(_OuterCollection(_Index), vRecord)
                    End If
                    Return Record
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Dim AValue As Boolean
                If _OuterCollection Is Nothing Then
                    ' Thrown when no list is attached, which happens after the parameterless
                    ' constructor or after Dispose.
                    Throw New ApplicationException("'MoveNext' not valid on a null collection")
                End If
                _Index += 1
                ' Reaching the end sets the index back to -1. A further MoveNext therefore starts
                ' again at row 0.
                If _Index < _OuterCollection.m_FileHelper.m_RecCount Then 'Vcoll has values
                    AValue = True
                Else
                    AValue = False : _Index = Undefined
                End If
                Return AValue
            End Function
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                ' A rewind is not supported; call GetEnumerator again to start from the first row.
                Throw New System.NotSupportedException
            End Sub
            ''' <summary>
            ''' As a nested class, the enumerator reads the outer list's private m_FileHelper
            ''' directly.
            ''' </summary>
            Dim _OuterCollection As vBindingList = Nothing ' Whose collection do we watch
            Dim _Index As Integer = Undefined
            Public Sub New()
                MyBase.New()
                Me.SetVcollection(Nothing)
            End Sub
            Public Sub New(ByVal OuterCollection As vBindingList) ' Constructor
                MyBase.New()
                Me.SetVcollection(OuterCollection)
            End Sub
            ''' <summary>
            ''' Swaps the source list without resetting _Index, so enumeration continues from the
            ''' same position against the new list.
            ''' </summary>
            Public Sub SetVcollection(ByVal OuterCollection As vBindingList) 'Set sourcce VCollection

                _OuterCollection = OuterCollection

            End Sub
            Private disposedValue As Boolean = False        ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    ' Detaching the list makes any later MoveNext throw.
                    Me.SetVcollection(Nothing)
                End If
                Me.disposedValue = True
            End Sub

#Region " IDisposable Support "
            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class
#End Region
    End Class
End Namespace
