' Decides whether an item row has an unexpired special price in a customer price table. The item's
' group key is taken from one of three fields, chosen by flags in the first row of two settings
' tables. The price rows are scanned twice: once matching that key plus the item's subgroup, and
' once matching its part number. Each candidate row is first checked against a reference date, and
' any match that survives makes the result True.
Imports System.Xml.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Strings
Imports System.Web.Services
Imports Util = PDA.Utils.Utils

Imports Microsoft.Reporting.WebForms

Imports GemBox.Spreadsheet

Imports PDA

Partial Public Class JalneRio

    ''' <summary>
    ''' cRows is used as the number of price rows to scan, so it must not exceed dtCustPrce's row
    ''' count. dtInfo and dtPBSInfo each need at least one row.
    ''' </summary>
    Private Function isSpecialPriceDR(dtInfo As DataTable, dr As DataRowView, dtPBSInfo As DataTable, dtBUSInfo As DataTable, dtCustPrce As DataTable, cRows As Integer) As Boolean
        Dim indx As Integer = 0
        ' These are column positions in dtCustPrce, read by index rather than by name, so the
        ' table's column order must match them.
        Dim custno As Integer = 0, grpcd As Integer = 1, prtno As Integer = 2, prcestrt As Integer = 3, prceend As Integer = 4, cstprc As Integer = 5
        Dim okprc As Integer = 6, extprc As Integer = 7, feetyp As Integer = 8, feeamt As Integer = 9, dtefld As Integer = 10
        Dim grpNo As String = "", dtefrdte As Date, isemrQ As Boolean
        Dim wrkgrp As String, wrkdte As Date, wrklvl As Integer, labgrp As String, labdte As Date, dteOK As Date
        Dim cstFnd As Boolean = False, okCst As Boolean = True
        Dim CustPrice As Double = 0.00, isExpired As Boolean = False, datefld As Date
        Dim Part As String, Price As Double
        Dim GrpCode As String = "", rowFnd As Boolean = False

        ' The PriceLvl flag takes priority over PriceBySupplier. When neither is set, the row's
        ' GrpCode is used, and the result is trimmed so blank or null fields become an empty
        ' string.
        grpNo = If(dtInfo.Rows(0)("PriceLvl") = True, Trim(dr("PriceLvl") & ""), If(dtPBSInfo.Rows(0)("PriceBySupplier") = True, Trim(dr("PrefSupp") & ""), Trim(dr("GrpCode") & "")))
        labgrp = Trim(dr("SubGroup") & "")
        CustPrice = 0.00
        isExpired = False
        ' pbsdate is the reference date that both expiry checks compare against.
        dteOK = CDate(dtInfo.Rows(0)("pbsdate"))
        Part = Trim(dr("Part") & "")
        Price = Val(dr("Price1") & "")

        If cRows > 0 Then
            For x = 0 To cRows - 1
                If Trim(dtCustPrce.Rows(x)(grpcd) & "") > "" And Trim(dtCustPrce.Rows(x)(grpcd) & "") = Trim(grpNo) Then
                    isExpired = False
                    ' DateDiff in days is negative when column 10 is earlier than pbsdate. For
                    ' example, pbsdate 1 March and column 10 of 28 February gives -1, so the row
                    ' counts as expired.
                    If IsDate(dtCustPrce.Rows(x)(dtefld)) Then
                        dtefrdte = dtCustPrce.Rows(x)(dtefld)
                        If DateDiff("d", dteOK, dtefrdte) < 0 Then
                            isExpired = True
                        End If
                    End If

                    ' A date in column 9 that falls after pbsdate also rules the row out, so only
                    ' rows in effect on pbsdate can match.
                    If IsDate(dtCustPrce.Rows(x)(feeamt)) Then
                        datefld = dtCustPrce.Rows(x)(feeamt)
                        If DateDiff("d", dteOK, datefld) > 0 Then
                            isExpired = True
                        End If
                    End If

                    If isExpired = False Then
                        If Trim(dtCustPrce.Rows(x)(grpcd) & "") > "" And Trim(dtCustPrce.Rows(x)(prcestrt) & "") > "" And Trim(dtCustPrce.Rows(x)(grpcd) & "") = Trim(grpNo) Then
                            If (Trim(dtCustPrce.Rows(x)(prtno) & "") = "" Or Trim(dtCustPrce.Rows(x)(prtno) & "") = Trim(labgrp)) Then
                                cstFnd = True
                            End If
                        End If
                        If Trim(dtCustPrce.Rows(x)(grpcd) & "") > "" And Val(dtCustPrce.Rows(x)(prceend) & "") > 0 And Trim(dtCustPrce.Rows(x)(grpcd) & "") = grpNo Then
                            If Trim(dtCustPrce.Rows(x)(prtno) & "") = "" Or Trim(dtCustPrce.Rows(x)(prtno) & "") = labgrp Then
                                cstFnd = True
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' With cRows at zero, this loop and the one above do nothing and the result stays False.
        For rx = 0 To cRows - 1
            ' This pass matches on part number in column 5 and repeats the same expiry tests.
            If Trim(dtCustPrce.Rows(rx)(cstprc) & "") > "" And Trim(dtCustPrce.Rows(rx)(cstprc) & "") = Part Then
                isExpired = False
                If IsDate(dtCustPrce.Rows(rx)(dtefld)) Then
                    dtefrdte = dtCustPrce.Rows(rx)(dtefld)
                    If DateDiff("d", dteOK, dtefrdte) < 0 Then
                        isExpired = True
                    End If
                End If

                If IsDate(dtCustPrce.Rows(rx)(feeamt)) Then
                    datefld = dtCustPrce.Rows(rx)(feeamt)
                    If DateDiff("d", dteOK, datefld) > 0 Then
                        isExpired = True
                    End If
                End If

                If isExpired = False Then
                    If Trim(dtCustPrce.Rows(rx)(cstprc) & "") > "" And Trim(dtCustPrce.Rows(rx)(cstprc) & "") = Part Then
                        If Trim(dtCustPrce.Rows(rx)(prcestrt) & "") > "" Then
                            cstFnd = True
                        End If

                        ' A positive number in column 6 qualifies even when column 3 is blank.
                        If Val(dtCustPrce.Rows(rx)(okprc) & "") > 0 Then cstFnd = True
                    End If
                End If
            End If
        Next

        ' cstFnd is never reset to False, so a single qualifying row from either pass decides the
        ' result.
        isSpecialPriceDR = cstFnd

    End Function

End Class
