Option Strict On
Option Explicit On

Imports InTheHand.WindowsMobile.PersonalInformation
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports TeltaLio.DraraDor.Popups
Imports TeltaLio.DraraDor.SymbolDevice



Namespace TeltaLio
Partial Public Class frmInput3
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Keeps the in-place editors over the current row's column 1 when the grid scrolls: both the
    ''' text box and the calendar are placed again from CalcPopupEditBounds of that cell's bounds.
    ''' </summary>
    Private Sub vsb_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If TextBox1.Visible Then
            TextBox1.Bounds = CalcPopupEditBounds(grdInput.GetCellBounds(grdInput.CurrentRowIndex, 1))
            ' If the new top is more than 4 pixels above the grid, the cell has scrolled above the
            ' grid, so the text box is hidden rather than drawn over other controls.
            If TextBox1.Top < grdInput.Top - 4 Then
                TextBox1.Visible = False
            End If
        End If
        ' The popup may never have been created, so Nothing is checked before Visible; only a
        ' calendar that is showing is moved.
        If Not DatePopup Is Nothing Then
            If DatePopup.Visible Then
                DatePopup.ShowCalendar(Me, CalcPopupEditBounds(grdInput.GetCellBounds(grdInput.CurrentRowIndex, 1)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs for each scanner read notification: it takes the current ReaderData from Scanner, hands
    ''' successful reads to xHandleReaderData, then queues the next read.
    ''' </summary>
    Private Sub MyReader_ReadNotify(ByVal sender As Object, ByVal e As EventArgs)

        ' Update UI with new tag data from reader
        Dim MyReaderData As Symbol.Barcode.ReaderData = Scanner.MyReaderData

        ' StartRead is reached only on SUCCESS, so this handler does not queue another read after
        ' a failed one.
        If MyReaderData.Result = Symbol.Results.SUCCESS Then

            xHandleReaderData(MyReaderData)

            ' Queued after the data has been handled, including when xHandleReaderData caught an
            ' error, because that method catches its own exceptions.
            Scanner.StartRead()
        End If

    End Sub

    ''' <summary>
    ''' Invoked on the UI thread by WaitThreadProc for on, idle, user-idle or backlight-on
    ''' transitions; its body is empty, so those transitions have no effect here.
    ''' </summary>
    Private Sub Power_ToOn(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Invoked on the UI thread through Me.Invoke from WaitThreadProc for off, suspend or
    ''' unattended transitions, so open popups are saved before the device goes down.
    ''' </summary>
    Private Sub Power_ToOff(ByVal sender As Object, ByVal e As EventArgs)
        SaveThenTurnOffPopups(True)
    End Sub

    ''' <summary>
    ''' Classifies a read by decoder type: the listed 2D symbologies return True and every other
    ''' type returns False; xHandleReaderData uses this to choose between splitting into fields and
    ''' entering a single value.
    ''' </summary>
    Public Function Is2dBarcode(ByVal rawReaderData As Symbol.Barcode.ReaderData) As Boolean
        Dim Retval As Boolean = True
        Select Case rawReaderData.Type
            Case Symbol.Barcode.DecoderTypes.MICROQR, _
                 Symbol.Barcode.DecoderTypes.DATAMATRIX, _
                 Symbol.Barcode.DecoderTypes.MAXICODE, _
                 Symbol.Barcode.DecoderTypes.MICROPDF, _
                 Symbol.Barcode.DecoderTypes.AZTEC, _
                 Symbol.Barcode.DecoderTypes.PDF417, _
                 Symbol.Barcode.DecoderTypes.QRCODE
            Case Else
                Retval = False
        End Select
        Return Retval
    End Function

    ''' <summary>
    ''' Entry point for every scan. It rejects the scan when no grid row is being edited, diverts it
    ''' to dlgYncTextIfScanned when an input box is open, and otherwise splits it into field values
    ''' and passes them to FillIn1D2DFields with the index of the first value to use.
    ''' </summary>
    Private Sub xHandleReaderData(ByVal rawReaderData As Symbol.Barcode.ReaderData)
        ' this procedure can receive scan data from 3 different sources:
        '   DPM receives both 1D and 2D barcode data
        ' TEI is limited to 1D barcodes only, although the caller may embed field tags using chr(03) as delimiter
        ' x1 is similar to TEI but uses chr(13) rather than chr(03) as the separator character
        '   however, x1 also offers "multi-scan" feature where one scan can result in data entered into
        '   multiple subsequent entry fields

        'check if we are trying to scan from anywhere but the table view datagrid
        If grdEditRow <= -1 Then
            ' This exit comes before the Try, so a rejection here is not logged.
            MakeBeep(GlobalVars.BeepType.ScanRejected)
            Exit Sub
        End If
        Try
            'Check here if this is a yes/no field with a text value stored in DataMatrix
            If gv.InputBoxActive Then


                ' Only the raw Text is kept; no splitting or regex cleanup is applied on this
                ' path.
                dlgYncTextIfScanned = rawReaderData.Text

                MakeBeep(GlobalVars.BeepType.ScanAccepted)


                Exit Sub
            End If

            ' Collects each distinct control character found in a 2D scan that is not in the
            ' extended format; these become the split set.
            Dim FieldList As String = ""
            Dim i As Int32
            Dim NumLinesProcessed As Integer = 0
            Dim ProcessFirstLine As Integer = 0
            Dim ProcessLastLine As Integer = NumInputRows()
            Dim FoundData As Boolean = False
            ' Default is the reading's ToString() result as a single element, used unchanged for
            ' 1D reads, where FillIn1D2DFields starts at index 0.
            Dim SplitData(0) As String
            SplitData(0) = rawReaderData.ToString()

            If Is2dBarcode(rawReaderData) Then         'is 2D Barcode
                '                                   1E (record separator)
                '                                   1D (group separator)
                '                       04 (EOT - end of transmission)
                '                       5B 5D 3E (msg type) (doesn't show up in Text property)
                Dim Char30 As String = Chr(30)
                Dim Char29 As String = Chr(29)
                Dim Char04 As String = Chr(4)
                Dim EnclosingCharacters As String = "[)>"
                ' A scan is treated as the structured format only when its Text begins with [)>
                ' followed immediately by the record separator.
                Dim ExtendedPrefix As String = EnclosingCharacters & Char30

                ' The names returned by Main.GetNames serve as field identifiers. Index n of
                ' FormatCode_Data and TEI_Data holds the value found for the nth name, so the
                ' fixed indexes used below depend on that order.
                Dim FormatCode_Array() As String = Main.GetNames(GetType(GlobalVars.Format06_DataIdentifier))
                Dim TEI_Array() As String = Main.GetNames(GetType(GlobalVars.TEI_DataIdentifiers))

                ' One slot per identifier; both arrays are declared once per scan, outside the
                ' record loop.
                Dim FormatCode_Data(FormatCode_Array.Length - 1) As String
                Dim TEI_Data(TEI_Array.Length - 1) As String

                'There are multiple possible 2D barcode formats:
                '1) old school [DTMatrix]UFIINT1J22A00000<30><29>13BDF7010102C2903      <30>21W000000000011454992<30>
                '                 which is same as:
                '
                '2) CR    13BDF7010102C2903       <01>LQ000000008560363889 <1>
                '   Where CR = Char(13)  <01> = OneChar(01) meaning Char(30)
                '3) [DTMatrix][)>RS...GS...RS...GS...RS
                '               Like this: [)>{RS}06{GS}22I112J{GS}32QBDF7010102C2903      {GS}1PLQ000000008560363889{RS}{EOT}

                Dim tempstring As String

                If rawReaderData.Text.StartsWith(ExtendedPrefix) Then
                    'ok, add code to handle scenario # 3 above
                    Dim ScannedRows() As String = rawReaderData.Text.Split(Char30.ToCharArray())

                    ' Starts at 1 because element 0 is the [)> header before the first record
                    ' separator. With the example above, the records are [)>, the 06 record and
                    ' the EOT record, which ends the loop.
                    For i = 1 To ScannedRows.Length - 1
                        tempstring = Nothing

                        ' Group separators split a record into its format indicator at index 0 and
                        ' its data fields at index 1 and up.
                        Dim RowArray() As String = ScannedRows(i).Split(Char29.ToCharArray())
                        ' One SplitData slot per group: slot 0 is later replaced by the composed
                        ' value, and slots 1..n receive the decoded fields.
                        ReDim SplitData(RowArray.Length - 1)

                        For k As Integer = 0 To FormatCode_Data.Length - 1
                            FormatCode_Data(k) = Nothing
                        Next


                        For k As Integer = 0 To SplitData.Length - 1
                            SplitData(k) = Nothing
                        Next

                        For k As Integer = 0 To TEI_Data.Length - 1
                            TEI_Data(k) = Nothing
                        Next


                        ' The trailing EOT arrives as a record of its own after the last record
                        ' separator.
                        If RowArray(0).StartsWith(Char04) Then
                            ' we are done
                            Exit For
                        End If

                        ' Only indicators 06 and DD are decoded; any other record shows a message,
                        ' and the loop moves on to the next record.
                        If RowArray(0) = "06" Or RowArray(0) = "DD" Then
                            'ok, decode a subset FSA of the data...

                            'First, convert format 06 fields into standard DraraDor array

                            For FieldNum As Integer = 1 To RowArray.Length - 1
                                Dim FieldData As String = RowArray(FieldNum)

                                ' Each format 06 identifier is the enum name minus its first three
                                ' characters, and a field that starts with it has the rest stored.
                                ' If that tail were 1P, field 1PLQ0 would store LQ0. Every
                                ' matching name is recorded, and SplitData keeps the last match in
                                ' name order.
                                For FormatCodeNum As Integer = 0 To FormatCode_Array.Length - 1
                                    Dim DF_Code As String = FormatCode_Array(FormatCodeNum).Substring(3)
                                    If FieldData.StartsWith(DF_Code) Then
                                        FormatCode_Data(FormatCodeNum) = FieldData.Substring(DF_Code.Length)
                                        SplitData(FieldNum) = FormatCode_Data(FormatCodeNum)
                                    End If
                                Next

                                'check for non-format 06 codes
                                If SplitData(FieldNum) = Nothing Then
                                    For TEINum As Integer = 0 To TEI_Array.Length - 1
                                        ' A TEI identifier is the enum name followed by one space,
                                        ' and both are stripped from the stored value.
                                        Dim Code As String = TEI_Array(TEINum) & " "
                                        If FieldData.StartsWith(Code) Then
                                            TEI_Data(TEINum) = FieldData.Substring(Code.Length)
                                            SplitData(FieldNum) = TEI_Data(TEINum)
                                        End If
                                    Next TEINum
                                End If

                            Next FieldNum

                            ' These locals and all the V_ strings below are built before any one
                            ' is chosen. The & operator treats Nothing as empty, so "D" & Nothing
                            ' & "7" gives "D7".
                            Dim StoreNum As String = FormatCode_Data(1)
                            Dim ClerkNum As String = FormatCode_Data(2)
                            Dim WorkOrderPrefix As String = FormatCode_Data(3)


                            Dim V_Store As String = "D" & FormatCode_Data(0)
                            Dim V_Store_WO As String = "D" & TEI_Data(1) & TEI_Data(5)
                            Dim V_Store_WOR As String = "D" & TEI_Data(0) & TEI_Data(5)
                            Dim V_Store_WOR_SN As String = "UN" & TEI_Data(3) & TEI_Data(5)
                            Dim V_Store_WOR_SN_Notes As String = TEI_Data(4) & TEI_Data(5)

                            Dim V_Clerk As String = "D" & TEI_Data(2) & TEI_Data(6)
                            Dim V_Clerk_WO As String = "D" & TEI_Data(0) & TEI_Data(6)
                            Dim V_Clerk_WOR As String = "UN" & TEI_Data(3) & TEI_Data(6)
                            Dim V_Clerk_WOR_SN As String = TEI_Data(4) & TEI_Data(6)

                            Dim V_Disp_Code As String = "D" & TEI_Data(13)
                            Dim V_Age As String = "D" & TEI_Data(14)
                            Dim V_Item As String = TEI_Data(12)

                            ' If FormatCode_Data(4), (18) and (16) held A, B and C, this value
                            ' would be DABC.
                            Dim V_Ref_Num_Notes_GH As String = "D" & FormatCode_Data(4) & FormatCode_Data(18) & FormatCode_Data(16)
                            Dim V_Ref_Num_Notes_G As String = "UN" & FormatCode_Data(5) & FormatCode_Data(18) & FormatCode_Data(16)
                            Dim V_Ref_Num_Notes_L As String = FormatCode_Data(6) & FormatCode_Data(18) & FormatCode_Data(16)
                            Dim V_Ref_Num_Notes_LD As String = "LD" & FormatCode_Data(7) & FormatCode_Data(18) & FormatCode_Data(16)
                            Dim V_Ref_Num_Notes As String = FormatCode_Data(8) & FormatCode_Data(18) & FormatCode_Data(16)

                            Dim V_Ref_Num_GH As String = "D" & FormatCode_Data(4) & FormatCode_Data(17) & FormatCode_Data(16)
                            Dim V_Ref_Num_G As String = "UN" & FormatCode_Data(5) & FormatCode_Data(17) & FormatCode_Data(16)
                            Dim V_Ref_Num_L As String = FormatCode_Data(6) & FormatCode_Data(17) & FormatCode_Data(16)
                            Dim V_Ref_Num_LD As String = "LD" & FormatCode_Data(7) & FormatCode_Data(17) & FormatCode_Data(16)
                            Dim V_Ref_Num As String = FormatCode_Data(8) & FormatCode_Data(17) & FormatCode_Data(16)

                            Dim V_Asset_WO As String = "D" & TEI_Data(1) & TEI_Data(8) & TEI_Data(7)
                            Dim V_Asset_WOR As String = "D" & TEI_Data(0) & TEI_Data(8) & TEI_Data(7)
                            Dim V_Asset_WOR_SN As String = "UN" & TEI_Data(3) & TEI_Data(8) & TEI_Data(7)
                            Dim V_Asset_WOR_SN_Notes As String = TEI_Data(4) & TEI_Data(8) & TEI_Data(7)
                            Dim V_Asset_IW_M As String = "D" & TEI_Data(2) & TEI_Data(8) & TEI_Data(7)

                            Dim V_SN_WO As String = "D" & TEI_Data(1) & TEI_Data(10) & TEI_Data(7)
                            Dim V_SN_WOR As String = "D" & TEI_Data(0) & TEI_Data(10) & TEI_Data(7)
                            Dim V_SN_WOR_SN As String = "UN" & TEI_Data(3) & TEI_Data(10) & TEI_Data(7)
                            Dim V_SN_WOR_SN_Notes As String = TEI_Data(4) & TEI_Data(10) & TEI_Data(7)
                            Dim V_SN_IW_M As String = "D" & TEI_Data(2) & TEI_Data(10) & TEI_Data(7)

                            Dim V_Notes_WO As String = "D" & TEI_Data(1) & TEI_Data(9) & TEI_Data(7)
                            Dim V_Notes_WOR As String = "D" & TEI_Data(0) & TEI_Data(9) & TEI_Data(7)
                            Dim V_Notes_WOR_SN As String = "UN" & TEI_Data(3) & TEI_Data(9) & TEI_Data(7)
                            Dim V_Notes_WOR_SN_Notes As String = TEI_Data(4) & TEI_Data(9) & TEI_Data(7)
                            Dim V_Notes_IW_M As String = "D" & TEI_Data(2) & TEI_Data(9) & TEI_Data(7)

                            Dim V_WOP_WO As String = "D" & TEI_Data(1) & TEI_Data(11) & TEI_Data(7)
                            Dim V_WOP_WOR As String = "D" & TEI_Data(0) & TEI_Data(11) & TEI_Data(7)
                            Dim V_WOP_WOR_SN As String = "UN" & TEI_Data(3) & TEI_Data(11) & TEI_Data(7)
                            Dim V_WOP_WOR_SN_Notes As String = TEI_Data(4) & TEI_Data(11) & TEI_Data(7)
                            Dim V_WOP_IW_M As String = "D" & TEI_Data(2) & TEI_Data(11) & TEI_Data(7)

                            tempstring = Nothing


                            ' Picks one composed value by fixed priority: the first non-empty
                            ' identifier in this chain wins, and within a group Select Case True
                            ' takes the first case whose field is present. When nothing matches,
                            ' tempstring stays Nothing.
                            If Not FormatCode_Data(0) = Nothing Then
                                tempstring = V_Store
                                ' Shrinking SplitData to one element makes FillIn1D2DFields enter
                                ' only the chosen value and drop the record's other decoded
                                ' fields.
                                ReDim Preserve SplitData(0)
                            ElseIf Not FormatCode_Data(1) = Nothing Then
                                tempstring = StoreNum
                                ReDim Preserve SplitData(0)
                            ElseIf Not FormatCode_Data(2) = Nothing Then
                                tempstring = ClerkNum
                                ReDim Preserve SplitData(0)
                            ElseIf Not FormatCode_Data(3) = Nothing Then
                                tempstring = WorkOrderPrefix
                                ReDim Preserve SplitData(0)

                            ElseIf Not TEI_Data(13) = Nothing Then
                                tempstring = V_Disp_Code
                                ReDim Preserve SplitData(0)
                            ElseIf Not TEI_Data(14) = Nothing Then
                                tempstring = V_Age
                                ReDim Preserve SplitData(0)
                            ElseIf Not TEI_Data(12) = Nothing Then
                                tempstring = V_Item
                                ReDim Preserve SplitData(0)

                            ElseIf Not TEI_Data(5) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(1) = Nothing
                                        tempstring = V_Store_WO
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_Store_WOR
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_Store_WOR_SN
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_Store_WOR_SN_Notes
                                End Select
                                ReDim Preserve SplitData(0)

                            ElseIf Not TEI_Data(6) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(2) = Nothing
                                        tempstring = V_Clerk
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_Clerk_WO
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_Clerk_WOR
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_Clerk_WOR_SN
                                End Select
                                ReDim Preserve SplitData(0)

                            ElseIf Not FormatCode_Data(18) = Nothing Then
                                Select Case True
                                    Case Not FormatCode_Data(4) = Nothing
                                        tempstring = V_Ref_Num_Notes_GH
                                    Case Not FormatCode_Data(5) = Nothing
                                        tempstring = V_Ref_Num_Notes_G
                                    Case Not FormatCode_Data(6) = Nothing
                                        tempstring = V_Ref_Num_Notes_L
                                    Case Not FormatCode_Data(7) = Nothing
                                        tempstring = V_Ref_Num_Notes_LD
                                    Case Not FormatCode_Data(8) = Nothing
                                        tempstring = V_Ref_Num_Notes
                                End Select

                            ElseIf Not FormatCode_Data(17) = Nothing Then
                                Select Case True
                                    Case Not FormatCode_Data(4) = Nothing
                                        tempstring = V_Ref_Num_GH
                                    Case Not FormatCode_Data(5) = Nothing
                                        tempstring = V_Ref_Num_G
                                    Case Not FormatCode_Data(6) = Nothing
                                        tempstring = V_Ref_Num_L
                                    Case Not FormatCode_Data(7) = Nothing
                                        tempstring = V_Ref_Num_LD
                                    Case Not FormatCode_Data(8) = Nothing
                                        tempstring = V_Ref_Num
                                End Select

                            ElseIf Not TEI_Data(8) = Nothing And Not TEI_Data(7) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(1) = Nothing
                                        tempstring = V_Asset_WO
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_Asset_WOR
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_Asset_WOR_SN
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_Asset_WOR_SN_Notes
                                    Case Not TEI_Data(2) = Nothing
                                        tempstring = V_Asset_IW_M
                                End Select

                            ElseIf Not TEI_Data(9) = Nothing And Not TEI_Data(7) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(1) = Nothing
                                        tempstring = V_Notes_WO
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_Notes_WOR
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_Notes_WOR_SN
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_Notes_WOR_SN_Notes
                                    Case Not TEI_Data(2) = Nothing
                                        tempstring = V_Notes_IW_M
                                End Select

                            ElseIf Not TEI_Data(10) = Nothing And Not TEI_Data(7) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(1) = Nothing
                                        tempstring = V_SN_WO
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_SN_WOR
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_SN_WOR_SN
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_SN_WOR_SN_Notes
                                    Case Not TEI_Data(2) = Nothing
                                        tempstring = V_SN_IW_M
                                End Select

                            ElseIf Not TEI_Data(11) = Nothing And Not TEI_Data(7) = Nothing Then
                                Select Case True
                                    Case Not TEI_Data(1) = Nothing
                                        tempstring = V_WOP_WO
                                    Case Not TEI_Data(0) = Nothing
                                        tempstring = V_WOP_WOR
                                    Case Not TEI_Data(3) = Nothing
                                        tempstring = V_WOP_WOR_SN
                                    Case Not TEI_Data(4) = Nothing
                                        tempstring = V_WOP_WOR_SN_Notes
                                    Case Not TEI_Data(2) = Nothing
                                        tempstring = V_WOP_IW_M
                                End Select

                            End If

                            ' Slot 0 matched the format indicator's position; it now carries the
                            ' composed value, or Nothing if no branch matched.
                            SplitData(0) = tempstring

                            NumLinesProcessed = 0
                            ' Index 0 is passed so the composed value is the first entry filled.
                            ' This runs once per decoded record, so a label with several records
                            ' fills several runs of rows.
                            FillIn1D2DFields(NumLinesProcessed, SplitData)

                        Else
                            ' The record is skipped after the message, and the remaining records
                            ' are still processed.
                            bsMsgBox(Me, 752, "Bar|Scan® does not currently recognize Format Indicator [" & RowArray(0) & "].", MsgBoxStyle.Critical)
                        End If

                    Next
                Else
                    'ok, handle format 1
                    ' This is because x1 uses CR to delimit multiple scan entries
                    ' and that does not comply with 2d barcode standards
                    ' so we will let fillin1d2dfields sort this out

                    For Each SingleChar As Char In rawReaderData.Text.ToCharArray
                        ' Every character below 32 counts as a separator, so the scan is split on
                        ' whatever control characters it contains, in any mix.
                        If SingleChar < Chr(32) Then
                            If FieldList.IndexOf(SingleChar) < 0 Then
                                FieldList += SingleChar
                            End If
                        End If
                    Next
                    ' Example: HDR{RS}{GS}AAA{RS}BBB{RS} yields HDR, empty, AAA, BBB, empty. If no
                    ' control character is present, the whole text is entered as a single value.
                    If FieldList.Length > 0 Then
                        SplitData = rawReaderData.Text.Split(FieldList.ToCharArray)
                        ' Starting at 1 skips the header before the first separator. In the example,
                        ' entries 1 to 3 (empty, AAA, BBB) go to three successive rows, and
                        ' FillIn1D2DFields trims the trailing empty element.
                        NumLinesProcessed = 1
                    Else
                        SplitData(0) = rawReaderData.Text
                    End If
                    FillIn1D2DFields(NumLinesProcessed, SplitData)

                End If
            Else        ' not a 2d barcode - valid for DPM, x1 and TEI
                ' NumLinesProcessed is still 0 here, so the single value in SplitData(0) is
                ' entered.
                FillIn1D2DFields(NumLinesProcessed, SplitData)
            End If

        Catch ex As Exception
            ' Any failure while parsing or filling logs the exception and sounds the reject beep;
            ' rows written before the failure keep their values.
            LogErr(ex)
            MakeBeep(GlobalVars.BeepType.ScanRejected)
        End Try


    End Sub

    ''' <summary>
    ''' Writes SplitData(FirstEntry..LastEntry) into the grid, starting at grdEditRow. Each value is
    ''' cleaned with that row's rxpattern and rxreplace, related fields are filled, and
    ''' MoveToNextCell is called after each value.
    ''' </summary>
    Private Sub FillIn1D2DFields(ByVal FirstEntry As Integer, ByVal SplitData() As String)

        Dim LastEntry As Integer
        Dim InputRows As Integer = NumInputRows()

        Dim Vrow As DataRow

        Dim FoundData As Boolean = False
        Dim RegExMatchString As String
        Dim RegExReplaceString As String
        Dim tmp As String

        ' Trims trailing empty elements: LastEntry ends at the last non-empty index at or after
        ' FirstEntry. If all of them are empty, the loop runs out at FirstEntry - 1 and nothing is
        ' written; with one element, LastEntry keeps its default of 0.
        If SplitData.Length > 1 Then
            For LastEntry = SplitData.Length - 1 To FirstEntry Step -1
                If Not String.IsNullOrEmpty(SplitData(LastEntry)) Then
                    Exit For
                End If
            Next
        End If

        ' In AssetOnly mode only element 0 is entered, whatever FirstEntry the caller passed; for
        ' a non-extended 2D scan that element is the text before the first separator.
        If gv.Preferences.UIDInterpretation = GlobalVars.UIDInterpretAs.AssetOnly Then
            FirstEntry = 0
            LastEntry = 0
            ReDim Preserve SplitData(0)
        End If

        'code here to respond to scan
        ' we need to walk thru the string array to redistribute it to the individual args
        ' but we note that a barcode may not encode for all possible fields, so we will
        ' assume that we just fill-in from the beginning.  As a first step, we extract
        ' the string array rather than just walking thru it.

        Dim SplitCount As Int32


        For SplitCount = FirstEntry To LastEntry

            ' Checked before writing: once the edit row is on or past the last input row, that row
            ' is filled and the loop stops, dropping any remaining values. With 5 input rows and
            ' grdEditRow at 4, only one value is written.
            If grdEditRow >= InputRows - 1 Then
                FoundData = True
            End If

            tmp = SplitData(SplitCount)

            'get regex expression to translate/cleanup scand raw data
            Vrow = grdInputDataRow(grdEditRow)

            ' Each grid row carries its own cleanup regex; with the pattern ^0+ and an empty
            ' replacement, 00123 becomes 123.
            RegExMatchString = Vrow.Item("rxpattern").ToString()
            RegExReplaceString = Vrow.Item("rxreplace").ToString()
            ' Replace runs if either column is non-empty; a row with both columns empty keeps the
            ' scanned value as it is.
            If RegExMatchString.Length > 0 Or RegExReplaceString.Length > 0 Then
                tmp = System.Text.RegularExpressions.Regex.Replace(tmp, RegExMatchString, RegExReplaceString)
            End If

            ' When the overlay text box is open over the cell, the value goes into it rather than
            ' straight into the grid cell.
            If TextBox1.Visible Then

                TextBox1.Text = tmp
                MakeBeep(GlobalVars.BeepType.ScanAccepted)

                ' Runs for each value before MoveToNextCell, while grdEditRow still points at the
                ' row just filled.
                FillInRelatedFieldsFromLookup(grdEditRow, -1, gv.Preferences.VerifyRelatedDataOnScan)
                MoveToNextCell(1)  'was MoveNextColumn()

            Else


                ' Column 1 is the value column, the same cell that vsb_ValueChanged lines the
                ' editors up with.
                grdInput(grdEditRow, 1) = tmp
                MakeBeep(GlobalVars.BeepType.ScanAccepted)

                FillInRelatedFieldsFromLookup(grdEditRow, -1, gv.Preferences.VerifyRelatedDataOnScan)
                MoveToNextCell(1)

            End If

            If FoundData Then
                ' exit for after last data entry field has been processed
                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Background loop that listens for power broadcasts. It opens a read handle on the named
    ''' message queue, waits up to 100 ms at a time for a message, decodes it with POWER_BROADCAST
    ''' and, for transitions, calls Power_ToOff or Power_ToOn on the UI thread.
    ''' </summary>
    Private Sub WaitThreadProc()

        Dim queue As Integer
        Dim options As MSGQUEUEOPTIONS = Nothing
        ' Initialize must come first because it resets bReadAccess to 0; setting the field
        ' afterwards makes this handle a reader.
        options.Initialize()
        options.bReadAccess = 1

        queue = CreateMsgQueue("PowerEventWaitQueue", options)

        Dim flags As Integer

        Dim bytesRead As Integer
        ' A zero-timeout wait polls the quit event, and a result of 0 means signaled, which ends
        ' the loop. The 100 ms queue wait limits how long a quit request can go unnoticed.
        Do While WaitForSingleObject(m_evtQuit, 0) <> 0
            If WaitForSingleObject(queue, 100) = 0 Then
                ' A fresh buffer is made for each message; its 1025 bytes exceed the 100-byte
                ' cbMaxMessage set in Initialize.
                Dim data As New POWER_BROADCAST(1024)
                ReadMsgQueue(queue, data.Data, data.Data.Length, bytesRead, 0, flags)

                ' Message is matched as an exact value, so only PBT_TRANSITION leads to any
                ' action. The other types are read and ignored, and a value that combines several
                ' bits matches no case.
                Select Case data.Message

                    ' Specifies a power source change.
                    Case PowerEventType.PBT_POWERINFOCHANGE

                        ' Specifies that the power state changed.
                    Case PowerEventType.PBT_POWERSTATUSCHANGE

                        ' Resuming from a low power state. Device is not yet restored to full power
                    Case PowerEventType.PBT_RESUME

                        ' Suspending operation.
                    Case PowerEventType.PBT_TRANSITION

                        ' State will be one of the following:
                        '      POWER_STATE_ON
                        '      POWER_STATE_OFF
                        '      POWER_STATE_CRITICAL
                        '      POWER_STATE_BOOT
                        '      POWER_STATE_IDLE
                        '      POWER_STATE_SUSPEND
                        '      POWER_STATE_UNATTENDED
                        '      POWER_STATE_RESET
                        '      POWER_STATE_USERIDLE
                        '      POWER_STATE_BACKLIGHTON
                        '      POWER_STATE_PASSWORD
                        Dim PowerOn As Boolean = (data.Flags And PowerState.POWER_STATE_ON) = PowerState.POWER_STATE_ON
                        Dim PowerOff As Boolean = (data.Flags And PowerState.POWER_STATE_OFF) = PowerState.POWER_STATE_OFF
                        Dim PowerCritical As Boolean = (data.Flags And PowerState.POWER_STATE_CRITICAL) = PowerState.POWER_STATE_CRITICAL
                        Dim PowerBoot As Boolean = (data.Flags And PowerState.POWER_STATE_BOOT) = PowerState.POWER_STATE_BOOT
                        Dim PowerIdle As Boolean = (data.Flags And PowerState.POWER_STATE_IDLE) = PowerState.POWER_STATE_IDLE
                        Dim PowerSuspend As Boolean = (data.Flags And PowerState.POWER_STATE_SUSPEND) = PowerState.POWER_STATE_SUSPEND
                        Dim PowerUnattended As Boolean = (data.Flags And PowerState.POWER_STATE_UNATTENDED) = PowerState.POWER_STATE_UNATTENDED
                        Dim PowerReset As Boolean = (data.Flags And PowerState.POWER_STATE_RESET) = PowerState.POWER_STATE_RESET
                        Dim PowerLightOn As Boolean = (data.Flags And PowerState.POWER_STATE_BACKLIGHTON) = PowerState.POWER_STATE_BACKLIGHTON
                        Dim PowerPassword As Boolean = (data.Flags And PowerState.POWER_STATE_PASSWORD) = PowerState.POWER_STATE_PASSWORD
                        Dim PowerUserIdle As Boolean = (data.Flags And PowerState.POWER_STATE_USERIDLE) = PowerState.POWER_STATE_USERIDLE

                        ' Off-type states are tested first, so flags that also include an on-type
                        ' bit still lead to Power_ToOff. Invoke blocks until the handler finishes
                        ' on the UI thread, so popups are saved before the next message is read.
                        ' Critical, boot, reset or password bits on their own trigger nothing.
                        If (PowerOff = True) Or (PowerSuspend = True) Or (PowerUnattended = True) Then
                            Me.Invoke(New EventHandler(AddressOf Power_ToOff))
                        ElseIf (PowerOn = True) Or (PowerIdle = True) Or (PowerUserIdle = True) Or (PowerLightOn = True) Then
                            Me.Invoke(New EventHandler(AddressOf Power_ToOn))
                        End If
                End Select
            End If
        Loop
        CloseMsgQueue(queue)
    End Sub

    Declare Function CloseMsgQueue Lib "coredll" (ByVal hMsgQ As Integer) As Boolean

    ''' <summary>
    ''' Matches the native queue-options structure field for field; sequential layout keeps that
    ''' field order when the structure is marshaled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
        Public Structure MSGQUEUEOPTIONS
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer
        Public Sub Initialize()
            ' Records the structure's own size: five 4-byte Integers, or 20 bytes.
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            ' At most 20 queued messages, each up to 100 bytes.
            dwMaxMessages = 20
            cbMaxMessage = 100
            bReadAccess = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Message codes read from the first four bytes of a broadcast.
    ''' </summary>
    <Flags()> _
        Public Enum PowerEventType
        PBT_TRANSITION = &H1
        PBT_RESUME = &H2
        PBT_POWERSTATUSCHANGE = &H4
        PBT_POWERINFOCHANGE = &H8
    End Enum

    ''' <summary>
    ''' Flag bits read from bytes 4 to 7 of a broadcast; several can be set together, and
    ''' WaitThreadProc tests them one by one.
    ''' </summary>
    <Flags()> _
        Public Enum PowerState
        POWER_STATE_ON = &H10000 ' On
        POWER_STATE_OFF = &H20000 ' No power, full poweroff
        POWER_STATE_CRITICAL = &H40000 ' Crictically low battery
        POWER_STATE_BOOT = &H80000 ' Boot state
        POWER_STATE_IDLE = &H100000 ' Low power idle
        POWER_STATE_SUSPEND = &H200000 ' Suspended, Full power
        POWER_STATE_UNATTENDED = &H400000 ' AutoResume mode
        POWER_STATE_RESET = &H800000 ' Power ready after boot
        POWER_STATE_USERIDLE = &H1000000 ' Full power user idle
        POWER_STATE_BACKLIGHTON = &H2000000 ' backlight on
        POWER_STATE_PASSWORD = &H10000000 ' user-defined state
    End Enum

    Public Enum EventFlags
        EVENT_PULSE = 1
        EVENT_RESET = 2
        EVENT_SET = 3
    End Enum

    ''' <summary>
    ''' Wraps the raw bytes read from the queue: a 32-bit message type at offset 0, flags at 4, a
    ''' payload length at 8 and the payload from 12, all decoded with BitConverter in the platform's
    ''' byte order.
    ''' </summary>
    Public Class POWER_BROADCAST
        Private m_data As Byte()

        Public Sub New(ByVal size As Integer)
            ' A VB array bound is the upper index, so a size of 1024 makes 1025 bytes.
            m_data = New Byte(size) {}
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property

        Public ReadOnly Property Message() As PowerEventType
            Get
                Return CType(BitConverter.ToInt32(m_data, 0), PowerEventType)
            End Get
        End Property

        Public ReadOnly Property Flags() As PowerState
            Get
                Return CType(BitConverter.ToInt32(m_data, 4), PowerState)
            End Get
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return BitConverter.ToInt32(m_data, 8)
            End Get
        End Property

        Public ReadOnly Property SystemPowerState() As Byte()
            Get
                ' Length + 1 bytes are allocated but only Length bytes are copied, so the final
                ' byte stays 0.
                Dim retVal As Byte() = New Byte(Length) {}

                Buffer.BlockCopy(Me.m_data, 12, retVal, 0, Length)
                Return retVal
            End Get
        End Property
    End Class

End Class
End Namespace
