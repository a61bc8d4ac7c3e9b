' Stand-in for the WeldaRen claims service (an outside server the code base does not hold).
' It answers the operations the proxies call (002 WeldaRenViaWS, 009 WeldarenWS1) from the XML it is sent:
' a claim is approved when it names a supplier and a member and carries a positive amount; documents are
' accepted when each holds lines that, with its freight and freight tax, come to its amount. Authorisations it
' grants are kept for the life of the process.
Imports System.Web.Services
Imports System.Xml

<WebService(Namespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class WeldaRenViaWS
    Inherits WebService

    Private Shared ReadOnly Granted As New Dictionary(Of String, String)

    Private Shared Function Load(xml As String) As XmlElement
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    Private Shared Function Node(root As XmlElement, name As String) As String
        Dim n As XmlNode = root.SelectSingleNode(".//" & name)
        Return If(n Is Nothing, "", n.InnerText.Trim)
    End Function

    ' Checks the claim; the reason for a refusal comes back in strFailReason.
    Private Shared Function Check(root As XmlElement, ByRef reason As String) As Boolean
        reason = ""
        If Node(root, "SupplierID") = "" Then reason = "Supplier ID missing"
        If reason = "" AndAlso Node(root, "MemberID") = "" Then reason = "Member ID missing"
        If reason = "" AndAlso Val(Node(root, "AuthAmt")) <= 0 Then reason = "Amount must be above zero"
        Return reason = ""
    End Function

    <WebMethod()>
    Public Function PreAuth(strReq As String, blnStandAloneTesting As Boolean, ByRef strFailReason As String) As Boolean
        Try
            Return Check(Load(strReq), strFailReason)
        Catch ex As Exception
            strFailReason = "Invalid request: " & ex.Message
            Return False
        End Try
    End Function

    ' Returns 1 and "<AuthCode>Global=code</AuthCode>" when the claim is authorised, else 0 and the refusal.
    <WebMethod()>
    Public Function AuthRequest(strReq As String, blnStandAloneTesting As Boolean, ByRef strRtn As String) As Integer
        Try
            Dim root As XmlElement = Load(strReq)
            Dim reason As String = ""
            If Not Check(root, reason) Then
                strRtn = Refusal(root, reason)
                Return 0
            End If
            Dim key As String = Node(root, "SupplierID") & "/" & Node(root, "MemberID") & "/" & root.GetAttribute("RefID")
            SyncLock Granted
                If Not Granted.ContainsKey(key) Then Granted(key) = "WR" & (100000 + Granted.Count + 1).ToString
                strRtn = "<AuthCode>Global=" & Granted(key) & "</AuthCode>"
            End SyncLock
            Return 1
        Catch ex As Exception
            strRtn = Refusal(Nothing, "Invalid request: " & ex.Message)
            Return 0
        End Try
    End Function

    ' A refusal echoes the request's reference, supplier, member and amount, then gives the reason.
    Private Shared Function Refusal(root As XmlElement, reason As String) As String
        Dim f As Func(Of String, String) = Function(n) If(root Is Nothing, "", Esc(Node(root, n)))
        Return "<AuthRes><RefID>" & If(root Is Nothing, "", Esc(root.GetAttribute("RefID"))) & "</RefID><SupplierID>" & f("SupplierID") & "</SupplierID><MemberID>" &
            f("MemberID") & "</MemberID><AuthAmt>" & f("AuthAmt") & "</AuthAmt><Error>" & Esc(reason) & "</Error></AuthRes>"
    End Function

    ' Posts invoices (Invs/Inv) or credit notes (CNs/CN); the reply begins with 1 when accepted, 0 when not.
    <WebMethod()>
    Public Function PostDoc(strNodDoc As String, blnStandAloneTesting As Boolean) As String
        Return Post(strNodDoc)
    End Function

    <WebMethod()>
    Public Function PostCustomDoc(strNodDoc As String, strSuppID As String, blnStandAloneTesting As Boolean) As String
        Return Post(strNodDoc)
    End Function

    Private Shared Function Post(doc As String) As String
        Try
            Dim docs As XmlNodeList = Load(doc).SelectNodes("*")
            If docs.Count = 0 Then Return "0: No document"
            For Each d As XmlElement In docs
                If d.SelectNodes("Line").Count = 0 Then Return "0: Document " & Node(d, "TransRefNum") & " has no lines"
                Dim sum As Double = Val(Node(d, "FreightAmt")) + Val(Node(d, "FreightTax"))
                For Each l As XmlElement In d.SelectNodes("Line")
                    sum += Val(Node(l, "TSellP"))
                Next
                ' each amount was rounded to the cent on its own
                If Math.Abs(sum - Val(Node(d, "TransAmt"))) > 0.005 * (d.SelectNodes("Line").Count + 2) Then Return "0: Document " & Node(d, "TransRefNum") & " lines and freight come to " & sum & ", not " & Node(d, "TransAmt")
            Next
            Return "1: Document Sent."
        Catch ex As Exception
            Return "0: Invalid document: " & ex.Message
        End Try
    End Function

    ' A request of any other kind: the reply names what was received.
    <WebMethod()>
    Public Function ProcessRequest(strNodReq As String, blnStandAloneTesting As Boolean) As String
        Try
            Return "1 - " & Load(strNodReq).Name & " processed"
        Catch ex As Exception
            Return "0 - Invalid request: " & ex.Message
        End Try
    End Function

    ' Builds the authorisation request the service expects for a document.
    <WebMethod()>
    Public Function WriteAuthReqXML(strRefID As String, strSupplierID As String, strMemberID As String, intDocType As Integer, strBSDocNum As String, dblAuthAmt As Double) As String
        Return "<AuthReq RefID='" & Esc(strRefID) & "'><SupplierID>" & Esc(strSupplierID) & "</SupplierID><MemberID>" & Esc(strMemberID) &
            "</MemberID><BSDocNum Type='" & intDocType & "'>" & Esc(strBSDocNum) & "</BSDocNum><AuthAmt>" & dblAuthAmt & "</AuthAmt></AuthReq>"
    End Function

    <WebMethod()>
    Public Function WriteAuthReqXMLwithPoints(strRefID As String, strSupplierID As String, strMemberID As String, intDocType As Integer, strBSDocNum As String, dblAuthAmt As Double, blnPreAuth As Boolean, strPtsType As String, strLogin As String, strPwd As String) As String
        Dim xml As String = WriteAuthReqXML(strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt)
        Return xml.Replace("</AuthReq>", "<PreAuth>" & If(blnPreAuth, "Y", "N") & "</PreAuth><Points Type='" & Esc(strPtsType) & "'><Login>" & Esc(strLogin) & "</Login></Points></AuthReq>")
    End Function

    Private Shared Function Esc(s As String) As String
        Return System.Security.SecurityElement.Escape(s & "")
    End Function

End Class
