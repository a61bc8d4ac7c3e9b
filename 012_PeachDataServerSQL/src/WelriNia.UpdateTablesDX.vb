' Applies batches of row data, sent as delimited text, to an Access database through DAO, and
' fetches files or text over HTTP with WebClient. UpdateTablesDX decodes the payload and opens
' each named table on its named index. It seeks each row by the index key values, then deletes,
' edits or adds the record and copies field values by column type. All of this runs in one
' DBEngine transaction that also increments LastPostingUID in businfo. Every method reports
' failure by returning the error message prefixed with "!".
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.Access
Partial Public Class WelriNia
#Region "Class-Level Procedures"

#Region "DataTransfer Procedures"

#Region "XML Table Updates"
	''' <summary>
	''' dxTable and dxIndex are parallel "~~"-separated lists of table and index names, matched by
	''' position to the "~~"-separated table blocks in dx. Each list needs at least as many entries
	''' as dx has blocks. Returns "Success", or "!" plus the error message.
	''' </summary>
	Friend Function UpdateTablesDX(dx As String, dxTable As String, dxIndex As String, dbLocation As String, db As String) As String
		Dim sUpdateTable As String = "uninitialized"
		' uid serves as a flag: it is set to -1 only after BeginTrans, so the Catch rolls back
		' only a transaction that was actually started.
		Dim uid = 0
		'Function to update tables using the new XML format and
		'2nd style of index retrieval for universal use with older and newer datatables
		Dim tblCurrentUpdate As Dao.Recordset, PBS As Dao.Recordset
		Dim tablesX As Int32, recordsX As Int32, fieldsX As Int32, sField As String, FieldsNow As Int32
		Dim Key_Fields As Int32, KeyData As Int32, RowData As Int32, KeyNames As String, FieldOfInterest As Int32
		Dim sAllTableData As String = dxTable & "||" & dx
		' Turns "^" and "`" back into "&" and "<"; only dx is decoded this way, not the table or
		' index lists.
		dx = dx.Replace("^", "&")
		dx = dx.Replace("`", "<")

		Dim aAllTables As String()
		Dim aSingleTableData As String()
		Dim aAllIndices As String()
		Dim aAllFieldKeys As String()
		Dim aRowData As String()
		' Each two-character escape is mapped to a single character so Split can use it: "~~"
		' separates tables, "~_" columns and "~|" rows.
		Dim swTab As String = Chr(149) 'Table delimiter
		Dim swCol As String = Chr(151)
		Dim swRow As String = Chr(155)
		dxTable = dxTable.Replace("~~", swTab)
		dxIndex = dxIndex.Replace("~~", swTab)
		dx = dx.Replace("~~", swTab)
		dx = dx.Replace("~_", swCol)
		dx = dx.Replace("~|", swRow)
		aAllTables = dxTable.Split(swTab)
		aSingleTableData = dx.Split(swTab)
		aAllIndices = dxIndex.Split(swTab)
		Dim FieldCount As Int32
		' Normalizes dbLocation to a folder path ending in "\". For example, "." becomes the
		' application base directory, "./sub/dir" becomes base directory plus "sub\dir\",
		' "data.files" becomes "data\files\", "data" becomes "\data\", and an empty value becomes
		' "c:\pbsvb\".
		If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
		If Left(dbLocation, 2) = "./" Then
			dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
			dbLocation = dbLocation.Replace("/", "\")
		End If
		If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
			If InStr(dbLocation, ".") = 0 Then
				dbLocation = "\" & dbLocation
			End If
			dbLocation = dbLocation.Replace(".", "\")
		End If
		If dbLocation = "" Then
			dbLocation = "c:\pbsvb"
		End If
		If Right(dbLocation, 1) <> "\" Then
			dbLocation = dbLocation & "\"
		End If
		Dim dbCurrentUpdate As Dao.Database = Nothing
		Try
			dbCurrentUpdate = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
			DBEngine.BeginTrans()
			uid = -1
			Dim sLastUpdateNumber As Double
			For ct As Int32 = 0 To aSingleTableData.Length - 1
				tblCurrentUpdate = dbCurrentUpdate.OpenRecordset(aAllTables(ct))
				tblCurrentUpdate.Index = aAllIndices(ct)
				' KeyArrayNow has one slot per field of the chosen index; each slot receives the
				' payload column position of that key field.
				Dim KeyArrayNow(dbCurrentUpdate.TableDefs(aAllTables(ct)).Indexes(aAllIndices(ct)).Fields.count - 1) As Int32
				Dim startFieldIX As Int32 = -1
				aRowData = aSingleTableData(ct).Split(swRow)
				fieldsX = 0
				' Row 0 of each table block is the header of column names, lowercased for
				' matching; startFieldIX records where a "uid" column sits, or stays -1.
				aAllFieldKeys = aRowData(0).Split(swCol)
				fieldsX = aAllFieldKeys.GetUpperBound(0)
				Dim sKeyFields(fieldsX) As String
				For sotnr As Int32 = 0 To fieldsX
					sKeyFields(sotnr) = LCase(aAllFieldKeys(sotnr))
					If LCase(sKeyFields(sotnr)) = "uid" Then startFieldIX = sotnr
				Next
				Dim cfln As String = ""
				' Matches each index field to a header column by lowercase name. A key field
				' absent from the header leaves its slot at 0, so column 0 is used for it.
				For KeysforIndex = 0 To dbCurrentUpdate.TableDefs(aAllTables(ct)).Indexes(aAllIndices(ct)).Fields.count - 1
					cfln = LCase(dbCurrentUpdate.TableDefs(aAllTables(ct)).Indexes(aAllIndices(ct)).Fields(KeysforIndex).Name)
					For fieldid As Int32 = 0 To fieldsX
						If cfln = sKeyFields(fieldid) Then
							KeyArrayNow(KeysforIndex) = fieldid
						End If
					Next
				Next
				' The upper bound equals the number of data rows because row 0 is the header; a
				' header plus 3 rows gives 3, and the loop runs 1 to 3.
				tablesX = aRowData.GetUpperBound(0) 'returns # of rows in table
				For recordsX = 1 To tablesX
					aAllFieldKeys = aRowData(recordsX).Split(swCol)
					fieldsX = aAllFieldKeys.GetUpperBound(0)
					If recordsX = tablesX Then recordsX = recordsX
					If aAllFieldKeys.Length < 1 Then Exit For
					'here we need to loop through the field array and extract the keys.
					If KeyArrayNow.Length = 1 Then
						' Seeks with one to three key values taken from the row through
						' KeyArrayNow; an index with more fields throws, which rolls back the
						' whole batch.
						tblCurrentUpdate.Seek("=", aAllFieldKeys(KeyArrayNow(0)))
					ElseIf KeyArrayNow.Length = 2 Then
						tblCurrentUpdate.Seek("=", aAllFieldKeys(KeyArrayNow(0)), aAllFieldKeys(KeyArrayNow(1)))
					ElseIf KeyArrayNow.Length = 3 Then
						tblCurrentUpdate.Seek("=", aAllFieldKeys(KeyArrayNow(0)), aAllFieldKeys(KeyArrayNow(1)), aAllFieldKeys(KeyArrayNow(2)))
					Else
						Throw New Exception("Only 3 fields in each index are supported for this search...")
					End If
					' With a uid column, a negative uid marks a delete: a matched record is
					' removed, a missing one is ignored, and the field copy is skipped. Otherwise
					' a matched record is edited and an unmatched one added.
					If startFieldIX > -1 Then
						If Val(aAllFieldKeys(startFieldIX)) < 0 Then
							If Not (tblCurrentUpdate.NoMatch) Then
								If DeleteRec(tblCurrentUpdate) = False Then Throw New Exception("Error-Deleting " & tblCurrentUpdate.Name & "-" & errorMessage)
							End If
							Continue For
						Else
							If Not (tblCurrentUpdate.NoMatch) Then
								If EditRec(tblCurrentUpdate) = False Then Throw New Exception("Error-Edit " & tblCurrentUpdate.Name & "-" & errorMessage)
							Else
								If AddNewRec(tblCurrentUpdate) = False Then Throw New Exception("Error-AddNew " & tblCurrentUpdate.Name & "-" & errorMessage)
							End If
						End If
					Else
						If Not (tblCurrentUpdate.NoMatch) Then
							If EditRec(tblCurrentUpdate) = False Then Throw New Exception("Error-Edit " & tblCurrentUpdate.Name & "-" & errorMessage)
						Else
							If AddNewRec(tblCurrentUpdate) = False Then Throw New Exception("Error-AddNew " & tblCurrentUpdate.Name & "-" & errorMessage)
						End If
					End If
					' Copies each payload column into the table field of the same name, skipping
					' uid and recordcount.
					For FieldsNow = 0 To fieldsX
						sField = LCase(sKeyFields(FieldsNow))
						If sField <> "uid" And sField <> "recordcount" Then
							' Text is cut to the field's Size and trimmed, and empty text becomes
							' Null. Numeric types go through Val, so "12abc" stores 12 and ""
							' stores 0. Dates are written only when IsDate accepts them. Booleans
							' store -1 for "true" or -1, and 0 for anything else.
							If tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbText Then
								If aAllFieldKeys(FieldsNow) > "" Then
									tblCurrentUpdate.Fields(sField).Value = Trim(Left(aAllFieldKeys(FieldsNow), tblCurrentUpdate.Fields(sField).Size) & "")
								Else
									tblCurrentUpdate.Fields(sField).Value = System.DBNull.Value
								End If
							ElseIf tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbLong Or tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbCurrency Or tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbSingle Or tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbDouble Then
								tblCurrentUpdate.Fields(sField).Value = Val(aAllFieldKeys(FieldsNow) & "")
							ElseIf tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbDate Then
								If IsDate(aAllFieldKeys(FieldsNow)) Then tblCurrentUpdate.Fields(sField).Value = aAllFieldKeys(FieldsNow)
							ElseIf tblCurrentUpdate.Fields(sField).Type = Dao.DataTypeEnum.dbBoolean Then
								If LCase(aAllFieldKeys(FieldsNow)) = "true" Or Val(aAllFieldKeys(FieldsNow)) = -1 Then
									tblCurrentUpdate.Fields(sField).Value = -1
								Else
									tblCurrentUpdate.Fields(sField).Value = 0
								End If
							Else
								If aAllFieldKeys(FieldsNow) > "" Then
									tblCurrentUpdate.Fields(sField).Value = aAllFieldKeys(FieldsNow)
								Else
									tblCurrentUpdate.Fields(sField).Value = System.DBNull.Value
								End If
							End If
						End If
					Next
					' A failed row update throws, so no partial batch is committed.
					If UpdateRec(tblCurrentUpdate) = False Then Throw New Exception("Error-Update " & tblCurrentUpdate.Name & "-" & errorMessage)
				Next
				tblCurrentUpdate.Close()
			Next

			' The posting counter is incremented inside the same transaction, so it advances only
			' when every table was applied. An empty or Null value counts as 0 and becomes 1.
			PBS = dbCurrentUpdate.OpenRecordset("Select LastPostingUID from businfo")
			If EditRec(PBS) = False Then Throw New Exception("Error-Edit " & PBS.Name & "-" & errorMessage)
			PBS.Fields("LastPostingUID").Value = Val(PBS.Fields("LastPostingUID").Value & "") + 1
			sLastUpdateNumber = PBS.Fields("LastPostingUID").Value
			If UpdateRec(PBS) = False Then Throw New Exception("Error-Update " & PBS.Name & "-" & errorMessage)
			PBS.Close()
			DBEngine.CommitTrans()
			dbCurrentUpdate.Close()
			sUpdateTable = Trim("Success")
		Catch myErr As Exception
			LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, myErr.Message)
			' The database close is attempted even when OpenDatabase itself failed; any error from
			' it is swallowed so the "!" message is still returned.
			If uid = -1 Then DBEngine.Rollback()
			Try
				dbCurrentUpdate.Close()
			Catch
			End Try
			sUpdateTable = "!" & myErr.Message
		End Try
		Return sUpdateTable
	End Function
#End Region
#Region "File Handling procedures"
	''' <summary>
	''' A new file is created with DownloadFile, while an existing file is overwritten with the
	''' downloaded bytes. An HttpListenerException returns its message without being logged.
	''' </summary>
	Friend Function copyFileFromServer(serverURL As String, fileName As String) As String
		Dim RetData As String
		Try
			Using client As New WebClient
				If Not (System.IO.File.Exists(fileName)) Then
					client.DownloadFile(serverURL, fileName)
				Else
					System.IO.File.WriteAllBytes(fileName, client.DownloadData(serverURL))
				End If
			End Using
			RetData = "Success"
		Catch myExc As HttpListenerException
			RetData = "!" & myExc.Message
		Catch myErr As Exception
			LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, myErr.Message)
			RetData = "!" & myErr.Message
		End Try
		Return RetData
	End Function
	''' <summary>
	''' Returns the response body as a string, or "!" plus at most the first 250 characters of the
	''' error message.
	''' </summary>
	Friend Function getWebData(sURL As String) As String
		Try
			Dim sWebData As String
			' Initialize the WebClient
			Using client = New WebClient()
				' Download the Web resource and save it into a data buffer.
				sWebData = client.DownloadString(sURL)
			End Using
			Return sWebData
		Catch myex As Exception
			LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, myex.Message)
			Return "!" & Mid(myex.Message, 1, 250)
		End Try
	End Function

	''' <summary>
	''' Decodes both URLs the same way as dx, then requests dxLogin and afterwards dxRequests on the
	''' same CookieAwareWebClient instance. The login response is discarded and only the second
	''' response is returned.
	''' </summary>
	Friend Function getPartsCatalogData(dxLogin As String, dxRequests As String)
		Dim JPart As String
		Dim sStartTime As Int32 = 0
		Dim sx As Int32 = 0
		Dim dataReturned As String = ""
		Dim requestCount As String = ""
		dxLogin = dxLogin.Replace("^", "&")
		dxLogin = dxLogin.Replace("`", "<")
		dxRequests = dxRequests.Replace("^", "&")
		dxRequests = dxRequests.Replace("`", "<")
		Try
			Using client As WelriNia.CookieAwareWebClient = New WelriNia.CookieAwareWebClient()
				Dim sResponse As String = client.DownloadString(dxLogin)
				JPart = client.DownloadString(dxRequests)
			End Using
			Return JPart
		Catch myex As Exception
			LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, myex.Message)
			Return "!" & Mid(myex.Message, 1, 250)
		End Try
	End Function


#End Region

#End Region



#End Region

End Class
