' Splits each eBay file-exchange response file in the order import folder into one pipe-delimited
' file per order number, logging progress to the order status box. SplitEbayOrderFile reads a
' response file, rewrites each line so that only field-separating commas become "|" and loads the
' fields into the table from CreateMultiEBAYOrdersDT. It then prefixes order numbers with "EB",
' fills repeated order lines from the line above and writes every run of rows with the same order
' number, headed by the first row, to its own file. convDataRowToString turns a row into the
' delimited text used for those files. Option Compare Text makes every string comparison in this
' file, including the order-number checks, case-insensitive.
Option Compare Text

Partial Public Class Pbs2WebNew
    Inherits UserControl

    ''' <summary>
    ''' Works on the import folder named in txtOrderImportLocation, and calls Application.DoEvents
    ''' after each log write so the status box repaints during the loop.
    ''' </summary>
    Sub SplitEbayOrderFile()

        Try
            Dim directoryName As String
            Dim fileArray() As String
            Dim sx As String = ""

            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Original"))

            ' The file list is taken once, so the eBay_ files written in this same folder during
            ' the loop are never picked up in this run.
            fileArray = System.IO.Directory.GetFiles(Trim(txtOrderImportLocation.Text))
            If fileArray.Length = 0 Then
                Exit Sub
            End If
            txtOrderStatus.Clear()
            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now.ToLongTimeString & vbCrLf)
            lblFileCount.Text = "Checking files for conversion: " & fileArray.Length & " Files"
            txtOrderStatus.AppendText(">>> " & lblFileCount.Text & vbCrLf)
            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
            Application.DoEvents()

            Dim filePath As String
            Dim quoteCount As Integer

            Dim orderCount As Integer = 0

            For Each filePath In fileArray

                directoryName = IO.Path.GetFileName(filePath)
                If LCase(Mid(directoryName, 1, 22)) = "fileexchange_response_" Then
                    txtOrderStatus.AppendText("# Converting: " & directoryName & vbCrLf)
                    Application.DoEvents()
                    ' The prefix ends in "_", so Split always yields at least three parts;
                    ' "fileexchange_response_123.csv" gives "123". String.Replace is
                    ' case-sensitive, so a ".CSV" ending would stay in the id.
                    Dim orderID As String = xtrim(directoryName.Split("_")(2).Replace(".csv", ""))

                    Dim fs As New System.IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim sr As System.IO.StreamReader

                    sr = New IO.StreamReader(fs)
                    Dim myList As New List(Of String)()

                    ' Lines are uppercased, so every value written out is in upper case.
                    Do While sr.Peek >= 0
                        myList.Add(UCase(sr.ReadLine()))
                    Loop
                    sr.Close()

                    Dim sourceDT As New DataTable
                    sourceDT = CreateMultiEBAYOrdersDT()

                    Dim drOld, drNew As DataRow

                    Dim order1 As String = ""
                    Dim newRow As DataRow

                    Dim Y As Integer
                    Dim commaArray As String = ""

                    Dim earchLineARRAY() As String

                    Dim k As Integer

                    Dim line As String

                    Dim repQuoteComma As String = ","",".ToString

                    Dim repQuoteCommaQuote As String = """,""".ToString
                    Dim repCommaQuote As String = """,".ToString
                    Dim repQuoteCommaSpace As String = ",""".ToString
                    Dim repSpaceComma As String = ", ".ToString
                    Dim repSpaceQuote As String = " ,".ToString
                    Dim repComma As String = ",".ToString

                    For Y = 0 To myList.Count - 1

                        commaArray = UCase(myList(Y))

                        quoteCount = 1

                        Dim myOrderList As New List(Of String)()

                        ' Quote positions are stored 1-based to match Mid, and in pairs each marks
                        ' the start and end of a quoted field.
                        For Each oneCHAR In commaArray
                            If oneCHAR = """" Then
                                myOrderList.Add(quoteCount)
                            End If
                            quoteCount = quoteCount + 1
                        Next

                        Dim myLinE As String = ""
                        Dim myLinE2 As String = ""

                        Dim match As Integer = 0


                        If myOrderList.Count > 0 Then

                            ' For A,"B,C",D the quotes sit at 3 and 7: the text before them is
                            ' "A,", the quoted part "B,C" becomes "B C", and Mid from 8 adds ",D",
                            ' giving A,B C,D with the inner comma no longer a separator.
                            myLinE2 = Mid(commaArray, 1, myOrderList(0) - 1)

                            For match = 0 To myOrderList.Count - 2 Step 2

                                myLinE = Mid(commaArray, myOrderList(match), (myOrderList(match + 1) - myOrderList(match)) + 1)
                                myLinE = myLinE.Replace(",", " ").Replace("""", "")
                                myLinE2 = myLinE2 & myLinE
                                If match = (myOrderList.Count - 2) Then
                                    myLinE2 = myLinE2 & Mid(commaArray, myOrderList(match + 1) + 1)

                                Else
                                    myLinE2 = myLinE2 & Mid(commaArray, myOrderList(match + 1) + 1, myOrderList(match + 2) - myOrderList(match + 1) - 1)
                                End If

                            Next
                            commaArray = myLinE2

                        End If

                        ' Existing tildes become spaces first, because "~" is used below as a
                        ' placeholder for commas that belong to the text.
                        commaArray = commaArray.Replace("~", " ")
                        commaArray = commaArray.Replace(repQuoteComma, "|")
                        commaArray = commaArray.Replace(repQuoteCommaQuote, "|")
                        commaArray = commaArray.Replace(repCommaQuote, "|")
                        commaArray = commaArray.Replace(repQuoteCommaSpace, "|")
                        ' A comma next to a space is held as "~", every other comma becomes "|",
                        ' then "~" turns back into ", "; so A, B,C ends as "A, B|C" with two
                        ' fields.
                        commaArray = commaArray.Replace(repSpaceComma, "~")
                        commaArray = commaArray.Replace(repSpaceQuote, "~")
                        commaArray = commaArray.Replace(repComma, "|")
                        commaArray = commaArray.Replace("~", ", ")
                        commaArray = commaArray.Replace("""", "")

                        ' Comparison with Nothing treats it as an empty string, so blank lines add
                        ' no row.
                        If commaArray > Nothing Then

                            earchLineARRAY = commaArray.Split("|")

                            newRow = sourceDT.NewRow()


                            For k = 0 To (earchLineARRAY.Length - 1)
                                ' Fields beyond the table's column count are dropped, and columns
                                ' with no field keep their default value.
                                If k < newRow.ItemArray.Length Then
                                    newRow(k) = xtrim(earchLineARRAY(k))

                                End If
                            Next

                            sourceDT.Rows.Add(newRow)

                        End If


                    Next

                    Dim fix As Integer

                    ' Row 0 is the header line and keeps its text, while every data row gets the
                    ' "EB" prefix on its order number.
                    For fix = 1 To sourceDT.Rows.Count - 1

                        sourceDT.Rows(fix).Item(0) = "EB" & sourceDT.Rows(fix).Item(0)
                    Next

                    Dim backOrder As String = ""
                    Dim x2 As Integer

                    'THIS recreates NON UNIQUE FIELDS
                    For x2 = 1 To sourceDT.Rows.Count - 1
                        drOld = sourceDT.Rows(x2)

                        ' When a row has the same order number as the row above, it takes that
                        ' row's buyer and order columns. The row above was filled the same way, so
                        ' the values carry down a whole group of lines.
                        If backOrder = xtrim(drOld(0)) Then


                            drNew = sourceDT.Rows(x2 - 1)
                            drOld(1) = xtrim(drNew(1))
                            drOld(2) = xtrim(drNew(2))
                            drOld(3) = xtrim(drNew(3))
                            drOld(4) = xtrim(drNew(4))
                            drOld(5) = xtrim(drNew(5))
                            drOld(6) = xtrim(drNew(6))
                            drOld(7) = xtrim(drNew(7))
                            drOld(8) = xtrim(drNew(8))
                            drOld(9) = xtrim(drNew(9))
                            drOld(10) = xtrim(drNew(10))
                            drOld(17) = xtrim(drNew(17))
                            drOld(18) = xtrim(drNew(18))
                            drOld(19) = xtrim(drNew(19))
                            drOld(20) = xtrim(drNew(20))
                            drOld(21) = xtrim(drNew(21))
                            drOld(22) = xtrim(drNew(22))
                            drOld(24) = xtrim(drNew(24))
                            drOld(25) = xtrim(drNew(25))
                            drOld(26) = xtrim(drNew(26))
                            drOld(27) = xtrim(drNew(27))

                            line = convDataRowToString(drOld, "|")

                            line = line
                        End If
                        backOrder = xtrim(drOld(0))

                    Next

                    'build the lines for writing
                    backOrder = ""

                    order1 = ""
                    ' Rows are grouped by consecutive order number only, so lines of one order
                    ' split by another order produce the same file name twice, and the later write
                    ' replaces the earlier one.
                    For x2 = 1 To sourceDT.Rows.Count - 1
                        drOld = sourceDT.Rows(x2)
                        ' Each file starts with the header row. The trailing vbCrLf plus WriteLine
                        ' leaves a blank line at the end of each file.
                        If xtrim(order1) = "" Then
                            order1 = convDataRowToString(sourceDT.Rows(0), "|") & vbCrLf
                        End If
                        If (backOrder = xtrim(drOld(0)) Or backOrder = "") Then
                            order1 = order1 & convDataRowToString(drOld, "|") & vbCrLf
                            backOrder = xtrim(drOld(0))

                        Else

                            ' On an order-number change the group collected so far is written;
                            ' FileMode.Create replaces any file with the same name.
                            Dim fsx As New System.IO.FileStream(xtrim(txtOrderImportLocation.Text) & "\eBay_" & orderID & "_" & backOrder & ".csv", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                            Dim swx As System.IO.StreamWriter
                            swx = New IO.StreamWriter(fsx)
                            swx.WriteLine(order1)
                            swx.Close()

                            txtOrderStatus.AppendText(">>> Created: eBay_" & orderID & "_" & backOrder & ".csv" & vbCrLf)

                            Application.DoEvents()

                            order1 = ""
                            ' Stepping x2 back makes the loop process the current row again. By
                            ' then order1 is empty and backOrder is set to this row's number, so
                            ' the row starts the next group.
                            x2 = x2 - 1
                        End If

                        ' The last row's group has no following change to trigger a write, so it
                        ' is flushed here. With only the header row the loop never runs and no
                        ' file is written.
                        If x2 = sourceDT.Rows.Count - 1 Then

                            Dim fsx3 As New System.IO.FileStream(xtrim(txtOrderImportLocation.Text) & "\eBay_" & orderID & "_" & backOrder & ".csv", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                            Dim swx3 As System.IO.StreamWriter
                            swx3 = New IO.StreamWriter(fsx3)
                            swx3.WriteLine(order1)
                            swx3.Close()

                            txtOrderStatus.AppendText(">>> Created: eBay_" & orderID & "_" & backOrder & ".csv" & vbCrLf)

                            Application.DoEvents()


                        End If
                        backOrder = xtrim(drOld(0))

                    Next

                    ' Called with the source path only after all its order files have been
                    ' written.
                    fileOrderAway(filePath, "#E")

                    txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                    Application.DoEvents()

                End If

            Next

        Catch ex As Exception
            ' Any error ends the whole run, so the remaining files in the list are not processed.
            MsgBox(ex.Message, vbExclamation)
        End Try
    End Sub


    ''' <summary>
    ''' Each column value is followed by the delimiter, so a row of "A" and "B" gives "A|B|" with a
    ''' trailing delimiter.
    ''' </summary>
    Function convDataRowToString(ByVal dr As DataRow, ByVal delim As String) As String

        Dim i As Integer
        Dim returnString As String = ""

        For i = 0 To (dr.Table.Columns.Count - 1)

            returnString = returnString & xtrim(dr(i)) & delim
        Next
        Return returnString
    End Function

End Class
