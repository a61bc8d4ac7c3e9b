' Starts up an order-import control and, on request, imports order files from a folder into the
' database. StartLogin must run first: it reads the database folder and server from parentParams,
' loads settings and the GL code list, reads the settings row and creates the export and import
' folders. The import button then lists the import folder and passes each file to an importer
' chosen by the order definition. A table name that starts with "!" reports each outcome, the file
' is moved by outcome code, and a summary is written to the status box. Option Compare Text makes
' every string "=" and "<>" in this file ignore case.
Option Compare Text

Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    Public Sub StartLogin()

        ' Both calls stop the timer, so it cannot fire while startup runs.
        Timer1.Enabled = False
        Timer1.Stop()
        ' Index 0 is the no-choice entry, which the import button refuses, so the user must pick a
        ' definition after startup.
        cboOrderDef.SelectedIndex = 0

        Try

            ' parentParams is split on "~": part 1 is the database folder and part 2 is the
            ' server. If there are fewer parts, the index error goes to the Catch below.
            DBLcn = parentParams.Split("~")(1)
            serverIP = parentParams.Split("~")(2)


            ' The Catch does not rethrow, so the default cursor is put back after the Try even
            ' when startup fails.
            Cursor = Cursors.WaitCursor

            pbsDB = DBLcn & "\pbs.mdb"
            Dim mySet As New DataSet
            Dim sql As String

            sql = "Select info.name, gstincprice, posfreightincgst, taxrateg, salesctrl, CsgnYn, CsgnWH, Activated999 from info, pbsinfo, businfo, glinfo"

            ' The data call signals failure by a DataSetName that starts with "!". That name is
            ' thrown so the Catch shows it as the message.
            mySet = NetObj.GetPBSDataDS(sql, DBLcn, "pbs.mdb", 0, True, serverIP, "", False, "")
            If Mid(mySet.DataSetName, 1, 1) = "!" Then
                Throw New Exception(mySet.DataSetName)
            End If
            ' Copy gives infoDT its own structure and rows, apart from mySet. Only row 0 is read
            ' below.
            Dim infoDT As DataTable = mySet.Tables(0).Copy

            ' With no settings row, none of the fields below can be read, so startup stops here.
            If infoDT.Rows.Count = 0 Then
                Throw New Exception("Cannot read Info Table ...")
            End If

            sql = "Select GLCode from GLedger"
            dsGLCodes = NetObj.GetPBSDataDS(sql, DBLcn, "pbs.mdb", 0, True, serverIP, "", False, "")
            If Mid(dsGLCodes.DataSetName, 1, 1) = "!" Then
                Throw New Exception("GLCodes: " & dsGLCodes.DataSetName)
            End If

            ' Making GLCode the primary key allows keyed lookups on this table. Duplicate GLCode
            ' values would throw here, and the Catch would report it.
            Dim Keys(0) As DataColumn
            Keys(0) = dsGLCodes.Tables(0).Columns("GLCode")
            dsGLCodes.Tables(0).PrimaryKey = Keys

            ' Runs before the folder checks below, which read the location text boxes as they
            ' stand after this call.
            readiniFile()

            gstInc = infoDT.Rows(0).Item("gstincprice")
            FreightGstInc = infoDT.Rows(0).Item("posfreightincgst")
            ' Appending "" turns a DBNull into an empty string before Val or Trim. Val gives 0 for
            ' an empty or non-numeric rate.
            GSTRate = Val(infoDT.Rows(0).Item("taxRateG") & "")
            GLSalesCtrl = Trim(infoDT.Rows(0).Item("salesctrl") & "")
            csgnActive = Trim(infoDT.Rows(0).Item("CsgnYn") & "")
            PrimaryArea = Trim(infoDT.Rows(0).Item("CsgnWH") & "")
            isSplit = Trim(infoDT.Rows(0).Item("Activated999") & "")

            ' Each import subfolder is checked from the parent down (Error before
            ' Error\BadFormat), so the outcome folders exist before any file is moved.
            checkExportDirectories("C:\WebExport")
            checkExportDirectories(Trim(txtProdExportLocation.Text))
            checkExportDirectories(Trim(txtCustExportLocation.Text))
            checkExportDirectories(Trim(txtOrderImportLocation.Text))
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\History"))

            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error"))
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\BadFormat"))
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\Duplicate"))
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\TooOld"))
            checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\Deleted"))

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            lblStatus.Text = ex.Message
        End Try

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Saves the settings and then the log. It has no Handles clause, so it runs only where it is
    ''' attached elsewhere.
    ''' </summary>
    Public Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs)


        storeiniFile()
        saveLogFile()

    End Sub

    ''' <summary>
    ''' Checks the definition and folder, lets some definitions prepare their files, asks for
    ''' confirmation, then imports each file in turn. Each file is counted by outcome and moved, and
    ''' a summary and the log are written at the end.
    ''' </summary>
    Private Sub btnImportOrders_Click(sender As Object, e As EventArgs) Handles btnImportOrders.Click

        Try
            txtOrderStatus.Clear()

            ' An index of 0 (no choice) or -1 opens the list for the user and imports nothing.
            If cboOrderDef.SelectedIndex <= 0 Then
                cboOrderDef.DroppedDown = True
                Exit Try
            End If

            If Trim(txtOrderImportLocation.Text & "") = "" Then
                MsgBox("Set Orders folder first...", MsgBoxStyle.Exclamation)
                txtOrderImportLocation.Select()
                Exit Try
            End If

            ' The split steps run before the folder is listed below, so the listing includes any
            ' files they write.
            If LCase(cboOrderDef.Text) = "ebay" Then
                SplitEbayOrderFile()
            End If

            ' The two postal tables are created fresh only for these three definitions. The
            ' exports after the loop read their rows.
            If LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "4wdweb" Or LCase(cboOrderDef.Text) = "netoman" Then
                postalDT_AP = CreatePostalDT_AusPost()
                postalDT_FW = CreatePostalDT_Fastways()
            End If

            If LCase(cboOrderDef.Text) = "neto" Then
                ' Files are split only when the download reports True. Either way, the import goes
                ' on with whatever files are in the folder.
                If downloadFTPOrders() = True Then
                    SplitNetoOrderFile()
                End If
            End If

            If LCase(cboOrderDef.Text) = "netoman" Then
                SplitNetoOrderFile()
            End If

            If LCase(cboOrderDef.Text) = "channeladvisor" Then
                SplitChanneladVisorOrderFile()
            End If


            Dim myString As String

            addNewParts = ""
            myString = ""

            Dim SuccessImports As Integer = 0
            Dim ExistingOrders As Integer = 0
            Dim TooOldOrders As Integer = 0
            Dim ErrorOrders As Integer = 0
            Dim BadFormatOrders As Integer = 0

            ' GetFiles lists only the top level of the folder. Files already moved into History or
            ' Error subfolders are not picked up again.
            Dim folderHolder As String() = Directory.GetFiles(Trim(txtOrderImportLocation.Text))

            If folderHolder.Length = 0 Then
                MsgBox("No Orders to import...", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            ' The count in this prompt comes from the first listing. The folder is listed again
            ' below, after the folder checks, so the loop count can differ.
            Dim response = MsgBox("       Import " & folderHolder.Length & " Orders?", MsgBoxStyle.YesNo)
            If response = MsgBoxResult.No Then
                Exit Try
            Else
                ' DoEvents here and in the loop keeps the form responsive, so a Stop click can set
                ' StopOrderProcess while files are being processed.
                btnStopProcess.Enabled = True
                btnImportOrders.Enabled = False
                Application.DoEvents()

                StopOrderProcess = False

                LoadingWaiting()

                checkExportDirectories(Trim(txtOrderImportLocation.Text))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\History"))

                ' For the other definitions the box is cleared again. For this one it keeps any
                ' text added after the first clear, such as output from the split step.
                If LCase(cboOrderDef.Text) <> "ebay" Then txtOrderStatus.Clear()

                txtOrderStatus.AppendText("########### Start Import Process - " + Now().ToLongTimeString + vbCrLf)
                txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)

                Application.DoEvents()

                Dim OrdersProcessed As Integer = 0

                folderHolder = Directory.GetFiles(Trim(txtOrderImportLocation.Text))
                lblFileCount.Text = "Total Files: " & folderHolder.Length
                Application.DoEvents()

                For Each OrderFile As String In folderHolder

                    ' The stop flag is checked only between files, so the current file always
                    ' finishes. Exit Try skips the postal exports, the summary and saveLogFile.
                    If StopOrderProcess = True Then
                        txtOrderStatus.AppendText(" ###### ! ABORTED IMPORT PROCESS ! ######" & vbCrLf)
                        txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                        Exit Try
                    End If

                    Dim orderName As String = Path.GetFileName(OrderFile)

                    ' A file whose name starts with the 22 characters "fileexchange_response_" (in
                    ' any case) is skipped entirely: it is not counted, imported or moved.
                    If LCase(Mid(orderName, 1, 22)) <> "fileexchange_response_" Then

                        txtOrderStatus.AppendText("  - Reading File: " & orderName & vbCrLf)
                        Application.DoEvents()

                        ' Reset empties UpdateOrderDS and drops the tables added on the last pass.
                        ' The three tables are then rebuilt, because a DataTable can belong to
                        ' only one DataSet and each order needs empty tables.
                        UpdateOrderDS.Reset()
                        PbstransDT.Reset()
                        StktransDT.Reset()
                        CustomerDT.Reset()

                        PbstransDT = CreatePbstransDT()
                        StktransDT = CreateStktransDT()
                        CustomerDT = CreateCustomerDT()

                        ' Each importer fills PbstransDT, StktransDT and CustomerDT from the file.
                        ' It reports a rejected order through PbstransDT.TableName, which is
                        ' checked below.
                        If LCase(cboOrderDef.SelectedIndex) > 0 Then
                            If LCase(cboOrderDef.Text) = "ebay" Then importeBayOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "neto" Then importNetoOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "netoman" Then importNetoOrderAlternateMethod(OrderFile)
                            If LCase(cboOrderDef.Text) = "4wdweb" Then import4WDOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "fsweb" Then importFSWebOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "magneto" Or LCase(cboOrderDef.Text) = "magento" Then importMagnetoOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "foxweb" Then importFoxWebOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "oapweb" Then importISWOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "tbweb" Then importToolBarnOrder(OrderFile)
                            If LCase(cboOrderDef.Text) = "channeladvisor" Then importChannelAdvisorOrder(OrderFile)

                            OrdersProcessed += 1
                            lblFileCount.Text = "Orders Processed: " & OrdersProcessed & " / " & folderHolder.Length
                            Application.DoEvents()
                        Else
                            MsgBox("Order Def not Valid...", MsgBoxStyle.Exclamation)
                            cboOrderDef.DroppedDown = True
                            Exit Try
                        End If

                        Dim moveFileDir As String = ""

                        ' A name that starts with "!" means the order was rejected. Each known
                        ' reason gets a move code: "!Order Exists" gets "#1", "!Before Date Range"
                        ' gets "#2" and "!Format Incorrect" gets "#3". Any other "!" name counts
                        ' nowhere and is passed on with an empty code.
                        If Mid(PbstransDT.TableName, 1, 1) = "!" Then

                            Dim dtype As String = "ORDER"
                            ' dtype changes only the wording of the messages, not how the file is
                            ' handled.
                            If pnlTransType.Visible = True Then
                                If radInvoice.Checked = True Then
                                    dtype = "INVOICE"
                                End If
                            End If

                            If PbstransDT.TableName = "!Order Exists" Then
                                txtOrderStatus.AppendText(" ###### ! " & dtype & " ALREADY PROCESSED ######" & vbCrLf)
                                ExistingOrders += 1
                                moveFileDir = "#1"
                            End If

                            ' Both branches add to the same counter and use code "#2". They differ
                            ' only in the text.
                            If PbstransDT.TableName = "!Before Date Range" Then
                                If LCase(cboOrderDef.Text) = "neto" Then
                                    txtOrderStatus.AppendText(" ###### ! " & dtype & " - OUTSIDE DATE RANGE ######" & vbCrLf)
                                    TooOldOrders += 1
                                    moveFileDir = "#2"
                                Else
                                    txtOrderStatus.AppendText(" ###### ! OLD " & dtype & " - CREATED BEFORE ABOVE DATE ######" & vbCrLf)
                                    TooOldOrders += 1
                                    moveFileDir = "#2"
                                End If
                            End If

                            If PbstransDT.TableName = "!Format Incorrect" Then
                                txtOrderStatus.AppendText(" ###### ! FORMAT NOT VALID ######" & vbCrLf)
                                BadFormatOrders += 1
                                moveFileDir = "#3"
                            End If

                            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)

                            fileOrderAway(OrderFile, moveFileDir)

                        Else

                            ' The filled tables are bundled so the order import and the alternates
                            ' check receive the order as one DataSet.
                            UpdateOrderDS.Tables.Add(PbstransDT)
                            UpdateOrderDS.Tables.Add(StktransDT)
                            UpdateOrderDS.DataSetName = "UpdateOrders"

                            Dim packslipNum As String = ""

                            ' The invoice path is taken only when the transaction-type panel is
                            ' shown and Invoice is checked. Each invoice importer returns a
                            ' number, or text that starts with "!" on failure.
                            If pnlTransType.Visible = True And radInvoice.Checked = True Then
                                If UCase(cboOrderDef.Text) = "NETO" Then packslipNum = importNetoInvoice()
                                If UCase(cboOrderDef.Text) = "NETOMAN" Then packslipNum = importNetoInvoice()
                                If UCase(cboOrderDef.Text) = "OAPWEB" Then packslipNum = importISWInvoice()
                                If UCase(cboOrderDef.Text) = "TBWEB" Then packslipNum = importToolBarnInvoice()
                                If UCase(cboOrderDef.Text) = "4WDWEB" Then packslipNum = import4WDInvoice()
                                If UCase(cboOrderDef.Text) = "MAGNETO" Or UCase(cboOrderDef.Text) = "MAGENTO" Then packslipNum = importMagnetoInvoice()
                                If UCase(cboOrderDef.Text) = "CHANNELADVISOR" Then packslipNum = importChannelAdvisorInvoice()
                            Else

                                ' The alternates check looks at the bundled order before it is
                                ' imported.
                                If chkAlternates.Checked = True Then checkProductsExist(UpdateOrderDS)

                                packslipNum = importCustomerOrderDX()

                            End If


                            ' On an error the file is not moved, so it stays in the import folder
                            ' for the next run. Cancel stops the run, and OK moves on to the next
                            ' file.
                            If Mid(packslipNum, 1, 1) = "!" Then
                                txtOrderStatus.AppendText(" > ###### ! - ERROR IMPORTING - ! ###### " + packslipNum + vbCrLf)
                                txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                                ErrorOrders += 1
                                Dim response2 = MsgBox("Update Error: " & packslipNum, MsgBoxStyle.OkCancel)
                                If response2 = MsgBoxResult.Cancel Then
                                    txtOrderStatus.AppendText(" ###### ! ABORTED IMPORT PROCESS ! ######" & vbCrLf)
                                    txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                                    Exit Try
                                Else
                                    Continue For
                                End If
                            End If

                            Dim NumberType As String = "PackSlip No: "
                            If pnlTransType.Visible = True Then
                                If radInvoice.Checked = True Then NumberType = "Invoice No: "
                            End If

                            txtOrderStatus.AppendText(" >>> Imported Successfully - " & NumberType & packslipNum & vbCrLf)
                            txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf)
                            SuccessImports += 1

                            ' "#0" is the move code for a successful import, as opposed to the
                            ' reject codes above.
                            fileOrderAway(OrderFile, "#0")

                        End If
                    End If
                Next

                ' Postal files are exported once after the loop, from the rows gathered across all
                ' imported orders.
                If (LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "4wdweb" Or LCase(cboOrderDef.Text) = "netoman") And postalDT_AP.Rows.Count > 0 Then
                    exportPostalCSV()
                End If

                If (LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "netoman") And postalDT_FW.Rows.Count > 0 Then
                    exportFastWaysXLS()
                End If

                If folderHolder.Length = 0 Then txtOrderStatus.AppendText("************* No Files found!" & vbCrLf)

                Dim newPartsText As String = ""
                Dim newPartCount As Integer = 0

                ' Importers append to addNewParts as a comma-separated list. For example, "A1, B2,
                ' " has length 8, so Mid(s, 7, 2) is ", " and the text is cut to "A1, B2".
                ' Splitting on "," then gives a count of 2.
                If addNewParts.Length > 1 Then

                    If Mid(addNewParts, addNewParts.Length - 1, 2) = ", " Then addNewParts = Mid(addNewParts, 1, addNewParts.Length - 2)

                    If InStr(addNewParts, ",") > 0 Then
                        newPartCount = addNewParts.Split(",").Length
                    Else
                        newPartCount = 1
                    End If

                End If

                txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------" & vbCrLf & vbCrLf)
                txtOrderStatus.AppendText("########### Finished Processing " & OrdersProcessed & " Orders - " + Now().ToLongTimeString + vbCrLf)
                txtOrderStatus.AppendText(vbCrLf)
                txtOrderStatus.AppendText("         >>>>>             SUCCESSFUL :   " & SuccessImports & vbCrLf)
                txtOrderStatus.AppendText(vbCrLf)
                txtOrderStatus.AppendText("         >>>>>             ALREADY EXISTED :  " & ExistingOrders & vbCrLf)
                txtOrderStatus.AppendText(vbCrLf)
                If LCase(cboOrderDef.Text) = "neto" Then
                    txtOrderStatus.AppendText("         >>>>>             OUTSIDE DATE RANGE :  " & TooOldOrders & vbCrLf)
                Else
                    txtOrderStatus.AppendText("         >>>>>             BEFORE CREATE DATE :  " & TooOldOrders & vbCrLf)
                End If
                txtOrderStatus.AppendText(vbCrLf)
                txtOrderStatus.AppendText("         >>>>>             FORMAT INCORRECT :  " & BadFormatOrders & vbCrLf)
                txtOrderStatus.AppendText(vbCrLf)
                txtOrderStatus.AppendText("         >>>>>             ERROR PROCESSING :  " & ErrorOrders & vbCrLf)
                txtOrderStatus.AppendText(vbCrLf)
                txtOrderStatus.AppendText("         >>>>>             ADD NEW PARTS :  " & newPartCount & vbCrLf)
                ' The commas are replaced only for display, after the count above has been taken.
                If addNewParts.Length > 0 Then
                    addNewParts = addNewParts.Replace(",", " | ")
                    txtOrderStatus.AppendText(" *****  " & addNewParts & "  *****" & vbCrLf)
                    txtOrderStatus.AppendText(vbCrLf)
                End If
                txtOrderStatus.AppendText("-------------------------------------------------------------------------------------------")

                ' The log is saved only when the run reaches the end. Runs that are aborted or
                ' fail skip it, leaving it to the close handler.
                saveLogFile()

            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

        ' This runs on every path out of the Try, so the Stop button is disabled and Import is
        ' enabled again after an abort, an error or normal completion.
        btnStopProcess.Enabled = False
        btnImportOrders.Enabled = True
        LoadingFinished()

    End Sub

End Class
