' Fills an incoming product list with data from the RefPart table and, when a customer code is
' given, that customer's price. GetRefProductPADX turns the DX text into a DataTable and matches
' each row to a RefPart record by AAPI, OEM code, barcode or part number. It copies prices, status
' and categories into the row, prices it through CustomerPricing when asked, adds WHStock
' quantities, and writes the table back out as DX text. GetProductPricingDX does only the
' CustomerPricing step over a list of rows. Both check the lock status first, turn ^ and ` back
' into & and <, and report any failure as text starting with "!".
Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Math
Imports System.Web.Script.Serialization

Imports System.Web
Imports System.Web.Services
Imports BitMiracle.LibTiff.Classic

Imports Microsoft.Office.Interop
Imports ADOX
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Windows.Forms
Imports System.Reflection

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "Product Suggestion Change Reference Part"

    Friend Function GetRefProductPADX(ByVal dxPA As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal CustCode As String = "", Optional ByVal maxPA As Integer = 0) As String
        ' CustCode is decoded before the lock check. The other arguments are decoded only after
        ' it, so getLockStatus sees DBLocation exactly as it was received.
        If CustCode > "" Then CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        Dim DB1 As Database
        Dim WHStock As Recordset
        Dim RP As Recordset

        Try
            Dim SL As String = getLockStatus(DBLocation, "READ", "")

            ' A lock status starting with "!" is an error or a lock, and it goes back to the
            ' caller unchanged before any database is opened.
            If Mid(SL, 1, 1) = "!" Then Return SL

            dxPA = dxPA.Replace("^", "&").Replace("`", "<")
            DBLocation = DBLocation.Replace("^", "&").Replace("`", "<")
            db = db.Replace("^", "&").Replace("`", "<")

            Dim PAtable As New DataTable
            PAtable = CreateDataTableFromDX(dxPA)

            ' Only RefUID is added when missing. RefPrice, Price, InStkQty, Available, Category
            ' and SubCategory are written for every matched row, so the incoming table must
            ' already carry those columns.
            If Not PAtable.Columns.Contains("RefUID") Then PAtable.Columns.Add("RefUID", Type.GetType("System.Double"))

            Dim thisDir As String = AppDomain.CurrentDomain.BaseDirectory

            ' A "./" prefix means the path is relative to the application base directory. For
            ' example, "./data/shop" becomes the base directory followed by "data\shop", with each
            ' slash turned into a backslash.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = thisDir & Mid(DBLocation, 3, Len(DBLocation) - 2)

                For pos As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, pos, 1) = "/" Then Mid(DBLocation, pos, 1) = "\"
                Next pos
            End If

            ' The database is opened non-exclusive and read-only, with the shared dbPwd as its
            ' password.
            DB1 = DBEngine.OpenDatabase(DBLocation & "\" & db, False, True, ";pwd=" & dbPwd)

            Dim CP As New CustomerPricing
            CP.dbLocation = DBLocation
            CP.CustCode = CustCode
            ' The customer's price list is loaded only for a non-blank code. CP is still created
            ' without one, but it is used only when CustCode is non-empty.
            If Trim(CustCode) > "" Then CP.loadCustPrce()

            Dim FoundStock As Boolean = False
            Dim fname As String

            ' WHStock is optional. Table names are compared case-insensitively, and when no such
            ' table exists the stock step below is skipped.
            For t As Integer = 0 To DB1.TableDefs.Count - 1
                fname = DB1.TableDefs(t).Name

                If LCase(fname) = "whstock" Then
                    FoundStock = True
                    Exit For
                End If
            Next t

            If FoundStock Then
                WHStock = DB1.OpenRecordset("WHStock")
                WHStock.Index = "SKU"
            Else
                WHStock = Nothing
            End If

            RP = DB1.OpenRecordset("RefPart")

            Dim FoundPackUnit As Boolean = False

            ' The PackUnit and AAPI fields are optional in RefPart. Their presence is detected
            ' once here, before the loop, and each flag then gates every later read of that field.
            For Each FL As Field In RP.Fields
                If LCase(FL.Name) = "packunit" Then
                    FoundPackUnit = True
                    Exit For
                End If
            Next

            Dim FoundAAPI As Boolean = False

            For Each FL As Field In RP.Fields
                If LCase(FL.Name) = "aapi" Then
                    FoundAAPI = True
                    Exit For
                End If
            Next

            Dim Part As String
            Dim BarCode As String
            Dim OEM As String
            Dim Brand As String
            Dim SupplierPartNo As String
            Dim FoundUID As Double = 0.0
            Dim AAPI As String = ""

            ' dt only gives CustomerPricing.getPrice a row with the column names it reads. The
            ' single row in dr is reused and overwritten for every matched item.
            Dim dt As New DataTable
            dt.Columns.Add("Part", Type.GetType("System.String"))
            dt.Columns.Add("GrpCode", Type.GetType("System.String"))
            dt.Columns.Add("SubGroup", Type.GetType("System.String"))
            dt.Columns.Add("Price1", Type.GetType("System.Double"))
            dt.Columns.Add("Price2", Type.GetType("System.Double"))
            dt.Columns.Add("Price3", Type.GetType("System.Double"))
            dt.Columns.Add("Price4", Type.GetType("System.Double"))
            dt.Columns.Add("Price5", Type.GetType("System.Double"))
            dt.Columns.Add("Price6", Type.GetType("System.Double"))
            dt.Columns.Add("CurrCost", Type.GetType("System.Double"))
            If Not dt.Columns.Contains("Price") Then dt.Columns.Add("Price", Type.GetType("System.Double"))
            dt.Columns.Add("Brand", Type.GetType("System.String"))

            Dim dr As DataRow = dt.NewRow()

            Dim MaxI As Integer = PAtable.Rows.Count - 1
            ' maxPA is a last index, not a count. With 10 input rows and maxPA = 5, rows 0 to 5
            ' (six rows) are processed, and rows 6 to 9 pass through untouched.
            If maxPA > 0 And maxPA < MaxI Then MaxI = maxPA

            For i = 0 To MaxI
                Part = Trim(PAtable.Rows(i)!Part)
                OEM = Trim(PAtable.Rows(i)!SKU)
                BarCode = Trim(PAtable.Rows(i)!BarCode)
                Brand = Trim(PAtable.Rows(i)!Brand)
                SupplierPartNo = Trim(PAtable.Rows(i)!Supplier)
                ' When RefPart has an AAPI field, the AAPI value of each input row is read as
                ' well.
                If FoundAAPI Then AAPI = Trim(PAtable.Rows(i)!AAPI)

                ' FoundUID is reset for each row. Each lookup below runs only while no UID has
                ' been found, so the order AAPI, OEM, BarCode, Part decides which key wins.
                FoundUID = 0.0

                If FoundUID = 0.0 Then
                    If FoundAAPI Then
                        ' An AAPI match needs at least 3 characters and ignores the brand.
                        If Len(AAPI) >= 3 Then
                            RP.Index = "AAPI"
                            RP.Seek("=", AAPI)

                            If Not RP.NoMatch Then
                                FoundUID = Val("" & RP.Fields!UID.Value)
                            End If
                        End If
                    End If
                End If

                If FoundUID = 0.0 Then
                    ' The OEM, barcode and part lookups accept a hit only when the brands agree.
                    ' If the input brand has 3 or more characters, the first three letters must
                    ' match case-insensitively, so "Bosch" matches "BOSCH AUTO". A shorter or
                    ' empty input brand accepts any record.
                    If Len(OEM) >= 3 Then
                        RP.Index = "OEM"
                        RP.Seek("=", OEM)

                        If Not RP.NoMatch Then
                            If Len(Brand) >= 3 Then
                                If LCase(Mid(Trim("" & RP.Fields!Brand.Value), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                    FoundUID = Val("" & RP.Fields!UID.Value)
                                End If
                            Else
                                FoundUID = Val("" & RP.Fields!UID.Value)
                            End If
                        End If
                    End If
                End If

                If FoundUID = 0.0 Then
                    ' Barcodes shorter than 10 characters are not looked up at all.
                    If Len(BarCode) >= 10 Then
                        RP.Index = "BarCode"
                        RP.Seek("=", BarCode)

                        If Not RP.NoMatch Then
                            If Len(Brand) >= 3 Then
                                If LCase(Mid(Trim("" & RP.Fields!Brand.Value), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                    FoundUID = Val("" & RP.Fields!UID.Value)
                                End If
                            Else
                                FoundUID = Val("" & RP.Fields!UID.Value)
                            End If
                        End If
                    End If
                End If

                If FoundUID = 0.0 Then
                    ' A part number needs at least 2 characters. A UID that Val reads as 0 counts
                    ' as no match at every step.
                    If Len(Part) >= 2 Then
                        RP.Index = "Part"
                        RP.Seek("=", Part)

                        If Not RP.NoMatch Then
                            If Len(Brand) >= 3 Then
                                If LCase(Mid(Trim("" & RP.Fields!Brand.Value), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                    FoundUID = Val("" & RP.Fields!UID.Value)
                                End If
                            Else
                                FoundUID = Val("" & RP.Fields!UID.Value)
                            End If
                        End If
                    End If
                End If

                ' The record is sought again by UID, so the fields below come from the row that
                ' the UID index finds, whichever key produced the match.
                If FoundUID > 0.0 Then
                    RP.Index = "UID"
                    RP.Seek("=", FoundUID)

                    If Not RP.NoMatch Then
                        PAtable.Rows(i)!RefUID = FoundUID
                        PAtable.Rows(i)!RefPrice = Val("" & RP.Fields!PriceA.Value)
                        ' Price starts as RefPart's PriceB. When a customer code is given, it is
                        ' overwritten below by the customer's price.
                        PAtable.Rows(i)!Price = Val("" & RP.Fields!PriceB.Value)
                        If PAtable.Columns.Contains("Cost") Then PAtable.Rows(i)!Cost = Val("" & RP.Fields!Cost.Value)
                        ' InStkQty is cleared first, so it stays empty when there is no WHStock
                        ' table or no stock row for the SKU.
                        PAtable.Rows(i)!InStkQty = ""
                        PAtable.Rows(i)!Available = Trim("" & RP.Fields!Status.Value)
                        PAtable.Rows(i)!Category = Trim("" & RP.Fields!Category.Value)
                        PAtable.Rows(i)!SubCategory = Trim("" & RP.Fields!SubCategory.Value)
                        ' PackSize is copied only when the input table has that column. UnitSale
                        ' also needs a UnitSale column and a PackUnit field in RefPart.
                        If PAtable.Columns.Contains("PackSize") Then
                            PAtable.Rows(i)!PackSize = Trim("" & RP.Fields!PackSize.Value)
                            If FoundPackUnit Then
                                If PAtable.Columns.Contains("UnitSale") Then PAtable.Rows(i)!UnitSale = Trim("" & RP.Fields!PackUnit.Value)
                            End If
                        End If

                        If CustCode > "" Then
                            Dim Price As Double = 0.0

                            ' The RefPart fields are mapped onto the names getPrice expects: Group
                            ' becomes GrpCode, PriceA to PriceF become Price1 to Price6, and Cost
                            ' becomes CurrCost.
                            dr("Part") = Trim("" & RP.Fields!Part.Value)
                            dr("GrpCode") = Trim("" & RP.Fields!Group.Value)
                            dr("SubGroup") = Trim("" & RP.Fields!SubGroup.Value)
                            dr("Price1") = Val("" & RP.Fields!PriceA.Value)
                            dr("Price2") = Val("" & RP.Fields!PriceB.Value)
                            dr("Price3") = Val("" & RP.Fields!PriceC.Value)
                            dr("Price4") = Val("" & RP.Fields!PriceD.Value)
                            dr("Price5") = Val("" & RP.Fields!PriceE.Value)
                            dr("Price6") = Val("" & RP.Fields!PriceF.Value)
                            dr("CurrCost") = Val("" & RP.Fields!Cost.Value)
                            dr("Brand") = Trim("" & RP.Fields!Brand.Value)

                            Dim CPrice As String = Trim(CP.getPrice(dr) & "")

                            ' A "!" result from getPrice aborts the whole list. The catch below
                            ' then returns that text instead of a partial table.
                            If Mid(CPrice, 1, 1) = "!" Then Throw New Exception(CPrice)
                            PAtable.Rows(i)!Price = Val(CPrice)
                        End If

                        If FoundStock Then
                            ' Stock is found through the SKU index set when WHStock was opened,
                            ' using the matched RefPart record's SKU.
                            WHStock.Seek("=", Trim("" & RP.Fields!SKU.Value))

                            Dim InStkQty As String = ""

                            If Not WHStock.NoMatch Then
                                ' Each figure goes through Val, so a blank quantity becomes 0. The
                                ' result reads like "BRI:4,MEL:0,PER:12,Total:16".
                                InStkQty = InStkQty & "BRI:" & Trim(Val("" & WHStock.Fields!BRI.Value))
                                InStkQty = InStkQty & ",MEL:" & Trim(Val("" & WHStock.Fields!MEL.Value))
                                InStkQty = InStkQty & ",PER:" & Trim(Val("" & WHStock.Fields!PER.Value))
                                InStkQty = InStkQty & ",Total:" & Trim(Val("" & WHStock.Fields!Total.Value))
                                PAtable.Rows(i)!InStkQty = InStkQty
                            End If
                        End If
                    End If
                End If
            Next i

            RP.Close()

            If FoundStock Then WHStock.Close()
            DB1.Close()

            Dim NewDX As String = CreateDXFromDataTable(PAtable, 0)

            Return NewDX
        Catch ex As Exception
            ' After logging, every recordset and the database are closed through closeRS and
            ' closeDB, and only the first 100 characters of the message are returned after "!".
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            closeRS(WHStock)
            closeRS(RP)
            closeDB(DB1)
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function

    ''' <summary>
    ''' Adds a CustomerPrice column, priced by CustomerPricing.getPrice for each row. Each input row
    ''' must therefore carry the columns getPrice reads.
    ''' </summary>
    Friend Function GetProductPricingDX(ByVal DBLocation As String, ByVal CustCode As String, ByVal dxPricing As String) As String
        If CustCode > "" Then CustCode = CustCode.Replace("^", "&").Replace("`", "<")

        Try
            Dim SL As String = getLockStatus(DBLocation, "READ", "")

            If Mid(SL, 1, 1) = "!" Then Return SL

            dxPricing = dxPricing.Replace("^", "&").Replace("`", "<")

            ' DBLocation is resolved through getLocation, where GetRefProductPADX expands a "./"
            ' prefix itself.
            DBLocation = getLocation(DBLocation)

            Dim CP As New CustomerPricing
            CP.dbLocation = DBLocation
            CP.CustCode = CustCode
            If Trim(CustCode) > "" Then CP.loadCustPrce()

            Dim PTable As New DataTable
            PTable = CreateDataTableFromDX(dxPricing)

            If Not PTable.Columns.Contains("CustomerPrice") Then PTable.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            ' Brand is added empty when it is absent, so getPrice can read the column on every
            ' row.
            If Not PTable.Columns.Contains("Brand") Then PTable.Columns.Add("Brand", Type.GetType("System.String"))

            Dim price As Double = 0.0

            For i = 0 To PTable.Rows.Count - 1
                Dim Price_ As String = Trim(CP.getPrice(PTable.Rows(i)) & "")

                ' The first "!" returned by getPrice stops the loop. The caller gets that text,
                ' not a partly priced table.
                If Mid(Price_, 1, 1) = "!" Then Throw New Exception(Price_)
                PTable.Rows(i)!CustomerPrice = Val(Price_)
            Next i

            Dim NewDX As String = CreateDXFromDataTable(PTable, 0)

            Return NewDX
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            ' As above, the error text is cut to 100 characters after the "!".
            Return "!" & Mid(ex.Message, 1, 100)
        End Try
    End Function

#End Region

End Class
