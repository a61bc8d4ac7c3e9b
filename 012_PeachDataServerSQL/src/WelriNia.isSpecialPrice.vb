Imports System
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Path
Imports System.Net.Mail
Imports System.Net.WebRequestMethods
Imports System.Security.Cryptography
Imports System.Math
Imports System.Data.SqlClient


Imports System.Web.Hosting
Imports System.Web.Hosting.HostingEnvironment
Imports System.Web.HttpApplication
Imports System.Web.UI.Page
Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlDbType
Imports System.Security.Principal
Imports Microsoft.Office.Interop.Access.Dao



Partial Public Class WelriNia

#Region " Partial  class"


    ''' <summary>
    ''' Returns True as soon as any in-date customer price row matches the part by group code or by
    ''' part number; rows are read as custprceset(column, row) for row 0 to cRows - 1.
    ''' </summary>
    Private Function isSpecialPrice(Infoset As Recordset, ps As Recordset, pbsinfoset As Recordset, businfoset As Recordset, custprceset As Object, ByVal cRows As Integer) As Boolean
        'code below is for new special pricing update
        'notes: special pricing can incl grpcode, prefsupp, subgrup, part
        'grpcode, or subgroup level priceing (branch / pricinglevel option)
        'or grpcode, or subgroup level price by supplier (bo branch / price by supplier option)
        'or price covers all
        'remember sql field name is not case sensitive
        'only return true if special price found for matching part
        Dim DPtr As Integer = 0
        ' Column positions within each custprceset row, so the order must match the columns that
        ' fill custprceset.
        Dim PNPtr As Integer = 1
        Dim GrpCPtr As Integer = 2
        Dim PrefSPtr As Integer = 3
        Dim SubGPtr As Integer = 4
        Dim PartPtr As Integer = 5
        Dim PPrice1Ptr As Integer = 6
        Dim CDiscPtr As Integer = 7
        Dim DiscCode1Ptr As Integer = 8
        Dim DEffPtr As Integer = 9
        Dim DExpPtr As Integer = 10

        Dim PriceLvlFnd As Boolean = False
        Dim GroupCode As String
        Dim SubGroupCode As String
        Dim PubPrice As Double
        Dim ActiveDRec As Boolean = False
        Dim dteDateFr As Date
        Dim dteDateTo As Date
        Dim PartNo As String = ""
        Dim PubPVal As Double


        '### if pricing by pricing level, use PriceLvl on input file to look for matching ps.pricelevel
        '### else if priceby supplie "PSPRC2SNT._by supplier, use PrefSupp to look for matching sp.psppsnt
        '### else use GrpCode to get special prices vs sp.grpcode, sp.subgroup, sp.part, sp.psppsnt

        If Infoset.Fields("PriceLvl").Value = True Then
            ' Only one key is used per call, in this order: price level, then preferred supplier,
            ' then group code.
            GroupCode = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                GroupCode = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                GroupCode = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        ' Appending "" turns a null field into an empty string before Trim, so blank keys never
        ' match a non-empty row value.
        SubGroupCode = Trim(ps.Fields("SubGroup").Value & "")


        PubPrice = 0.0
        ActiveDRec = False
        Dim PbsDate As Date = Infoset.Fields("pbsdate").Value
        Dim dteCurrentDate As Date
        Dim newPubPrice As Double
        Dim PartToPrice As String = Trim(ps.Fields("Part").Value & "")      '### part number to match
        Dim SoldPrice As Double = Val(ps.Fields("Price1").Value & "")      '### old price to compare with SP._Price1 field
        ' With no rows, no record can match, so the result stays False.
        If cRows > 0 Then

            For i As Integer = 0 To cRows - 1
                If Trim(custprceset(PNPtr, i) & "") > "" And (Trim(custprceset(PNPtr, i) & "")) = Trim(GroupCode) Then

                    ' Reset for each row, or one out-of-date row would also exclude every row
                    ' after it.
                    ActiveDRec = False
                    ' A blank or non-date value sets no limit, so that side of the date range is
                    ' left open.
                    If IsDate(custprceset(DExpPtr, i) & "") Then
                        dteDateTo = CDate(custprceset(DExpPtr, i))
                        ' Counted in whole days, so a row expiring on the business date itself
                        ' still applies; expiry one day earlier gives -1 and excludes it.
                        If DateDiff("d", PbsDate, dteDateTo) < 0 Then
                            ActiveDRec = True
                        End If
                    End If
                    If IsDate(custprceset(DEffPtr, i) & "") Then
                        dteDateFr = CDate(custprceset(DEffPtr, i))
                        ' An effective date one day after the business date gives 1 and excludes
                        ' the row; the same day gives 0 and keeps it.
                        If DateDiff("d", PbsDate, dteDateFr) > 0 Then
                            ActiveDRec = True
                        End If
                    End If

                    If ActiveDRec = False Then
                        If ((Trim(custprceset(PNPtr, i) & ""))) > "" And ((Trim(custprceset(PrefSPtr, i) & ""))) > "" And (Trim(custprceset(PNPtr, i) & "")) = Trim(GroupCode) Then

                            ' The group column must be blank, meaning any subgroup, or equal the
                            ' part's subgroup.
                            If ((Trim(custprceset(GrpCPtr, i) & "")) = ("") Or (Trim(custprceset(GrpCPtr, i) & "")) = Trim(SubGroupCode)) Then
                                PriceLvlFnd = True
                            End If
                        End If

                        ' A numeric subgroup value above zero also qualifies a group row when no
                        ' preferred supplier is given.
                        If ((Trim(custprceset(PNPtr, i) & ""))) > "" And (Val(custprceset(SubGPtr, i) & "") > 0.0) And Trim(custprceset(PNPtr, i) & "") = GroupCode Then

                            If ((Trim(custprceset(GrpCPtr, i) & "")) = ("") Or (Trim(custprceset(GrpCPtr, i) & "")) = SubGroupCode) Then
                                PriceLvlFnd = True
                            End If
                        End If
                    End If
                End If
            Next i

            ' A pass matching on part number alone, so a part row can apply even when no group row
            ' matched.
            For i As Integer = 0 To cRows - 1
                '#########  Price Covers All
                '#########  12/17/2016
                If Trim(custprceset(PartPtr, i) & "") > "" And Trim(custprceset(PartPtr, i) & "") = (PartToPrice) Then
                    ActiveDRec = False
                    If IsDate(custprceset(DExpPtr, i) & "") Then
                        dteDateTo = CDate(custprceset(DExpPtr, i))
                        If DateDiff("d", PbsDate, dteDateTo) < 0 Then
                            ActiveDRec = True
                        End If
                    End If
                    If IsDate(custprceset(DEffPtr, i) & "") Then
                        dteDateFr = CDate(custprceset(DEffPtr, i))
                        If DateDiff("d", PbsDate, dteDateFr) > 0 Then
                            ActiveDRec = True
                        End If
                    End If

                    If ActiveDRec = False Then
                        If Trim(custprceset(PartPtr, i) & "") > "" And Trim(custprceset(PartPtr, i) & "") = PartToPrice Then
                            '####### changed to look for Part/Prefsupp or Part only
                            If Trim(custprceset(PrefSPtr, i) & "") > "" Then
                                PriceLvlFnd = True
                            End If
                            ' A part row without a preferred supplier still applies when its price
                            ' is above zero.
                            If Val(custprceset(PPrice1Ptr, i) & "") > 0.0 Then
                                PriceLvlFnd = True
                            End If
                        End If
                    End If
                End If
            Next i
        End If

        Return PriceLvlFnd

    End Function


#End Region

End Class
