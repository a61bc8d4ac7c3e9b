Option Explicit On
Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Array
Imports system.text
Imports System.Environment
Imports System.Math
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Drawing.Color
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Data.OleDb.OleDbConnection


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ' ##############################################################################
    ' General reference functions
    ' ##############################################################################


    ''' <summary>
    ''' Walks the first cRows rows of custprceset, which is indexed (column, row). Rows dated
    ''' outside PBSDate are skipped, and a later matching row overwrites the price worked out by an
    ''' earlier one.
    ''' </summary>
    Private Function getCustomerRefPriceArray(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal GSTExempt As Boolean, ByVal PBSDate As Date, ByVal GSTRate As Double, ByVal GSTIncPrice As Boolean, ByVal ps As Recordset, ByVal custprceset As Object, ByVal cRows As Integer) As Double
        ' note: The base price can also be the cost price/average cost
        ' price (priceA = cost price).

        ' Setup variables 
        Dim colCustCd = 0
        ' Column positions in the first dimension of custprceset.
        Dim colGrpCode = 1
        Dim colSubGroup = 2
        Dim colPriceLvl = 3
        Dim colDisc = 4
        Dim colPackSz = 5
        Dim colMinPackQty = 6
        Dim colPriceCode = 7
        Dim colPB = 8
        Dim colStartDate = 9
        Dim colEndDate = 10
        Dim colPriceType = 11
        Dim colCustomerRefPriceinSet = 12

        Dim sPriceLvl, GrpCode, Part, sSubGroup, CLevel As String
        Dim TVal, FinalVal, BasePV, DiscountV, CLevelPct, CR As Double
        Dim EndDate, StartDate As Date
        Dim TBool, BestPV, PFound, CorG, C2 As Boolean
        Dim ChRate, s1 As String
        Dim GSTAmt, NonGST, PricePerLine As Double
        Dim intPackSz, intMinPackQty As Integer
        DiscountV = 0
        getCustomerRefPriceArray = 0
        CLevelPct = 0

        sPriceLvl = ""
        ChRate = ""
        CLevel = Mid(PriceLvl, 1, 1)
        GrpCode = Trim(ps.Fields("GrpCode").Value & "")
        sSubGroup = Trim(ps.Fields("SubGroup").Value & "")

        PricePerLine = 0
        CorG = False
        Part = Trim(ps.Fields("Part").Value & "")
        ' PriceA is the starting price, and stays the price when the matched level code is a bare
        ' percentage.
        BasePV = Val(ps.Fields("PriceA").Value & "") ' this will be re-checked below if there is specific part pricing. 
        CR = Val(ps.Fields("Cost").Value & "")
        PFound = False
        getCustomerRefPriceArray = 0

        For iRow As Integer = 0 To cRows - 1 ' loop thru customer ref price list

            DiscountV = 0
            PFound = False
            ' Flags are reset for every row so that a match or date failure on one row does not
            ' carry over to the next.
            CorG = False
            PricePerLine = 0
            sPriceLvl = ""
            ' Text that is not a date in the end or start column means no limit on that side.
            If IsDate(custprceset(colEndDate, iRow) & "") Then
                ' End Date Test for standard price
                EndDate = custprceset(colEndDate, iRow)
                ' DateDiff counts whole days, so a row whose end date equals PBSDate still
                ' applies.
                If DateDiff("d", PBSDate, EndDate) < 0 Then
                    CorG = True ' just set this flag here

                End If
            End If


            If IsDate(custprceset(colStartDate, iRow) & "") Then
                ' Start Date Test for standard price
                StartDate = custprceset(colStartDate, iRow)
                If DateDiff("d", PBSDate, StartDate) > 0 Then
                    CorG = True ' just set this flag here

                End If
            End If

            ' Check if any user selected item price (inlcuding promo - date checks above if required)

            If Not CorG And ((Trim(custprceset(colCustCd, iRow) & "") = CustomerCode) _
                          Or (Trim(custprceset(colPriceType, iRow) & "") = CustomerCode)) Then ' we have a match on customer code; now check group & subgroup (if required)

                ' A level row needs both a group and a price level. A group of "*" matches any
                ' group, and an empty subgroup matches any subgroup.
                If ((Trim(custprceset(colGrpCode, iRow) & "") > "") And (Trim(custprceset(colPriceLvl, iRow) & "") > "")) _
                        And ((Trim(custprceset(colGrpCode, iRow) & "") = Trim(GrpCode)) Or (Trim(custprceset(colGrpCode, iRow) & "") = "*")) Then
                    ' user has filled in group & price level code and group matches 
                    If (Trim(custprceset(colSubGroup, iRow) & "") = "") Or (Trim(custprceset(colSubGroup, iRow) & "") = Trim(sSubGroup)) Then
                        PFound = True ' group & sub-group match with user ref price
                        PricePerLine = BasePV
                        CLevel = Mid(custprceset(colPriceLvl, iRow) & "", 1, 1)

                        ' A code such as "B10" gives level "B" and 10 percent off.
                        CLevelPct = Val(Mid(custprceset(colPriceLvl, iRow) & "", 2, 6)) ' customer level code has the % discount to apply
                        ' Note: Price set refPriceLvl is a single digit & just a percentage
                        ' Note: Standard Price set refPriceLvl can be an ordinary price level or a percent

                        If Val(Mid(custprceset(colPriceLvl, iRow) & "", 1, 1)) > 0 Then
                            ' A code that starts with a digit is read whole as a percentage, for
                            ' example "15" gives 15 percent off PriceA.
                            CLevelPct = Val(Mid(custprceset(colPriceLvl, iRow) & "", 1, 6))
                        End If

                        ChRate = Trim(custprceset(colPB, iRow) & "") ' charge unit
                        ' This is set only on a level match, and it is kept on the instance after
                        ' the call.
                        CustomerPLvl = Trim(custprceset(colPriceLvl, iRow))
                    End If

                End If

                ' This is tested after the level row, so a fixed group price in colDisc replaces
                ' any level found on the same row.
                If ((Trim(custprceset(colGrpCode, iRow) & "") > "") And (Val(custprceset(colDisc, iRow) & "") > 0)) _
                    And ((Trim(custprceset(colGrpCode, iRow) & "") = Trim(GrpCode)) Or (Trim(custprceset(colGrpCode, iRow) & "") = "*")) Then
                    ' user has filled in group & price value and group matches 
                    If (Trim(custprceset(colSubGroup, iRow) & "") = "") Or (Trim(custprceset(colSubGroup, iRow) & "") = sSubGroup) Then
                        PFound = True ' group matches with user ref price
                        PricePerLine = Val(custprceset(colDisc, iRow) & "") ' ovveride value with grp value
                        CLevel = ""
                        CLevelPct = 0
                        ChRate = Trim(custprceset(colPB, iRow) & "")

                    End If

                End If

                If PFound Then ' user price set found (grp or subgroup) - price is set above - now set the C/C

                    If CLevel = "A" Then
                        PricePerLine = Val(ps.Fields("PriceA").Value & "") ' set the list price per line if it is an A-F or C/C code

                    End If

                    If CLevel = "B" Then
                        PricePerLine = Val(ps.Fields("PriceB").Value & "")

                    End If

                    If CLevel = "C" Then
                        PricePerLine = Val(ps.Fields("PriceC").Value & "")

                    End If

                    If CLevel = "D" Then
                        PricePerLine = Val(ps.Fields("PriceD").Value & "")

                    End If

                    If CLevel = "E" Then
                        PricePerLine = Val(ps.Fields("PriceE").Value & "")

                    End If

                    If CLevel = "F" Then
                        PricePerLine = Val(ps.Fields("PriceF").Value & "")

                    End If

                    ' For example, PriceB 20 with 10 percent gives 18. A fixed price passes
                    ' through unchanged because its percentage is 0.
                    DiscountV = PricePerLine * (100 - CLevelPct) / 100  ' All C/C or list levels = A-F or X/V/L

                    ' Cost-plus replaces the result above: cost 10 plus 25 percent gives 12.5.
                    If CLevel = "X" Or CLevel = "V" Or CLevel = "L" Then ' need to ADD chosen percentage to cost
                        DiscountV = Val(ps.Fields("Cost").Value & "") * (100 + CLevelPct) / 100

                    End If

                    ' GST is added only to cost-plus prices. For example, 12.5 at a rate of 15
                    ' gives 14.375.
                    If GSTIncPrice Then
                        If Not GSTExempt Then
                            If CLevel = "X" Or CLevel = "V" Or CLevel = "L" Then

                                DiscountV *= (100 + GSTRate) / 100

                            End If
                        End If
                    End If

                    getCustomerRefPriceArray = DiscountV

                End If

            End If

        Next iRow


    End Function


End Class
