' Fills the rows of a DataSet's first table in place with values read from an Access table through
' DAO, finding each row's record by Seek on one or two named indexes. Key values come from the
' row's columns that are named after the index fields. Index1 is tried first, and Index2 is tried
' only when Index1 finds nothing or its first key value is blank. For indexes of three or four
' fields, a failed Seek is retried with DBNull in place of the key parts that are blank in the
' row. A matched row has every column overwritten from the record, an unmatched row is left as it
' was, and errors are reported through the returned DataSet's name.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access
Imports System.Math

Imports GemBox.Spreadsheet
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Net.Mail


Partial Public Class JalneRio

	Inherits System.Web.Services.WebService

	''' <summary>
	''' Returns the same DataSet it receives, with only Tables(0) changed. db is passed to
	''' OpenDatabase as the file to open, and Index1 and Index2 must be index names defined on
	''' TableName.
	''' </summary>
	Friend Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
		Dim svrmsg As New DataTable("ServerMessage")
		Dim success As New DataColumn("Success", GetType(Boolean))
		Dim note As New DataColumn("Note", GetType(String))
		Dim SQL As New DataColumn("SQL", GetType(String))
		Dim records As New DataColumn("Records", GetType(Integer))
		' Only the first table is read and written; each of its column names must also be a field
		' of TableName for the copy step to succeed.
		Dim dt As DataTable = ds.Tables(0)
		Dim dBase As Dao.Database = Nothing
		Dim rs As Dao.Recordset = Nothing

		Try
			' The database is opened non-exclusive and not read-only, with the password taken from
			' dbPwd.
			dBase = DBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
			' Opening a local table by name gives a table-type recordset, which is the kind DAO
			' needs before Index and Seek can be used.
			rs = dBase.OpenRecordset(TableName)
			Dim index As Dao.Index = Nothing
			Dim index2P As Dao.Index = Nothing
			' The index definitions supply the field names and field counts that decide which row
			' columns are passed to Seek and in what order.
			index = dBase.TableDefs(TableName).Indexes(Index1)
			Dim inxCount As Integer = index.Fields.count
			Dim inxCount2P As Integer
			If Index2 > "" Then
				index2P = dBase.TableDefs(TableName).Indexes(Index2)
				inxCount2P = index2P.Fields.count
			End If
			' notf is 0 while no record has been found for the current row and -1 once a Seek on
			' either index matches.
			Dim notf As Integer = 0
			Dim nxt As Integer
			Dim icol As Integer
			For nxt = 0 To dt.Rows.Count - 1
				notf = 0
				' The index is set again for every row because the Index2 lookup below may have
				' switched it on the previous row.
				rs.Index = Index1
				If Trim(Index1) > "" Then
					' A blank or DBNull first key value skips the Index1 lookup entirely, so the
					' row can only be matched through Index2.
					If Trim(dt.Rows(nxt).Item(index.Fields(0).Name) & "") > "" Then
						If inxCount = 1 Then
							'-----------------------------------------------------------
							rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name))
							'-----------------------------------------------------------
						End If
						If inxCount = 2 Then
							'-----------------------------------------------------------
							rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name))
							'-----------------------------------------------------------
						End If
						If inxCount = 3 Then
							'-----------------------------------------------------------
							rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), dt.Rows(nxt).Item(index.Fields(2).Name))
							' A blank key value in the row is first passed to Seek as is; only if
							' that misses is DBNull tried in its place. For example, with fields
							' (A, B, C) and a row holding ("7", "", "X"), the first Seek uses
							' ("7", "", "X") and the retry uses ("7", DBNull, "X").
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" > "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index.Fields(2).Name))
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" = "" Then
								'-----------------------------------------------------------
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), DBNull.Value)
								'-----------------------------------------------------------
							End If
						End If
						If inxCount = 4 Then
							'-----------------------------------------------------------
							rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), dt.Rows(nxt).Item(index.Fields(2).Name), dt.Rows(nxt).Item(index.Fields(3).Name))
							' Each retry covers one pattern of blank and non-blank values among
							' fields 1 to 3, and at most one pattern can match a given row. Rows
							' where all three are filled, or all three are blank, get no retry.
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" = "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), dt.Rows(nxt).Item(index.Fields(2).Name), DBNull.Value)
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" > "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), DBNull.Value, dt.Rows(nxt).Item(index.Fields(3).Name))
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" > "" Then
								'-----------------------------------------------------------
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index.Fields(2).Name), dt.Rows(nxt).Item(index.Fields(3).Name))
								'-----------------------------------------------------------
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" = "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), dt.Rows(nxt).Item(index.Fields(1).Name), DBNull.Value, DBNull.Value)
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" > "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), DBNull.Value, DBNull.Value, dt.Rows(nxt).Item(index.Fields(3).Name))
							End If
							If rs.NoMatch And dt.Rows(nxt).Item(index.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index.Fields(3).Name) & "" = "" Then
								rs.Seek("=", dt.Rows(nxt).Item(index.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index.Fields(2).Name), DBNull.Value)
							End If
						End If
						' The count guard matters because for an index with more than four fields
						' no Seek runs, so NoMatch would still hold the result from the previous
						' row.
						If inxCount <= 4 And rs.NoMatch = False Then notf = -1
					End If
				End If
				' Index2 is only a fallback: it is consulted only when Index1 gave no match.
				If notf = 0 Then
					If Trim(Index2) > "" Then
						If Trim(dt.Rows(nxt).Item(index2P.Fields(0).Name) & "") > "" Then
							If Trim(Index2) > "" Then
								' This switch of the active index lasts until the next row resets
								' it to Index1.
								rs.Index = Index2
								If inxCount2P = 1 Then
									'-----------------------------------------------------------
									rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name))
									'-----------------------------------------------------------
								End If
								If inxCount2P = 2 Then
									'-----------------------------------------------------------
									rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name))
									'-----------------------------------------------------------
								End If
								If inxCount2P = 3 Then
									'-----------------------------------------------------------
									rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), dt.Rows(nxt).Item(index2P.Fields(2).Name))
									'-----------------------------------------------------------
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" > "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index2P.Fields(2).Name))
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" = "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), DBNull.Value)
									End If
								End If
								If inxCount2P = 4 Then
									rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), dt.Rows(nxt).Item(index2P.Fields(2).Name), dt.Rows(nxt).Item(index2P.Fields(3).Name))
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" = "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), dt.Rows(nxt).Item(index2P.Fields(2).Name), DBNull.Value)
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" > "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), DBNull.Value, dt.Rows(nxt).Item(index2P.Fields(3).Name))
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" > "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index2P.Fields(2).Name), dt.Rows(nxt).Item(index2P.Fields(3).Name))
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" = "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), dt.Rows(nxt).Item(index2P.Fields(1).Name), DBNull.Value, DBNull.Value)
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" > "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), DBNull.Value, DBNull.Value, dt.Rows(nxt).Item(index2P.Fields(3).Name))
									End If
									If rs.NoMatch And dt.Rows(nxt).Item(index2P.Fields(1).Name) & "" = "" And dt.Rows(nxt).Item(index2P.Fields(2).Name) & "" > "" And dt.Rows(nxt).Item(index2P.Fields(3).Name) & "" = "" Then
										rs.Seek("=", dt.Rows(nxt).Item(index2P.Fields(0).Name), DBNull.Value, dt.Rows(nxt).Item(index2P.Fields(2).Name), DBNull.Value)
									End If
								End If
								' As with Index1, an Index2 of more than four fields never counts
								' as a match, because no Seek ran for the current row.
								If inxCount2P <= 4 And rs.NoMatch = False Then notf = -1
							End If
						End If
					End If
				End If
				If notf = -1 Then
					' Every column of the row is overwritten by name from the current record,
					' including the key columns used to find it.
					For icol = 0 To dt.Columns.Count - 1
						Dim fld As String = dt.Columns(icol).ColumnName
						dt.Rows(nxt)(fld) = rs.Fields(fld).Value
					Next
				End If
			Next

			' Closing happens only after all rows have been processed, so the single recordset and
			' its index switches are reused across the whole loop.
			rs.Close()
			dBase.Close()
		Catch ex As Exception
			PBS.LogError(Me.GetType().Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
			Dim mssg As String = ex.Message
			' The failure is signalled by a DataSetName of "!" followed by at most the first 99
			' characters of the message. Rows filled before the error keep their new values.
			ds.DataSetName = "!" & Mid(mssg, 1, 99)
			' rs and dBase may still be Nothing here if the error came from opening the database
			' or the recordset.
			closeRS(rs)
			closeDB(dBase)
			Return ds
		End Try

		Return ds
	End Function

End Class
