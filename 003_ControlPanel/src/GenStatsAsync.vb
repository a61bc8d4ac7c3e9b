''' <summary>
''' Generates customer, supplier, product and order statistics in batches. It either calls the
''' statistics generator in-process against a database location or, when a server address is set,
''' sends the same request to that server as a query string. Each public method first counts the
''' rows to process, then runs one or two paging loops. Every call in a loop returns the key to
''' continue from, an empty string when finished, or a message starting with "!" on failure.
''' Progress goes out through GenStatsEvent as "section:kind:value" strings, and the methods share
''' their paging and result fields, so an instance should run one method at a time.
''' </summary>
Public Class GenStatsAsync
    ''' <summary>
    ''' Handlers receive one colon-separated status string. RaiseEvent is synchronous, so handlers
    ''' run on whichever thread called the generating method.
    ''' </summary>
    Delegate Sub GenStatsEventEventHandler(ByVal Status As String)
    Public Event GenStatsEvent As GenStatsEventEventHandler

    ''' <summary>
    ''' Database location passed to every local call and sent as the lcn parameter in remote
    ''' requests.
    ''' </summary>
    Dim _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    ''' <summary>
    ''' An empty address selects the local in-process calls; any other value sends each step to that
    ''' server instead.
    ''' </summary>
    Dim _serverIP As String
    Public Property serverIP() As String
        Get
            Return _serverIP
        End Get
        Set(ByVal value As String)
            _serverIP = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the last batch reply. It is shared across all methods like the other fields below,
    ''' which is why runs on one instance must not overlap.
    ''' </summary>
    Dim result As String
    Dim dsResult As DataSet
    Dim sql As String
    ''' <summary>
    ''' Row totals from the count queries set the progress maximum and the final value. Increments
    ''' count whole batches, so the running total can pass the count on the last batch.
    ''' </summary>
    Dim customerCount, supplierCount, productCount, orderCount As Integer
    ''' <summary>
    ''' Batch size for each generator call, 100 by default.
    ''' </summary>
    Dim _maxItems As Integer = 100
    Dim fromItem, toItem As String
    ''' <summary>
    ''' Exposed as Double but stored as Integer. CInt rounds to the nearest integer and sends halves
    ''' to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Property maxItems() As Double
        Get
            Return _maxItems
        End Get
        Set(ByVal value As Double)
            _maxItems = CInt(value)
        End Set
    End Property
    ''' <summary>
    ''' Read only at the start of each batch, so a batch in progress always finishes before a cancel
    ''' takes effect. Nothing in this class clears it, so the caller must reset it before starting
    ''' another run.
    ''' </summary>
    Dim _cancelProcess As Boolean
    Public Property cancelProcess() As Boolean
        Get
            Return _cancelProcess
        End Get
        Set(ByVal value As Boolean)
            _cancelProcess = value
        End Set
    End Property
    ''' <summary>
    ''' When False, the area phases of the product and order methods are skipped but still reported
    ''' as completed.
    ''' </summary>
    Dim _csgnYN As Boolean
    Public Property csgnYN() As Boolean
        Get
            Return _csgnYN
        End Get
        Set(ByVal value As Boolean)
            _csgnYN = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to every generator call; remote requests send it as the np parameter in its
    ''' Boolean text form, True or False.
    ''' </summary>
    Dim _newPeriod As Boolean
    Public Property newPeriod() As Boolean
        Get
            Return _newPeriod
        End Get
        Set(ByVal value As Boolean)
            _newPeriod = value
        End Set
    End Property

    ''' <summary>
    ''' Makes a value fit inside the query string by swapping &amp; for ^ and &lt; for `, so an
    ''' &amp; in SQL or in a resume key cannot split a parameter. For example, "a&amp;b&lt;c" is
    ''' sent as "a^b`c", and other characters pass through unchanged.
    ''' </summary>
    Private Function fnWeb(ByVal s As String) As String
        s = s.Replace("&", "^")
        s = s.Replace("<", "`")
        Return s
    End Function

    ''' <summary>
    ''' Runs customer balances to completion and then customer statistics, both paged from the first
    ''' customer key. Errors from either phase, including a failed count, are caught and reported
    ''' under customerstatistics.
    ''' </summary>
    Public Sub generateCustomerStatistics()
        Try
            Dim g As New PeachOnlineServer.GenerateStatistics
            Dim server As New PeachOnlineServer.PeachOnlineServer
            ' toItem stays empty for the whole run; only fromItem advances from batch to batch.
            fromItem = ""
            toItem = ""

            'get count of customers
            Dim sURLstring As String
            ' Counts only rows whose code is greater than the empty string, so rows with blank
            ' codes are left out of the maximum.
            sql = "select count(custcode) as cnt from customer where custcode > ''"
            If _serverIP = "" Then
                dsResult = server.GetPBSData(sql, "Customer", _dbLocation)
            Else
                ' Remote form of the same count query. The SQL is escaped with fnWeb, while the
                ' location is appended as it is.
                sURLstring = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & _dbLocation & "&db=pbs.mdb"
                dsResult = server.getServerData(_serverIP, sURLstring)
            End If
            ' Both paths signal failure with a data set whose name starts with "!", and that name
            ' becomes the exception message.
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then Throw New Exception(dsResult.DataSetName)
            ' Reads the single count row; the value sets the progress maximum for both phases.
            customerCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            ' Str puts a leading space before non-negative numbers, so a count of 250 yields
            ' "customerbalances:maximum: 250".
            RaiseEvent GenStatsEvent("customerbalances:maximum:" & Str(customerCount))
            RaiseEvent GenStatsEvent("customerbalances:value:0")
            ' Each pass processes at most _maxItems rows from fromItem on. With 250 customers and
            ' batches of 100, the replies would be a key, another key, then empty: two increments
            ' of 100 and then a final value of 250.
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("customerbalances:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateCustomerBalances(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    ' Same request as the local branch, sent through getServerDataDX, with
                    ' currdate left empty like the local call's last argument.
                    sURLstring = "f=generatecustomerbalances&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                ' A reply starting with "!" is an error message. Throwing it ends both phases and
                ' reaches the catch below.
                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                ' An empty reply means no rows remain. The bar is then set to the full count
                ' rather than to the summed increments.
                If result = "" Then
                    RaiseEvent GenStatsEvent("customerbalances:value:" & Str(customerCount))
                    Exit Do
                Else
                    ' Progress advances by the batch size, not by the number of rows the batch
                    ' actually handled.
                    RaiseEvent GenStatsEvent("customerbalances:increment:" & Str(_maxItems))
                    ' The reply is the key to resume from on the next pass.
                    fromItem = result
                End If
            Loop

            ' Resets progress to zero for the second phase. No new maximum is sent, so the
            ' customer count is reused.
            RaiseEvent GenStatsEvent("customerstatistics:value:0")
            ' Clears the resume key so the statistics phase starts again from the first customer.
            fromItem = ""
            toItem = ""
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("customerstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateCustomerStatistics(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generatecustomerstatistics&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("customerstatistics:value:" & Str(customerCount))
                    ' Only this phase reports completed; the balances phase ends silently after
                    ' setting its value.
                    RaiseEvent GenStatsEvent("customerstatistics:completed:")
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("customerstatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop
        Catch ex As Exception
            ' A cancel leaves through Exit Sub and raises no error. Any other failure, such as a
            ' missing count row or a bad reply, lands here with the exception text.
            RaiseEvent GenStatsEvent("customerstatistics:error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same two-phase pattern as customers, applied to suppliers: balances first, then statistics,
    ''' with the supplier count as the maximum.
    ''' </summary>
    Public Sub generateSupplierStatistics()
        Try
            Dim g As New PeachOnlineServer.GenerateStatistics
            Dim server As New PeachOnlineServer.PeachOnlineServer
            fromItem = ""
            toItem = ""

            'get count of suppliers
            Dim sURLstring As String
            ' Supplier codes greater than the empty string are counted, so blank codes do not add
            ' to the maximum.
            sql = "select count(suppcode) as cnt from supplier where suppcode > ''"
            If _serverIP = "" Then
                dsResult = server.GetPBSData(sql, "supplier", _dbLocation)
            Else
                sURLstring = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & _dbLocation & "&db=pbs.mdb"
                dsResult = server.getServerData(_serverIP, sURLstring)
            End If
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then Throw New Exception(dsResult.DataSetName)
            supplierCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            RaiseEvent GenStatsEvent("supplierbalances:maximum:" & Str(supplierCount))
            RaiseEvent GenStatsEvent("supplierbalances:value:0")
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("supplierbalances:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateSupplierBalances(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generatesupplierbalances&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                ' An error reply here also skips the statistics phase and is reported under
                ' supplierstatistics.
                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("supplierbalances:value:" & Str(supplierCount))
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("supplierbalances:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop

            RaiseEvent GenStatsEvent("supplierstatistics:value:0")
            fromItem = ""
            toItem = ""
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("supplierstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateSupplierStatistics(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generatesupplierstatistics&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("supplierstatistics:value:" & Str(supplierCount))
                    RaiseEvent GenStatsEvent("supplierstatistics:completed:")
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("supplierstatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop
        Catch ex As Exception
            RaiseEvent GenStatsEvent("supplierstatistics:error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs product statistics, then product area statistics only when _csgnYN is True, with both
    ''' phases sized by the product count. Errors in either phase are reported under
    ''' productstatistics.
    ''' </summary>
    Public Sub generateProductStatistics()
        Try
            Dim g As New PeachOnlineServer.GenerateStatistics
            Dim server As New PeachOnlineServer.PeachOnlineServer
            fromItem = ""
            toItem = ""

            'get count of products
            Dim sURLstring As String
            sql = "select count(part) as cnt from product where part > ''"
            If _serverIP = "" Then
                dsResult = server.GetPBSData(sql, "product", _dbLocation)
            Else
                sURLstring = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & _dbLocation & "&db=pbs.mdb"
                dsResult = server.getServerData(_serverIP, sURLstring)
            End If
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then Throw New Exception(dsResult.DataSetName)
            productCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            RaiseEvent GenStatsEvent("productstatistics:maximum:" & Str(productCount))
            RaiseEvent GenStatsEvent("productstatistics:value:0")
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("productstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateProductStatistics(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generateproductstatistics&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("productstatistics:value:" & Str(productCount))
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("productstatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop

            ' Resets the productstatistics bar, while the following phase reports its progress
            ' under productareastatistics.
            RaiseEvent GenStatsEvent("productstatistics:value:0")
            fromItem = ""
            toItem = ""
            Do
                ' Checked before cancel, so with _csgnYN False the phase reports completed at
                ' once, even if a cancel was requested.
                If Not _csgnYN Then
                    RaiseEvent GenStatsEvent("productareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("productareastatistics:completed:")
                    Exit Do
                End If

                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("productareastatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateProductAreaStatistics(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generateproductareastatistics&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("productareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("productareastatistics:completed:")
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("productareastatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop
        Catch ex As Exception
            ' Also catches failures from the area phase, which have no error label of their own.
            RaiseEvent GenStatsEvent("productstatistics:error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Pages order figures by product: the maximum comes from the product count. As in the product
    ''' method, the area phase runs only when _csgnYN is True.
    ''' </summary>
    Public Sub generateOrderStatistics()
        Try
            Dim g As New PeachOnlineServer.GenerateStatistics
            Dim server As New PeachOnlineServer.PeachOnlineServer
            fromItem = ""
            toItem = ""

            'get count of products
            Dim sURLstring As String
            sql = "select count(part) as cnt from product where part > ''"
            If _serverIP = "" Then
                dsResult = server.GetPBSData(sql, "product", _dbLocation)
            Else
                sURLstring = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & _dbLocation & "&db=pbs.mdb"
                dsResult = server.getServerData(_serverIP, sURLstring)
            End If
            If Mid(dsResult.DataSetName, 1, 1) = "!" Then Throw New Exception(dsResult.DataSetName)
            productCount = CInt(dsResult.Tables(0).Rows(0)("cnt"))

            ' Progress for this method is measured in products, so a count of 40 gives
            ' "orderstatistics:maximum: 40".
            RaiseEvent GenStatsEvent("orderstatistics:maximum:" & Str(productCount))
            RaiseEvent GenStatsEvent("orderstatistics:value:0")
            Do
                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("orderstatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateProductOrders(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generateproductorders&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("orderstatistics:value:" & Str(productCount))
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("orderstatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop

            RaiseEvent GenStatsEvent("orderstatistics:value:0")
            fromItem = ""
            toItem = ""
            Do
                ' As in the product method, a False _csgnYN completes the area phase immediately
                ' without any generator call.
                If Not _csgnYN Then
                    RaiseEvent GenStatsEvent("orderareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("orderareastatistics:completed:")
                    Exit Do
                End If

                If _cancelProcess Then
                    RaiseEvent GenStatsEvent("orderareastatistics:cancel:")
                    Exit Sub
                End If

                If _serverIP = "" Then
                    result = g.GenerateProductAreaOrders(_dbLocation, _newPeriod, fromItem, toItem, _maxItems, "")
                Else
                    sURLstring = "f=generateproductareaorders&lcn=" & _dbLocation & "&np=" & _newPeriod & "&fromitem=" & fnWeb(fromItem) & "&toitem=" & fnWeb(toItem) & "&maxitems=" & _maxItems & "&currdate="
                    result = server.getServerDataDX(_serverIP, sURLstring)
                End If

                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                If result = "" Then
                    RaiseEvent GenStatsEvent("orderareastatistics:value:" & Str(productCount))
                    RaiseEvent GenStatsEvent("orderareastatistics:completed:")
                    Exit Do
                Else
                    RaiseEvent GenStatsEvent("orderareastatistics:increment:" & Str(_maxItems))
                    fromItem = result
                End If
            Loop
        Catch ex As Exception
            ' Covers both phases, including the order area loop, under the orderstatistics label.
            RaiseEvent GenStatsEvent("orderstatistics:error:" & ex.Message)
        End Try
    End Sub
End Class
