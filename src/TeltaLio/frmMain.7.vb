Imports System.IO
Imports TeltaLio.DraraDor
Imports TeltaLio.DraraDor.DataAccess.CSV
Imports TeltaLio.DraraDor.Objects

Namespace TeltaLio
Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

#Region " Methods "

    ''' <summary>
    ''' Builds the service order tables in gv.dsWM from the office XML file, merges in locally saved
    ''' CSV edits and publishes the tables and sorted views through gv. Returns False when the file
    ''' is unusable or loading fails, and True otherwise, including when NewToStdCsv declines or the
    ''' XML file does not exist, since the result is set to True at the start and those paths leave
    ''' it unchanged. KeepAll only controls whether orders listed in WoAlreadySentBack are filtered
    ''' out; CSV edits are merged either way.
    ''' </summary>
    Public Function IniWmXml(ByVal KeepAll As Boolean) As Boolean

        Dim s As String = "Initializing Service Orders...this may take a while..."
        SetStatus(s, 1)
        ' The result starts as True, so every early exit that should report failure must set it to
        ' False explicitly.
        IniWmXml = True

		Try

			' All published tables and views are dropped before anything is read, so a load that
			' stops part way never leaves gv pointing at tables from an earlier load; the views
			' are cleared before the tables they wrap.
			gv.bsWdUserView = Nothing
			gv.bsWdView = Nothing
            gv.bsWd = Nothing
			gv.bsWmUserView = Nothing
			gv.bsWmView = Nothing
            gv.bsWm = Nothing

			gv.dtTagPrompts = Nothing
			gv.dtTakePrompts = Nothing
            If Not gv.dsWM Is Nothing Then
                dsWmClear()
            End If

            ' Exit Function here returns True, because only the assignment above has set the
            ' result.
            If NewToStdCsv(gv.bsWoXml, gv.NewbsWoXml, "Service Order") = False Then Exit Function

            If File.Exists(gv.bsWoXml) Then
                ' Only the schema is read at this point, so columns can be adjusted before the
                ' data arrives; the data itself is read further down with IgnoreSchema.
                gv.dsWM.ReadXmlSchema(gv.bsWoXml)

                'If all tables required exist then keep going
                Dim exists As Boolean = gv.dsWM.Tables.Contains("wm") And gv.dsWM.Tables.Contains("wd")
                ' The master/detail prompt tables (wmprompts, wdprompts) are needed by
                ' SetExtendedProps below.
                Dim propertiestables As Boolean = gv.dsWM.Tables.Contains("wmprompts") And gv.dsWM.Tables.Contains("wdprompts")
                ' Either one of the older prompt table names is enough to set this flag.
                Dim oldpropertiestables As Boolean = gv.dsWM.Tables.Contains("tagprompts") Or gv.dsWM.Tables.Contains("takeprompts")

                ' Loading goes on only when wm, wd, wmprompts and wdprompts are all present.
                ' Otherwise the first matching branch wins; for example, a file with wm, wd and
                ' tagprompts but no wmprompts returns False without a message, because the
                ' older-prompts branch is tested before the missing-prompts branch.
                If Not (propertiestables And exists) Then
                    If oldpropertiestables Then
                        IniWmXml = False
                        Exit Function
                    ElseIf Not gv.dsWM.Tables.Contains("wm") OrElse Not gv.dsWM.Tables.Contains("wd") Then
                        bsMsgBox(Me, GlobalVars.MsgBoxID.muInitialisingFileContainsNoWorkOrders, "Initializing file [" & gv.bsWoXml & "] does not contain work orders...continuing...", MsgBoxStyle.OkOnly)
                        IniWmXml = False
                        Exit Function
                    ElseIf Not gv.dsWM.Tables.Contains("wmprompts") OrElse Not gv.dsWM.Tables.Contains("wdprompts") Then
                        bsMsgBox(Me, GlobalVars.MsgBoxID.muInitialisingFileContainsNoWorkOrders, "Initializing file [" & gv.bsWoXml & "] does not contain work orders fields in both Master and Detail lists. Work Orders not loaded.", MsgBoxStyle.OkOnly)
                        IniWmXml = False
                        Exit Function
                    Else
                        IniWmXml = False
                        Exit Function
                    End If
                End If


                ' Every column read from the schema is made nullable, so XML rows that omit an
                ' element do not fail the later data read.
                For Each dt As DataTable In gv.dsWM.Tables
                    For Each dc As DataColumn In dt.Columns
                        dc.AllowDBNull = True
                    Next
                Next

				gv.bsWm = gv.dsWM.Tables("wm")
				gv.bsWd = gv.dsWM.Tables("wd")

                ' These signature columns are added before the data read on purpose: with
                ' IgnoreSchema, data that does not match the existing schema is discarded, so a
                ' column must exist first for its values in the file to be kept.
                If Not gv.bsWm.Columns.Contains("fldsigval") Then gv.bsWm.Columns.Add(New DataColumn("fldsigval", Type.GetType("System.String")))
                ' A new fldsigflag column defaults to "N"; an fldsigflag column that the file
                ' already defines keeps its own default.
                If Not gv.bsWm.Columns.Contains("fldsigflag") Then gv.bsWm.Columns.Add(New DataColumn("fldsigflag", Type.GetType("System.String"))) : gv.bsWm.Columns("fldsigflag").DefaultValue = "N"
                If Not gv.bsWm.Columns.Contains("fldsigmk") Then gv.bsWm.Columns.Add(New DataColumn("fldsigmk", Type.GetType("System.String"))) : gv.bsWm.Columns("fldsigmk").DefaultValue = "N"


                'Why did we ever read it in first...? -> This loses the extended properties
                gv.dsWM.ReadXml(gv.bsWoXml, XmlReadMode.IgnoreSchema)


                ' The prompt tables now hold data, so column properties for wm and wd can be set
                ' from wmprompts and wdprompts, together with each table's read-only field list.
                Main.SetExtendedProps("wmprompts", gv.bsWm, gv.WmReadOnlyFields)
                Main.SetExtendedProps("wdprompts", gv.bsWd, gv.WdReadOnlyFields)


				' Marks every row just read as Unchanged, so later change tracking only reflects
				' edits made after this point.
				gv.dsWM.AcceptChanges()

                ' The optional caption tables map field names to display captions. Names are
                ' trimmed and lowercased before the lookup, and rows naming a column that does not
                ' exist are skipped.
                If gv.dsWM.Tables.Contains("wmcap") Then
                    gv.bsWmCap = gv.dsWM.Tables("wmcap")
                    Dim dr As DataRow
                    For Each dr In gv.bsWmCap.Rows
						Dim colName As String = dr("fldname").ToString.Trim.ToLower
						Dim colCap As String = dr("fldcap").ToString.Trim
						If gv.bsWm.Columns.Contains(colName) Then
							gv.bsWm.Columns(colName).Caption = colCap
						End If
                    Next
                End If
                If gv.dsWM.Tables.Contains("wdcap") Then
                    gv.bsWdCap = gv.dsWM.Tables("wdcap")
                    Dim dr As DataRow
                    For Each dr In gv.bsWdCap.Rows
						Dim colName As String = dr("fldname").ToString.Trim.ToLower
						Dim colCap As String = dr("fldcap").ToString.Trim
						If gv.bsWd.Columns.Contains(colName) Then
							gv.bsWd.Columns(colName).Caption = colCap
						End If
                    Next
                End If

				' Any relations and keys that came with the schema are rebuilt here so that wm and
				' wd end up with exactly one known key and relation.
				If Not gv.bsWm Is Nothing And Not gv.bsWd Is Nothing Then

					'This code shouldn't even be here...
					Dim r As Integer
					' The loop runs backwards so that RemoveAt does not shift a relation past the
					' index that is checked next.
					For r = gv.dsWM.Relations.Count - 1 To 0 Step -1
						If gv.dsWM.Relations(r).ParentTable.TableName.ToLower = "wm" Then
							gv.dsWM.Relations.RemoveAt(r)
						ElseIf gv.dsWM.Relations(r).ChildTable.TableName.ToLower = "wd" Then
							gv.dsWM.Relations.RemoveAt(r)
						End If
					Next

					Dim d As Integer
					' Foreign keys on wd are removed before the Clear calls, because a unique
					' constraint that a foreign key still depends on cannot be removed.
					For d = gv.bsWd.Constraints.Count - 1 To 0 Step -1
                        If TypeOf gv.bsWd.Constraints(d) Is ForeignKeyConstraint Then
                            gv.bsWd.Constraints.RemoveAt(d)
                        End If
					Next

                    gv.bsWm.Constraints.Clear()
                    gv.bsWd.Constraints.Clear()

					Try
						' Setting the composite key creates a unique constraint, which throws if
						' any (l_movenum, l_lineno) pair occurs more than once.
						gv.bsWd.PrimaryKey = New DataColumn() {gv.bsWd.Columns("l_movenum"), gv.bsWd.Columns("l_lineno")}
                    Catch ex As Exception
                        Dim msg1 As String = "Sorry, unable to setup Work Orders."
                        Dim msg2 As String = "Duplicate line items exist."
                        Dim msg3 As String = "Check the data on the PC, remove the duplicate line items and try again."

                        Dim dups As Integer = 0
                        ' Sorting on the key columns puts duplicate pairs next to each other, so a
                        ' single pass comparing each row with the previous one finds them all.
                        Dim v As New DataView(gv.bsWd, Nothing, "l_movenum,l_lineno", DataViewRowState.CurrentRows)
						' The "*" seeds only need to differ from the first row, so that the first
						' row is recorded as previous and never counted.
						Dim lmovenum As String = "*", llineno As String = "*", i As Integer
                        For i = 0 To v.Count - 1
							' Each repeat after the first occurrence counts once. For sorted rows
							' (1,1),(1,2),(1,2),(1,2), the count reaches 2 and the text becomes "2
							' duplicates found. E.g. Wo #1, Line #2.", so the example named is
							' always the last duplicate found.
							If (lmovenum = v.Item(i)("l_movenum").ToString()) And (llineno = v.Item(i)("l_lineno").ToString()) Then
								dups += 1
								If dups = 1 Then
									msg2 = dups.ToString & " duplicate found. E.g. Wo #" & lmovenum & ", Line #" & llineno & "."
								Else
									msg2 = dups.ToString & " duplicates found. E.g. Wo #" & lmovenum & ", Line #" & llineno & "."
								End If
							Else
								lmovenum = v.Item(i)("l_movenum").ToString()
								llineno = v.Item(i)("l_lineno").ToString()
							End If
						Next
                        v = Nothing

                        bsMsgBox(Me, GlobalVars.MsgBoxID.muCatchAny, msg1 & " " & msg2 & " " & msg3, MsgBoxStyle.OkOnly)
                        ' Rethrowing sends control to the outer Catch, which resets gv, shows a
                        ' second message and returns False, so the user sees both messages.
                        Throw
                    End Try

					' Each order is identified by l_movenum alone, so two master rows with the
					' same number also make this line throw into the outer Catch.
					gv.bsWm.PrimaryKey = New DataColumn() {gv.bsWm.Columns("l_movenum")}

					' createConstraints is False, so the relation is for navigation between an
					' order and its lines only; detail rows whose order is missing are still
					' accepted.
					gv.dsWM.Relations.Add("wmwdrel", gv.bsWm.Columns("l_movenum"), gv.bsWd.Columns("l_movenum"), False)

                End If

                If Not gv.bsWm Is Nothing Then

                    ' Columns the device writes to are added when the office file lacks them, so
                    ' code that reads or sets them by name always finds them.
                    If Not gv.bsWm.Columns.Contains("l_rm_tag") Then gv.bsWm.Columns.Add("l_rm_tag", Type.GetType("System.String"))
                    If Not gv.bsWm.Columns.Contains("tr_mvact") Then gv.bsWm.Columns.Add("tr_mvact", Type.GetType("System.String"))
                    If Not gv.bsWm.Columns.Contains("complete") Then gv.bsWm.Columns.Add("complete", Type.GetType("System.Boolean"))
                    If Not gv.bsWm.Columns.Contains("asset_no") Then gv.bsWm.Columns.Add("asset_no", Type.GetType("System.String"))
                    If Not gv.bsWm.Columns.Contains("sigflag") Then gv.bsWm.Columns.Add("sigflag", Type.GetType("System.String"))
                    If Not gv.bsWm.Columns.Contains("signature") Then gv.bsWm.Columns.Add("signature", Type.GetType("System.String"))
                    If Not gv.bsWm.Columns.Contains("sigmk") Then gv.bsWm.Columns.Add("sigmk", Type.GetType("System.String"))

                    If Not gv.bsWd.Columns.Contains("l_lineno") Then gv.bsWd.Columns.Add("l_lineno", Type.GetType("System.String"))
                    If Not gv.bsWd.Columns.Contains("tr_mvact") Then gv.bsWd.Columns.Add("tr_mvact", Type.GetType("System.String"))
                    If Not gv.bsWd.Columns.Contains("complete") Then gv.bsWd.Columns.Add("complete", Type.GetType("System.Boolean"))
                    If Not gv.bsWd.Columns.Contains("sigflag") Then gv.bsWd.Columns.Add("sigflag", Type.GetType("System.String"))
                    If Not gv.bsWd.Columns.Contains("signature") Then gv.bsWd.Columns.Add("signature", Type.GetType("System.String"))
                    If Not gv.bsWd.Columns.Contains("sigmk") Then gv.bsWd.Columns.Add("sigmk", Type.GetType("System.String"))

					With gv.bsWm.Columns
						If Not .Contains("invtime") Then
							Dim c As DataColumn = .Add("invtime", Type.GetType("System.DateTime"))
							' The default is stored as a "NOW" marker in the extended properties
							' rather than as DefaultValue, so DataTable does not apply it to new
							' rows by itself.
							c.ExtendedProperties.Add("flddefault", "NOW")
						End If

					End With
					With gv.bsWd.Columns
						If Not .Contains("invtime") Then
							Dim c As DataColumn = .Add("invtime", Type.GetType("System.DateTime"))
							c.ExtendedProperties.Add("flddefault", "NOW")
						End If

					End With

                    With gv.bsWm.Columns
                        If Not .Contains("inv_date") Then
                            Dim c As DataColumn = .Add("inv_date", Type.GetType("System.DateTime"))
                            c.ExtendedProperties.Add("flddefault", "NOW")
                        End If

                    End With
                    With gv.bsWd.Columns
                        If Not .Contains("inv_date") Then
                            Dim c As DataColumn = .Add("inv_date", Type.GetType("System.DateTime"))
                            c.ExtendedProperties.Add("flddefault", "NOW")
                        End If

                    End With


                    With gv.bsWm.Columns
                        If Not .Contains("signatures") Then
                            Dim c As DataColumn = .Add("signatures", Type.GetType("System.String"))
                            c.ExtendedProperties.Add("flddefault", "")
                        End If
                    End With
                    With gv.bsWd.Columns
                        If Not .Contains("signatures") Then
                            Dim c As DataColumn = .Add("signatures", Type.GetType("System.String"))
                            c.ExtendedProperties.Add("flddefault", "")
                        End If
                    End With

                    With gv.bsWm.Columns
                        If Not .Contains("inv_time") Then
                            Dim c As DataColumn = .Add("inv_time", Type.GetType("System.String"))
                            c.ExtendedProperties.Add("flddefault", "NOW")
                        End If

					End With
					With gv.bsWd.Columns
						If Not .Contains("inv_time") Then
							Dim c As DataColumn = .Add("inv_time", Type.GetType("System.String"))
							c.ExtendedProperties.Add("flddefault", "NOW")
						End If

					End With

					With gv.bsWd.Columns
						If Not .Contains("inv_by") Then
							.Add("inv_by", Type.GetType("System.String"))
						End If

					End With
					With gv.bsWm.Columns
						If Not .Contains("inv_by") Then
							.Add("inv_by", Type.GetType("System.String"))
						End If

					End With


					With gv.bsWm.Columns
						If Not .Contains("wm_tcmplt") Then
							Dim c As DataColumn = .Add("wm_tcmplt", Type.GetType("System.String"))
							c.ExtendedProperties.Add("flddefault", "NOW")
						End If

					End With
					With gv.bsWd.Columns
						If Not .Contains("wm_tcmplt") Then
							Dim c As DataColumn = .Add("wm_tcmplt", Type.GetType("System.String"))
							c.ExtendedProperties.Add("flddefault", "NOW")
						End If

					End With
					With gv.bsWm.Columns
						If Not .Contains("wm_dcmplt") Then
							Dim c As DataColumn = .Add("wm_dcmplt", Type.GetType("System.String"))
							' wm_dcmplt carries a "TODAY" marker where the time columns carry
							' "NOW".
							c.ExtendedProperties.Add("flddefault", "TODAY")
						End If

					End With
					With gv.bsWd.Columns
						If Not .Contains("wm_dcmplt") Then
							Dim c As DataColumn = .Add("wm_dcmplt", Type.GetType("System.String"))
							c.ExtendedProperties.Add("flddefault", "TODAY")
						End If

					End With

                    '' Add the Tag/Take/Service type.

                    If Not gv.bsWd.Columns.Contains("tr_tagtak") Then
                        Dim tr_tagtak_col As New DataColumn("tr_tagtak", Type.GetType("System.String"))
                        ' A new column marks every existing and new row as the Service type;
                        ' MaxLength limits stored values to 7 characters.
                        tr_tagtak_col.DefaultValue = TagOrTakeText(GlobalVars.TagOrTakeType.Service)
                        tr_tagtak_col.MaxLength = 7
                        gv.bsWd.Columns.Add(tr_tagtak_col)
                    End If
                    If Not gv.bsWm.Columns.Contains("tr_tagtak") Then
                        Dim tr_tagtak_col As New DataColumn("tr_tagtak", Type.GetType("System.String"))
						tr_tagtak_col.DefaultValue = TagOrTakeText(GlobalVars.TagOrTakeType.Service)
                        tr_tagtak_col.MaxLength = 7
                        gv.bsWm.Columns.Add(tr_tagtak_col)
                    End If

                    If Not gv.bsWm.Columns.Contains("tr_access") Then
                        Dim tr_access_col As New DataColumn("tr_access", Type.GetType("System.Boolean"))
                        ' Rows gain True for tr_access when the column has to be added.
                        tr_access_col.DefaultValue = True
                        gv.bsWm.Columns.Add(tr_access_col)
                    End If
                    If Not gv.bsWd.Columns.Contains("tr_access") Then
                        Dim tr_access_col As New DataColumn("tr_access", Type.GetType("System.Boolean"))
                        tr_access_col.DefaultValue = True
                        gv.bsWd.Columns.Add(tr_access_col)
                    End If

                    ' The "C" default is applied whether tr_mvact came from the file or was just
                    ' added, replacing any default from the schema.
                    gv.bsWm.Columns("tr_mvact").DefaultValue = "C"
                    gv.bsWd.Columns("tr_mvact").DefaultValue = "C"

                    ' These columns stay nullable whatever the file's schema declared for them.
                    gv.bsWm.Columns("l_rm_tag").AllowDBNull = True
                    gv.bsWm.Columns("tr_mvact").AllowDBNull = True
                    gv.bsWm.Columns("complete").AllowDBNull = True
                    gv.bsWm.Columns("asset_no").AllowDBNull = True
                    gv.bsWd.Columns("l_lineno").AllowDBNull = True
                    gv.bsWd.Columns("tr_mvact").AllowDBNull = True
                    gv.bsWd.Columns("complete").AllowDBNull = True

                    gv.bsWm.Columns("sigflag").AllowDBNull = True
                    gv.bsWm.Columns("signature").AllowDBNull = True
                    gv.bsWm.Columns("sigmk").AllowDBNull = True

                    gv.bsWd.Columns("sigflag").AllowDBNull = True
                    gv.bsWd.Columns("signature").AllowDBNull = True
                    gv.bsWd.Columns("sigmk").AllowDBNull = True

                    '' load in the csv files if there are any for previous iterations
                    '' of editing the wm and wd.  These will be merged into the dataset
                    '' before it is written to the xml file for future use.
                    '' this is in case we load the main XML file and have not 
                    '' loaded the csv files edited and saved since the latest XML load.
                    '' Even if we are keeping all work orders, the CSVs are to be merged into the XML
                    '' Keeping all work orders only affects the "sent" check.
                    If Not KeepAll Then
                        'If there were work orders moved from the Sent Server List to the Sent Back List in the Sent Work Orders form then remove again:
                        RemoveWorkOrders(gv.bsWd, gv.Preferences.WoAlreadySentBack, False)
                        ' Lines are removed before orders, matching the child-first order used
                        ' elsewhere in this method.
                        RemoveWorkOrders(gv.bsWm, gv.Preferences.WoAlreadySentBack, False)

                        ' Committing here means the removed orders do not stay in the tables as
                        ' pending changes.
                        gv.bsWm.AcceptChanges()
                        gv.bsWd.AcceptChanges()
                    End If

                    ' Columns still without a default get an empty one for their type: False for
                    ' Boolean, 0 for Int32 and Decimal and "" for String. For example, a text column from
                    ' the XML then starts new rows with "" instead of DBNull. Columns of other
                    ' types keep DBNull.
                    For Each dc As DataColumn In gv.bsWm.Columns
                        If TypeOf dc.DefaultValue Is DBNull Then
                            If dc.DataType Is System.Type.GetType("System.Boolean") Then
                                dc.DefaultValue = False
                            ElseIf dc.DataType Is System.Type.GetType("System.Int32") Or dc.DataType Is System.Type.GetType("System.Decimal") Then
                                dc.DefaultValue = 0
                            ElseIf dc.DataType Is System.Type.GetType("System.String") Then
                                dc.DefaultValue = ""
                            End If
                        End If
                    Next

                    For Each dc As DataColumn In gv.bsWd.Columns
                        If TypeOf dc.DefaultValue Is DBNull Then
                            If dc.DataType Is System.Type.GetType("System.Boolean") Then
                                dc.DefaultValue = False
                            ElseIf dc.DataType Is System.Type.GetType("System.Int32") Or dc.DataType Is System.Type.GetType("System.Decimal") Then
                                dc.DefaultValue = 0
                            ElseIf dc.DataType Is System.Type.GetType("System.String") Then
                                dc.DefaultValue = ""
                            End If
                        End If
                    Next

                    ' Edits saved locally as CSV are merged in only when at least one of the two
                    ' files exists, so a device with no saved edits keeps exactly the XML
                    ' contents.
                    If File.Exists(gv.bsWmCsv) Or File.Exists(gv.bsWdCsv) Then
                        Dim csvDS As New System.Data.DataSet

                        If File.Exists(gv.bsWmCsv) Then
                            Dim csvDA As New CSVDataAdapter(gv.bsWmCsv, True)
                            csvDA.UseHeaderDescription = True
                            csvDA.Fill(Me, csvDS, "wm", Nothing, False)
                            If Not KeepAll Then
                                ' Orders that were already sent back are dropped from the CSV copy
                                ' too, or the merge below would bring them back.
                                RemoveWorkOrders(csvDS.Tables("wm"), gv.Preferences.WoAlreadySentBack, False)
                            End If
                        End If

                        If File.Exists(gv.bsWdCsv) Then
                            Dim csvDA As New CSVDataAdapter(gv.bsWdCsv, True)
                            csvDA.UseHeaderDescription = True
                            csvDA.Fill(Me, csvDS, "wd", Nothing, False)
                            If Not KeepAll Then
                                RemoveWorkOrders(csvDS.Tables("wd"), gv.Preferences.WoAlreadySentBack, False)
                            End If

                        End If

                        '' Created an arraylist to place all columns which do not relate to the dataset.
                        Dim al As New ArrayList

                        ' The list collects the names of columns whose CSV type differs from the
                        ' live column type. wm entries also record both types, while wd entries
                        ' record only the name.
                        If csvDS.Tables.Contains("wm") Then

                            For Each csvCol As DataColumn In csvDS.Tables("wm").Columns

                                'first is: check the column exists in the live WM and not remove the extended property fields etc.
                                'Secondly: See if this data column has the same type as the live WM, if not then they may need to be defaulted. If the live column is a string,
                                'do not try to merge the types to string.
                                If gv.bsWm.Columns.Contains(csvCol.ColumnName) Then
                                    If Not gv.bsWm.Columns(csvCol.ColumnName).DataType Is csvCol.DataType Then
                                        al.Add("wm." & csvCol.ColumnName & "default:" & gv.bsWm.Columns(csvCol.ColumnName).DataType.ToString & " data:" & csvCol.DataType.ToString)
                                    End If
                                End If
                            Next
                        End If


                        If csvDS.Tables.Contains("wd") Then
                            For Each csvCol As DataColumn In csvDS.Tables("wd").Columns
                                'first is: check the column exists in the live WM and not remove the extended property fields etc.
                                'Secondly: See if this data column has the same type as the live WM, if not then they may need to be defaulted. If the live column is a string,
                                'do not try to merge the types to string.
                                If gv.bsWd.Columns.Contains(csvCol.ColumnName) Then
                                    If Not gv.bsWd.Columns(csvCol.ColumnName).DataType Is csvCol.DataType Then
                                        al.Add("wd." & csvCol.ColumnName)
                                    End If
                                End If
                            Next
                        End If

                        If csvDS.Tables.Contains("wm") Then
                            ' Because wm has a primary key, Load updates the existing row with the
                            ' same l_movenum and adds rows with new numbers. For example, a CSV
                            ' row for order 100 overwrites the XML values for order 100, while a
                            ' CSV row for order 200 that is not in the XML is added.
                            Dim dtr As DataTableReader = New DataTableReader(csvDS.Tables("wm"))
                            gv.bsWm.Load(dtr)
                            dtr.Close()
                            ' Committing makes the merged CSV values count as the loaded state
                            ' rather than as new edits.
                            gv.bsWm.AcceptChanges()
                        End If
                        If csvDS.Tables.Contains("wd") Then
                            Dim dtr As DataTableReader = New DataTableReader(csvDS.Tables("wd"))
                            ' Detail rows merge on the composite key, so a CSV line matches an
                            ' existing line only when both l_movenum and l_lineno agree.
                            gv.bsWd.Load(dtr)
                            dtr.Close()
                            gv.bsWd.AcceptChanges()
                        End If

                    End If

                    ' Each table gets two separate views over the same rows, so changing the
                    ' filter or sort on one view leaves the other unchanged.
                    gv.bsWmView = New DataView
                    gv.bsWmView.Table = gv.bsWm
                    gv.bsWmView.Sort = "l_movenum"
                    gv.bsWmView.ApplyDefaultSort = True

                    gv.bsWmUserView = New DataView
                    gv.bsWmUserView.Table = gv.bsWm
                    gv.bsWmUserView.Sort = "l_movenum"
                    gv.bsWmUserView.ApplyDefaultSort = True

                    gv.bsWdView = New DataView
                    gv.bsWdView.Table = gv.bsWd
                    ' Lines are sorted by order number and then line number, which groups each
                    ' order's lines together.
                    gv.bsWdView.Sort = "l_movenum,l_lineno"
                    gv.bsWdView.ApplyDefaultSort = True

                    gv.bsWdUserView = New DataView
                    gv.bsWdUserView.Table = gv.bsWd
                    gv.bsWdUserView.Sort = "l_movenum,l_lineno"
                    gv.bsWdUserView.ApplyDefaultSort = True

                    ' The older prompt tables are published when they are present, which can
                    ' happen alongside the new prompt tables.
                    If gv.dsWM.Tables.Contains("tagprompts") Then
                        gv.dtTagPrompts = gv.dsWM.Tables("tagprompts")
                    End If

                    If gv.dsWM.Tables.Contains("takeprompts") Then
                        gv.dtTakePrompts = gv.dsWM.Tables("takeprompts")
                    End If

                    ' With KeepAll, every order was kept, so the sent-back list is emptied and
                    ' later loads no longer filter those orders out.
                    If KeepAll Then
                        gv.Preferences.WoAlreadySentBack.Clear()
                    End If

                End If

            End If

        Catch ex As Exception

			' Any failure, including a rethrown duplicate-key error, clears the same globals that
			' were reset at the start, so callers never see a half-built table or view.
			gv.bsWdUserView = Nothing
			gv.bsWdView = Nothing
            gv.bsWd = Nothing
			gv.bsWmUserView = Nothing
			gv.bsWmView = Nothing
            gv.bsWm = Nothing
            If Not gv.dsWM Is Nothing Then
                dsWmClear()
            End If


            ' The exception text is shown after a blank line, and the result is set to False so
            ' the caller knows no orders were loaded.
            bsMsgBox(Nothing, GlobalVars.MsgBoxID.muProblemInitialisingServiceOrderFile, "Problem initializing Service Order File. " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            IniWmXml = False
        End Try

	End Function
#End Region


End Class
End Namespace
