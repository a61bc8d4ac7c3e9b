' Rebuilds table indexes and copies table data in batches between databases under the optimise
' folder. Each request goes to GetSTAFunction when localServer is True and to getAsyncDXData
' otherwise, and the shared param field carries each request. A reply starting with "!" is thrown,
' so the Catch block turns the first failure into a "!" string or a False result with errorMessage
' set. OptimiseTransHistory calls rebuildUID before it asks for uid boundaries. Both history
' copies fetch a comma-separated boundary list with getuidarray and copy one range for each pair
' of neighbouring values, raising OptimiseDBEvent for progress.
Option Compare Text

Imports System.Data.SqlClient
Imports System.IO.Compression
Imports PeachOnlineServer.PeachServer

Partial Public Class OptimiseDatabase

#Region "Functions"
    ''' <summary>
    ''' Drops and recreates the part index on SupPart and the uid index on product in db under
    ''' lcnString\optimise, returning "Success" or "!" plus the message of the first failing step.
    ''' Each drop must succeed before its create runs, and a failure stops every later statement.
    ''' </summary>
    Public Async Function RebulidIndex(ByVal lcnString As String, ByVal db As String) As Task(Of String)

        Try
            RaiseEvent OptimiseDBEvent("Starting rebuiling Indexes")

            Dim strSQL As String
            Dim strReply As String

            ' Unlike rebuildUID, this method adds the optimise folder itself, so callers pass the
            ' base location.
            Dim lcn As String = lcnString & "\optimise"


            'SupPart
            strSQL = "drop index part on SupPart"
            ' The statement is sent under the strsql key. The copy methods below send theirs under
            ' sql.
            param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
            If Me.localServer Then
                strReply = GetSTAFunction(param)
            Else
                strReply = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(strReply, 1, 1) = "!" Then
                Throw New System.Exception(strReply)
            End If
            ' The create follows the drop so the index name is free again.
            strSQL = "create index part on SupPart(part) Use Primary"
            param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
            If Me.localServer Then
                strReply = GetSTAFunction(param)
            Else
                strReply = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(strReply, 1, 1) = "!" Then
                Throw New System.Exception(strReply)
            End If

            'Product on uId
            strSQL = "drop index uid on product"
            param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
            If Me.localServer Then
                strReply = GetSTAFunction(param)
            Else
                strReply = Await getAsyncDXData(param, _uploadURL)
            End If

            If Mid(strReply, 1, 1) = "!" Then
                Throw New System.Exception(strReply)
            End If

            'Create index on uid 
            strSQL = "create index uid on product(uId) Use Primary"
            param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
            If Me.localServer Then
                strReply = GetSTAFunction(param)
            Else
                strReply = Await getAsyncDXData(param, _uploadURL)
            End If
            If Mid(strReply, 1, 1) = "!" Then
                Throw New System.Exception(strReply)
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return "Success"

    End Function

    ''' <summary>
    ''' Drops and recreates indexes on tblName, in lcn\db, and returns "Success" or "!" plus the
    ''' error. With dueDateOnly True only the duedate index is rebuilt, for any table. With False
    ''' the uid index is rebuilt, plus duedate for pbstrans and stktrans. For example, ("stktrans",
    ''' True) touches duedate only, ("Product", False) touches uid only, and ("stktrans", False)
    ''' rebuilds both.
    ''' </summary>
    Public Async Function rebuildUID(ByVal lcn As String, ByVal db As String, ByVal tblName As String, ByVal dueDateOnly As Boolean) As Task(Of String)
        Dim uidReply As String = ""
        Dim dueReply As String = ""
        Dim strSQL As String = ""

        Try
            ' InStr returns 0 when "info" is absent in any case, so tables whose names contain it
            ' skip every step and still return "Success".
            If InStr(LCase(tblName), "info") = 0 Then

                'Drop the uid index
                If Not dueDateOnly Then
                    strSQL = "drop index uid on " & tblName
                    param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
                    If Me.localServer Then
                        uidReply = GetSTAFunction(param)
                    Else
                        uidReply = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(uidReply, 1, 1) = "!" Then
                        Throw New System.Exception(uidReply)
                    End If
                End If

                'Drop the duedate index
                If dueDateOnly Or (LCase(tblName) = "pbstrans" Or LCase(tblName) = "stktrans") Then
                    Dim dropDueSQL As String = "drop index duedate on " & tblName
                    param = "f=updatesql&strsql=" & dropDueSQL & "&lcn=" & lcn & "&db=" & db
                    If Me.localServer Then
                        dueReply = GetSTAFunction(param)
                    Else
                        dueReply = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(dueReply, 1, 1) = "!" Then
                        Throw New System.Exception(dueReply)
                    End If
                End If

                'Create index on uid
                If Not dueDateOnly Then
                    strSQL = "create index uid on " & tblName & "(uid)"
                    param = "f=updatesql&strsql=" & strSQL & "&lcn=" & lcn & "&db=" & db
                    If Me.localServer Then
                        uidReply = GetSTAFunction(param)
                    Else
                        uidReply = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(uidReply, 1, 1) = "!" Then
                        Throw New System.Exception(uidReply)
                    End If
                End If

                'Create index on duedate
                If dueDateOnly Or (LCase(tblName) = "pbstrans" Or LCase(tblName) = "stktrans") Then
                    Dim createDueSQL As String = "create index duedate on " & tblName & "(duedate)"
                    param = "f=updatesql&strsql=" & createDueSQL & "&lcn=" & lcn & "&db=" & db
                    If Me.localServer Then
                        dueReply = GetSTAFunction(param)
                    Else
                        dueReply = Await getAsyncDXData(param, _uploadURL)
                    End If
                    If Mid(dueReply, 1, 1) = "!" Then
                        Throw New System.Exception(dueReply)
                    End If
                End If
            End If

            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies tblName from MoveFromDB into MoveToDB, both in DBLocation\optimise. With maxItems of
    ''' 0 it copies the whole table in one SELECT INTO. Otherwise it copies in uid ranges of about
    ''' maxItems rows through insertuidtabledata, with whereSQL passed along. It returns True, or
    ''' False with errorMessage set.
    ''' </summary>
    Public Async Function OptimiseTransHistory(ByVal tblName As String, ByVal MoveFromDB As String, ByVal MoveToDB As String, ByVal whereSQL As String, ByVal pcDB As String, ByVal pcFolder As String, maxItems As Integer) As Task(Of Boolean)
        Dim sql As String = ""
        Try
            RaiseEvent OptimiseDBEvent("Table:" & tblName)
            Dim lcn As String = DBLocation & "\" & "optimise"
            Dim result As String = ""

            ' Zero means no batching, and whereSQL is not applied in this path.
            If maxItems = 0 Then
                'Get a list of the fields
                Dim fieldListStr As String = ""
                param = "f=getfieldlist&lcn=" & lcn & "&db=" & MoveFromDB & "&tblname=" & tblName & "&addUID=true"
                ' This request always goes through getAsyncDXData, even when localServer is True.
                fieldListStr = Await getAsyncDXData(param, Me._uploadURL)
                If Mid(fieldListStr, 1, 1) = "!" Then
                    Throw New System.Exception(fieldListStr)
                End If

                ' SELECT INTO creates the target table, named by fnULCase(tblName), from the
                ' returned field list.
                sql = "Select " & fieldListStr & " INTO [" & fnULCase(tblName) & "] IN '" & lcn & "\" & MoveToDB & "' FROM [" & tblName & "]"

                ' The request is an &-delimited query string, so "&" and "<" are sent as "^" and
                ' "`" to keep the SQL in one parameter.
                sql = sql.Replace("&", "^").Replace("<", "`")

                Param = "f=updatesql&sql=" & sql & "&lcn=" & lcn & "&db=" & MoveFromDB & "&serverip=&ownerlock=True"
                If Me.localServer Then
                    result = GetSTAFunction(param)
                Else
                    result = Await getAsyncDXData(param, Me._uploadURL)
                End If
                If Mid(result, 1, 1) = "!" Then
                    Throw New System.Exception(result)
                End If
                Return True
            Else
                'First Rebuild the UId field
                result = Await rebuildUID(lcn, MoveFromDB, tblName, False)
                If Mid(result, 1, 1) = "!" Then
                    Throw New System.Exception(result)
                End If

                'Now go through and create the database
                param = "f=getuidarray&db=" & lcn & "\" & MoveFromDB & "&tblName=" & tblName & "&maxItems=" & maxItems
                If Me.localServer Then
                    result = GetSTAFunction(param)
                Else
                    result = Await getAsyncDXData(param, Me._uploadURL)
                End If

                If Mid(result, 1, 1) = "!" Then
                    Throw New System.Exception(result)
                End If

                ' A "0,0" reply is treated as no boundaries, so it takes the single-call branch
                ' below.
                If result = "0,0" Then result = ""

                If result > "" Then
                    Dim itemArr As String() = result.Split(",")

                    Dim j As Integer = 0

                    Dim fromUID As String
                    Dim toUID As String
                    Dim createTable As Boolean
                    ' Each pass uses two consecutive boundaries. For example, "0,500,1000" gives
                    ' two calls: 0..500 and then 500..1000.
                    For i As Integer = 0 To itemArr.Length - 2

                        Await Task.Delay(100)
                        If j > 0 Then
                            RaiseEvent OptimiseDBEvent("Table:" & tblName & " : " & Str(j))
                        End If

                        fromUID = itemArr(i)
                        toUID = itemArr(i + 1)
                        createTable = False
                        ' Only the first batch asks for the target table to be created, and later
                        ' batches add to it.
                        If i = 0 Then createTable = True
                        param = "f=insertuidtabledata&lcn=" & lcn & "&fromdb=" & MoveFromDB & "&todb=" & MoveToDB & "&tablename=" & tblName
                        param &= "&wheresql=" & whereSQL & "&fromuid=" & fromUID & "&touid=" & toUID & "&createtable=" & createTable
                        If Me.localServer Then
                            ' The local path calls NetObj directly with the same arguments the
                            ' remote query string carries.
                            result = NetObj.insertUIDTableData(lcn, MoveFromDB, MoveToDB, tblName, whereSQL, fromUID, toUID, createTable)
                        Else
                            result = Await getAsyncDXData(param, Me._uploadURL)
                        End If
                        If Mid(result, 1, 1) = "!" Then
                            Throw New System.Exception(result)
                        End If
                        ' j counts maxItems per batch, so progress is an estimate, and the first
                        ' batch raises no count because j is still 0.
                        j += maxItems
                    Next
                Else
                    ' With no boundaries, one call with both uids at "0" and createTable True
                    ' still requests the target table.
                    Dim fromUID As String = "0"
                    Dim toUID As String = "0"
                    Dim createTable As Boolean = True
                    param = "f=insertuidtabledata&lcn=" & lcn & "&fromdb=" & MoveFromDB & "&todb=" & MoveToDB & "&tablename=" & tblName
                    param &= "&wheresql=" & whereSQL & "&fromuid=" & fromUID & "&touid=" & toUID & "&createtable=" & createTable
                    If Me.localServer Then
                        result = NetObj.insertUIDTableData(lcn, MoveFromDB, MoveToDB, tblName, whereSQL, fromUID, toUID, createTable)
                    Else
                        result = Await getAsyncDXData(param, Me._uploadURL)
                    End If
                    If Mid(result, 1, 1) = "!" Then
                        Throw New System.Exception(result)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            errorMessage = "!" & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies Product rows from MoveFromDB into RefPart in DBLocation\PbsRef.mdb, renaming columns
    ''' on the way. It runs in uid ranges from getuidarray and returns True, or False with
    ''' errorMessage set. Unlike OptimiseTransHistory, it does not rebuild indexes or create the
    ''' target table.
    ''' </summary>
    Public Async Function OptimisePriceHistory(ByVal tblName As String, ByVal MoveFromDB As String, ByVal MoveToDB As String, ByVal whereSQL As String, ByVal pcDB As String, ByVal pcFolder As String, ByVal maxItems As Integer) As Task(Of Boolean)
        Dim sql As String = ""

        Try
            RaiseEvent OptimiseDBEvent("Table:" & tblName)
            Dim lcn As String = Me.DBLocation & "\" & "optimise"
            Dim result As String = ""

            'Now go through and create the database
            param = "f=getuidarray&db=" & lcn & "\" & MoveFromDB & "&tblName=" & tblName & "&maxItems=" & maxItems
            If Me.localServer Then
                result = GetSTAFunction(param)
            Else
                result = Await getAsyncDXData(param, Me._uploadURL)
            End If

            If Mid(result, 1, 1) = "!" Then
                Throw New System.Exception(result)
            End If

            ' "0,0" counts as empty, so no batch runs and the method still returns True.
            If result = "0,0" Then result = ""

            If result > "" Then
                Dim itemArr As String() = result.Split(",")

                Dim j As Integer = 0

                For i As Integer = 0 To itemArr.Length - 2

                    Await Task.Delay(100)
                    ' The target file sits directly under DBLocation, not in the optimise folder.
                    ' SupplierCode is the fixed literal and DateUpdated is the run day.
                    sql = "Insert INTO RefPart IN '" & Me.DBLocation & "\PbsRef.mdb' SELECT Part, Descr as [Desc],GrpCode as [Group],SubGroup,BarCode,OEM"
                    sql &= ",Price1 as PriceA,Price2 as PriceB,Price3 as PriceC,Price4 as PriceD,Price5 as PriceE,Price6 as PriceF,LastCost as Cost"
                    sql &= ",PrefSupp as MfgCode,'DEL' as SupplierCode"
                    sql &= ",PriceLvl as DiscCode,Brand,Markup,UnitQty as PackSize,format(now, 'dd/MMM/yyyy') as DateUpdated "
                    sql &= " FROM Product"
                    ' whereSQL must carry its own WHERE keyword, because the uid range is joined
                    ' to it with And.
                    If whereSQL > "" Then
                        sql &= " " & whereSQL
                    End If

                    If j > 0 Then
                        RaiseEvent OptimiseDBEvent("Table:" & tblName & " : " & Str(j))
                    End If

                    ' With no whereSQL the range starts its own WHERE. Otherwise it is qualified
                    ' by tblName, for example "where X And Product.uid>0 And Product.uid <= 500".
                    ' The lower bound is exclusive and the upper bound inclusive, so consecutive
                    ' batches such as 0..500 and 500..1000 do not overlap.
                    If whereSQL = "" Then
                        sql &= "  where uid>" & itemArr(i) & " And uid <= " & itemArr(i + 1)
                    Else
                        sql &= " And " & tblName & ".uid>" & itemArr(i) & " And " & tblName & ".uid <= " & itemArr(i + 1)
                    End If

                    ' The "<=" in the range is also sent as "`=".
                    sql = sql.Replace("&", "^").Replace("<", "`")

                    Param = "f=updatesql&sql=" & sql & "&lcn=" & lcn & "&db=" & MoveFromDB & "&serverip=&ownerlock=true"
                    If Me.localServer Then
                        result = GetSTAFunction(param)
                    Else
                        result = Await getAsyncDXData(param, Me._uploadUrl)
                    End If
                    If Mid(result, 1, 1) = "!" Then
                        Throw New System.Exception(result)
                    End If

                    ' As in OptimiseTransHistory, progress assumes maxItems rows per batch.
                    j += maxItems
                Next
            End If

            Return True
        Catch ex As Exception
            errorMessage = "!" & ex.Message
            Return False
        End Try

    End Function
#End Region
End Class
