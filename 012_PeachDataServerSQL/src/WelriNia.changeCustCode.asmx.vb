' Renames a customer code, or merges one customer into another, inside an Access database opened
' through DAO, and reports the outcome as a string. changeCustCode first checks for a write lock,
' then opens pbs.mdb in the given folder and validates both codes with indexed seeks on Customer
' and Vehicle. Without merge, it rewrites each listed column that holds the old code. With merge,
' it adds the old customer's monthly graph rows and balance figures into the target customer,
' repoints references, and then deletes the old customer's rows. A result starting with "!"
' reports a failure to the caller; "Success" reports completion.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Access
Imports GemBox.Spreadsheet
Imports System.IO.Compression


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "Customer Subs"

#Region "Code Maintenance"

    ''' <summary>
    ''' custFrom must already exist in Customer. custTo must be absent when mergeYN is False and
    ''' present when it is True. DBLocation is the folder that holds pbs.mdb. Every early exit
    ''' returns a "!" message after closing whatever it opened.
    ''' </summary>
    Friend Function changeCustCode(ByVal custFrom As String,
                                   ByVal custTo As String,
                                   ByVal mergeYN As Boolean,
                                   ByVal DBLocation As String) As String

        Dim sSQL As String
        Dim chgMsg As String = ""
        Dim sMsg As String

        ' Callers send & and < encoded as ^ and `, so these are decoded before any use. Seeks,
        ' stored values and messages therefore see the real characters.
        custFrom = custFrom.Replace("^", "&").Replace("`", "<")
        custTo = custTo.Replace("^", "&").Replace("`", "<")
        ' The SQL copies double each single quote, so a code AB'C is written as 'AB''C' inside the
        ' statements. The raw values stay in use for Seek and field assignments, which take values
        ' rather than SQL text.
        Dim custFromSql As String = custFrom.Replace("'", "''")
        Dim custToSql As String = custTo.Replace("'", "''")
        ' db is declared outside the Try so the Catch block can close it when a failure happens
        ' part-way.
        Dim db As Dao.Database = Nothing
        Try


            ' On a write lock, the lock message itself becomes the result, keeping the "!" failure
            ' convention, and the database is never opened.
            sMsg = getLockStatus(DBLocation, "WRITE", "")
            If Mid(sMsg, 1, 1) = "!" Then       'There is a write lock in place => cannot proceed
                Return sMsg
            End If

            Dim DBfileName As String = "pbs.mdb"

            ' The path is lower-cased before the relative check, so "./" and the later file tests
            ' work on the lowered text.
            DBLocation = LCase(DBLocation)

            ' Example: "./Data/Shop" becomes "./data/shop", then the application base directory
            ' plus "data/shop" (for instance C:\App\data/shop), and finally C:\App\data\shop once
            ' every forward slash is turned into a backslash.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim rst, rstDup As Dao.Recordset

            Dim DBinfo As Dao.Recordset

            Dim rstCust As Dao.Recordset

            Dim pbsDate As Date
            Dim CSGN As Object

            Dim Activated999 As Boolean

            ' The file is opened not exclusive and writable, with the password passed in the
            ' connect string.
            db = DBEngine.OpenDatabase(DBLocation & "\" & DBfileName,
                                       False, False, ";pwd=" & dbPwd)

            '                                                    ********** pbsInfo check
            DBinfo = db.OpenRecordset("Info")
            CSGN = DBinfo.Fields("CsgnYN").Value
            pbsDate = DBinfo.Fields("PbsDate").Value
            DBinfo.Close()

            '                                                    ********** Activate999 check
            DBinfo = db.OpenRecordset("Select Activated999 from BusInfo")
            Activated999 = DBinfo.Fields("Activated999").Value
            DBinfo.Close()
            '                                                     Get a Cust recordset

            rstCust = db.OpenRecordset("Customer")

            ' Opening Customer by table name gives a table-type recordset, which is what Seek on
            ' the CustCode index needs. The source code must exist on both paths.
            rstCust.Index = "CustCode"
            rstCust.Seek("=", custFrom)
            If rstCust.NoMatch Then
                rstCust.Close()   'Customer check
                db.Close()
                Return "!CustCode: " & custFrom & " not found..."
            End If

            ' Rename path. The target code must exist neither as a customer nor as a vehicle Rego
            ' before anything is written.
            If Not mergeYN Then
                rstCust.Seek("=", custTo)
                If Not rstCust.NoMatch Then
                    rstCust.Close()   'Customer" & custTo & " already exists...
                    db.Close()
                    Return "!CustCode: " & custTo & " already exists and merge was not selected..."
                End If

                rstCust.Close()

                Dim rstVeh As Dao.Recordset = db.OpenRecordset("Vehicle")

                ' A new customer code equal to an existing vehicle registration is refused, so the
                ' two code spaces never collide.
                rstVeh.Index = "Rego"

                rstVeh.Seek("=", custTo)

                If Not rstVeh.NoMatch Then
                    rstVeh.Close()
                    db.Close()
                    Return "!Conflicts with an existing Workshop ID."
                End If

                rstVeh.Close()
                '                                          No match on new custCode then just edit the picklist for change
                sSQL = "UPDATE Customer Set CustCode = '" & custToSql &
                            "' WHERE CustCode = '" & custFromSql & "'"
                ' The customer row itself is renamed first. The statements that follow repoint
                ' every other column that stores the old code.
                db.Execute(sSQL)

                '                                           Edit all invoice billto fields
                sSQL = "UPDATE Customer Set Billto = '" & custToSql &
                    "' WHERE Billto = '" & custFromSql & "' "
                db.Execute(sSQL)

                '                                           Edit any PriceAs fields
                sSQL = "UPDATE Customer Set PriceAS = '" & custToSql &
                    "' WHERE PriceAS = '" & custFromSql & "' "
                db.Execute(sSQL)

                '                                           Edit any InvPmt fields
                sSQL = "UPDATE InvPmt Set CustSupp = '" & custToSql &
                    "' WHERE CustSupp = '" & custFromSql & "' "
                db.Execute(sSQL)

                '                                           Edit any Contacts fields
                sSQL = "UPDATE Contacts Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "' "
                db.Execute(sSQL) 'first do the primary customer SL and PC trans

                '                                           Edit any PbsTrans fields
                sSQL = "UPDATE PbsTrans Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                ' In PbsTrans and StkTrans, rows whose trntype is GI or SO keep the old code. The
                ' same exclusion is repeated for the PBO and Pbstrn copies of these tables.
                db.Execute(sSQL)
                sSQL = "UPDATE PbsTrans Set Billto = '" & custToSql &
                    "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                db.Execute(sSQL)
                '                                           Edit any PbsTrans fields
                sSQL = "UPDATE StkTrans Set Reference = '" & custToSql &
                    "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                db.Execute(sSQL) 'next do same for   PBO trans file
                sSQL = "UPDATE PBO.PbsTrans Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                ' Statements naming PBO tables go through setDBOpenString with the folder, and the
                ' text it returns is what gets executed.
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                sSQL = "UPDATE PBO.PbsTrans Set Billto = '" & custToSql &
                    "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                sSQL = "UPDATE PBO.StkTrans Set Reference = '" & custToSql &
                    "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                ' The Pbstrn updates run only when pbstrn.mdb exists in the same folder. Otherwise
                ' they are skipped without any message.
                If File.Exists(DBLocation & "\pbstrn.mdb") Then
                    sSQL = "UPDATE Pbstrn.PbsTrans Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                    sSQL = "UPDATE Pbstrn.PbsTrans Set Billto = '" & custToSql &
                        "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                    sSQL = "UPDATE Pbstrn.StkTrans Set Reference = '" & custToSql &
                    "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                End If
                '                                           Edit any CustGrph fields
                sSQL = "UPDATE CustGrph Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any CustPRce fields
                sSQL = "UPDATE CustPrce Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any Custstat fields
                sSQL = "UPDATE CustStat Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any Collect fields
                sSQL = "UPDATE Collect Set CollCust = '" & custToSql &
                    "' WHERE CollCust = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any CustMkt fields
                sSQL = "UPDATE CustMkt Set CustCode = '" & custToSql &
                    "' WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any vehicle fields
                sSQL = "UPDATE Vehicle Set Billto = '" & custToSql &
                    "' WHERE Billto = '" & custFromSql & "' "
                db.Execute(sSQL)

                ' The database is closed here on the rename path. chgMsg is set to "Success" only
                ' after the If block finishes.
                db.Close()
            Else
                ' Merge path. Unlike the rename path, the target customer must already exist,
                ' because figures are added into it.
                rstCust.Seek("=", custTo)
                If rstCust.NoMatch Then
                    rstCust.Close()
                    db.Close()
                    Return "!CustCode: " & custTo & " not found..."
                End If
                '     mergeYN is set true and both codes exist so need to merge the figures if both exist

                ' ************** CustGrph first if from and to both exist - then add from to to  *******************************
                rst = db.OpenRecordset("Select * from CustGrph where CustCode ='" & custFromSql & "'")
                Dim rstGrphTo = db.OpenRecordset("CustGrph")
                rstGrphTo.Index = "CustCode"

                ' The RecordCount check avoids calling MoveFirst on an empty result when the
                ' source has no graph rows.
                If rst.RecordCount > 0 Then
                    rst.MoveFirst()
                    Dim sYear, sMonth As Integer
                    While Not rst.EOF
                        sMonth = rst.Fields("Month").Value
                        sYear = rst.Fields("Year").Value
                        rstGrphTo.Seek("=", custTo, sYear, sMonth)
                        ' When the target has no row for that year and month, a new one is added
                        ' with the three key fields filled in. Its other fields then start blank
                        ' and count as zero in the sum below.
                        If rstGrphTo.NoMatch Then
                            AddNewRec(rstGrphTo)
                            rstGrphTo.Fields("CustCode").Value = custTo
                            rstGrphTo.Fields("Year").Value = sYear
                            rstGrphTo.Fields("Month").Value = sMonth
                        Else
                            EditRec(rstGrphTo)
                        End If
                        ' Every field except uid, custcode, month and year is summed. Example:
                        ' source Sales 100 and target Sales 250 give 350. On a newly added row the
                        ' target side is blank, so Val gives 0 and the source value is copied.
                        For i = 0 To rstGrphTo.Fields.Count - 1
                            If LCase(rstGrphTo.Fields(i).Name) <> "uid" And
                                LCase(rstGrphTo.Fields(i).Name) <> "custcode" And
                                LCase(rstGrphTo.Fields(i).Name) <> "month" And
                                LCase(rstGrphTo.Fields(i).Name) <> "year" Then
                                rstGrphTo.Fields(rstGrphTo.Fields(i).Name).Value =
                                    Val(rst.Fields(rstGrphTo.Fields(i).Name).Value & "") +
                                    Val(rstGrphTo.Fields(i).Value & "")
                            End If

                        Next

                        UpdateRec(rstGrphTo)
                        rst.MoveNext()
                    End While
                End If
                ' The source graph rows are only read here. They are removed by the DELETE near
                ' the end, after the references move.
                rst.Close()
                rstGrphTo.Close()
                '   end update graph data *****************************************************
                Dim firstNum As Boolean = False

                ' The cursor sits on custTo after the merge check, so the source customer is
                ' sought again before its values are copied.
                rstCust.Seek("=", custFrom)

                Dim ItemArr(rstCust.Fields.Count) As String  'array to hold data of "from" customer
                Dim FieldArr(rstCust.Fields.Count) As String  'array to hold fieldnames of recordset

                Dim fldN As String = ""
                For i = 0 To rstCust.Fields.Count - 1

                    ' Appending "" turns a Null into an empty string before Trim, so every slot
                    ' holds text. FieldArr keeps the names by the same position for the loop
                    ' below.
                    ItemArr(i) = Trim(rstCust.Fields(i).Value & "")   'load value into array from field
                    FieldArr(i) = rstCust.Fields(i).Name    'load fieldname into array

                Next

                '                                  ' Now check if "TO" exists on CustomerFiles if So
                '                                  ' then edit data so that price, sales and profit are added,
                '                                  ' month-to-date, year-to-date, quantity etc.

                rstCust.Seek("=", custTo)            'seek for "To" customer
                ' The target row stays in edit mode across the whole loop and the percentage
                ' recalculation. Nothing is written until rstCust.Update.
                EditRec(rstCust)                      'have to edit it as it won't be added until update call
                For i = 0 To rstCust.Fields.Count - 1   'go through each field and update data
                    fldN = FieldArr(i)
                    ' Field types 5, 6 and 7 are treated as numbers here. Other types fall to the
                    ' text branch, which acts only on types 8 and 10.
                    If rstCust.Fields(fldN).Type = 5 Or     'if it is a numeric field then check
                    rstCust.Fields(fldN).Type = 6 Or        'for what type of field and add as
                    rstCust.Fields(fldN).Type = 7 Then      'necessary....
                        firstNum = False            'just a flag to check if num ends with MTD,
                        ' Matching is by upper-cased substring, so any field name that contains
                        ' MTD, YTD, LY, CURRENT, THIRTY, SIXTY, NINETY, 120, OPEN or CLOS is
                        ' summed rather than filled.
                        If InStr(UCase(fldN), "MTD") +        'YTD, or LY....or is between sales
                        InStr(UCase(fldN), "YTD") +         'sales trans or any trans in delivery
                        InStr(UCase(fldN), "LY") > 0 Then  'then add the figures.... the rest
                            firstNum = True               'are only added if blank.
                        End If
                        If InStr(UCase(fldN), "CURRENT") +
                        InStr(UCase(fldN), "THIRTY") +
                        InStr(UCase(fldN), "SIXTY") +
                        InStr(UCase(fldN), "NINETY") +
                        InStr(UCase(fldN), "120") > 0 Then
                            firstNum = True
                        End If
                        If InStr(UCase(fldN), "OPEN") +
                        InStr(UCase(fldN), "CLOS") > 0 Then
                            firstNum = True
                        End If

                        ' Example: source SalValYtd 500 and target SalValYtd 300 give 800 on the
                        ' merged customer.
                        If firstNum Then
                            rstCust.Fields(fldN).Value = Val(rstCust.Fields(fldN).Value & "") +
                                Val(ItemArr(i) & "")
                        Else
                            ' For a numeric field that is not summed, the source value is taken
                            ' only when it is positive and the target's value is zero. Example:
                            ' source 1000 over target 0 gives 1000, but target 2000 stays 2000.
                            If Val(ItemArr(i) & "") > 0 And Val(rstCust.Fields(fldN).Value & "") = 0 Then
                                rstCust.Fields(fldN).Value = Val(ItemArr(i) & "")
                            End If
                        End If
                    Else
                        ' For types 8 and 10, the trimmed source value is written only when the
                        ' target's value is blank. A target's existing text always wins.
                        If rstCust.Fields(fldN).Type = 8 Or
                            rstCust.Fields(fldN).Type = 10 Then
                            ' check if text field
                            If Trim(ItemArr(i) & "") > "" And
                                Trim(rstCust.Fields(fldN).Value & "") = "" Then
                                rstCust.Fields(fldN).Value =
                                Trim(ItemArr(i) & "")
                            End If
                        End If

                    End If
                Next

                '                                  All updated and recalculated only thing is the
                '                                  profit percentages... need to be recalculated
                '                                  after adding data together....
                '                                  just recalculate them....
                '                                  checks to see if 'SalVal' is zero

                If Val(rstCust.Fields("SalValMtd").Value & "") <> 0 Then
                    ' The percentages are recomputed from the summed values instead of being
                    ' added. Example: PftValMtd 200 and SalValMtd 800 give 200*100/800 = 25. Zero
                    ' sales sets 0 to avoid dividing by zero.
                    rstCust.Fields("PftPCMtd").Value = (rstCust.Fields("PftValMtd").Value * 100) / rstCust.Fields("SalValMtd").Value
                Else
                    rstCust.Fields("PftPCMtd").Value = 0
                End If

                If Val(rstCust.Fields("SalValYtd").Value & "") <> 0 Then
                    rstCust.Fields("PftPCYtd").Value = (rstCust.Fields("PftValYtd").Value * 100) / rstCust.Fields("SalValYtd").Value
                Else
                    rstCust.Fields("PftPCYtd").Value = 0
                End If

                If Val(rstCust.Fields("SalValLY").Value & "") <> 0 Then
                    rstCust.Fields("PftPCLY").Value = (rstCust.Fields("PftValLY").Value * 100) / rstCust.Fields("SalValLY").Value
                Else
                    rstCust.Fields("PftPCLY").Value = 0
                End If

                ' This commits the merged figures to the target customer. The source customer row
                ' still exists until the DELETE below.
                rstCust.Update()
                rstCust.Close()  ' primary customer figs have been combined

                '                   First update the billto's on all customers
                sSQL = "UPDATE Customer Set Billto = '" & custToSql & "' WHERE Billto = '" & custFromSql & "' "
                ' With the figures combined, each column that referenced the source code is
                ' pointed at the target, starting with other customers' Billto and PriceAS.
                db.Execute(sSQL)
                ' Now do any PriceAs
                sSQL = "UPDATE Customer Set PriceAS = '" & custToSql & "' WHERE PriceAS = '" & custFromSql & "' "
                db.Execute(sSQL)
                sSQL = "UPDATE InvPmt Set CustSupp = '" & custToSql & "' WHERE CustSupp = '" & custFromSql & "' "
                db.Execute(sSQL)

                '                                           Edit the rest like usual.....
                'Start with PbsTrans:
                sSQL = "UPDATE PbsTrans Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                ' These are the same transaction updates as the rename path, with the same GI and
                ' SO exclusion and the same PBO and Pbstrn handling.
                db.Execute(sSQL)
                sSQL = "UPDATE PbsTrans Set Billto = '" & custToSql & "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                db.Execute(sSQL)
                sSQL = "UPDATE StkTrans Set Reference = '" & custToSql & "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                db.Execute(sSQL)
                sSQL = "UPDATE PBO.PbsTrans Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                sSQL = "UPDATE PBO.PbsTrans Set Billto = '" & custToSql & "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                sSQL = "UPDATE PBO.StkTrans Set Reference = '" & custToSql & "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                sSQL = setDBOpenString(sSQL, DBLocation)
                db.Execute(sSQL)
                If File.Exists(DBLocation & "\pbstrn.mdb") Then
                    sSQL = "UPDATE Pbstrn.PbsTrans Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                    sSQL = "UPDATE Pbstrn.PbsTrans Set Billto = '" & custToSql & "' WHERE Billto = '" & custFromSql & "' and (trntype <>'GI'and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                    sSQL = "UPDATE Pbstrn.StkTrans Set Reference = '" & custToSql & "' WHERE Reference = '" & custFromSql & "' and (trntype <>'GI' and  trntype <> 'SO' )"
                    sSQL = setDBOpenString(sSQL, DBLocation)
                    db.Execute(sSQL)
                End If

                'contact trans are automatically included in PbsTrans

                'Now customer monthly and yearly data (custGrph)
                'Already done CustGrph data first as it was easier to get at, by selecting into
                'a recordset before deleting the uwanted records and updating the totals file....

                sSQL = "UPDATE CustPrce Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "'"
                ' CustGrph was already merged above and is not updated here. CustStat is not
                ' repointed either, and the source's CustStat rows are removed at the end.
                db.Execute(sSQL)
                'ButIs CustStat going to run into trouble....

                '                                           Edit any Collect fields
                sSQL = "UPDATE Collect Set CollCust = '" & custToSql & "' WHERE CollCust = '" & custFromSql & "'"
                db.Execute(sSQL)

                '                                           Edit any CustMkt fields
                sSQL = "UPDATE CustMkt Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)
                sSQL = "UPDATE Contacts Set CustCode = '" & custToSql & "' WHERE CustCode = '" & custFromSql & "' "
                db.Execute(sSQL)
                '                                           Edit any vehicle fields
                sSQL = "UPDATE Vehicle Set Billto = '" & custToSql & "' WHERE Billto = '" & custFromSql & "' "
                db.Execute(sSQL)

                ' The deletions run last, after every figure has been copied and every reference
                ' moved. This leaves the target as the only customer carrying the merged data.
                sSQL = "DELETE from Customer WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)

                ' These are the source graph rows whose values were already added into the
                ' target's rows by year and month.
                sSQL = "DELETE from CustGrph WHERE CustCode = '" & custFromSql & "'"
                db.Execute(sSQL)


                sSQL = "DELETE from CustStat WHERE CustCode = '" & custFromSql & "'"
                ' No transaction wraps these statements, so each one takes effect as soon as it
                ' executes.
                db.Execute(sSQL)  'If match on new custCode then check for merge
                db.Close()
            End If

            ' This is reached only when the chosen path finished without an exception. The
            ' database has already been closed by that path.
            chgMsg = "Success"

        Catch ex As Exception
            Dim msg As String = ex.Message
            ' The log entry names this method through reflection and records the exception text.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' db may still be Nothing when the failure came before OpenDatabase. It is handed to
            ' closeDB either way. Statements that already ran stay applied.
            closeDB(db)
            ' The "!" prefix marks a failure for callers, the same way as the early validation
            ' returns.
            chgMsg = "!" & ex.Message
        End Try

        ' The result is either "Success" or a "!" message from the Catch. Validation failures
        ' returned earlier and never reach this line.
        Return chgMsg

    End Function


#End Region

#End Region

End Class
