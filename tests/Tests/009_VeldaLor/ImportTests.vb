' Imports Excel rows into store tables through PBSImportPanel, set up the way the bridge's
' pbsimport opens it. ImportSheet writes the rows to a one-sheet workbook, picks the import type
' and starts a timer. The timer types the file name into the open-file dialog, presses its button
' and closes message boxes while the link click blocks on the modal dialog. The tests then read
' the tables back, one with DAO and one through StoreData.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Excel import into PBS tables from its screen (PBSImportPanel, as the bridge's pbsimport opens it).
    <Collection("VeldaLor screens")>
    Public Class ImportTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
        End Sub

        <Fact>
        Public Sub ThreeRowSpreadsheetImportsIntoProduct()
            Dim store As String = ReportServiceHost.NewStore("update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#")
            ' The first row holds the column headers; the rows after it become Product records.
            ImportSheet(store, "Product", "Product", {New Object() {"Part", "Descr", "Price1"}, New Object() {"N1", "Wiper blade", 9.5}, New Object() {"N2", "Spark plug", 6.0}, New Object() {"N3", "Fuel filter", 22.0}})

            Dim db = New Microsoft.Office.Interop.Access.Dao.DBEngine().OpenDatabase(store & "/pbs.mdb")
            ' Access SQL takes * as its wildcard in LIKE, so this selects parts starting with N,
            ' sorted so the order matches the expected list.
            Dim rs = db.OpenRecordset("select Part, Descr from Product where Part like 'N*' order by Part")
            Dim found As New List(Of String)
            Do Until rs.EOF
                found.Add(rs.Fields("Part").Value & " " & rs.Fields("Descr").Value)
                rs.MoveNext()
            Loop
            ' Closes the database before the asserts.
            db.Close()
            Assert.Equal({"N1 Wiper blade", "N2 Spark plug", "N3 Fuel filter"}, found)
        End Sub

        <Fact>
        Public Sub UnchangedReferencePart_IsNotRewritten()
            Dim store As String = ReportServiceHost.NewStore("update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#")
            ' The existing reference row carries an old DateUpdated value, and the sheet then
            ' offers identical values for it.
            ReportServiceHost.Exec(store & "/pbsref.mdb", "insert into RefPart (MfgCode, Part, [Desc], DateUpdated) values ('M1', 'R1', 'Rotor', #01/Jan/2020#)")
            ImportSheet(store, "Reference File - Mfg/Part", "RefPart", {New Object() {"MfgCode", "Part", "Desc"}, New Object() {"M1", "R1", "Rotor"}})

            ' the sheet changes nothing, so the row keeps its date
            Assert.Equal(#1/1/2020#, CDate(StoreData.Rows(store & "/pbsref.mdb", "SELECT DateUpdated FROM RefPart WHERE Part = 'R1'")(0)(0)))
        End Sub

        ' Saves the rows as a one-sheet workbook and imports it from the import screen as type. The
        ' file dialog and the closing message are answered as a user would: the file name typed,
        ' then Open; then OK.
        Private Sub ImportSheet(store As String, type As String, sheetName As String, rows As Object()())
            Dim sheet As String = Path.Combine(Path.GetTempPath(), "import-" & Guid.NewGuid.ToString("N") & ".xlsx")
            Dim ef As New GemBox.Spreadsheet.ExcelFile
            Dim ws = ef.Worksheets.Add(sheetName)
            For r As Integer = 0 To rows.Length - 1
                For c As Integer = 0 To rows(r).Length - 1
                    ws.Cells(r, c).Value = rows(r)(c)
                Next
            Next
            ' The workbook is saved to a unique temporary file, and the timer later types this
            ' path into the file dialog.
            ef.Save(sheet)

            app.processFunction("storetoken", WebHost.ServerToken())
            Dim panel As New PBSImportPanel
            ' The command parts are the command name, store folder, web host address, an empty
            ' part and the user.
            panel.readCommand({"pbsimport", store, WebHost.Address, "", "joe"})
            panel.Show()
            Dim screen As PBSImport = panel.Controls.OfType(Of PBSImport).First()
            ' The chosen type picks the target table for the import.
            screen.cboType.SelectedItem = type
            Dim answer As New Timer With {.Interval = 300}
            AddHandler answer.Tick, Sub()
                                        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                                        ' Reaches the dialog's non-public name box and open button
                                        ' through reflection. The box is Nothing or hidden until
                                        ' the dialog shows, and the empty-text check makes the
                                        ' path get typed only once.
                                        Dim name = CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(screen.OpenFileDialog1), ComboBox)
                                        If name IsNot Nothing AndAlso name.Visible AndAlso name.Text = "" Then
                                            name.Text = sheet
                                            CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(screen.OpenFileDialog1), Button).PerformClick()
                                        End If
                                        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                            box.Close()
                                        Next
                                    End Sub
            answer.Start()
            ' Raises the link's protected click handler with its first link as a user's click
            ' would; the file dialog it opens is modal, so the call returns only after the timer
            ' has pressed Open.
            GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(screen.lnkLoadXLS, {New LinkLabelLinkClickedEventArgs(screen.lnkLoadXLS.Links(0))})
            ' Update runs after the sheet is loaded; All follows it.
            screen.btnUpdate.PerformClick()
            screen.btnAll.PerformClick()
            answer.Stop()
            ' Disposes the panel once the timer stops; the workbook file stays in the temporary
            ' folder.
            panel.Dispose()
        End Sub
    End Class
End Namespace
