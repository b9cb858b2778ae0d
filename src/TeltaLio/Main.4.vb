Option Strict On
Option Explicit On

Imports Symbol
Imports Symbol.Barcode
Imports InTheHand.WindowsMobile.Forms
Imports System.IO
Imports System.Reflection
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Xml.Xsl

Namespace TeltaLio
Partial Module Main
    ''' <summary>
    ''' Native free-space query from CoreDll; the three ByRef ULong arguments receive the results,
    ''' and AvailableDiskSpace below is its caller here.
    ''' </summary>
    Public Declare Function GetDiskFreeSpaceEx Lib "CoreDll.dll" Alias "GetDiskFreeSpaceEx" (ByVal DirectoryName As String, ByRef lpFreeBytesAvailable As ULong, ByRef lptotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Integer
    ''' <summary>
    ''' Calls MoveFile for each known data-file path, first with the older program folder and then
    ''' with the older application data folder. Every file is attempted even after one reports
    ''' InBothPlaces; the flag only decides whether one critical warning, naming that old folder and
    ''' gv.CardPath, is shown after the whole folder has been processed.
    ''' </summary>
    Public Sub MoveFilesToCardFolder()
        Dim SomethingWrong As Boolean = False
        If MoveFile("\Program Files\DraraDor\", gv.bsTransaXml) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsTransaCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsTransaCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.ReaderTagFieldsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.ReaderTakeFieldsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.ReaderSettingsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsCondCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsStatCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsOrgCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsHrulesPath) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsCatalogCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsLocCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.bsOwnerCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True


        If MoveFile("\Program Files\DraraDor\", gv.NewUploadInfoXml) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewReaderSettingsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsCondCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsStatCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsOrgCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsHrulesPath) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsCatalogCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsLocCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewbsOwnerCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.RdiFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.NewRdiFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Program Files\DraraDor\", gv.TmpFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        ' The warning goes through bsMsgBox with id 1, so it appears at most once for this folder
        ' no matter how many files were flagged.
        If SomethingWrong Then bsMsgBox(Nothing, 1, "There exist data files in both old and new data folders: " & vbCrLf & vbCrLf & _
        "Old:\Program Files\DraraDor\" & vbCrLf & vbCrLf & "New:" & gv.CardPath & vbCrLf & vbCrLf & _
        "Please reconcile these. You may have orphaned inventory data.", MsgBoxStyle.Critical)

        ' Cleared so the second warning reflects only files reported under the second old folder.
        SomethingWrong = False
        If MoveFile("\Application\DraraDor\Data\", gv.NewUploadInfoXml) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsTransaXml) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsTransaCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsTransaCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.ReaderTagFieldsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.ReaderTakeFieldsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.ReaderSettingsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsCondCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsStatCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsOrgCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsHrulesPath) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsCatalogCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsLocCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.bsOwnerCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewReaderSettingsCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsCondCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsStatCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsOrgCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsHrulesPath) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsCatalogCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsLocCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewbsOwnerCsv) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.RdiFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.NewRdiFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If MoveFile("\Application\DraraDor\Data\", gv.TmpFile) = FileMoveResult.InBothPlaces Then SomethingWrong = True
        If SomethingWrong Then bsMsgBox(Nothing, 1, "There exist data files in both old and new data folders: " & vbCrLf & vbCrLf & _
        "Old:\Application\DraraDor\Data\" & vbCrLf & vbCrLf & "New:" & gv.CardPath & vbCrLf & vbCrLf & _
        "Please reconcile these. You may have orphaned inventory data.", MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Replaces NewName with OldName and reports whether that went through. When OldName does not
    ''' exist nothing is touched and the result is True, so False means only that a replacement was
    ''' attempted and threw. Any existing NewName is removed first, then a move is tried, and if the
    ''' move throws the file is copied instead, which leaves OldName in place.
    ''' </summary>
    Public Function NewToStdCsv(ByVal NewName As String, ByVal OldName As String, ByVal Title As String) As Boolean

        Dim errmsg As String = Nothing
        Dim hitch As Boolean = True

        If File.Exists(OldName) Then

            hitch = False
            Try
                Dim success As Boolean = True
                DeleteFile(NewName) ' make sure it's not hanging around
                Try
                    File.Move(OldName, NewName)
                Catch ex As Exception
                    success = False
                End Try
                ' A failing copy falls through to the outer handlers with hitch still False, so
                ' the function returns False.
                If Not success Then File.Copy(OldName, NewName)
                hitch = True
            Catch ex As UnauthorizedAccessException
                errmsg = ex.Message
            Catch ex As ArgumentNullException
                errmsg = ex.Message
            Catch ex As ArgumentException
                errmsg = ex.Message
            Catch e As PathTooLongException
                errmsg = e.Message
            Catch ex As IO.DirectoryNotFoundException
                errmsg = ex.Message
            Catch ex As System.IO.FileNotFoundException
                errmsg = ex.Message
            Catch ex As System.IO.IOException
                errmsg = ex.Message
            Catch ex As NotSupportedException
                errmsg = ex.Message
            Catch ex As Exception
                errmsg = ex.Message
            End Try
        End If

        ' Every handler only records the message, so all failures end in the same box (id 520);
        ' the exception text itself is not part of what is shown.
        If errmsg IsNot Nothing Then
            bsMsgBox(Nothing, 520, "Unable to delete " & Title & " file '" & NewName & "' then replace it with '" & OldName & "'.", MsgBoxStyle.Critical)
        End If

        Return hitch

    End Function

    ''' <summary>
    ''' Starts from the primary screen's working area. Only on a platform reporting "pocketpc" and
    ''' when an input panel is passed does it subtract the panel height (zero while the panel is
    ''' disabled) and the menu height. Example: working height 268, enabled panel 80, menu 26 gives
    ''' 268 - 80 - 26 = 162; X, Y and Width always stay as the working area gave them.
    ''' </summary>
    Public Function PanelBounds(ByVal objForm As Form, Optional ByVal InpPanel As Microsoft.WindowsCE.Forms.InputPanel = Nothing, Optional ByVal tbForm As ToolBar = Nothing) As System.Drawing.Rectangle
        Dim PriScrnWorkAreaSize As System.Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        PanelBounds = New Rectangle(PriScrnWorkAreaSize.X, PriScrnWorkAreaSize.Y, PriScrnWorkAreaSize.Width, PriScrnWorkAreaSize.Height)
        If LCase(Win32.PlatformType) = "pocketpc" Then
            If InpPanel IsNot Nothing Then
                ' IIf evaluates both branches, so InpPanel.Bounds is read even when the panel is
                ' disabled.
                Dim inpH As Integer = CType(IIf(Not InpPanel.Enabled, 0, InpPanel.Bounds.Height), Integer)
                Dim menH As Integer = SystemInformation.MenuHeight
                PanelBounds.Height = PanelBounds.Height - inpH - menH
            End If
        End If
    End Function

    ''' <summary>
    ''' Drops a single trailing slash or backslash; a string ending in two slashes or two
    ''' backslashes is returned unchanged, as is Nothing. Examples: "\Data\" gives "\Data", "\\"
    ''' stays "\\", and "\" alone gives an empty string.
    ''' </summary>
    Public Function RemBs(ByVal src As String) As String
        If src Is Nothing Then
            RemBs = src
        ElseIf src.EndsWith("//") Or src.EndsWith("\\") Then
            RemBs = src
        ElseIf src.EndsWith("/") Or src.EndsWith("\") Then
            RemBs = src.Substring(0, src.Length - 1)
        Else : RemBs = src
        End If
    End Function

    ''' <summary>
    ''' Prepares gv.bsTransa for a tag or take session. String columns first get an empty default.
    ''' Then each reader-field column whose lowercased name exists in the table takes its default
    ''' and MaxLength from fixed rows of gv.bsReaderFields: rows 17, 15 and 14 for "TAKE", and rows
    ''' 4, 2 and 1 for any other value. After that, missing bookkeeping columns are added, the fixed
    ''' defaults are reapplied, changes are accepted and the view is rebound. Nothing happens when
    ''' gv.bsTransa is Nothing.
    ''' </summary>
    Public Sub SetbsTransaDefaultValues(ByVal TagTakeType As String)
        If gv.bsTransa IsNot Nothing Then
            For i As Integer = 0 To gv.bsTransa.Columns.Count - 1
                ' Matching on the type name catches only System.String columns; columns of other
                ' types keep their existing default.
                If gv.bsTransa.Columns.Item(i).DataType.Name = "String" Then
                    gv.bsTransa.Columns.Item(i).DefaultValue = ""
                End If
            Next

            If gv.bsReaderFields IsNot Nothing Then
                Dim ColName As String
                Dim ColIndex As Integer
                Dim ColMask As String
                Dim ColType As String
                Dim ColLen As String
                For i As Integer = 0 To gv.bsReaderFields.Columns.Count - 1
                    ColName = LCase(gv.bsReaderFields.Columns.Item(i).ColumnName)
                    ' A reader-field column with no counterpart in the transaction table is
                    ' skipped.
                    ColIndex = gv.bsTransa.Columns.IndexOf(ColName)
                    If ColIndex > -1 Then
                        If TagTakeType = "TAKE" Then
                            ColMask = (gv.bsReaderFields.Rows(17)(i)).ToString
                            ColType = (gv.bsReaderFields.Rows(15)(i)).ToString
                        Else
                            ColMask = (gv.bsReaderFields.Rows(4)(i)).ToString
                            ColType = (gv.bsReaderFields.Rows(2)(i)).ToString
                        End If
                        ' Type "D" columns keep their current MaxLength; only their default is set
                        ' below.
                        If ColType <> "D" Then
                            Try
                                If TagTakeType = "TAKE" Then
                                    ColLen = (gv.bsReaderFields.Rows(14)(i)).ToString
                                Else
                                    ColLen = (gv.bsReaderFields.Rows(1)(i)).ToString
                                End If
                                ' MaxLength -1 means unlimited. An empty length, a length of 0, or
                                ' type "M" with length 4 all give unlimited; otherwise the text is
                                ' the limit, so type "C" with "25" gives 25.
                                If ColLen.Length = 0 Then
                                    gv.bsTransa.Columns.Item(ColName).MaxLength = -1
                                ElseIf ColType = "M" And CInt(ColLen) = 4 Then
                                    gv.bsTransa.Columns.Item(ColName).MaxLength = -1
                                ElseIf CInt(ColLen) = 0 Then
                                    gv.bsTransa.Columns.Item(ColName).MaxLength = -1
                                Else : gv.bsTransa.Columns.Item(ColName).MaxLength = CInt(ColLen)
                                End If
                            Catch ex As Exception
                                ' Reached when CInt cannot convert the length or setting MaxLength
                                ' throws. The box (id 580) quotes that column's rows, and the
                                ' method then returns at once, so the remaining columns, the added
                                ' columns, AcceptChanges and the view rebind are all skipped.
                                If TagTakeType = "TAKE" Then
                                    bsMsgBox(Nothing, 580, "There was a problem determining max length for " & gv.bsReaderFields.Rows(16)(i).ToString & ", " & gv.bsReaderFields.Rows(15)(i).ToString & "(" & gv.bsReaderFields.Rows(14)(i).ToString & ") " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                                Else : bsMsgBox(Nothing, 580, "There was a problem determining max length for " & gv.bsReaderFields.Rows(3)(i).ToString & ", " & gv.bsReaderFields.Rows(2)(i).ToString & "(" & gv.bsReaderFields.Rows(1)(i).ToString & ") " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                                End If
                                Return
                            End Try
                        End If
                        ' The default is the mask text from row 17 or row 4 as it stands, and this
                        ' applies to type "D" columns too.
                        gv.bsTransa.Columns.Item(ColName).DefaultValue = ColMask
                    End If
                Next
            End If

            ' Each column below is added only when missing, so repeat calls keep existing columns
            ' and their lengths. "tr_tagtak" takes the session type as its default, "inv_by" takes
            ' gv.InitialsWidth as its length, and "invtime" gets neither a default nor a length.
            Dim TransaCol As DataColumn
            If Not gv.bsTransa.Columns.Contains("tr_qty") Then
                TransaCol = New DataColumn("tr_qty", Type.GetType("System.String"))
                TransaCol.DefaultValue = "1"
                TransaCol.MaxLength = 9
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("tr_tagtak") Then
                TransaCol = New DataColumn("tr_tagtak", Type.GetType("System.String"))
                TransaCol.DefaultValue = TagTakeType
                TransaCol.MaxLength = 7
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("inv_by") Then
                TransaCol = New DataColumn("inv_by", Type.GetType("System.String"))
                TransaCol.DefaultValue = ""
                TransaCol.MaxLength = gv.InitialsWidth
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("inv_date") Then
                TransaCol = New DataColumn("inv_date", Type.GetType("System.String"))
                TransaCol.DefaultValue = "NOW"
                TransaCol.MaxLength = 10
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("signatures") Then
                TransaCol = New DataColumn("signatures", Type.GetType("System.String"))
                TransaCol.DefaultValue = ""
                TransaCol.MaxLength = -1
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("inv_time") Then
                TransaCol = New DataColumn("inv_time", Type.GetType("System.String"))
                TransaCol.DefaultValue = "NOW"
                TransaCol.MaxLength = 6
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("invtime") Then
                TransaCol = New DataColumn("invtime", Type.GetType("System.String"))
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("tr_access") Then
                TransaCol = New DataColumn("tr_access", Type.GetType("System.String"))
                TransaCol.DefaultValue = "Y"
                TransaCol.MaxLength = 1
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            If Not gv.bsTransa.Columns.Contains("rdrid") Then
                TransaCol = New DataColumn("rdrid", Type.GetType("System.String"))
                TransaCol.DefaultValue = ""
                TransaCol.MaxLength = 36
                gv.bsTransa.Columns.Add(TransaCol)
            End If
            ' The two asset columns are added only when "asset_no" exists. "rm_as_gs" copies its
            ' MaxLength, which by this point already reflects any length set from the reader
            ' fields.
            If gv.bsTransa.Columns.Contains("asset_no") Then
                If Not gv.bsTransa.Columns.Contains("rm_as_gs") Then
                    TransaCol = New DataColumn("rm_as_gs", Type.GetType("System.String"))
                    TransaCol.DefaultValue = ""
                    TransaCol.MaxLength = gv.bsTransa.Columns.Item("asset_no").MaxLength
                    gv.bsTransa.Columns.Add(TransaCol)
                End If
                If Not gv.bsTransa.Columns.Contains("tr_repas") Then
                    TransaCol = New DataColumn("tr_repas", Type.GetType("System.String"))
                    TransaCol.DefaultValue = "N"
                    TransaCol.MaxLength = 1
                    gv.bsTransa.Columns.Add(TransaCol)
                End If
            End If

            ' These reapply the fixed defaults after the reader-field loop, so they override any
            ' mask set there; a mask for "tr_qty" is replaced by "1", and on a repeat call
            ' "tr_tagtak" follows the new TagTakeType.
            If gv.bsTransa.Columns.Contains("tr_tagtak") Then gv.bsTransa.Columns.Item("tr_tagtak").DefaultValue = TagTakeType
            If gv.bsTransa.Columns.Contains("tr_access") Then gv.bsTransa.Columns.Item("tr_access").DefaultValue = "Y"
            If gv.bsTransa.Columns.Contains("tr_qty") Then gv.bsTransa.Columns.Item("tr_qty").DefaultValue = "1"
            If gv.bsTransa.Columns.Contains("inv_date") Then gv.bsTransa.Columns.Item("inv_date").DefaultValue = "NOW"
            If gv.bsTransa.Columns.Contains("signatures") Then gv.bsTransa.Columns.Item("signatures").DefaultValue = ""
            If gv.bsTransa.Columns.Contains("inv_time") Then gv.bsTransa.Columns.Item("inv_time").DefaultValue = "NOW"
            If gv.bsTransa.Columns.Contains("rm_as_gs") Then gv.bsTransa.Columns.Item("rm_as_gs").DefaultValue = ""
            If gv.bsTransa.Columns.Contains("tr_repas") Then gv.bsTransa.Columns.Item("tr_repas").DefaultValue = "N"
            ' Commits pending row changes, so every row ends as Unchanged before the view is
            ' rebound.
            gv.bsTransa.AcceptChanges()
            ' this next block causes everything to need to be synced to the grid.
            gv.bsTransaView.Table = Nothing
            gv.bsTransaView.Table = gv.bsTransa
        End If
    End Sub

    ''' <summary>
    ''' Returns the text between the first "&lt;Tag&gt;" in buf and the next "&lt;/Tag&gt;" after
    ''' it, or "" when either is missing; buf must not be Nothing. Example: with Tag "customer" and
    ''' buf "&lt;x&gt;&lt;customer&gt;AB&lt;/customer&gt;&lt;/x&gt;", the opening tag is at 3, the
    ''' text starts at 3 + 2 + 8 = 13, and the closing tag is at 15, which gives "AB". Tags with
    ''' attributes are not matched.
    ''' </summary>
    Public Function TagValue(ByVal Tag As String, ByVal buf As String) As String
        Dim iStart As Integer = buf.IndexOf("<" & Tag & ">")
        If iStart > -1 Then
            iStart = iStart + 2 + Tag.Length
            Dim iEnd As Integer = buf.IndexOf("</" & Tag & ">", iStart)
            If iEnd > 0 Then
                Return buf.Substring(iStart, iEnd - iStart)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Shows the fixed unlicensed-copy notice in box 470 and returns the same text.
    ''' </summary>
    Public Function UnauthorizedMsg(ByVal ShowMsg As Boolean) As String
        UnauthorizedMsg = "This appears to be an unlicensed copy of Bar|Scan®. Please contact your Bar|Scan® dealer for support."
        bsMsgBox(Nothing, 470, UnauthorizedMsg, MsgBoxStyle.Information)
    End Function

    ''' <summary>
    ''' Builds the device report as one XML string by joining fixed element names with values. These
    ''' are the two version helpers, gv.DeviceID, the local time in sortable "s" form
    ''' (yyyy-MM-ddTHH:mm:ss), the device serial, maker and name, gv.CurrentConfigName, the
    ''' right-trimmed "customer" value that TagValue reads from gv.IniContents, and the OS version.
    ''' The platform element is always "PPC".
    ''' </summary>
    Public Function CreateRdrIntro() As String
        Dim sOsVer As String = ""
        ' If reading the OS version throws, the error is swallowed and the osver element stays
        ' empty.
        Try
            sOsVer = Environment.OSVersion.Version.ToString
        Catch ex As Exception

        End Try
        Return "<rdrintro>" & _
           "<version>" & BsVersion() & "</version>" & _
           "<infoversion>" & BsInfoVersion() & "</infoversion>" & _
           "<id>" & gv.DeviceID & "</id>" & _
           "<time>" & Now.ToString("s") & "</time>" & _
           "<platform>" & CStr(IIf(True, "PPC", "CE")) & "</platform>" & _
           "<serialno>" & bsGetDeviceSerialNumber() & "</serialno>" & _
          "<manufacturer>" & bsGetDeviceManufacturer() & "</manufacturer>" & _
          "<description>" & bsGetDeviceName() & "</description>" & _
           "<configuration>" & gv.CurrentConfigName & "</configuration>" & _
           "<license>" & RTrim(TagValue("customer", gv.IniContents)) & "</license>" & _
           "<osver>" & sOsVer & "</osver>" & _
           "</rdrintro>"
    End Function

    ''' <summary>
    ''' Deletes gv.RdrIntro, then writes a fresh report from CreateRdrIntro, swallowing any error.
    ''' The result is True when the file exists afterwards, except that with MustBeUpToDate a file
    ''' not written on this call counts as failure. Example: if the write throws but an older file
    ''' survived, the result is False with MustBeUpToDate and True without it.
    ''' </summary>
    Public Function CreateRdrIntroFile(ByVal MustBeUpToDate As Boolean) As Boolean
        Dim created As Boolean = False
        Try
            DeleteFile(gv.RdrIntro)
            Dim objWrite As StreamWriter
            Dim Intro As String = CreateRdrIntro()
            objWrite = File.CreateText(gv.RdrIntro)
            objWrite.Write(Intro)
            objWrite.Flush()
            objWrite.Close()
            created = True
        Catch ex As Exception
            'ignore
        End Try
        If File.Exists(gv.RdrIntro) Then
            If MustBeUpToDate And Not created Then Return False
            Return True
        Else : Return False
        End If
    End Function

    ' Format tablename for display
    Public Function FmtTableName(ByVal tablename As String) As String
        ' Removes a leading "bs" or "lu" in any case, adds " Lookup" for the "lu" form, then
        ' uppercases the first remaining character. Examples: "bsCatalog" gives "Catalog" and
        ' "luowner" gives "Owner Lookup". An empty name, or "bs" alone, makes Substring(0, 1)
        ' throw.
        Dim buf As String
        If LCase(tablename).StartsWith("bs") Then
            buf = tablename.Substring(2)
        ElseIf LCase(tablename).StartsWith("lu") Then
            buf = tablename.Substring(2) + " Lookup"
        Else : buf = tablename
        End If
        buf = UCase(buf.Substring(0, 1)) & buf.Substring(1)
        Return buf
    End Function

    ''' <summary>
    ''' Uppercases the first character and each character after a space, tab, slash or backslash,
    ''' and lowercases all the others. Example: "NEW york/city" gives "New York/City". s must not be
    ''' Nothing, since ToCharArray is called on it.
    ''' </summary>
    Public Function Proper(ByVal s As String) As String
        Dim chars() As Char = s.ToCharArray : Dim first As Boolean = True
        For i As Integer = 0 To chars.Length - 1
            Dim c As Char = chars(i)
            If first Then
                c = UCase(c)
            Else
                c = LCase(c)
            End If
            first = False
            ' The separator itself is stored as cased above; only the character after it is
            ' treated as the start of a word.
            If CStr(c) = " " OrElse CStr(c) = vbTab OrElse CStr(c) = "/" OrElse CStr(c) = "\" Then first = True
            chars(i) = c
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Returns the names of all public static fields of enumType; for an enum these are its member
    ''' names. A type with no such fields gives an empty array, because rtn is declared with upper
    ''' bound -1.
    ''' </summary>
    Public Function GetNames(ByVal enumType As Type) As String()
        Dim fi() As FieldInfo = enumType.GetFields(BindingFlags.Static _
                                                        Or BindingFlags.Public)
        Dim rtn(fi.Length - 1) As String
        For i As Integer = 0 To fi.Length - 1
            rtn(i) = fi(i).Name
        Next i
        Return rtn
    End Function

    ''' <summary>
    ''' Of the three outputs, only the volume's total free bytes is returned; the caller-available
    ''' figure and the total size are discarded.
    ''' </summary>
    Public Function AvailableDiskSpace(ByVal Path As String) As ULong
        Dim FreeBytesAvailable, TotalNumberOfBytes, TotalNumberOfFreeBytes As ULong
        FreeBytesAvailable = 0 : TotalNumberOfBytes = 0 : TotalNumberOfFreeBytes = 0
        GetDiskFreeSpaceEx(Path, FreeBytesAvailable, TotalNumberOfBytes, TotalNumberOfFreeBytes)
        Return TotalNumberOfFreeBytes
    End Function

    ''' <summary>
    ''' Resolves a DataView, DataTable, DataColumn or DataGrid to its table. A grid is resolved by
    ''' recursing on its DataSource, so a grid bound to a view yields that view's table. Any other
    ''' object, and Nothing, gives Nothing, as does a column that belongs to no table.
    ''' </summary>
    Public Function DataTableOf(ByVal Obj As Object) As DataTable
        If TypeOf Obj Is DataView Then
            DataTableOf = CType(Obj, DataView).Table
        ElseIf TypeOf Obj Is DataTable Then
            DataTableOf = CType(Obj, DataTable)
        ElseIf TypeOf Obj Is DataColumn Then
            DataTableOf = CType(Obj, DataColumn).Table
        ElseIf TypeOf Obj Is DataGrid Then
            If Obj Is Nothing Then
                DataTableOf = Nothing
            Else
                Dim dg As DataGrid = CType(Obj, DataGrid)
                DataTableOf = DataTableOf(dg.DataSource)
            End If
        Else : DataTableOf = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns row DesiredRow of the table behind Obj, or Nothing when there is no table or the
    ''' index is out of range; with 3 rows, indexes 0 to 2 are valid and 3 or -1 give Nothing. The
    ''' index counts rows in table order, not in the sort order of a view or grid.
    ''' </summary>
    Public Function DataRowOf(ByVal Obj As Object, ByVal DesiredRow As Integer) As DataRow
        Dim tbl As DataTable = DataTableOf(Obj)
        If tbl Is Nothing Then
            DataRowOf = Nothing
        ElseIf DesiredRow < 0 Or DesiredRow > tbl.Rows.Count - 1 Then
            DataRowOf = Nothing
        Else : DataRowOf = tbl.Rows(DesiredRow)
        End If
    End Function

End Module
End Namespace
