' Maps country names to two-letter codes and runs the control's FTP upload, customer/bill-to
' filter toggles and order-source panel layout. The upload path runs from the Send button's
' handler into sendftp once per ticked export, and the handler reads the wait, tick and error
' icons that it sets to choose the final status text. sendftp and the click handler share
' lblFTPStatus, which sendftp keeps updating while the handler writes the last message. Option
' Compare Text makes the =, InStr and Select Case comparisons here case-insensitive, but it has no
' effect on String.Replace, which countryCode relies on after upper-casing its input.
Option Compare Text
Imports System.Net
Imports System.IO

Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns a code by rewriting the name in place with a fixed chain of ordinal, case-sensitive
    ''' String.Replace calls, so each pattern matches anywhere inside the string, not just the whole
    ''' value; a name that matches nothing comes back trimmed and upper-cased unchanged, and a
    ''' Nothing or blank input comes back as an empty string.
    ''' </summary>
    Function countryCode(ByVal Country As String) As String
        Dim s As String
        s = UCase(Trim(Country) & "")
        s = s.Replace("AFGHANISTAN", "AF")
        s = s.Replace("ALBANIA", "AL")
        s = s.Replace("ALGERIA", "DZ")
        s = s.Replace("ANDORRA", "AD")
        s = s.Replace("ANGOLA", "AO")
        s = s.Replace("ANGUILLA", "AI")
        s = s.Replace("ANTIGUA AND BARBUDA", "AG")
        s = s.Replace("ARGENTINA", "AR")
        s = s.Replace("ARMENIA", "AM")
        ' Longer names that contain a shorter one must come first: this line has to run before
        ' ARUBA and NETHERLANDS, otherwise "NETHERLANDS ANTILLES AND ARUBA" would be partly
        ' rewritten into a mixed string such as "NETHERLANDS ANTILLES AND AW".
        s = s.Replace("NETHERLANDS ANTILLES AND ARUBA", "AN")
        s = s.Replace("ARUBA", "AW")
        s = s.Replace("ASCENSION AND ST HELENA", "SH")
        s = s.Replace("AUSTRALIA", "AU")
        s = s.Replace("AUSTRIA", "AT")
        s = s.Replace("AZERBAIJAN", "AZ")
        s = s.Replace("BAHAMAS", "BS")
        s = s.Replace("BAHRAIN", "BH")
        s = s.Replace("BANGLADESH", "BD")
        s = s.Replace("BARBADOS", "BB")
        s = s.Replace("BELARUS", "BY")
        s = s.Replace("BELGIUM", "BE")
        s = s.Replace("BELIZE", "BZ")
        s = s.Replace("BENIN", "BJ")
        s = s.Replace("BERMUDA", "BM")
        s = s.Replace("BHUTAN", "BT")
        s = s.Replace("BOLIVIA", "BO")
        s = s.Replace("BOSNIA-HERZEGOVINA", "BA")
        s = s.Replace("BOTSWANA", "BW")
        s = s.Replace("BRAZIL", "BR")
        s = s.Replace("BRITISH INDIAN OCEAN TERRITORY", "IO")
        s = s.Replace("BRUNEI DARUSSALAM", "BN")
        s = s.Replace("BULGARIA", "BG")
        s = s.Replace("BURKINA FASO", "BF")
        s = s.Replace("BURUNDI", "BI")
        s = s.Replace("CAMBODIA", "KH")
        s = s.Replace("CAMEROON", "CM")
        s = s.Replace("CANADA", "CA")
        s = s.Replace("CAPE VERDE", "CV")
        s = s.Replace("CAYMAN ISLANDS", "KY")
        s = s.Replace("CENTRAL AFRICAN REPUBLIC", "CF")
        s = s.Replace("CHAD", "TD")
        s = s.Replace("CHILE", "CL")
        s = s.Replace("CHINA, PEOPLE'S REPUBLIC", "CN")
        s = s.Replace("COLOMBIA", "CO")
        s = s.Replace("COMOROS", "KM")
        ' Kept ahead of plain CONGO so the longer name turns into "CD" as a whole rather than into
        ' "CG, DEMOCRATIC REPUBLIC OF".
        s = s.Replace("CONGO, DEMOCRATIC REPUBLIC OF", "CD")
        s = s.Replace("CONGO", "CG")
        s = s.Replace("COOK ISLANDS", "CK")
        s = s.Replace("COSTA RICA", "CR")
        s = s.Replace("CÔTE D'IVOIRE", "CI")
        s = s.Replace("ISRAEL", "IL")
        s = s.Replace("ITALY", "IT")
        s = s.Replace("JAMAICA", "JM")
        s = s.Replace("JAPAN", "JP")
        s = s.Replace("JORDAN", "JO")
        s = s.Replace("KAZAKHSTAN", "KZ")
        s = s.Replace("KENYA", "KE")
        s = s.Replace("KIRIBATI", "KI")
        s = s.Replace("KOREA, DEMOCRATIC PEOPLE'S REPUBLIC", "KP")
        s = s.Replace("KOREA, REPUBLIC", "KR")
        s = s.Replace("KUWAIT", "KW")
        s = s.Replace("KYRGYZSTAN", "KG")
        s = s.Replace("LAO, PEOPLE'S DEMOCRATIC REPUBLIC", "LA")
        s = s.Replace("LATVIA", "LV")
        s = s.Replace("LEBANON", "LB")
        s = s.Replace("LESOTHO", "LS")
        s = s.Replace("LIBERIA", "LR")
        s = s.Replace("LIECHTENSTEIN", "LI")
        s = s.Replace("LITHUANIA", "LT")
        s = s.Replace("LUXEMBOURG", "LU")
        s = s.Replace("MACAO", "MO")
        s = s.Replace("MACEDONIA,", "MK")
        s = s.Replace("MADAGASCAR", "MG")
        s = s.Replace("MALAWI", "MW")
        s = s.Replace("MALAYSIA", "MY")
        s = s.Replace("MALDIVES", "MV")
        ' SOMALIA contains MALI, so it has to be replaced before the next line; if the order were
        ' swapped, "SOMALIA" would become "SOML".
        s = s.Replace("SOMALIA", "SO")
        s = s.Replace("MALI", "ML")
        s = s.Replace("LIBYAN ARAB JAMAHIRIYA", "LY")
        s = s.Replace("MALTA", "MT")
        s = s.Replace("MARIANA ISLANDS", "MP")
        s = s.Replace("MARSHALL ISLANDS", "MH")
        s = s.Replace("MARTINIQUE", "MQ")
        s = s.Replace("MAURITANIA", "MR")
        s = s.Replace("MAURITIUS", "MU")
        s = s.Replace("MAYOTTE", "YT")
        s = s.Replace("MEXICO", "MX")
        s = s.Replace("MICRONESIA, FEDERATED STATES OF", "FM")
        s = s.Replace("MOLDOVA", "MD")
        s = s.Replace("MONACO", "MC")
        s = s.Replace("MONGOLIA", "MN")
        s = s.Replace("MONTENEGRO", "ME")
        s = s.Replace("MONTSERRAT", "MS")
        s = s.Replace("MOROCCO", "MA")
        s = s.Replace("MOZAMBIQUE", "MZ")
        s = s.Replace("MYANMAR", "MM")
        s = s.Replace("NAMIBIA", "NA")
        s = s.Replace("NAURU", "NR")
        s = s.Replace("NEPAL", "NP")
        s = s.Replace("NETHERLANDS", "NL")
        s = s.Replace("SWITZERLAND", "CH")
        s = s.Replace("SYRIAN ARAB REPUBLIC", "SY")
        s = s.Replace("TAIWAN", "TW")
        s = s.Replace("TAJIKISTAN", "TJ")
        s = s.Replace("TANZANIA", "TZ")
        s = s.Replace("THAILAND", "TH")
        s = s.Replace("TOGO", "TG")
        s = s.Replace("TOKELAU", "TK")
        s = s.Replace("TONGA", "TO")
        s = s.Replace("TRINIDAD AND TOBAGO", "TT")
        s = s.Replace("TRISTAN DA CUNHA", "TA")
        s = s.Replace("TUNISIA", "TN")
        s = s.Replace("TURKEY", "TR")
        s = s.Replace("TURKMENISTAN", "TM")
        s = s.Replace("TURKS AND CAICOS ISLANDS", "TC")
        s = s.Replace("TUVALU", "TV")
        s = s.Replace("UGANDA", "UG")
        s = s.Replace("UKRAINE", "UA")
        s = s.Replace("CROATIA", "HR")
        s = s.Replace("CUBA", "CU")
        s = s.Replace("CYPRUS", "CY")
        s = s.Replace("CZECH REPUBLIC", "CZ")
        s = s.Replace("DENMARK", "DK")
        s = s.Replace("DJIBOUTI", "DJ")
        ' Runs before DOMINICA, which is a prefix of this name, so "DOMINICAN REPUBLIC" yields
        ' "DO" and not "DMN REPUBLIC".
        s = s.Replace("DOMINICAN REPUBLIC", "DO")
        s = s.Replace("DOMINICA", "DM")
        s = s.Replace("EAST TIMOR (TIMOR-LESTE)", "TP")
        s = s.Replace("ECUADOR", "EC")
        s = s.Replace("EGYPT", "EG")
        s = s.Replace("EL SALVADOR", "SV")
        s = s.Replace("EQUATORIAL GUINEA", "GQ")
        s = s.Replace("ERITREA", "ER")
        s = s.Replace("ESTONIA", "EE")
        s = s.Replace("ETHIOPIA", "ET")
        s = s.Replace("FALKLAND ISLANDS", "FK")
        s = s.Replace("FAROE ISLANDS", "FO")
        s = s.Replace("FIJI", "FJ")
        s = s.Replace("FINLAND", "FI")
        s = s.Replace("FRANCE", "FR")
        s = s.Replace("FRENCH GUIANA", "GF")
        s = s.Replace("FRENCH POLYNESIA", "PF")
        s = s.Replace("GABON", "GA")
        s = s.Replace("GAMBIA", "GM")
        s = s.Replace("GEORGIA", "GE")
        s = s.Replace("GERMANY", "DE")
        s = s.Replace("GHANA", "GH")
        s = s.Replace("GIBRALTAR", "GI")
        s = s.Replace("GREECE", "GR")
        s = s.Replace("GREENLAND", "GL")
        s = s.Replace("GRENADA", "GD")
        s = s.Replace("GUADELOUPE", "GP")
        s = s.Replace("GUAM", "GU")
        s = s.Replace("GUATEMALA", "GT")
        s = s.Replace("GUINEA-BISSAU", "GW")
        ' GUINEA-BISSAU, PAPUA NEW GUINEA and EQUATORIAL GUINEA all contain GUINEA and are matched
        ' above the plain GUINEA line for the same reason.
        s = s.Replace("PAPUA NEW GUINEA", "PG")
        s = s.Replace("GUINEA", "GN")
        s = s.Replace("GUYANA", "GY")
        s = s.Replace("HAITI", "HT")
        s = s.Replace("HOLY SEE (VATICAN CITY STATE)", "VA")
        s = s.Replace("HONDURAS", "HN")
        s = s.Replace("HONG KONG", "HK")
        s = s.Replace("HUNGARY", "HU")
        s = s.Replace("ICELAND", "IS")
        s = s.Replace("INDIA", "IN")
        s = s.Replace("INDONESIA", "ID")
        s = s.Replace("IRAN, ISLAMIC REPUBLIC", "IR")
        s = s.Replace("IRAQ", "IQ")
        s = s.Replace("IRELAND", "IE")
        s = s.Replace("NEW CALEDONIA", "NC")
        s = s.Replace("NEW ZEALAND", "NZ")
        s = s.Replace("NICARAGUA", "NI")
        s = s.Replace("NIGERIA", "NG")
        ' NIGERIA is handled on the previous line, so only a bare NIGER is left for this one to
        ' match.
        s = s.Replace("NIGER", "NE")
        s = s.Replace("NIUE ISLAND", "NU")
        s = s.Replace("NORWAY", "NO")
        ' ROMANIA contains OMAN, so it is placed before the OMAN line; "ROMANIA" gives "RO" and
        ' never reaches "ROMIA".
        s = s.Replace("ROMANIA", "RO")
        s = s.Replace("OMAN", "OM")
        s = s.Replace("PAKISTAN", "PK")
        s = s.Replace("PALAU, REPUBLIC OF", "PW")
        s = s.Replace("PANAMA, REPUBLIC OF", "PA")
        s = s.Replace("PARAGUAY", "PY")
        s = s.Replace("PERU", "PE")
        s = s.Replace("PHILIPPINES", "PH")
        s = s.Replace("PITCAIRN ISLANDS", "PN")
        s = s.Replace("POLAND, REPUBLIC OF", "PL")
        s = s.Replace("PORTUGAL", "PT")
        s = s.Replace("PUERTO RICO", "PR")
        s = s.Replace("QATAR", "QA")
        s = s.Replace("REUNION", "RE")
        s = s.Replace("RUSSIAN FEDERATION", "RU")
        s = s.Replace("RWANDA", "RW")
        s = s.Replace("SAINT CHRISTOPHER (ST KITTS) AND NEVIS", "KN")
        s = s.Replace("SAMOA, AMERICAN", "AS")
        s = s.Replace("SAMOA, WESTERN", "WS")
        s = s.Replace("SAN MARINO", "SM")
        s = s.Replace("SAO TOME AND PRINCIPE", "ST")
        s = s.Replace("SAUDI ARABIA, KINGDOM OF", "SA")
        s = s.Replace("SENEGAL", "SN")
        s = s.Replace("SERBIA", "RS")
        s = s.Replace("SEYCHELLES", "SC")
        s = s.Replace("SIERRA LEONE", "SL")
        s = s.Replace("SINGAPORE", "SG")
        s = s.Replace("SLOVAKIA", "SK")
        s = s.Replace("SLOVENIA", "SI")
        s = s.Replace("SOLOMON ISLANDS", "SB")
        s = s.Replace("SOUTH AFRICA", "ZA")
        s = s.Replace("SPAIN", "ES")
        s = s.Replace("SRI LANKA", "LK")
        s = s.Replace("ST LUCIA", "LC")
        s = s.Replace("ST PIERRE AND MIQUELON", "PM")
        s = s.Replace("ST VINCENT AND THE GRENADINES", "VC")
        s = s.Replace("SUDAN", "SD")
        s = s.Replace("SURINAME", "SR")
        s = s.Replace("SWAZILAND", "SZ")
        s = s.Replace("SWEDEN", "SE")
        s = s.Replace("UNITED ARAB EMIRATES", "AE")
        s = s.Replace("UNITED KINGDOM", "GB")
        ' The minor-islands name is replaced before UNITED STATES, since the shorter pattern would
        ' otherwise turn it into "US MINOR OUTLYING ISLANDS".
        s = s.Replace("UNITED STATES MINOR OUTLYING ISLANDS", "UM")
        s = s.Replace("UNITED STATES", "US")
        s = s.Replace("URUGUAY", "UY")
        s = s.Replace("UZBEKISTAN", "UZ")
        s = s.Replace("VANUATU", "VU")
        s = s.Replace("VENEZUELA", "VE")
        s = s.Replace("VIETNAM", "VN")
        s = s.Replace("VIRGIN ISLANDS, BRITISH", "VG")
        s = s.Replace("VIRGIN ISLANDS, USA", "VI")
        s = s.Replace("WALLIS AND FUTUNA ISLANDS", "WF")
        s = s.Replace("YEMEN", "YE")
        s = s.Replace("ZAMBIA", "ZM")
        s = s.Replace("ZIMBABWE", "ZW")
        Return (s)
    End Function

    ''' <summary>
    ''' Asks for confirmation, then handles the product export and the customer export in turn, each
    ''' only if its checkbox is ticked, and finally sets lblFTPStatus from the icons. Answering No
    ''' skips everything except the re-enable at the end.
    ''' </summary>
    Private Sub btnSend2FTP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend2FTP.Click
        Dim mr As MsgBoxResult
        mr = MsgBox("Send the current exported files to FTP?", MsgBoxStyle.YesNo)
        If mr = MsgBoxResult.Yes Then
            btnSend2FTP.Enabled = False
            Dim i As Boolean
            ' One flag is shared by both exports, so each branch sets it to True again once its
            ' file is found before it checks the file's age.
            Dim fileExists As Boolean = False
            ' Every icon is hidden first so the final status check only sees results from this
            ' run.
            lblFTPStatus.ForeColor = Color.White
            picPWait.Visible = False
            picPTick.Visible = False
            picPErr.Visible = False
            picCWait.Visible = False
            picCTick.Visible = False
            picCErr.Visible = False
            If chkFTPProd.Checked Then
                If System.IO.File.Exists(Trim(txtProdExportLocation.Text & "\Product.txt")) Then
                    fileExists = True
                    ' Counts the hours from the file's last write to now; a file written 30 hours
                    ' earlier reaches 24 or more and makes the user confirm before it is sent.
                    If DateDiff(DateInterval.Hour, System.IO.File.GetLastWriteTime(Trim(txtProdExportLocation.Text & "\Product.txt")), Now) >= 24 Then
                        If MsgBox("Product file exported more than a day ago and is not current... continue with FTP Transfer?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            fileExists = False
                            picPErr.Visible = True
                        End If
                    End If
                    If fileExists Then
                        picPWait.Visible = True
                        ' The folder goes in trimmed and the file name separately, and sendftp
                        ' joins them with a backslash to read the local file.
                        i = sendftp(Trim(txtProdExportLocation.Text), "Product.txt")
                        picPWait.Visible = False
                        If i Then
                            picPTick.Visible = True
                        Else
                            picPErr.Visible = True
                        End If
                    End If
                Else
                    ' A ticked export whose file is missing shows its error icon without any FTP
                    ' attempt.
                    picPErr.Visible = True
                End If

            End If
            If chkFTPCust.Checked Then
                If System.IO.File.Exists(Trim(txtCustExportLocation.Text & "\Customer.txt")) Then
                    fileExists = True
                    If DateDiff(DateInterval.Hour, System.IO.File.GetLastWriteTime(Trim(txtCustExportLocation.Text & "\Customer.txt")), Now) >= 24 Then
                        If MsgBox("Customer file exported more than a day ago and is not current... continue with FTP Transfer?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            fileExists = False
                            picCErr.Visible = True
                        End If
                    End If
                    If fileExists Then
                        picCWait.Visible = True
                        i = sendftp(Trim(txtCustExportLocation.Text), "Customer.txt")
                        picCWait.Visible = False
                        If i Then
                            picCTick.Visible = True
                        Else
                            picCErr.Visible = True
                        End If
                    End If
                Else
                    picCErr.Visible = True
                End If

            End If
            ' The success text needs at least one tick and no error icon, so a run with only one
            ' box checked can still end with the success text.
            If (picPTick.Visible Or picCTick.Visible) And Not picPErr.Visible And Not picCErr.Visible Then
                lblFTPStatus.Text = "Files Sent Successfully..."
            Else
                lblFTPStatus.Text = "Finished with errors..."
            End If
            ' Lets the form repaint the final status before the handler returns.
            Application.DoEvents()
        End If
        btnSend2FTP.Enabled = True
    End Sub

    ''' <summary>
    ''' Uploads one local file and returns True on success or False after showing the exception
    ''' text; it reports progress through lblFTPStatus and never throws to its caller.
    ''' </summary>
    Function sendftp(ByVal path As String, ByVal flename As String) As Boolean
        Try
            Dim strFile As String = path & "\" & flename
            Dim sSrv As String
            ' Create FtpWebRequest object from the Uri provided
            sSrv = txtFTPAddress.Text
            If LCase(cboOrderDef.Text) = "neto" Then
                If InStr(LCase(flename), "product", CompareMethod.Text) Then
                    sSrv = sSrv & "/product"
                End If
                If InStr(LCase(flename), "customer", CompareMethod.Text) Then
                    sSrv = sSrv & "/customer"
                End If

            End If
            ' The full target URL is the server path plus "/" and the file name, so the remote
            ' file keeps the local name.
            Dim ftpClient As FtpWebRequest = DirectCast(FtpWebRequest.Create(sSrv & "/" & flename), FtpWebRequest)
            ' Provide the WebPermission Credintials
            ftpClient.Credentials = New NetworkCredential(txtFTPUsername.Text, txtFTPPwd.Text)
            ' Set the request method (command) method is either STOR OR STOU depends on writing file to ftp
            ftpClient.Method = WebRequestMethods.Ftp.UploadFile

            ' Read the file and convert it to array of bytes
            lblFTPStatus.Text = "Connecting FTP  ..."
            ' The transfer runs on the UI thread, so DoEvents is what lets each status change show
            ' before the blocking call that follows.
            Application.DoEvents()
            ' The whole file is read into memory and written in one call, so memory use grows with
            ' the export's size.
            Dim fileContents As Byte() = File.ReadAllBytes(strFile)
            Using reqStream As Stream = ftpClient.GetRequestStream()
                reqStream.Write(fileContents, 0, fileContents.Length)
                lblFTPStatus.Text = "Sending File ..."
                Application.DoEvents()
                reqStream.Close()
                reqStream.Dispose()
            End Using
            lblFTPStatus.Text = "File Sent ..."
            Application.DoEvents()
            Return True
        Catch ex As Exception
            ' Any failure, whether missing file, bad URL, login or network, ends up here; the user
            ' sees the message both in a dialog and on the label.
            MsgBox(ex.Message)
            lblFTPStatus.Text = ex.Message
            Application.DoEvents()
            Return False
        End Try

    End Function

    Private Sub GroupBox4_Enter(sender As Object, e As EventArgs) Handles GroupBox4.Enter

    End Sub

    ''' <summary>
    ''' Customer code and bill-to are mutually exclusive filters: ticking this one enables its text
    ''' box and clears and locks the bill-to checkbox.
    ''' </summary>
    Private Sub chkCustCode_CheckedChanged(sender As Object, e As EventArgs) Handles chkCustCode.CheckedChanged
        If chkCustCode.Checked Then
            txtCustCode.Enabled = True
            chkBillTo.Enabled = False
            ' If bill-to was ticked, clearing it raises its own CheckedChanged, which disables
            ' txtBillTo; chkBillTo stays disabled because that handler's else branch only touches
            ' chkCustCode.
            chkBillTo.Checked = False
        Else
            txtCustCode.Enabled = False
            chkBillTo.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Mirror of chkCustCode_CheckedChanged with the roles swapped, so at most one of the two
    ''' filters can be active at a time.
    ''' </summary>
    Private Sub chkBillTo_CheckedChanged(sender As Object, e As EventArgs) Handles chkBillTo.CheckedChanged
        If chkBillTo.Checked Then
            txtBillTo.Enabled = True
            chkCustCode.Enabled = False
            chkCustCode.Checked = False
        Else
            txtBillTo.Enabled = False
            chkCustCode.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Hides all four option panels and then shows the set that belongs to the chosen order source,
    ''' so no panel from an earlier choice stays visible.
    ''' </summary>
    Private Sub cboOrderDef_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOrderDef.SelectedIndexChanged
        pnlTransType.Visible = False
        pnlOrdersAfter.Visible = False
        pnlDates.Visible = False
        pnlNetManDate.Visible = False
        ' Matching is case-insensitive; "Magento" and "magento" take the same branch.
        Select Case LCase(cboOrderDef.Text)
            Case "neto"
                pnlTransType.Visible = True
                pnlDates.Visible = True
                Exit Sub
            Case "netoman"
                pnlNetManDate.Visible = True
                pnlTransType.Visible = True
                pnlDates.Visible = False
                Exit Sub
            ' These sources show the transaction-type panel and then, by falling out of the
            ' Select, the orders-after panel too.
            Case "oapweb", "4wdweb", "magneto", "magento", "tbweb"
                pnlTransType.Visible = True
        End Select
        pnlOrdersAfter.Visible = True
    End Sub

    Private Sub btnExportProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportProducts.Click
        ' Hands all the work to exportProducts; the handler adds no checks or status updates of
        ' its own.
        exportProducts()
    End Sub
End Class
