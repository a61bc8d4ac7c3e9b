' Turns rows of DAO recordsets into brace-delimited key:value text for one product part.
' createAreaDetails walks a part's consignment rows from the cursor set by the caller's productSet
' and emits one object per row whose Area matches the requested warehouse area.
' createpackingDetails looks up a part's packing row and emits a single object with five packing
' levels. Both move the cursors of recordsets the caller owns, so each recordset needs an index
' whose first key is the part before these are called.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web.Services
Imports GemBox.Spreadsheet
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Reads the part from productSet's current row and leaves ProdCsgnset positioned just past
    ''' that part's block, or at EOF. An empty area, or a part with no matching rows, gives "".
    ''' </summary>
    Friend Function createAreaDetails(ByVal WHArea As String, ByRef productSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByRef ProdCsgnset As Microsoft.Office.Interop.Access.Dao.Recordset) As String

        Dim sdata As String = ""
        ' A string compares greater than "" whenever it has any characters, and Nothing compares
        ' as "", so an empty or missing area skips the lookup entirely.
        If WHArea > "" Then
            ' The ">=" seek with a second key of "" lands on the first index entry for this part.
            ' If the part is absent, it lands on the next part instead, and the check below ends
            ' the loop at once.
            ProdCsgnset.Seek(">=", productSet("Part").Value & "", "")
            If Not ProdCsgnset.NoMatch Then

                While Not ProdCsgnset.EOF
                    ' The loop relies on the index keeping all rows of one part together, so the
                    ' first row with a different part ends the scan. Trimming on both sides stops
                    ' padding from splitting a part's block.
                    If Trim(ProdCsgnset("Part").Value & "") <> Trim(productSet("Part").Value & "") Then
                        Exit While

                    End If
                    ' Areas match trimmed and case-insensitively, so " wh1" and "WH1 " both match
                    ' "WH1". Each matching row adds its own object, separated by commas.
                    If Trim(UCase(ProdCsgnset("Area").Value & "")) = Trim(UCase(WHArea)) Then
                        If sdata <> "" Then sdata = sdata & ","
                        sdata = sdata & "{"
                        sdata = sdata & PBS.fnQ("Area") & ":" & PBS.fnQ(ProdCsgnset("Area").Value & "") & ","
                        ' Val turns a null or empty field into 0 and reads only a leading number,
                        ' so "12abc" gives 12.
                        sdata = sdata & PBS.fnQ("InStkQty") & ":" & formatN1(Val(ProdCsgnset("Instkqty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("CustOrdQty") & ":" & formatN1(Val(ProdCsgnset("CustOrdQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("SuppOrdQty") & ":" & formatN1(Val(ProdCsgnset("SuppOrdQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("BkOrdQty") & ":" & formatN1(Val(ProdCsgnset("BkOrdQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("JCOrdQty") & ":" & formatN1(Val(ProdCsgnset("JCOrdQty").Value & "")) & ","
                        ' Available is in-stock less customer orders less JC orders; supplier and
                        ' back orders are not deducted. For example, 100 - 30 - 5 gives 65, while
                        ' 10 in stock against 15 ordered gives -5.
                        sdata = sdata & PBS.fnQ("Available") & ":" & formatN1(Val(ProdCsgnset("Instkqty").Value & "") - Val(ProdCsgnset("CustOrdQty").Value & "") - Val(ProdCsgnset("JCOrdQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("SuppCsgnQty") & ":" & formatN1(Val(ProdCsgnset("SuppCsgnQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("MinLvlQty") & ":" & formatN1(Val(ProdCsgnset("MinLvlQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("MaxLvlQty") & ":" & formatN1(Val(ProdCsgnset("MaxLvlQty").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("AveSale") & ":" & formatN1(Val(ProdCsgnset("AveSale").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("SalQtyMtd") & ":" & formatN1(Val(ProdCsgnset("SalQtyMtd").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("SalQtyYtd") & ":" & formatN1(Val(ProdCsgnset("SalQtyYtd").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("SalQtyLY") & ":" & formatN1(Val(ProdCsgnset("SalQtyLY").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("UseQtyMtd") & ":" & formatN1(Val(ProdCsgnset("UseQtyMtd").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("UseQtyYtd") & ":" & formatN1(Val(ProdCsgnset("UseQtyYtd").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("UseQtyLY") & ":" & formatN1(Val(ProdCsgnset("UseQtyLY").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("AveSale") & ":" & formatN1(Val(ProdCsgnset("AveSale").Value & "")) & ","
                        ' Location and the four dates are passed through as trimmed text rather
                        ' than numbers, so a null field becomes an empty value.
                        sdata = sdata & PBS.fnQ("Location") & ":" & PBS.fnQ(Trim(ProdCsgnset("Location").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("FPurDate") & ":" & PBS.fnQ(Trim(ProdCsgnset("FPurDate").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("LPurDate") & ":" & PBS.fnQ(Trim(ProdCsgnset("LPurDate").Value & "")) & ","
                        sdata = sdata & PBS.fnQ("FSaleDate") & ":" & PBS.fnQ(Trim(ProdCsgnset("FSaleDate").Value & "")) & ","
                        ' The final field has no trailing comma, so the object closes cleanly with
                        ' the brace below.
                        sdata = sdata & PBS.fnQ("LSaleDate") & ":" & PBS.fnQ(Trim(ProdCsgnset("LSaleDate").Value & ""))
                        sdata = sdata & "}"

                    End If
                    ' MoveNext is needed for the scan to progress; the loop also ends at EOF when
                    ' the part's rows run to the end of the table.
                    ProdCsgnset.MoveNext()
                End While
            End If

        End If
        sdata = sdata & ""

        Return sdata
    End Function

    ''' <summary>
    ''' Positions prodpackSet on the row for part and returns "" when none exists; otherwise it
    ''' returns exactly one object.
    ''' </summary>
    Friend Function createpackingDetails(ByRef prodpackSet As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal part As String) As String

        Dim sdata As String = ""
        ' An exact seek needs prodpackSet's current index to be keyed on the part alone or to lead
        ' with it.
        prodpackSet.Seek("=", part)
        If Not prodpackSet.NoMatch Then
            sdata = sdata & "{"
            ' Numeric fields are written without going through PBS.fnQ: Val yields a Double, and
            ' Trim renders it as text, so "12.50" comes out as 12.5 and a null or non-numeric
            ' field comes out as 0.
            sdata = sdata & PBS.fnQL("UnitQty") & ":" & Trim(Val(prodpackSet("UnitQty").Value & "")) & ","
            ' Barcodes and pack descriptions stay text and go through PBS.fnQ, which keeps leading
            ' zeros in a barcode such as "0012" that Val would drop.
            sdata = sdata & PBS.fnQL("UnitBarCode") & ":" & PBS.fnQ(Trim(prodpackSet("UnitBarCode").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitLength") & ":" & Trim(Val(prodpackSet("UnitLength").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitWidth") & ":" & Trim(Val(prodpackSet("UnitWidth").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitHeight") & ":" & Trim(Val(prodpackSet("UnitHeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitWeight") & ":" & Trim(Val(prodpackSet("UnitWeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitVolume") & ":" & Trim(Val(prodpackSet("UnitVolume").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitM2") & ":" & Trim(Val(prodpackSet("UnitM2").Value & "")) & ","
            sdata = sdata & PBS.fnQL("UnitPack") & ":" & PBS.fnQ(Trim(prodpackSet("UnitPack").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerQty") & ":" & Trim(Val(prodpackSet("InnerQty").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerBarCode") & ":" & PBS.fnQ(Trim(prodpackSet("InnerBarCode").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerLength") & ":" & Trim(Val(prodpackSet("InnerLength").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerWidth") & ":" & Trim(Val(prodpackSet("InnerWidth").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerHeight") & ":" & Trim(Val(prodpackSet("InnerHeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerWeight") & ":" & Trim(Val(prodpackSet("InnerWeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerVolume") & ":" & Trim(Val(prodpackSet("InnerVolume").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerM2") & ":" & Trim(Val(prodpackSet("InnerM2").Value & "")) & ","
            sdata = sdata & PBS.fnQL("InnerPack") & ":" & PBS.fnQ(Trim(prodpackSet("InnerPack").Value & "")) & ","
            ' Each packing level (Unit, Inner, Outer, Layer, Pallet) repeats the same nine fields
            ' in the same order: Qty, BarCode, Length, Width, Height, Weight, Volume, M2, Pack.
            sdata = sdata & PBS.fnQL("OuterQty") & ":" & Trim(Val(prodpackSet("OuterQty").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterBarCode") & ":" & PBS.fnQ(Trim(prodpackSet("OuterBarCode").Value & "")) & ","

            sdata = sdata & PBS.fnQL("OuterLength") & ":" & Trim(Val(prodpackSet("OuterLength").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterWidth") & ":" & Trim(Val(prodpackSet("OuterWidth").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterHeight") & ":" & Trim(Val(prodpackSet("OuterHeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterWeight") & ":" & Trim(Val(prodpackSet("OuterWeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterVolume") & ":" & Trim(Val(prodpackSet("OuterVolume").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterM2") & ":" & Trim(Val(prodpackSet("OuterM2").Value & "")) & ","
            sdata = sdata & PBS.fnQL("OuterPack") & ":" & PBS.fnQ(Trim(prodpackSet("OuterPack").Value & "")) & ","

            sdata = sdata & PBS.fnQL("LayerQty") & ":" & Trim(Val(prodpackSet("LayerQty").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerBarCode") & ":" & PBS.fnQ(Trim(prodpackSet("LayerBarCode").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerLength") & ":" & Trim(Val(prodpackSet("LayerLength").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerWidth") & ":" & Trim(Val(prodpackSet("LayerWidth").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerHeight") & ":" & Trim(Val(prodpackSet("LayerHeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerWeight") & ":" & Trim(Val(prodpackSet("LayerWeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerVolume") & ":" & Trim(Val(prodpackSet("LayerVolume").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerM2") & ":" & Trim(Val(prodpackSet("LayerM2").Value & "")) & ","
            sdata = sdata & PBS.fnQL("LayerPack") & ":" & PBS.fnQ(Trim(prodpackSet("LayerPack").Value & "")) & ","


            sdata = sdata & PBS.fnQL("PalletQty") & ":" & Trim(Val(prodpackSet("PalletQty").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletBarCode") & ":" & PBS.fnQ(Trim(prodpackSet("PalletBarCode").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletLength") & ":" & Trim(Val(prodpackSet("PalletLength").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletWidth") & ":" & Trim(Val(prodpackSet("PalletWidth").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletHeight") & ":" & Trim(Val(prodpackSet("PalletHeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletWeight") & ":" & Trim(Val(prodpackSet("PalletWeight").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletVolume") & ":" & Trim(Val(prodpackSet("PalletVolume").Value & "")) & ","
            sdata = sdata & PBS.fnQL("PalletM2") & ":" & Trim(Val(prodpackSet("PalletM2").Value & "")) & ","
            ' PalletPack is the last field and has no trailing comma before the closing brace.
            sdata = sdata & PBS.fnQL("PalletPack") & ":" & PBS.fnQ(Trim(prodpackSet("PalletPack").Value & ""))
            sdata = sdata & "}"
        End If
        Return sdata
    End Function

End Class
