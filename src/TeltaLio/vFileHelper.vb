Imports System.IO
Imports System.Text
Imports System.Collections.Generic

Namespace TeltaLio

''' <summary>
''' Reads fixed-width text records from one open file, either the whole file or a section given by a
''' start and size. Column definitions come from a section of the same file or from a side "_col"
''' file. An index stream is read with the same record logic.
''' </summary>
Public Class vFileHelper
  Implements IDisposable

  ''' <summary>
  ''' Full record length includes the line terminator; the data size excludes it. A start of -1
  ''' means the start of the file.
  ''' </summary>
  Public m_fs As FileStream = Nothing 'tmp external
  Public m_filename As String = Nothing
  Public m_RecSize As Integer = 0
  Public m_RecDataSize As Integer = 0
  Public m_RecCount As Integer = 0
  Private m_RecStreamStart As Integer = -1
  Private m_RecStreamSize As Integer = 0

  Private Const DatEnding As String = "_dat"
  Private Const ColEnding As String = "_col"
  Private Const IdxEnding As String = "_idx"

  Private m_Idxfilename As String = Nothing

  ' Live idx fs stream 
  Private x_IdxFs As FileStream = Nothing
  Private m_IdxRecSize As Integer = 0
  Private m_IdxRecDataSize As Integer = 0
  Private m_IdxReccount As Integer = 0
  Private m_IdxStreamStart As Integer = -1
  Private m_IdxStreamSize As Integer = 0

  Private m_columns As List(Of vColumn)
  Private m_ColStreamStart As Integer = -1
  Private m_ColStreamSize As Integer = 0

  ''' <summary>
  ''' When False, every index read goes through the main stream m_fs.
  ''' </summary>
  Private m_IdxIsSeparateFile As Boolean = False

  '#############################################
  Private Property m_IdxFs() As FileStream
    Get
      If m_IdxIsSeparateFile Then
        Return x_IdxFs
      Else
        Return m_fs
      End If
    End Get
    Set(ByVal value As FileStream)
      If m_IdxIsSeparateFile Then
        x_IdxFs = value
      Else
        m_fs = value
      End If
    End Set
  End Property
  '#############################################

  Public Sub New()
    ' Puts every field into its closed state before any file is set.
    CloseFile()
  End Sub

  Private m_Id As String

  Public ReadOnly Property Id() As String
    Get
      Return m_Id
    End Get
  End Property

  ''' <summary>
  ''' Filename derived from dbflite. NOT _dat, _col, _idx
  ''' </summary>
  Public ReadOnly Property Filename() As String
    Get
      Return m_filename
    End Get
  End Property

  ''' <summary>
  ''' Zero-based record lookup. It returns only the data bytes, without the terminator, or Nothing
  ''' when no file is loaded.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As Integer) As String
    Get
      Dim tmpString As String = GetItem(Index, m_fs, m_RecSize, m_RecDataSize, m_RecStreamStart)
      Return tmpString
    End Get
  End Property

  Public ReadOnly Property IdxItem(ByVal Index As Integer) As String
    Get
      Return GetItem(Index, m_IdxFs, m_IdxRecSize, m_IdxRecDataSize, m_IdxStreamStart)
    End Get
  End Property

  ''' <summary>
  ''' Returns a new list holding the same vColumn objects. Adding to or removing from it leaves the
  ''' helper unchanged, but editing a column's properties does not.
  ''' </summary>
  Public ReadOnly Property Columns() As List(Of vColumn)
    Get
      If m_columns Is Nothing Then Return Nothing
      Dim results As New List(Of vColumn)
      For Each col As vColumn In m_columns
        results.Add(col)
      Next
      Return results
    End Get
  End Property

  ''' <summary>
  ''' Returns a copy of the matching column, so a caller's edits do not reach the stored definition.
  ''' </summary>
  Public ReadOnly Property ColumnOf(ByVal FldName As String) As vColumn
    Get
      ' The query is compared with the stored FldName ignoring case, and the columns must already
      ' be loaded.
      FldName = FldName.ToLower

      For i As Integer = 0 To (m_columns.Count - 1)
        If String.Equals(FldName, m_columns(i).FldName, StringComparison.OrdinalIgnoreCase) Then Return New vColumn(m_columns(i))
      Next
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Returns the position in the column list, not a byte offset. That position is the Colno used by
  ''' vRecord.ColValue. It follows the same matching rule as ColumnOf.
  ''' </summary>
  Public ReadOnly Property ColumnOffsetOf(ByVal FldName As String) As Integer
    Get
      FldName = FldName.ToLower

      For i As Integer = 0 To (m_columns.Count - 1)
        If String.Equals(FldName, m_columns(i).FldName, StringComparison.OrdinalIgnoreCase) Then
          Return i
        End If
      Next
      Return -1
    End Get
  End Property

  Public ReadOnly Property MaxNumDisplayableColumns() As Integer
    Get
      ' Matches vRecord's fifteen properties, Col00 through Col14.
      Return 15
    End Get
  End Property

  ''' <summary>
  ''' Flush and Close each sit in their own Try, so a failed flush still closes the stream. When the
  ''' index is not a separate file, m_IdxFs reads m_fs, which is already Nothing here, so the main
  ''' stream is never closed twice.
  ''' </summary>
  Public Sub CloseFile()
    m_Id = Nothing
    m_filename = Nothing
    If m_fs IsNot Nothing Then
      Try
        m_fs.Flush()
      Catch ex As Exception
        LogErr(ex)
      End Try
      Try
        m_fs.Close()
      Catch ex As Exception
        LogErr(ex)
      End Try
      m_fs = Nothing
    End If
    m_RecSize = 0
    m_RecDataSize = 0
    m_RecCount = 0
    ' Live idx fs stream 
    m_Idxfilename = Nothing
    If m_IdxFs IsNot Nothing Then
      Try
        m_IdxFs.Flush()
      Catch ex As Exception
        LogErr(ex)
      End Try
      Try
        m_IdxFs.Close()
      Catch ex As Exception
        LogErr(ex)
      End Try
      m_IdxFs = Nothing
    End If
    m_IdxRecSize = 0
    m_IdxRecDataSize = 0
    m_IdxReccount = 0
    m_ColStreamStart = -1
    m_ColStreamSize = 0
    m_RecStreamStart = -1
    m_RecStreamSize = 0
    m_IdxStreamStart = -1
    m_IdxStreamSize = 0
  End Sub

  ''' <param name="Filename"></param>
  ''' <returns>True if success</returns>
  Private Function OpenFile(ByVal Filename As String) As Boolean
    Dim hasOpenedFile As Boolean = False
    ' Any failure while opening calls CloseFile, so no half-open state remains. A Nothing filename
    ' simply returns False.
    CloseFile()

    If Filename IsNot Nothing Then
      Try

        'open streams for reading
        m_fs = New BsFileStream(FsTracker, Filename, FileMode.Open, FileAccess.Read, FileShare.Read)

        If m_IdxIsSeparateFile Then
          ' The index name is derived from the data name, e.g. "\Data\Parts_dat.txt" becomes
          ' "\Data\parts_idx.txt".
          m_Idxfilename = AjustedFullFilename(Filename, IdxEnding)
          m_IdxFs = New BsFileStream(FsTracker, m_Idxfilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        End If

        hasOpenedFile = True
      Catch ex As Exception
        LogErr(ex)
        CloseFile()
      End Try
    End If
    Return hasOpenedFile
  End Function

  ''' <summary>
  ''' Measures the first line of the stream. It counts bytes up to and including the run of CR/LF
  ''' bytes and stops at the first ordinary byte after them. For "ABC\r\nDEF" the full size is 5 and
  ''' the data size is 3. A stream with no terminator within StreamSize gives StreamSize for both.
  ''' </summary>
  Private Function GetRecSize(ByVal GetDataSize As Boolean, _
                               ByVal fs As FileStream, _
                               ByVal StreamStartPos As Integer, _
                               ByVal StreamSize As Integer) As Integer

    Dim ch As Integer = 0
    Dim itmpRecSize As Integer = 0 'header plus any terminator
    Dim iCrlfSize As Integer = 0
    Dim tmpstring As String = Nothing
    Dim isCrlf As Boolean = False
    Dim KeepReading As Boolean = True
    Dim tmpPos As Integer = 0

    itmpRecSize = 0
    iCrlfSize = 0

    If StreamStartPos < 0 Then StreamStartPos = 0
    ' Exit Function returns 0, and a zero size makes GetItem return Nothing.
    If fs Is Nothing OrElse fs.Length <= 0 OrElse StreamSize <= 0 Then Exit Function

    'Save the current position
    Dim tmpSavePos As Long = fs.Position
    'Go to start of DBF header
    fs.Seek(StreamStartPos, SeekOrigin.Begin)

    'Keep reading until first CR/LF or EOF (error)

    While KeepReading And tmpPos < StreamSize
      tmpPos += 1
      Try
        ch = fs.ReadByte
        tmpstring += Chr(ch)

        Select Case True
          Case (ch = &HD)
            isCrlf = True
            iCrlfSize += 1
          Case (ch = &HA)
            isCrlf = True
            iCrlfSize += 1
          ' ReadByte gives -1 at end of stream, which fails this test and ends the loop.
          Case (Not isCrlf) AndAlso (ch >= 0)
            'keep reading
          Case Else
            'hit end
            Exit While
        End Select

        itmpRecSize += 1
      Catch ex As Exception
        KeepReading = False
      End Try
    End While

    'Reset the position
    '------------------
    If tmpSavePos < 0 Then
      fs.Seek(0, SeekOrigin.Begin)
    Else
      fs.Seek(tmpSavePos, SeekOrigin.Begin)
    End If

    Dim results As Integer = itmpRecSize
    If GetDataSize Then results -= iCrlfSize
    Return results
  End Function

  ''' <summary>
  ''' A negative StreamSize is replaced by the whole file length.
  ''' </summary>
  Private Function GetRecCount(ByVal fs As FileStream, ByVal RecSize As Integer, ByVal StreamSize As Integer) As Integer
    If StreamSize = 0 Then Return 0

    If RecSize <= 0 Then Return 0
    If fs Is Nothing Then Return 0

    If StreamSize < 0 Then
      StreamSize = CInt(fs.Length)
    End If

    ' "/" divides in floating point and CInt rounds to the nearest whole number, so 97 bytes of
    ' 10-byte records counts 10.
    Return CInt(StreamSize / RecSize)
  End Function

  ''' <summary>
  ''' Sets fs
  ''' </summary>
  ''' <param name="LuItem"></param>
  ''' <remarks>DatStreamStart = -1 if using _dat file</remarks>
  Public Function SetFilename(ByVal LuItem As LookupListItem) As Boolean
    ' Order matters here. The section bounds must be stored before record sizes are measured, the
    ' full size before the count, and m_filename and m_fs before GetColumns runs. LuItem must not
    ' be Nothing.
    CloseFile()
    If OpenFile(LuItem.Filename) Then
      m_Id = LuItem.PopupName
      m_filename = LuItem.Filename
      'get _col start and size
      m_ColStreamStart = LuItem.ColStreamStart
      m_ColStreamSize = LuItem.ColStreamSize
      'get _dat pos and size
      m_RecStreamStart = LuItem.DatStreamStart
      m_RecStreamSize = LuItem.DatStreamSize
      'get _idx pos and size
      m_IdxStreamStart = LuItem.IdxStreamStart
      m_IdxStreamSize = LuItem.IdxStreamSize
      'from start of _dat, add record size to position to get to the start of the next recs data
      m_RecSize = GetRecSize(False, m_fs, m_RecStreamStart, m_RecStreamSize)
      m_RecDataSize = GetRecSize(True, m_fs, m_RecStreamStart, m_RecStreamSize)
      'from start of _dat, count all recs
      m_RecCount = GetRecCount(m_fs, m_RecSize, m_RecStreamSize)
      GetColumns()
      ' Live idx fs stream 
      If m_IdxFs IsNot Nothing Then
        m_IdxRecSize = GetRecSize(False, m_IdxFs, m_IdxStreamStart, m_IdxStreamSize)
        m_IdxRecDataSize = GetRecSize(True, m_IdxFs, m_IdxStreamStart, m_IdxStreamSize)
        m_IdxReccount = GetRecCount(m_IdxFs, m_IdxRecSize, m_IdxStreamSize)
      End If
      Return True
    End If
  End Function

  ''' <summary>
  ''' Lowercases the base name, strips any "_dat", "_col" or "_idx" suffix, then appends the new
  ''' suffix while keeping the directory and extension. For example, "\Data\Parts_dat.txt" with
  ''' "_col" gives "\Data\parts_col.txt".
  ''' </summary>
  Private Function AjustedFullFilename(ByVal InitialFullName As String, ByVal Newending As String) As String
    Dim nocrapbasename As String = Path.GetFileNameWithoutExtension(InitialFullName).ToLower

    If nocrapbasename.EndsWith(DatEnding) Then
      nocrapbasename = nocrapbasename.Substring(0, nocrapbasename.Length - DatEnding.Length)
    ElseIf nocrapbasename.EndsWith(ColEnding) Then
      nocrapbasename = nocrapbasename.Substring(0, nocrapbasename.Length - ColEnding.Length)
    ElseIf nocrapbasename.EndsWith(IdxEnding) Then
      nocrapbasename = nocrapbasename.Substring(0, nocrapbasename.Length - IdxEnding.Length)
    End If

    Dim results As String = Path.GetDirectoryName(InitialFullName) & "\" & nocrapbasename & Newending & Path.GetExtension(InitialFullName)
    Return results
  End Function

  ''' <summary>
  ''' Each non-blank line is split on commas. Field 0 becomes Caption, 1 FldName, 2 type, 3 width
  ''' and 4 PpcInit. Offsets are running sums of widths, so widths 20, 10 and 8 give positions 0, 20
  ''' and 30. A line with fewer than five fields, or a non-numeric width, throws, the method returns
  ''' False, and the columns parsed so far remain.
  ''' </summary>
  Private Function GetColumns() As Boolean
    m_columns = Nothing
    Dim ColsFs As FileStream = Nothing
    Dim results As Boolean = False
    Dim ColsStreamStart As Integer = 0
    Dim ColsStreamSize As Integer = 0
    Dim readstream As Boolean = False

    Try
      If m_ColStreamSize > 0 Then 'use _dat
        ColsFs = m_fs
        ColsStreamStart = m_ColStreamStart
        ColsStreamSize = m_ColStreamSize
        readstream = False
      Else
        Dim colFilename As String = AjustedFullFilename(m_filename, ColEnding)
        If File.Exists(colFilename) Then
          ColsFs = New BsFileStream(FsTracker, colFilename, FileMode.Open, FileAccess.Read)
          ColsStreamStart = 0
          ColsStreamSize = CInt(ColsFs.Length)
          readstream = True
        End If
      End If

      If ColsFs IsNot Nothing Then
        ' The buffer holds one byte more than the section, and the loop runs to ColsStreamSize
        ' inclusive. On that last pass the OrElse test succeeds before Buffer is read, which saves
        ' a final line that has no terminator.
        Dim Buffer As Byte() = New Byte(ColsStreamSize) {}

        ' The main stream is shared with record reads, so its position is saved and restored.
        Dim Pos As Long = ColsFs.Position
        ColsFs.Seek(ColsStreamStart, SeekOrigin.Begin)
        Array.Clear(Buffer, 0, Buffer.Length)
        Dim lastPos As Integer = ColsFs.Read(Buffer, 0, ColsStreamSize)
        ColsFs.Seek(Pos, SeekOrigin.Begin)

        Dim rcd As String = ""
        Dim colWidthSum As Integer = 0
        For i As Integer = 0 To ColsStreamSize
          'Skip linebreaks
          If ColsStreamSize <= i OrElse Buffer(i) = 10 OrElse Buffer(i) = 13 Then
            'save if not blank
            If (rcd.Length > 0) Then
              '"col00,Barcode,U,20,Barcode:20",
              Dim ftInfo() As String = Split(rcd, ",")
              Dim col As vColumn = New vColumn(ftInfo(1), ftInfo(0), colWidthSum, CInt(ftInfo(3)), ftInfo(4), ftInfo(2))
              If m_columns Is Nothing Then m_columns = New List(Of vColumn)
              m_columns.Add(col)

              colWidthSum += CInt(ftInfo(3))
              'reset and continue
              rcd = ""
            End If
          Else
            rcd += Chr(Buffer(i))
          End If

        Next
        ' Closes only the side "_col" file; the shared main stream stays open.
        If readstream Then
          ColsFs.Close()
          ColsFs = Nothing
        End If
        results = True
      End If
    Catch e As Exception
      LogErr(e)
      results = False
      If readstream AndAlso ColsFs IsNot Nothing Then ColsFs.Close()
    End Try
    Return results

  End Function

  ''' <summary>
  ''' For example, index 3 with a 22-byte full record and a start of 100 gives 166. It returns -1
  ''' whenever the main record count is zero, whichever stream is being addressed.
  ''' </summary>
  Public Function RecStreamPos(ByVal RecIndex As Integer, _
                               ByVal FullRecsize As Integer, _
                               ByVal StreamStart As Integer) As Long
    If m_RecCount = 0 Then Return -1
    If StreamStart < 0 Then StreamStart = 0
    'Pos = index * fullrecsize, plus stream start
    Dim results As Long = ((RecIndex) * FullRecsize) + StreamStart
    Return results

  End Function

  Public Function GetItem(ByVal Index As Integer, _
                               ByVal fs As FileStream, _
                               ByVal FullRecsize As Integer, _
                               ByVal DataRecsize As Integer, _
                               ByVal StreamStart As Integer) As String

    If Index < 0 Then Return Nothing
    If fs Is Nothing Then Return Nothing
    If (FullRecsize <= 0) OrElse (DataRecsize <= 0) Then Return Nothing

    Dim pos As Long = RecStreamPos(Index, FullRecsize, StreamStart)
    If pos < 0 Then Return Nothing

    Dim tmpresults As String = Nothing
    Try
      ' Reads only the data part of the record, skipping the terminator. ASCII decoding turns
      ' bytes above 127 into "?".
      Dim Buffer As Byte() = New Byte(DataRecsize) {}
      fs.Seek(pos, SeekOrigin.Begin)
      fs.Read(Buffer, 0, DataRecsize)
      tmpresults = Encoding.ASCII.GetString(Buffer, 0, DataRecsize)

    Catch ex As Exception
      tmpresults = Nothing
      LogErr(ex)
      ' The failure is logged, then raised again with the record index in the message.
      Throw New Exception("Unable to obtain item(" & Index.ToString & ").", ex)

    End Try
    Return tmpresults

  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Closes the streams on the first call only; later calls do nothing.
    If Not Me.disposedValue Then
      CloseFile()
    End If
    Me.disposedValue = True
  End Sub

#End Region

#Region " IDisposable Support "

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class

End Namespace
