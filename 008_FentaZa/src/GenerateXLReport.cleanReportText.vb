' Turns a SQL-style filter and sort clause into a readable caption for a report heading, using one
' long chain of literal String.Replace calls. Each call works on the output of the previous one,
' so the order of the chain matters. Many steps rely on earlier ones, for example on names already
' being in mixed case or on "=" already being rewritten. Keywords and table prefixes are removed,
' column names are put into mixed case, date comparisons become From/To wording, and some
' catch-all conditions are deleted.
Imports System.Net.Http
Imports GemBox.Spreadsheet
Imports System.Windows
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Deployment.Application
Imports PeachOnlineServer
Imports FentaZa.reqdReqdProduct
Imports FentaZa.COMonth
Imports FentaZa.COTrn
Imports FentaZa.PBOStockTrans
Imports FentaZa.PBOProduct


Partial Public Class GenerateXLReport
    ''' <summary>
    ''' String.Replace is ordinal and case-sensitive, so most tokens are listed in both upper and
    ''' lower case. An empty string comes back empty. Text with no matching tokens comes back
    ''' unchanged.
    ''' </summary>
    Public Function cleanReportText(ReportText As String) As String
        ' Removing "where " and turning " and " into a space leaves the conditions separated by
        ' spaces. For example, "where part = 'A' and area = 'B'" becomes "part = 'A' area = 'B'"
        ' at this point.
        ReportText = ReportText.Replace("where ", "")
        ReportText = ReportText.Replace(" and ", " ")
        ReportText = ReportText.Replace("order by ", "")
        'General
        ReportText = ReportText.Replace("customer.", "")
        ReportText = ReportText.Replace("product.", "")
        ReportText = ReportText.Replace("pbstrans.", "")
        ReportText = ReportText.Replace("lostsales.", "")
        ReportText = ReportText.Replace("supplier.", "")
        ReportText = ReportText.Replace("csgnstat.", "")
        ReportText = ReportText.Replace("prodcsgn.", "")
        ReportText = ReportText.Replace("CUSTOMER.", "")
        ReportText = ReportText.Replace("PRODUCT.", "")
        ReportText = ReportText.Replace("PBSTRANS.", "")
        ReportText = ReportText.Replace("LOSTSALES.", "")
        ReportText = ReportText.Replace("SUPPLIER.", "")
        'PBO files
        ReportText = ReportText.Replace("PBO-STKTRANS.REFERENCE", "CustCode")
        ReportText = ReportText.Replace("PBO-STKTRANS", "")
        ReportText = ReportText.Replace("PBO-PBSTRANS", "")
        ReportText = ReportText.Replace("pbo-stktrans.reference", "CustCode")
        ReportText = ReportText.Replace("pbo-stktrans", "")
        ReportText = ReportText.Replace("pbo-pbstrans", "")
        ReportText = ReportText.Replace("stktrans.", "")
        ReportText = ReportText.Replace("STKTRANS.", "")
        ReportText = ReportText.Replace("CSGNSTAT.", "")
        ReportText = ReportText.Replace("PRODCSGN.", "")

        ReportText = ReportText.Replace("coinv.", "") 'odbc does not refer to table name
        ReportText = ReportText.Replace("COINV.", "")
        ReportText = ReportText.Replace("soinv.", "")
        ReportText = ReportText.Replace("SOINV.", "")
        ReportText = ReportText.Replace("KIT.", "")
        ReportText = ReportText.Replace("kit.", "")
        ReportText = ReportText.Replace("mechperf.", "") 'odbc does not refer to table name
        ReportText = ReportText.Replace("MECHPERF.", "")

        ReportText = ReportText.Replace("prostdate", "PromoStart")
        ' The search text includes a trailing space, so it only matches when a space follows, and
        ' that space is consumed.
        ReportText = ReportText.Replace("profindate ", "PromoFinish")
        ReportText = ReportText.Replace("""", "")
        ReportText = ReportText.Replace("(", "")
        ReportText = ReportText.Replace(")", "")
        ' Every "=" becomes ": ", which also splits ">=" and "<=". The next two lines restore
        ' them. For example, "date >= #01/jan/2020#" becomes "date >:  #01/jan/2020#" and then
        ' "date >=  #01/jan/2020#".
        ReportText = ReportText.Replace("=", ": ")
        ReportText = ReportText.Replace(">:", ">=")
        ReportText = ReportText.Replace("<:", "<=")

        ReportText = ReportText.Replace("total", "Total")
        ReportText = ReportText.Replace("datevalue", "")
        ' The duedate forms are handled before the plain date forms because "date >=" is a
        ' substring of "duedate >=". Reversing the order would leave a stray "due" in front of
        ' "From".
        ReportText = ReportText.Replace("duedate >=", "From ")
        ReportText = ReportText.Replace("duedate <=", " To ")
        ReportText = ReportText.Replace("date >=", "From ")
        ReportText = ReportText.Replace("date <=", " To ")
        ' Continuing the example, "From" followed by "#01/jan/2020#" loses its hashes here. The
        ' month step then gives "01 Jan 2020".
        ReportText = ReportText.Replace("#", "")
        ' A single pass replaces each non-overlapping pair of spaces with one space.
        ReportText = ReportText.Replace("  ", " ")
        ReportText = ReportText.Replace("/jan/", " Jan ")
        ReportText = ReportText.Replace("/feb/", " Feb ")
        ReportText = ReportText.Replace("/mar/", " Mar ")
        ReportText = ReportText.Replace("/apr/", " Apr ")
        ReportText = ReportText.Replace("/may/", " May ")
        ReportText = ReportText.Replace("/jun/", " Jun ")
        ReportText = ReportText.Replace("/jul/", " Jul ")
        ReportText = ReportText.Replace("/aug/", " Aug ")
        ReportText = ReportText.Replace("/sep/", " Sep ")
        ReportText = ReportText.Replace("/oct/", " Oct ")
        ReportText = ReportText.Replace("/nov/", " Nov ")
        ReportText = ReportText.Replace("/dec/", " Dec ")

        ' Both cases are mapped to one mixed-case spelling. The later removals of catch-all
        ' conditions, such as "Part >'.'", depend on these spellings.
        ReportText = ReportText.Replace("DUEDATE", "DueDate")
        ReportText = ReportText.Replace("duedate", "DueDate")
        ReportText = ReportText.Replace("TRNTYPE", "TrnType")
        ReportText = ReportText.Replace("trntype", "TrnType")
        ReportText = ReportText.Replace("GRPCODE", "GrpCode")
        ReportText = ReportText.Replace("grpcode", "GrpCode")
        ReportText = ReportText.Replace("PART", "Part")
        ReportText = ReportText.Replace("part", "Part")
        ReportText = ReportText.Replace("SUBGROUP", "SubGroup")
        ReportText = ReportText.Replace("subgroup", "SubGroup")
        ReportText = ReportText.Replace("PREFSUPP", "PrefSupp")
        ReportText = ReportText.Replace("prefsupp", "PrefSupp")
        ReportText = ReportText.Replace("CUSTCODE", "CustCode")
        ReportText = ReportText.Replace("custcode", "CustCode")
        ReportText = ReportText.Replace("SUPPCODE", "SuppCode")
        ReportText = ReportText.Replace("suppcode", "SuppCode")

        ReportText = ReportText.Replace("gp%", " GP%")

        ' The "Part", "CustCode" and "SuppCode" patterns only match because the lines above
        ' already put those names into mixed case. These steps must therefore stay after that
        ' block.
        ReportText = ReportText.Replace("area : area", "")
        ReportText = ReportText.Replace("area :", "Area :")
        ReportText = ReportText.Replace("Part >'.'", "").Replace("Part > '.'", "")
        ReportText = ReportText.Replace("CustCode >'.'", "").Replace("CustCode > '.'", "")
        ReportText = ReportText.Replace("SuppCode >'.'", "").Replace("SuppCode > '.'", "")
        ReportText = ReportText.Replace("pc.", "").Replace("p.", "")

        ReportText = ReportText.Replace("instkqty", "InStkQty")
        ReportText = ReportText.Replace("DGCODE", "DGCode")
        ReportText = ReportText.Replace("Area > '.'", "").Replace("area > '.'", "")
        ReportText = ReportText.Replace("Area >'.'", "").Replace("area >'.'", "")
        ' Quoted transaction type codes are uppercased. Only the exact lower-case quoted forms
        ' listed here are changed.
        ReportText = ReportText.Replace("'co'", "'CO'")
        ReportText = ReportText.Replace("'bo'", "'BO'")
        ReportText = ReportText.Replace("'ie'", "'IE'")
        ReportText = ReportText.Replace("'so'", "'SO'")
        ReportText = ReportText.Replace("'qt'", "'QT'")
        ReportText = ReportText.Replace("'cr'", "'CR'")
        ReportText = ReportText.Replace("'gi'", "'GI'")
        ' The ",id," pattern handles embedded list items. The following "id," pattern also catches
        ' an "id," at the start or after other text.
        ReportText = ReportText.Replace(",id,", ",ID,")
        ReportText = ReportText.Replace("id,", "ID,")
        ReportText = ReportText.Replace("selectyn", "SelectYN")
        ReportText = ReportText.Replace(": true", ": True")
        ReportText = ReportText.Replace(": false", ": False")
        ReportText = ReportText.Replace("gltrn.", "")
        ReportText = ReportText.Replace("GLTRN.", "")
        ReportText = ReportText.Replace("gledger.", "")
        ReportText = ReportText.Replace("GLEDGER.", "")
        ReportText = ReportText.Replace("glcode", "GLCode")
        ReportText = ReportText.Replace("GLCODE", "GLCode")
        ' These replacements match "DueDate" in its mixed-case form, so they depend on the DueDate
        ' lines above.
        ReportText = ReportText.Replace("MONTHGLTRN.DueDate", "Month")
        ReportText = ReportText.Replace("MONTHDueDate", "Month")
        ReportText = ReportText.Replace("month.DueDate", "Month")
        ReportText = ReportText.Replace("BATCH", "Batch")
        ReportText = ReportText.Replace("batch", "Batch")
        ReportText = ReportText.Replace("BANKCTRL", "BankCtrl")
        ReportText = ReportText.Replace("bankctrl", "BankCtrl")

        ReportText = ReportText.Replace("uncode", "UN/Code")
        ReportText = ReportText.Replace("refpart", "RefPart")
        ReportText = ReportText.Replace("mfgcode", "MFGCode")

        ReportText = ReportText.Replace(": TYPE", ": Type")
        ReportText = ReportText.Replace("gltype.sortorder", "GLTypeSort")

        ' This removes catch-all "code > '.'" conditions in both spacing variants.
        ReportText = ReportText.Replace("code >'.'", "").Replace("code > '.'", "")
        ReportText = ReportText.Replace("group, Part, valqtyprice & ''", "")
        ReportText = ReportText.Replace("division", "Division")

        ReportText = ReportText.Replace("shiftno is null", "")
        ' This removes one exact long clause only when it appears verbatim in its transformed
        ' form, with ": 0" and "InStkQty" as earlier steps produced them. Any small difference
        ' leaves the text unchanged.
        ReportText = ReportText.Replace("InStkQty: 0 or InStkQty is null custordqty: 0 or custordqty is null bkordqty: 0 or bkordqty is null suppordqty: 0 or suppordqty is null jcordqty: 0 or jcordqty is null suppcsgnqty: 0 or suppcsgnqty is null custcsgnqty: 0 or custcsgnqty is null lsaledate is null or lsaledate<29/Dec/2018 lpurdate is null or lpurdate<29/Dec/2018 stupdated is null or stupdated<29/Dec/2018 salqtyytd: 0 or salqtyytd is null salqtyly: 0 or salqtyly is null purqtyytd: 0 or purqtyytd is null purqtyly: 0 or purqtyly is null useqtyytd: 0 or useqtyytd is null useqtyly: 0 or useqtyly is null", "")
        ' The cleaned caption is returned. Leading or trailing spaces left by the removals are not
        ' trimmed.
        Return ReportText
    End Function
End Class
