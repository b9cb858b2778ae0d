Imports System.IO

Namespace TeltaLio.DraraDor.DataAccess.CSV
  ''' <summary>
  ''' Extends the CSVDataAdapter with methods and functions needed for reading comma-separated
  ''' value files.
  ''' </summary>
  ''' <remarks></remarks>
  Public Class CSVDataAdapter
    Implements IDataAdapter
#Region "Private Members"
    ''' <summary>
    ''' Path read by Fill and written by Update, and by the WriteHeader overloads when they are
    ''' given no file name.
    ''' </summary>
    Private m_filename As String
    ''' <summary>
    ''' Default table name: the file name with its extension text removed. The parameterless
    ''' IDataAdapter Fill and Update use it.
    ''' </summary>
    Private m_tablename As String
    ''' <summary>
    ''' Opened at the start of Fill and closed after the last line is read.
    ''' </summary>
    Private m_reader As StreamReader
    ''' <summary>
    ''' Each Update or WriteHeader call reopens this writer and closes it before returning.
    ''' </summary>
    Private m_writer As StreamWriter
    ''' <summary>
    ''' When True, the first plain line read while no field list is known becomes the column names.
    ''' Update also writes a header line when it creates a new file.
    ''' </summary>
    Private m_hasheader As Boolean
    Private m_headers() As String
    ''' <summary>
    ''' When True, WriteHeader puts a *!CFDATATYPES: line ahead of the column names, so a later Fill
    ''' can rebuild the column types.
    ''' </summary>
    Private m_UseHeaderDescription As Boolean = False
    Private _memused As Long = 0
    ''' <summary>
    ''' Largest managed-memory growth measured for any one table during the most recent Fill. It is
    ''' reset to zero when Fill starts.
    ''' </summary>
    Private _LargestTablesMemUsed As Long = 0
#End Region

#Region "Public Members"
    Public Property UseHeaderDescription() As Boolean
      Get
        Return m_UseHeaderDescription
      End Get
      Set(ByVal Value As Boolean)
        m_UseHeaderDescription = Value
      End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' The extension text is removed from the file name, so "items.csv" gives the table name
    ''' "items". Nothing is read until Fill is called.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal hasHeader As Boolean)
      m_filename = filename
      Dim ipath As FileInfo = New FileInfo(m_filename)
      If ipath.Extension.Length > 0 Then
        m_tablename = ipath.Name.Replace(ipath.Extension, "")
      Else
        m_tablename = ipath.Name
      End If
      m_hasheader = hasHeader
      ipath = Nothing
    End Sub

    ''' <summary>
    ''' Without the header flag, Fill names columns "column 0", "column 1" and so on, unless the
    ''' file supplies a *!FIELDS: line.
    ''' </summary>
    Public Sub New(ByVal filename As String)
      Me.New(filename, False)
    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>Path of the file.</summary>
    Public Property FileName() As String
      Get
        Return m_filename
      End Get
      Set(ByVal Value As String)
        m_filename = Value
      End Set
    End Property

    ''' <summary>True or False.</summary>
    Public ReadOnly Property HasHeaderRow() As Boolean
      Get
        Return m_hasheader
      End Get
    End Property

    Public ReadOnly Property MemUsed() As Long
      Get
        Return _memused
      End Get
    End Property

    Public ReadOnly Property LargestTableMemUsed() As Long
      Get
        Return _LargestTablesMemUsed
      End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Uses the default table name and passes Nothing as the status prefix, so RefreshPanels never
    ''' sets the main form's status text for this call.
    ''' </summary>
    Public Overloads Function Fill(ByVal dataSet As System.Data.DataSet) As Integer _
    Implements System.Data.IDataAdapter.Fill

      Return Fill(dataSet, m_tablename, Nothing, False, Nothing)

    End Function

    ''' <summary>
    ''' Reads the entire file into the specified dataset and creates the table specified.
    ''' </summary>
    ''' <param name="dataSet">DataSet to fill</param>
    ''' <param name="tableName">Name of the table created.</param>
    ''' <returns>Returns the number of rows retrieved from the text file.</returns>
    ''' <remarks></remarks>
    Public Overloads Function Fill(ByRef dataSet As System.Data.DataSet, ByRef tableName As String, ByVal fMain As frmMain) As Integer

      ' Passes Nothing as the status prefix and does no merging, so progress appears only where
      ' RefreshPanels does not need a prefix.
      Return Fill(dataSet, tableName, Nothing, False, fMain)

    End Function

    ''' <summary>
    ''' Reads the entire file into the specified dataset and creates the table specified.  This routine
    ''' will also set the on screen memo for status.  Keep in mind that located in the MAIN module set up code
    ''' so that the commands being send back here can be implemented.
    ''' </summary>
    ''' <param name="dataSet">DataSet to fill</param>
    ''' <param name="tableName">Name of the table created.</param>
    ''' <returns>Returns the number of rows retrieved from the text file.</returns>
    ''' <remarks></remarks>
    Public Overloads Function Fill(ByRef dataSet As System.Data.DataSet, ByRef tableName As String, ByRef StatusMsgPrefix As String, ByVal fMain As frmMain) As Integer

      ' Forwards without merging, so rows are added by position rather than matched to columns by
      ' name.
      Dim Rows As Integer = Fill(fMain, dataSet, tableName, StatusMsgPrefix, False)

      Return Rows

    End Function

    ''' <summary>
    ''' IsMerge only has an effect when the adapter was built with hasHeader True. In that case each
    ''' row is placed by column name and loaded with LoadDataRow.
    ''' </summary>
    Public Overloads Function Fill(ByRef dataSet As System.Data.DataSet, ByRef tableName As String, ByRef StatusMsgPrefix As String, ByVal IsMerge As Boolean, ByVal fMain As frmMain) As Integer

      Dim Rows As Integer = Fill(fMain, dataSet, tableName, StatusMsgPrefix, IsMerge)

      Return Rows

    End Function

    ''' <summary>
    ''' Main Method to fill the dataset.  All others call this version.
    ''' </summary>
    ''' <param name="dataSet">Dataset to fill</param>
    ''' <param name="tableName">Table Name</param>
    ''' <param name="StatusMsgPrefix">Prefix for the table name</param>
    ''' <param name="fMain">form object.  Need to refactor.</param>
    ''' <returns>Number of rows filled</returns>
    ''' <remarks></remarks>
    Public Overloads Function Fill(ByRef fMain As frmMain, ByRef dataSet As System.Data.DataSet, ByRef tableName As String, ByRef StatusMsgPrefix As String, ByVal IsMerge As Boolean) As Integer

      ' Becomes True once a row or memory limit is hit. Later data lines of that table are still
      ' counted but not stored, until a *!TABLE: line resets the flag.
      Dim HoldingData As Boolean = False
      ' The on-screen name. StartTable overwrites it through its ByRef parameter whenever a table
      ' is started.
      Dim TableTitle As String = FmtTableName(tableName)
      Dim rowCount As Integer
      Dim totalRows As Integer
      Dim sr As String
      Dim data() As Object
      Dim RowBuffer() As Object
      Dim dbField() As String
      Dim dbCaptions() As String
      Dim PpcInits() As String
      Dim CFdataTypes() As String
      Dim column As bsDataColumn
      Dim dt As DataTable
      Dim columnCount As Integer
      ' captionedSet, PpcInitDone and filenameCheck are per-table flags that StartTable clears.
      ' filenameCheck means the current table's columns have been built.
      Dim captionedSet As Boolean
      Dim PpcInitDone As Boolean
      ' When True, the next plain line after the field names is discarded as a header row. A
      ' *!TABLE: line sets it, the header flag sets its starting value, and it is cleared after
      ' one use.
      Dim useColumnsOnSubsequentCommand As Boolean
      Dim filenameCheck As Boolean
      Dim x As Integer, y As Integer
      Dim IsFitMemThreshold As Boolean
      Dim MaxRowsPerTable As Integer

      'Memory info
      Dim SuccessMemUsed, MemUsedSinceStart As Long
      Dim OriginalMem, CurrentMem, NewMem, StartMem, TotalAvailVirtMemory As Long
      Dim AvailableVirtual As Long
      Dim NewMemUsage As Long

      _LargestTablesMemUsed = 0

      'Track progress of DataSet loading (GC.GetTotalMemory(True))
      OriginalMem = GC.GetTotalMemory(True)
      StartMem = OriginalMem
      SuccessMemUsed = 0
      MemUsedSinceStart = 0
      CurrentMem = OriginalMem
      NewMem = OriginalMem
      NewMemUsage = 0

      Dim minfo As New MemoryInfo
      TotalAvailVirtMemory = minfo.AvailableVirtual + OriginalMem
      AvailableVirtual = minfo.AvailableVirtual
      IsFitMemThreshold = False
      MaxRowsPerTable = 0

      captionedSet = False
      PpcInitDone = False
      filenameCheck = False
      Dim TableStarted As Boolean = False
      ' With a header and a file that opens with a *!FIELDS: line, this makes the first plain line
      ' be skipped as a repeated header.
      useColumnsOnSubsequentCommand = m_hasheader
      dt = Nothing
      dbField = Nothing
      dbCaptions = Nothing
      PpcInits = Nothing
      data = Nothing
      RowBuffer = Nothing
      CFdataTypes = Nothing
      totalRows = 0
      rowCount = 0

      ' Reading stops at end of file or at the first line that is empty or only whitespace. The
      ' same test is repeated at the bottom of the loop.
      m_reader = New StreamReader(m_filename)
      Try
      sr = m_reader.ReadLine()
      If sr IsNot Nothing AndAlso sr.Trim.Length = 0 Then
        sr = Nothing
      End If

      ' Each pass classifies one line as a command, a field list, a skipped header or a data row.
      ' It then runs the column, caption, PpcInit and data steps that the flags set so far allow.
      Do While sr IsNot Nothing
        Dim cmd As CsvCommand

        ' Prefixes are matched case-sensitively at the very start of the line. The length test
        ' protects Substring: "*!CAPTIONS:" has 11 characters, so the line must be longer than 10.
        If sr.Length > 10 AndAlso sr.Substring(0, 11) = "*!CAPTIONS:" Then
          cmd = CsvCommand.Captions
          sr = sr.Substring(11)
          ' Captions, PpcInit values and data types are matched to columns by their position in
          ' the field list.
          dbCaptions = CType(SplitRow(sr), String())
        ElseIf sr.Length > 9 AndAlso sr.Substring(0, 10) = "*!PPCINIT:" Then
          cmd = CsvCommand.PpcInit
          sr = sr.Substring(10)
          PpcInits = CType(SplitRow(sr), String())
        ElseIf sr.Length > 8 AndAlso sr.Substring(0, 9) = "*!FIELDS:" Then
          cmd = CsvCommand.Fields
          sr = sr.Substring(9)
          dbField = CType(SplitRow(sr), String())
        ElseIf sr.Length > 13 AndAlso sr.Substring(0, 14) = "*!CFDATATYPES:" Then
          cmd = CsvCommand.CFDataType
          sr = sr.Substring(14)
          ' These names are passed to System.Type.GetType when columns are built, and they also
          ' choose how each value is converted below.
          CFdataTypes = CType(SplitRow(sr), String())
        ElseIf sr.Length > 7 AndAlso sr.Substring(0, 8) = "*!TABLE:" Then
          ' Starting a new table closes the previous one: its bulk load ends, its changes are
          ' accepted and its memory growth is recorded.
          cmd = CsvCommand.Table
          useColumnsOnSubsequentCommand = True
          sr = sr.Substring(8)
          'A header has begun, if a header has already been processed then
          'default column properties so that data columns are properly sized.
          If filenameCheck Then
            dt.EndLoadData()
            dt.AcceptChanges()
            'New memory info code - returns the memory used for table access ONLY
            Try
              ' GC.GetTotalMemory(True) forces a collection first. The difference from CurrentMem
              ' then approximates what the finished table holds; for example, 1,200,000 then
              ' 1,650,000 bytes records 450,000 as MemoryUsed.
              NewMem = GC.GetTotalMemory(True)
              NewMemUsage = NewMem - CurrentMem
              If dt IsNot Nothing Then
                dt.ExtendedProperties("MemoryUsed") = NewMemUsage
              End If
              If NewMemUsage > _LargestTablesMemUsed Then
                _LargestTablesMemUsed = NewMemUsage
              End If
            Catch fx1 As Exception
              Throw New Exception("Unable to determine memory usage.", fx1)
            End Try

          End If

          Dim tables() As String
          tables = CType(SplitRow(sr), String())
          ' Only the first value after *!TABLE: is used. "*!TABLE:Items" gives table "luitems",
          ' shown as "Items Lookup", and the caller's ByRef tableName ends up as the last table
          ' started.
          tableName = "lu" + LCase(tables(0))
          ' The baseline is taken before StartTable adds the table, so the table's own allocation
          ' counts toward its MemoryUsed.
          CurrentMem = GC.GetTotalMemory(True)
          minfo.Refresh()
          StartTable(tableName, TableTitle, dataSet, dt, captionedSet, filenameCheck, PpcInitDone)
          ' Field names, captions and PpcInit values are cleared, so each table needs its own.
          ' CFdataTypes is not cleared and carries over to later tables unless a new line replaces
          ' it.
          dbCaptions = Nothing
          dbField = Nothing
          data = Nothing
          PpcInits = Nothing
          HoldingData = False
          rowCount = 0
          ' This reading is the reference for the 35 percent memory limit checked while rows load.
          AvailableVirtual = minfo.AvailableVirtual
        ElseIf sr.Length > 1 AndAlso sr.Substring(0, 2) = "*!" Then
          ' Any other line starting with "*!" is ignored.
          cmd = CsvCommand.Comment
        ElseIf dbField Is Nothing Then
          If m_hasheader Then
            cmd = CsvCommand.Fields
            ' With a header, the first plain line seen while no field list exists supplies the
            ' column names.
            dbField = CType(SplitRow(sr), String())
            useColumnsOnSubsequentCommand = False ' only UseColumns for one FIELDS command
          Else
            ' Without a header, the first line is data and also fixes the column count. Three
            ' values give "column 0" to "column 2", and this row is stored once the columns are
            ' built, without type conversion.
            cmd = CsvCommand.Data
            data = SplitRow(sr)
            dbField = New String(data.Length - 1) {}
            For y = 0 To dbField.Length - 1
              dbField(y) = "column " + y.ToString()
            Next
          End If
        ElseIf useColumnsOnSubsequentCommand Then
          ' The first plain line after a *!TABLE: line that already has field names is discarded
          ' as a header row.
          cmd = CsvCommand.Skip
          useColumnsOnSubsequentCommand = False ' only UseColumns for one FIELDS command
        Else
          ' DATA to add to table
          cmd = CsvCommand.Data
          ' Data rows are split into an Object array so elements can be replaced with Date,
          ' Boolean or Integer values. A String array would reject those assignments at run time.
          data = SplitRow(sr, True)

          ' Blank values get a per-type default: Nothing for dates, False, 0, or an empty string.
          ' Other values are converted with CDate, CBool or CInt, and type names not listed keep
          ' their text.
          If CFdataTypes IsNot Nothing Then
            Dim n As Integer
            For n = 0 To data.Length - 1
              Try
                If data(n) Is Nothing OrElse CType(data(n), String).Trim.Length = 0 Then
                  Select Case CFdataTypes(n)
                    Case "System.Date"
                      data(n) = Nothing
                    Case "System.DateTime"
                      data(n) = Nothing
                    Case "System.Boolean"
                      data(n) = False
                    Case "System.Int32"
                      data(n) = 0
                    Case "System.Integer"
                      data(n) = 0
                    Case Else
                      'assume self-named system.type
                      data(n) = ""
                  End Select
                Else
                  Select Case CFdataTypes(n)
                    Case "System.Date"
                      data(n) = CDate(data(n))
                    Case "System.DateTime"
                      data(n) = CDate(data(n))
                    Case "System.Boolean"
                      data(n) = CBool(data(n))
                    Case "System.Int32"
                      data(n) = CInt(data(n))
                    Case "System.Integer"
                      data(n) = CInt(data(n))
                    Case Else
                      'assume self-named system.type
                      data(n) = CStr(data(n))
                  End Select
                End If
              Catch ex As Exception
                ' A failed conversion shows message 505, leaves that value as read and moves on to
                ' the next value.
                bsMsgBox(Nothing, 505, "Conversion error.")
              End Try
            Next
          End If
        End If

        ' Columns are built once per table, as soon as field names are known from *!FIELDS:, the
        ' header line or generated names.
        If Not filenameCheck And dbField IsNot Nothing Then
          ' TableStarted is set only here, so this branch runs once per Fill. For a file without
          ' *!TABLE: it creates the table named by the caller; after a *!TABLE: line, StartTable
          ' finds that table already in the dataset and reuses it.
          If TableStarted = False Then
            'New mem block
            Try
              ' Same measurement as in the *!TABLE: branch. Before any table exists, dt is Nothing
              ' and only the largest value can change.
              NewMem = GC.GetTotalMemory(True)
              NewMemUsage = NewMem - CurrentMem
              If dt IsNot Nothing Then
                dt.ExtendedProperties("MemoryUsed") = NewMemUsage
              End If
              If NewMemUsage > _LargestTablesMemUsed Then
                _LargestTablesMemUsed = NewMemUsage
              End If
            Catch fx1 As Exception
              Throw New Exception("Unable to determine memory usage.", fx1)
            End Try

            CurrentMem = GC.GetTotalMemory(True)
            minfo.Refresh()

            StartTable(tableName, TableTitle, dataSet, dt, captionedSet, filenameCheck, PpcInitDone)
            TableStarted = True
            HoldingData = False
            rowCount = 0
            AvailableVirtual = minfo.AvailableVirtual
          End If
          ' Names are lowercased before lookup, so fields differing only in case map to one
          ' column. Columns already present in a reused table are left unchanged.
          For x = 0 To dbField.Length - 1
            dbField(x) = LCase(dbField(x))
            If Not dt.Columns.Contains(dbField(x)) Then
              column = Nothing
              column = New bsDataColumn
              column.AllowDBNull = True
              column.ColumnName = dbField(x)
              ' Columns past the end of the type list are strings, and so are all columns when no
              ' *!CFDATATYPES: line was read.
              If CFdataTypes Is Nothing OrElse x > CFdataTypes.Length - 1 Then
                column.DataType = System.Type.GetType("System.String")
              Else
                column.DataType = System.Type.GetType(CFdataTypes(x))
              End If
              ' Every loaded column gets these bsDataColumn settings.
              column.DbfSize = 32767
              column.DbfDataRequirement = DataRequirement.Full
              dt.Columns.Add(column)
            End If
          Next
          filenameCheck = True
          ' BeginLoadData suspends notifications and constraint checks until EndLoadData runs,
          ' either at the next *!TABLE: line or at end of file.
          dt.BeginLoadData()
        End If

        ' Captions are applied once per table, the first time both the columns and a *!CAPTIONS:
        ' line exist. A caption whose field has no column is skipped.
        If filenameCheck And Not captionedSet = True Then
          If dbCaptions IsNot Nothing Then
            For x = 0 To dbCaptions.Length() - 1
              columnCount = dt.Columns.IndexOf(dbField(x))
              If columnCount > -1 Then
                dt.Columns(columnCount).Caption = dbCaptions(x)
              End If
            Next
            captionedSet = True
          End If
        End If

        ' Each PpcInit value is stored under the "PPCINIT" key of the matching column's extended
        ' properties, once per table.
        If filenameCheck And Not PpcInitDone = True Then
          If PpcInits IsNot Nothing Then
            For x = 0 To PpcInits.Length() - 1
              columnCount = dt.Columns.IndexOf(dbField(x))
              If columnCount > -1 Then
                dt.Columns(columnCount).ExtendedProperties("PPCINIT") = PpcInits(x)
              End If
            Next
            PpcInitDone = True
          End If
        End If

        'return type of object()... 
        'could start to develop a streamreader class 

        If filenameCheck And cmd = CsvCommand.Data Then
          'Merge and update work vars  (2009-10-05)
          If Int(totalRows / 20) * 20 = totalRows Then

            ' Progress is refreshed when totalRows is a multiple of 20, and memory is checked when
            ' it is a multiple of 100. The count is taken before this row, so rows 0, 20 and 40
            ' refresh the panels, and rows 0, 100 and 200 also measure memory.
            If Int(totalRows / 100) * 100 = totalRows Then
              Try
                NewMem = GC.GetTotalMemory(True)
                minfo.Refresh()
                MemUsedSinceStart = NewMem - OriginalMem
                NewMemUsage = NewMem - CurrentMem

                ' Limits are tested only after 2000 rows have been read across the whole file.
                ' Once a table is holding, no further test runs for it.
                If totalRows >= 2000 And HoldingData = False Then

                  ' Select Case True runs the first case whose condition holds, so the row limit
                  ' takes precedence over the memory limit.
                  Dim b As Boolean = True

                  Select Case b
                    Case MaxRowsPerTable > 0 AndAlso rowCount >= MaxRowsPerTable
                      bsMsgBox(Nothing, 510, "Maximum allowed record count for a single table (" & MaxRowsPerTable.ToString & " records) has been reached. Only a part of " & TableTitle & " can be loaded at this time.")
                      HoldingData = True
                    ' Applies when IsFitMemThreshold is False and this table's growth exceeds 35
                    ' percent of the available virtual memory read when the table started. With
                    ' 20,000,000 bytes available, the limit is 7,000,000 bytes.
                    Case (False = (IsFitMemThreshold = True)) AndAlso HoldingData = False AndAlso (NewMemUsage > 0.35 * AvailableVirtual)
                      bsMsgBox(Nothing, 515, "Allocated memory for a single table is becoming low. Only a part of " & TableTitle & " can be loaded at this time.")
                      HoldingData = True
                  End Select
                End If

              Catch fx2 As Exception
                Throw New Exception("Unable to determine memory usage and refresh panel.", fx2)
              End Try
            End If
            RefreshPanels(TableTitle, StatusMsgPrefix, HoldingData, rowCount)
          End If
          ' Counted even while holding, so the returned total includes lines that were read but
          ' not stored.
          totalRows = totalRows + 1
          rowCount = rowCount + 1

          ' If a MaxRowsPerTable allocation is reached... do not load the data
          ' Load all data outside of the max records - record level

          If HoldingData = False Then
            ' With IsMerge and a header, values are placed by column name. LoadDataRow then
            ' updates a row with a matching primary key or adds a new one, already accepted;
            ' otherwise Rows.Add stores the values by position.
            If IsMerge AndAlso m_hasheader Then
              Try
                SetupDataToBuffer(data, dbField, RowBuffer, dt)
              Catch ex As Exception
                ' An error while mapping or adding one row is shown as message 520, 525 or 530,
                ' and the loop continues with the next line.
                bsMsgBox(Nothing, 520, ex.ToString(), MsgBoxStyle.Critical)
              End Try
              Try
                dt.LoadDataRow(RowBuffer, True)
              Catch ex As Exception
                bsMsgBox(Nothing, 525, ex.ToString(), MsgBoxStyle.Critical)
              End Try
            Else
              Try
                dt.Rows.Add(data)

              Catch ex As Exception
                bsMsgBox(Nothing, 530, ex.ToString(), MsgBoxStyle.Critical)
              End Try
            End If
          End If

        End If

        data = Nothing
        sr = m_reader.ReadLine()
        If sr IsNot Nothing AndAlso sr.Trim.Length = 0 Then sr = Nothing
      Loop

      ' A final refresh shows the last table's row count, since counts between multiples of 20
      ' were never displayed.
      If totalRows > 0 Then
        RefreshPanels(TableTitle, StatusMsgPrefix, HoldingData, rowCount)
      End If
      Finally
      m_reader.Close()
      End Try
      ' Ends the bulk load of the last table, which no *!TABLE: line closed.
      If filenameCheck Then
        dt.EndLoadData()
        dt.AcceptChanges()
      End If

      ' Clear Splash Form
      gv.fSplash.lbSendStatus.Text = ""
      gv.fSplash.lbSendStatus.Refresh()

      'Fuzzy mem info

      Try
        ' The last table's memory growth is recorded the same way as for the others.
        NewMem = GC.GetTotalMemory(True)
        NewMemUsage = NewMem - CurrentMem
        If dt IsNot Nothing Then
          dt.ExtendedProperties("MemoryUsed") = NewMemUsage
        End If
        If NewMemUsage > _LargestTablesMemUsed Then
          _LargestTablesMemUsed = NewMemUsage
        End If

        'BSDataset Fill: Extended dataSet Property; Capture Mem Used
        StartMem = GC.GetTotalMemory(True)
        ' Unlike the per-table values, the dataset's MemoryUsed holds the whole managed heap size
        ' after loading, not a difference.
        If dataSet.ExtendedProperties.ContainsKey("MemoryUsed") Then
          dataSet.ExtendedProperties("MemoryUsed") = StartMem
        Else
          dataSet.ExtendedProperties.Add("MemoryUsed", StartMem)
        End If
        'End BSDataSet Fill: Extended dataSet Property; Capture Mem Used

      Catch fx3 As Exception
        Throw New Exception("Unable to determine memory usage.", fx3)
      End Try

      Dim RowsFilled As Integer
      RowsFilled = totalRows
      Return RowsFilled

    End Function

    'Should combine with the RefreshFilePanels method in bsFileMgr
    Public Sub RefreshPanels(ByVal FormattedTableName As String, ByVal StatusMsgPrefix As String, ByVal SkipLineDataEntry As Boolean, ByVal Records As Integer)
      ' Splash text is the title, then " (skipping to end) " while holding or a single space
      ' otherwise, then the count. For example: "Items Lookup 200" or "Items Lookup (skipping to
      ' end) 200".
      If gv.fSplash.Visible Then
        gv.fSplash.lbSendStatus.Text = FormattedTableName & "" & IIf(SkipLineDataEntry, " (skipping to end) ", " ").ToString & Records.ToString
        gv.fSplash.lbSendStatus.Refresh()
      End If
      '****************************************************************
      If fMain IsNot Nothing AndAlso fMain.Visible And StatusMsgPrefix IsNot Nothing Then
        ' The main form status puts the count on a new line under the prefix. It is skipped when
        ' the prefix is Nothing.
        Dim FullMsg As String = StatusMsgPrefix & vbCrLf & "" & IIf(SkipLineDataEntry, " (skipping to end) ", "").ToString & Records.ToString
        fMain.SetStatus(FullMsg)
      End If
      '****************************************************************
    End Sub

    ''' <summary>
    ''' Start a new table.
    ''' </summary>
    ''' <param name="TableName">Name of the table used to reference back to the dataset.</param>
    ''' <param name="FormattedTableName">Sets the table name that will be shown on screen.</param>
    ''' <param name="Ds">Dataset to add the table to.</param>
    ''' <param name="dt">Datatable that was added.  This is the table that all data will be filled in.</param>
    ''' <param name="CaptionsDone">Is there captions for this table to process yet.</param>
    ''' <param name="FieldsDone">Have the column names been defined.</param>
    Private Sub StartTable(ByVal TableName As String, ByRef FormattedTableName As String, ByVal Ds As DataSet, ByRef dt As DataTable, _
    ByRef CaptionsDone As Boolean, ByRef FieldsDone As Boolean, ByRef PPCInitDone As Boolean)

      ' The prefix check ignores case, and the first character is then uppercased. So "luitems"
      ' becomes "items Lookup" and then "Items Lookup", and "bsOrders" becomes "Orders".
      If LCase(TableName).StartsWith("bs") Then
        FormattedTableName = TableName.Substring(2)
      ElseIf LCase(TableName).StartsWith("lu") Then
        FormattedTableName = TableName.Substring(2) & " Lookup"
      Else
        FormattedTableName = TableName
      End If

      FormattedTableName = UCase(FormattedTableName.Substring(0, 1)) & FormattedTableName.Substring(1)

      ' A table of the same name is reused, so a later Fill into the same dataset adds rows to it.
      ' A newly added table starts with MemoryUsed 0.
      If Ds.Tables.Contains(TableName) Then
        dt = Ds.Tables(TableName)
      Else
        dt = Ds.Tables.Add(TableName)
        dt.ExtendedProperties.Add("MemoryUsed", 0)

      End If

      ' Clearing these makes Fill rebuild the columns and reapply captions and PpcInit values for
      ' the table just started.
      CaptionsDone = False
      FieldsDone = False
      PPCInitDone = False

    End Sub

    ''' <summary>
    ''' Builds a buffer the width of the table with "" in every column, then puts each value under
    ''' the column named by its field. Only as many pairs as the shorter of the two arrays are used.
    ''' For example, columns (id, name, qty), fields (qty, id) and values (5, "A1") give ("A1", "",
    ''' 5) and return 2.
    ''' </summary>
    Private Function SetupDataToBuffer(ByVal dbData() As Object, ByVal dbFieldName() As String, ByRef RowBuffer() As Object, ByVal dt As DataTable) As Integer

      Dim bufferColumn As Integer
      Dim tableColumn As Integer
      Dim x As Integer
      Dim colcount As Integer = 0

      ' Returns 0 without touching RowBuffer when there is no data or no table.
      If dbData Is Nothing OrElse dt Is Nothing Then Return colcount

      ReDim RowBuffer(dt.Columns.Count - 1)

      For x = 0 To RowBuffer.Length - 1
        RowBuffer(x) = ""
      Next

      bufferColumn = dbData.Length - 1
      If dbFieldName.Length - 1 < bufferColumn Then
        bufferColumn = dbFieldName.Length - 1
      End If

      For x = 0 To bufferColumn

        tableColumn = dt.Columns.IndexOf(dbFieldName(x))
        If tableColumn > -1 Then
          RowBuffer(tableColumn) = dbData(x)
          colcount = colcount + 1

        End If
      Next
      Return colcount

    End Function

    ''' <summary>
    ''' Works like SetupDataToBuffer on a string buffer. The old values are copied aside, the buffer
    ''' is resized to the table width and filled with "", and then each value moves to the column
    ''' named at its position.
    ''' </summary>
    Private Function RearrangeBuffer(ByVal dbName() As String, ByRef RowBuffer() As String, ByVal dt As DataTable) As Integer
      Dim tableColumn, x As Integer
      Dim values() As String
      Dim limit As Integer

      If RowBuffer Is Nothing Then Return Nothing

      limit = RowBuffer.Length
      ReDim values(limit - 1)
      RowBuffer.CopyTo(values, 0)
      ReDim RowBuffer(dt.Columns.Count - 1)

      For x = 0 To RowBuffer.Length - 1
        RowBuffer(x) = ""
      Next

      For x = 0 To limit - 1
        tableColumn = dt.Columns.IndexOf(dbName(x))
        If tableColumn > -1 Then
          RowBuffer(tableColumn) = values(x)
        End If
      Next

    End Function

#End Region

#Region "IDataAdapter Implementation"
    ''' <summary>
    ''' No mappings are kept, since Fill names its tables itself.
    ''' </summary>
    Public ReadOnly Property TableMappings() As System.Data.ITableMappingCollection _
    Implements System.Data.IDataAdapter.TableMappings
      Get

        Return Nothing

      End Get
    End Property

    ''' <summary>
    ''' The setter ignores its value, so Add is always reported.
    ''' </summary>
    Public Property MissingSchemaAction() As System.Data.MissingSchemaAction _
    Implements System.Data.IDataAdapter.MissingSchemaAction
      Get

        Return System.Data.MissingSchemaAction.Add

      End Get
      Set(ByVal Value As System.Data.MissingSchemaAction)

      End Set
    End Property

    Public Property MissingMappingAction() As System.Data.MissingMappingAction _
    Implements System.Data.IDataAdapter.MissingMappingAction
      Get

        Return System.Data.MissingMappingAction.Passthrough

      End Get
      Set(ByVal Value As System.Data.MissingMappingAction)

      End Set
    End Property

    Public Function GetFillParameters() As System.Data.IDataParameter() _
    Implements System.Data.IDataAdapter.GetFillParameters

      Return Nothing

    End Function

    Public Function FillSchema(ByVal dataSet As System.Data.DataSet, ByVal schemaType As System.Data.SchemaType) _
    As System.Data.DataTable() _
    Implements System.Data.IDataAdapter.FillSchema

      Return Nothing

    End Function

    Public Overloads Function Update(ByVal dataSet As System.Data.DataSet) As Integer _
    Implements System.Data.IDataAdapter.Update

      Return Update(dataSet, m_tablename)

    End Function

    ''' <summary>
    ''' By default only added and changed rows are appended.
    ''' </summary>
    Public Overloads Function Update(ByRef dataSet As System.Data.DataSet, ByVal srcTable As String) As Integer
      Return Me.Update(dataSet, srcTable, CsvWriting.WriteAddedChanged)
    End Function

    ''' <summary>
    ''' Returns the number of rows written. AcceptChanges runs afterwards in every mode, so rows
    ''' already written are not picked up by the next WriteAddedChanged call.
    ''' </summary>
    Public Overloads Function Update(ByRef dataSet As System.Data.DataSet, ByVal srcTable As String, ByVal HowToWrite As CsvWriting) As Integer
      Dim sr As String
      Dim RowCounter As Integer = 0

      If dataSet Is Nothing Then
        Throw New Exception("Update: Dataset not specified.")
      End If

      If srcTable Is Nothing OrElse srcTable.Trim.Length = 0 Then
        Throw New Exception("Update: Table not specified.")
      End If

      If Not dataSet.Tables.Contains(srcTable) Then
        Throw New Exception("Update: Table '" & srcTable & "' not in dataset.")
      End If

      Dim dt As DataTable = dataSet.Tables(srcTable)

      ' WriteAll deletes the file first, while WriteAddedChanged appends to it.
      If HowToWrite = CsvWriting.WriteAll Then
        DeleteFile(m_filename)
      End If

      Dim WriteHeaders As Boolean = False
      ' In append mode, a header is written only when the adapter has a header row and the file
      ' does not exist yet.
      If m_hasheader = True Then
        If HowToWrite = CsvWriting.WriteAddedChanged Then
          If Not System.IO.File.Exists(m_filename) Then
            WriteHeaders = True
          Else
            WriteHeaders = False
          End If
        Else
          WriteHeaders = True
        End If
      End If

      Dim row As DataRow
      Dim addedRows As DataRow()

      rowCounter = 0

      Select Case HowToWrite
        Case CsvWriting.WriteAddedChanged

          If dt.Rows.Count > 0 Then
            ' A row edited after an earlier write is appended as a further line; the line already
            ' in the file is not replaced.
            addedRows = dt.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent Or DataViewRowState.Added)

            ' When there are no added or changed rows, the file is not opened at all.
            If addedRows.Length > 0 Then
              m_writer = New StreamWriter(m_filename, True)
              If WriteHeaders = True Then
                WriteHeader(dt, m_writer)
              End If

              For Each row In addedRows
                sr = BuildRow(row.ItemArray)
                m_writer.WriteLine(sr)
                rowCounter = rowCounter + 1
              Next row
              m_writer.Flush()
              m_writer.Close()
            End If
          End If

        Case CsvWriting.WriteAll

          ' The header line is written here whatever the header flag, and deleted rows are left
          ' out.
          m_writer = New StreamWriter(m_filename, False)

          WriteHeader(dt, m_writer)

          For Each row In dt.Rows
            If row.RowState <> DataRowState.Deleted Then
              sr = BuildRow(row.ItemArray)
              m_writer.WriteLine(sr)
              rowCounter = rowCounter + 1
            End If
          Next row
          m_writer.Flush()
          m_writer.Close()

      End Select

      dt.AcceptChanges()
      Return rowCounter

    End Function

    ''' <summary>
    ''' Passing Nothing as the file name makes the file overload fall back to m_filename.
    ''' </summary>
    Public Sub WriteHeader(ByVal ds As System.Data.DataSet, ByVal TableName As String)
      Me.WriteHeader(ds, TableName, Nothing)
    End Sub

    Public Sub WriteHeader(ByVal ds As System.Data.DataSet, ByVal TableName As String, ByVal filename As String)

      If TableName Is Nothing OrElse TableName.Trim.Length = 0 Then
        Throw New Exception("WriteHeader: Tablename not specified.")
      End If

      If Not ds.Tables.Contains(TableName) Then
        Throw New Exception("WriteHeader: Table '" & TableName & "' not in dataset.")
      End If

      WriteHeader(ds.Tables(TableName), filename)


    End Sub

    ''' <summary>
    ''' Creates or overwrites the file so that it holds only the header.
    ''' </summary>
    Public Sub WriteHeader(ByVal table As System.Data.DataTable, ByVal Filename As String)

      Dim TableFilename As String = Filename
      If String.IsNullOrEmpty(TableFilename) Then
        TableFilename = m_filename
      End If

      If TableFilename Is Nothing OrElse TableFilename.Trim.Length = 0 Then
        Throw New Exception("WriteHeader: m_filename not specified.")
      End If

      If table Is Nothing Then
        Throw New Exception("WriteHeader: table not specified.")
      End If

      m_writer = New StreamWriter(TableFilename, False)

      WriteHeader(table, m_writer)

      m_writer.Flush()
      m_writer.Close()

    End Sub

    ''' <summary>
    ''' With UseHeaderDescription, type names come first. Columns id Int32 and name String give
    ''' "*!CFDATATYPES:System.Int32,System.String" and then "id,name", which a header-enabled Fill
    ''' reads back as types and field names.
    ''' </summary>
    Public Sub WriteHeader(ByVal table As System.Data.DataTable, ByVal m_writer As System.IO.StreamWriter)

      If table Is Nothing Then
        Throw New Exception("WriteHeader: table not specified.")
      End If

      If m_writer Is Nothing Then
        Throw New Exception("WriteHeader: m_write not specified.")
      End If

      Dim sr As String
      sr = ""
      Dim column As DataColumn

      If UseHeaderDescription Then
        sr = "*!CFDATATYPES:"
        For Each column In table.Columns
          sr = sr + column.DataType.FullName + ","
        Next
        m_writer.WriteLine(sr.TrimEnd(","c))
      End If
      sr = ""
      For Each column In table.Columns
        sr = sr + column.ColumnName + ","
      Next
      m_writer.WriteLine(sr.TrimEnd(","c))

    End Sub

    ''' <summary>
    ''' The text passes through XmlEscapes.CvtAsciitoXmlEscapes, whose counterpart SplitRow applies
    ''' when reading. It is then wrapped in quotes if it contains a space or a comma, as for Blue
    ''' Widget.
    ''' </summary>
    Private Function QuoteString(ByVal inString As Object) As String
      Dim outString As String
      outString = inString.ToString

      Dim qoute As String = """"
      Dim comma As String = ","
      Dim space As String = " "

      outString = XmlEscapes.CvtAsciitoXmlEscapes(outString)
      If outString.IndexOf(space) > -1 Or outString.IndexOf(comma) > -1 Then
        outString = qoute + outString + qoute
      End If

      Return outString
    End Function

    ''' <summary>
    ''' Nothing writes an empty field. TrimEnd removes every trailing comma, so ("A", "", "")
    ''' becomes "A" and reads back as a single value.
    ''' </summary>
    Private Function BuildRow(ByVal values() As Object) As String
      Dim quoted As String = ""
      Dim value As Object

      For Each value In values
        If value IsNot Nothing Then
          quoted = quoted + QuoteString(value)
        End If
        quoted = quoted + ","
      Next
      quoted = quoted.TrimEnd(","c)
      Return quoted
    End Function

    Private Function SplitRow(ByVal row As String) As Object()
      Return SplitRow(row, False)
    End Function

    ''' <summary>
    ''' A quote toggles quoted mode and is dropped, commas inside quotes stay in the field, and CR
    ''' and LF are ignored. For example, a,"b,c",d gives a, b,c and d; a,,b gives an empty middle
    ''' field; a trailing empty field is not added.
    ''' </summary>
    Private Function SplitRow(ByVal row As String, ByVal ReturnAsObj As Boolean) As Object()
      Dim fields As ArrayList
      Dim field As String
      Dim isInQuotes As Boolean
      Dim quote, comma, space As String
      Dim car As Char

      fields = New ArrayList()
      field = ""
      isInQuotes = False
      quote = """"
      comma = ","
      space = " "

      For Each car In row
        Select Case car
          Case quote
            isInQuotes = Not isInQuotes
          Case CType(vbLf, Char)
          Case CType(vbCr, Char)
          Case Else
            Select Case True
              Case isInQuotes
                field = field + car
              Case car = CType(comma, Char)
                field = XmlEscapes.CvtXmlEscapesToAscii(field)
                fields.Add(field)
                field = ""
              Case Else
                field = field + car
            End Select
        End Select
      Next

      If field.Length > 0 Then
        field = XmlEscapes.CvtXmlEscapesToAscii(field)
        fields.Add(field)
      End If

      ' The array's runtime type matters: Fill casts command results to String(), while data rows
      ' need Object() to hold converted values.
      If ReturnAsObj Then
        Return CType(fields.ToArray(GetType(Object)), Object())
      End If

      Return CType(fields.ToArray(GetType(String)), String())
    End Function


#End Region

  End Class


End Namespace
