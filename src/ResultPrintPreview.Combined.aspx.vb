Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Text
Imports System.Web.UI
Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Reflection
Imports System.Drawing
Imports System.Configuration
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.parser
Imports iTextSharp.tool.xml.pipeline.html
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml.pipeline.end
Imports System.Net.Mail
Imports System.Net.Mime
Imports Cylaza.Mediware.CAS.Core.Users
Imports System.Security.Cryptography
Imports SautinSoft
Imports System.Drawing.Imaging
Imports QRCoder


Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "Print"

    ''' <summary>
    ''' Builds one PDF from Dt and writes it into the response. Dt needs the columns GetPrintData
    ''' returns: BmcSlno, BmNo, REPTYPE, PDCODE, PdSubCode, BmcCnt, PTNO and the rest. Dt is first
    ''' reduced to print units. For each unit, a REPTYPE-specific HTML section and the
    ''' CombinedPrint.html shell are read and handed to the PatientInformationCombined and Draw
    ''' helpers. The finished text goes into a Literal, which is rendered and parsed by XMLWorker
    ''' into the open document. PrintStat "Y" sets the print-dialog open action; the default "" and
    ''' any other value leave it unset.
    ''' </summary>
    Private Sub PrintMethodforCombined(ByVal Dt As DataTable, Optional PrintStat As String = "")
        Dim strUrl As String = Request.Url.ToString()
        Try
            ' A4 with margins in points: 30 left and right, 10 top, 70 bottom. On 595 x 842 that
            ' leaves a 535 x 762 text area; rotated to 842 x 595, it leaves 782 x 515.
            Dim varmyDocument As Document = New Document(PageSize.A4, 30, 30, 10, 70)
            ' A Boolean starts as False, so a Mode value other than L or P leaves the page upright
            ' even though neither branch below assigns it.
            Dim blnLandscape As Boolean
            ' Mode=L turns the page to landscape through blnLandscape. Mode=P, any other value, or
            ' no Mode keeps A4 upright.
            If Not IsNothing(Request("Mode")) Then
                ' Request(name) searches the query string, form, cookies and server variables in
                ' turn, so Mode is honoured whichever of them carries it.
                If (Request("Mode") = "L") Then
                    blnLandscape = True
                ElseIf (Request("Mode") = "P") Then
                    blnLandscape = False
                End If
            Else
                blnLandscape = False
            End If
            If blnLandscape Then
                ' The size is set before the document is opened, so it covers the first page.
                ' Later pages started by newPage keep it, since nothing in this method sets
                ' another size.
                varmyDocument.SetPageSize(PageSize.A4.Rotate())
            End If
            ' The view has no filter or sort. ToTable(True, ...) below therefore keeps the first
            ' occurrence of each distinct key in the order of Dt's own rows.
            Dim DV As DataView = New DataView(Dt)
            ' Both tables start with no columns and keep none when their selection is empty. That
            ' is what lets the Merge below take whichever schema is present.
            Dim DTProcedure As DataTable = New DataTable()
            Dim DTPathology As DataTable = New DataTable()
            ' The page-break setting for the hospital is loaded into the field before any helper
            ' call.
            Pagebrk = New LabResultBLL().GetPageBreakParam(Session("HoCode"))

            ' Non-pathology rows are made distinct on BmcSlno, BmNo, REPTYPE, PDCODE and PTNO, so
            ' one BMCSLNO with two PDCODE values gives two rows here. The ungrouped cases rely on this
            ' and filter by PDCODE. Sorting on REPTYPE DESC sets the order of these pages.
            Dim _Rows As DataRow() = DV.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PDCODE", "PTNO").Select("[REPTYPE] NOT IN ('N','X','I')", " [REPTYPE] DESC")

            ' CopyToDataTable throws on an empty sequence, so it is called only when the selection
            ' returned rows. With none, DTProcedure stays the empty, column-less table.
            If _Rows.Count > 0 Then
                ' The copy holds only the five distinct-key columns. PdSubCode, BmcCnt and the
                ' other line columns are read later from Dt by filtering on these keys.
                DTProcedure = _Rows.CopyToDataTable()
            End If
            ' Pathology rows leave PDCODE out of the distinct key, so each BMCSLNO appears once
            ' whatever its procedure codes.
            Dim _PathoRows As DataRow() = DV.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PTNO").Select("[REPTYPE] IN ('N','X','I')", " [REPTYPE] DESC")

            If _PathoRows.Count > 0 Then
                DTPathology = _PathoRows.CopyToDataTable()
            End If
            ' Merge appends the pathology rows after the procedure rows, so pathology pages always
            ' come last, and those rows get no PDCODE value. When there is no procedure row,
            ' DTProcedure has no columns yet and Merge takes the pathology schema.
            DTProcedure.Merge(DTPathology)
            ' PDF bytes go straight into Response.OutputStream as pages finish, before the headers
            ' below are set. Those headers still reach the client only while the response is
            ' buffered.
            Dim writer As PdfWriter = PdfWriter.GetInstance(varmyDocument, Response.OutputStream)
            varmyDocument.AddAuthor("Cylaza Info Solutions")
            varmyDocument.AddCreationDate()
            varmyDocument.AddProducer()
            varmyDocument.AddHeader("Labresult", "Bill")
            varmyDocument.AddSubject("Lab Test Print")
            varmyDocument.AddTitle("Lab Result Print Formats")
            ' One row per BmNo: the first row Dt lists for that bill number, with GroupBy keeping
            ' the order in which bill numbers first appear. An empty Dt makes CopyToDataTable
            ' throw here, and control goes to the Catch before any page is written.
            Dim DtPrint As DataTable = Dt.AsEnumerable().GroupBy(Function(r) r("BmNo").ToString()).[Select](Function(g) g.First()).CopyToDataTable()

            ' The distinct list covers both halves of the input. A BMCSLNO that has both pathology
            ' and procedure lines appears once.
            Dim DTNoofBmcslnoinLabresult As DataTable = DV.ToTable(True, "BmcSlno")
            ' The footer event gets the distinct BMCSLNO list of the whole input. It is attached
            ' before the document is first opened, so it sees every page.
            Dim FooterEvent As New PDFFooter(DTNoofBmcslnoinLabresult, True)
            writer.PageEvent = FooterEvent
            ' These two strings live across the loop. Each Case sets strMISResult and Headinginfo
            ' again from its templates before using them, so no text from an earlier row's page
            ' reaches the next one.
            Dim strMISResult As String = ""
            Dim Headinginfo As String = ""
            ' dthisBmno and the five lists after it, up to dtTypeRHhisBmno, remember the quoted
            ' BMCSLNO lists already printed, one list per grouped type. ArrayList.Contains uses
            ' Equals, so a stored list matches only text identical in order, quoting and trailing
            ' comma.
            Dim dthisBmno As New ArrayList
            Dim dtBloodhisBmno As New ArrayList
            Dim dtDchisBmno As New ArrayList
            Dim dtGTThisBmno As New ArrayList
            Dim dtStoolhisBmno As New ArrayList
            Dim dtTypeRHhisBmno As New ArrayList
            ' dtNoBmno and the five lists after it remember the PTNO values already printed, one
            ' list per grouped type (N/X/I, A/B, D, G, S, Y). Within one call, a patient gets at
            ' most one page for each of these types.
            Dim dtNoBmno As New ArrayList
            Dim dtBloodBmno As New ArrayList
            Dim dtDcBmno As New ArrayList
            Dim dtGTT As New ArrayList
            Dim DTstool As New ArrayList
            Dim DTTypeRH As New ArrayList
            Dim LabCode As String

            LabCode = ""
            ' The lab outlet comes from session when present and is otherwise looked up from the
            ' hospital code. It selects the lab parameters below.
            If Not IsNothing(Session("LbCode")) Then
                ' Session values are objects. ToString.Trim gives the outlet code without
                ' surrounding spaces before it is used as lb_code in the lookup below.
                LabCode = Session("LbCode").ToString.Trim
            Else
                ' GetLabOutLet takes the hospital's outlet with the lowest lb_code and gives ""
                ' when the hospital has none. With "", GetLabParameter returns "" in every
                ' property. The panic hold and the interpretation then stay off, and an empty
                ' checked-user setting is passed on.
                LabCode = New LabResultBLL().GetLabOutLet(Session("HoCode").ToString.Trim()).Trim()
            End If

            ' These settings decide the panic-result hold, whether interpretation is printed, and
            ' which checked user signs machine results.
            Dim LABPARMS As LABParameterSettingDTO = New LabResultBLL().GetLabParameter(Session("HoCode"), LabCode)
            ''---------- for print the Selected Row on Cheif complaint window
            For i As Integer = 0 To DTProcedure.Rows.Count - 1

                ' A new Literal is made for each row to carry that page's HTML. It is never added
                ' to the page's controls and is rendered by hand below; rows that leave by
                ' Continue For do not use it.
                Dim Combined_ucResultPrint As New Literal
                ' The three code lists and Bmcslnos start empty on each row. Every case can
                ' therefore append with "'x'," and trim one trailing comma without clearing first.
                Dim subCodes As String = ""
                Dim pbcNos As String = ""
                Dim pdCodes As String = ""
                Dim pbcNosforhistopathology As String = ""
                Dim Bmcslnos As String = ""

                ' Every row is registered with the footer, including rows later skipped by
                ' Continue For or Case Else.
                FooterEvent.AddBmcSlnos(DTProcedure.Rows(i).Item("BMCSLNO"))
                ' This is set before the helper calls for the row, so anything that reads
                ' CurBmcSlno from session during them sees this row.
                Session("CurBmcSlno") = DTProcedure.Rows(i).Item("BMCSLNO")
                ' Grouped types (N/X/I, A/B, D, G, S, Y) print one page per patient and type,
                ' covering all of that patient's BMCSLNO values. The other types print one page
                ' per row.
                Select Case (DTProcedure.Rows(i).Item("REPTYPE"))
                    Case "N", "X", "I"
                        strMISResult = ""
                        Headinginfo = ""
                        ' This one-element array holds the comma that TrimEnd removes from the end
                        ' of each list built by "'x'," appends.
                        Dim seperator As Char() = New Char(0) {","c}
                        ' Only the first row of each PTNO builds the page; later rows of the same
                        ' patient for this type are skipped. Each grouped type keeps its own PTNO
                        ' list, so one patient can still get one page per type.
                        If dtNoBmno.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            dtNoBmno.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If

                        ' The PTNO filter picks up the patient's rows of every report type.
                        ' Example: BMCSLNO 11 (N) and 12 (C) for one patient give "'11','12'", and
                        ' the REPTYPE filter on Dt then keeps only the N/X/I rows. A BMCSLNO that
                        ' appears in several procedure rows is listed more than once, which the IN
                        ' filter tolerates.
                        Dim Nobmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        ' DataTable.Select compares strings without regard to case by default
                        ' (CaseSensitive is False). The ArrayList guard above compares PTNO values
                        ' exactly.
                        For Each row As DataRow In Nobmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next

                        ' This second guard is keyed on the exact quoted list. It is checked and
                        ' stored before TrimEnd, so the stored lists keep their trailing comma.
                        If dthisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dthisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            ' The selection always holds at least the current row, so
                            ' CopyToDataTable never meets an empty selection here.
                            Dim ResultDt As DataTable = Dt.Select("[BMCSLNO] IN (" & Bmcslnos & ") AND [REPTYPE]IN ('N','X','I') ").CopyToDataTable()
                            ' Server.MapPath("~") gives the application's physical root. On every
                            ' row, the templates are read again from its LabResult/html folder,
                            ' with nothing cached between rows or between calls.
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            Dim NorfileInfo As New FileInfo(FolderName & "NormalValueResultPrint.html")
                            ' FileInfo.OpenText reads the template as UTF-8. A missing file throws
                            ' FileNotFoundException, which reaches the Catch after any earlier
                            ' groups were already written into the response stream.
                            Dim NorreadFile As StreamReader = NorfileInfo.OpenText()
                            ' Templates are HTML-decoded after reading, so entity-encoded markup
                            ' in the file becomes real tags before any placeholder is replaced.
                            strMISResult = Server.HtmlDecode(NorreadFile.ReadToEnd())
                            NorreadFile.Close()

                            ' CombinedPrint.html is the page shell shared by every report type. It
                            ' becomes Headinginfo, the text that finally goes into the Literal,
                            ' while strMISResult carries the type-specific section.
                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()

                            Dim delstartValue As String = "[HeaderStart]"
                            Dim delendValue As String = "[HeaderEnd]"
                            Dim delstartIndex As Integer
                            Dim delendIndex As Integer
                            delstartIndex = strMISResult.IndexOf(delstartValue)
                            delendIndex = strMISResult.IndexOf(delendValue)
                            If (delstartIndex > -1 AndAlso delendIndex > -1) Then
                                ' Mid is 1-based, so this takes exactly the text between the two
                                ' markers. Example: "[HeaderStart]" at index 0 and "[HeaderEnd]"
                                ' at index 20 give Mid(s, 14, 7), which is the 7 characters at
                                ' 0-based positions 13 to 19.
                                Dim delvalue As String = Mid(strMISResult, delstartIndex + delstartValue.Length + 1, delendIndex - delstartIndex - delstartValue.Length)
                                ' Replace removes every occurrence of that text in the template,
                                ' not only the one between the markers. When only one marker is
                                ' found, nothing is cut, and only the markers themselves are
                                ' removed below.
                                strMISResult = strMISResult.Replace(delvalue, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                            ' These three parallel quoted lists are built in row order. Rows (S1,
                            ' 1, P1) and (S2, 2, P1) give "'S1','S2'", "'1','2'" and "'P1','P1'";
                            ' duplicates are kept.
                            For Each row As DataRow In ResultDt.Select()
                                subCodes = subCodes & "'" & row("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & row("bmccnt") & "',"
                                pdCodes = pdCodes & "'" & row("pdcode") & "',"
                            Next
                            ' TrimEnd strips any run of trailing commas, but each append adds
                            ' exactly one, so exactly one goes: "'S1','S2'," becomes "'S1','S2'".
                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            pdCodes = pdCodes.TrimEnd(seperator)

                            ' RunScript registers each script under a fresh GUID key. Two N/X/I
                            ' groups in one print register the same script twice rather than one
                            ' replacing the other.
                            _genFun.RunScript(Me, "$('.ui-dialog-titlebar', window.parent.document).css('display','block');", True)

                            ' The panic hold is on when the setting contains Y anywhere, not only
                            ' when it equals Y.
                            If LABPARMS.PanicResultAfterDRview.ToString.Contains("Y") Then
                                ' The panic check gets only the current row's BMCSLNO, but the
                                ' count, procedure and sub-test lists of the patient's whole
                                ' group. The query sorts any panic line not yet viewed by a doctor
                                ' to the front, which is why reading row 0 is enough to see one.
                                Dim DTDRview As DataTable = New LabResultBLL().ConfirmPanicResultDoctorViewed(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes)
                                ' Only the first returned row is checked. A panic result that was
                                ' checked but not yet viewed by a doctor is held back.
                                If DTDRview.Rows.Count > 0 AndAlso DTDRview.Rows(0).Item("TSC_PANIC").ToString.ToUpper() = "Y" AndAlso DTDRview.Rows(0).Item("TDC_DOCTORVIEW").ToString.ToUpper() = "N" AndAlso DTDRview.Rows(0).Item("TSC_CHECKED").ToString.ToUpper() = "Y" Then

                                    Dim DTselected As New DataTable
                                    Dim Dr As DataRow
                                    ' These four column names are the ones UpdatePrintStatus reads
                                    ' from each row of the table it is given.
                                    DTselected.Columns.Add("BmcSlno")
                                    DTselected.Columns.Add("BmcCnt")
                                    DTselected.Columns.Add("PdCode")
                                    DTselected.Columns.Add("PdSubCode")
                                    Dr = DTselected.NewRow()
                                    Dr("BmcSlno") = DTProcedure.Rows(i).Item("bmcslno")
                                    ' Stripping quotes turns "'1','2'" into "1,2". LabResultBLL
                                    ' takes code lists quoted or bare, so this single row selects
                                    ' the same lines the quoted lists would.
                                    Dr("BmcCnt") = pbcNos.Replace("'", "")
                                    Dr("PdCode") = pdCodes.Replace("'", "")
                                    Dr("PdSubCode") = subCodes.Replace("'", "")
                                    DTselected.Rows.Add(Dr)
                                    ' For a held group, the print status of all its codes is set
                                    ' to N in one row with comma-joined values (quotes stripped),
                                    ' no page is added, and LBLerror is shown. The patient's PTNO
                                    ' is already recorded, so the rest of that patient's N/X/I
                                    ' rows are not printed either.
                                    Dim blnUpdated As Boolean = New LabResultBLL().UpdatePrintStatus(DTselected, "N")

                                    ' The label is shown and the loop moves on. Pages added for
                                    ' earlier rows stay in the document, and later rows of other
                                    ' patients or types still print.
                                    LBLerror.Visible = True
                                    Continue For
                                End If
                            End If

                            ' The patient header is filled from the current row's BMCSLNO, which
                            ' is the first row of the group.
                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)
                            ' An absent interprtn gives Y. When it is present, even empty, its
                            ' value is used as it stands, and only Y prints the interpretation.
                            If Request("interprtn") <> "" Or Not IsNothing(Request("interprtn")) Then
                                showIntprtn = Request("interprtn")
                            Else
                                showIntprtn = "Y"
                            End If
                            ' ShowInterpretation must equal "Y" exactly, while the panic setting
                            ' above only has to contain a Y somewhere.
                            If LABPARMS.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" Then

                                ' bmcCntValues is split from pbcNos and pdCodeValues from pdCodes.
                                ' Only the first entry of each is used, so a group prints at most
                                ' one interpretation.
                                Dim bmcCntValues As String() = pbcNos.Replace("'", "").Split(New Char() {","c})
                                Dim pdCodeValues As String() = pdCodes.Replace("'", "").Split(New Char() {","c})
                                ' LoadInterpretationStatus gives "N" when the procedure has no
                                ' status or is unknown. Its query uses only the procedure code, so
                                ' the hospital code passed with it does not change the answer.
                                If New LabResultBLL().LoadInterpretationStatus(pdCodeValues(0), Session("HoCode")) = "Y" Then
                                    ' The procedure code is passed as the sub-test as well,
                                    ' because group interpretations are stored with the procedure
                                    ' code in the sub-test column. The "Y"c Char arguments become
                                    ' the strings "Y". The first one selects group rows, and
                                    ' neither the second flag nor the "N" mode changes what is
                                    ' returned.
                                    Dim InterPretationDt As DataTable = New LabResultBLL().GetInterPretation(DTProcedure.Rows(i).Item("bmcslno"), bmcCntValues(0), pdCodeValues(0), pdCodeValues(0), "Y"c, "Y"c, "N")
                                    If InterPretationDt.Rows.Count > 0 Then
                                        ' A NULL interpretation, like an empty result, leaves
                                        ' [GroupInterpretation] in place for the clearing Replace
                                        ' that follows.
                                        If Not IsDBNull(InterPretationDt.Rows(0).Item("interepretation")) Then
                                            ' Replace fills every occurrence of
                                            ' [GroupInterpretation] in the section, not only the
                                            ' first one.
                                            strMISResult = strMISResult.Replace("[GroupInterpretation]", InterPretationDt.Rows(0).Item("interepretation"))
                                        End If
                                    End If
                                End If
                            End If
                            ' This clears the placeholder whether or not an interpretation was
                            ' filled in, so the placeholder text never prints.
                            strMISResult = strMISResult.Replace("[GroupInterpretation]", "")

                            Dim Result As DataTable

                            ' GetResult gets the current BMCSLNO with the whole group's lists. Its
                            ' rows come back ordered by page-group order, count, test order and
                            ' sub-test, which is the order the result lines have on the page.
                            Result = New LabResultBLL().GetResult(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, "N")

                            Dim dvRemarks As DataView = New DataView(Result)
                            ' A distinct view on the remark column gives one row per different
                            ' remark text. A NULL remark counts as one of those distinct values.
                            Dim dtrResult As DataTable = dvRemarks.ToTable(True, "PDC_RESULTREMARK")
                            ' Remarks are made distinct and sorted ascending, and only the first
                            ' is printed. The Remarks label appears whenever the result table has
                            ' any row.
                            Dim ResultRows = dtrResult.Select("", "PDC_RESULTREMARK ASC")
                            ' In a DataTable sort, DBNull comes before any text. When one line has
                            ' no remark and another has "Fasting", row 0 is the NULL one, so
                            ' [ProcedureRemarks] becomes "" while the label still reads Remarks:.
                            If ResultRows.Count() > 0 Then
                                strMISResult = strMISResult.Replace("[Remarks:]", "Remarks:")
                                strMISResult = strMISResult.Replace("[ProcedureRemarks]", ResultRows(0).Item("PDC_RESULTREMARK").ToString())
                            Else
                                strMISResult = strMISResult.Replace("[Remarks:]", "")
                                strMISResult = strMISResult.Replace("[ProcedureRemarks]", "")
                            End If

                            ' The checked-user signature is drawn only for N/X/I, using the
                            ' CheckedUserForMacineResultPrint setting.
                            DrawSignatureForNormalValue(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult, LABPARMS.CheckedUserForMacineResultPrint)

                            ' DrawAuthorizedData works on the section text, strMISResult, and is
                            ' called before that section is handed to the page-level drawing call
                            ' below.
                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                            ' This call receives the whole BMCSLNO list, while the calls above
                            ' receive only the current row's BMCSLNO.
                            DrawNormalValueResultforCombined(Bmcslnos, pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)


                            ' The Literal receives Headinginfo as it stands after the drawing
                            ' calls. That shell text, not strMISResult, is what gets rendered and
                            ' parsed into the PDF.
                            Combined_ucResultPrint.Text = Headinginfo
                        End If

                    ' A and B share one PTNO list. A patient with both an A row and a B row gets a
                    ' single page covering both types.
                    Case "A", "B"
                        strMISResult = ""
                        Headinginfo = ""
                        Dim seperator As Char() = New Char(0) {","c}
                        If dtBloodBmno.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            dtBloodBmno.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If
                        ' As for N/X/I, the PTNO filter collects the patient's BMCSLNO values from
                        ' rows of every type. The REPTYPE filter on Dt below narrows the lines
                        ' back to A and B.
                        Dim Bloodbmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        For Each row As DataRow In Bloodbmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next
                        If dtBloodhisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dtBloodhisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            ' The column name needs no brackets here. DataTable expressions and
                            ' DataRow lookups match column names without regard to case, so
                            ' BMCSLNO finds Dt's BmcSlno column.
                            Dim ResultDt As DataTable = Dt.Select("BMCSLNO IN(" & Bmcslnos & ") AND [REPTYPE]IN ('A','B')").CopyToDataTable()
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            ' The file name is used exactly as written, so the blood-group
                            ' template on disk has to carry this spelling.
                            Dim BloodbroupfileInfo As New FileInfo(FolderName & "BloodBroupDeterminationPrint.html")
                            Dim BloodbroupreadFile As StreamReader = BloodbroupfileInfo.OpenText()
                            strMISResult = Server.HtmlDecode(BloodbroupreadFile.ReadToEnd())
                            BloodbroupreadFile.Close()


                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()

                            Dim delstartValue As String = "[HeaderStart]"
                            Dim delendValue As String = "[HeaderEnd]"
                            Dim delstartIndex As Integer
                            Dim delendIndex As Integer
                            delstartIndex = strMISResult.IndexOf(delstartValue)
                            delendIndex = strMISResult.IndexOf(delendValue)
                            If (delstartIndex > -1 AndAlso delendIndex > -1) Then
                                Dim delvalue As String = Mid(strMISResult, delstartIndex + delstartValue.Length + 1, delendIndex - delstartIndex - delstartValue.Length)
                                strMISResult = strMISResult.Replace(delvalue, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")


                            ' Each A/B line adds one entry to each of the three lists, so they
                            ' stay the same length and position n of each list describes line n.
                            For m As Integer = 0 To ResultDt.Rows.Count - 1
                                subCodes = subCodes & "'" & ResultDt.Rows(m).Item("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & ResultDt.Rows(m).Item("bmccnt") & "',"
                                pdCodes = pdCodes & "'" & ResultDt.Rows(m).Item("pdcode") & "',"
                            Next

                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            pdCodes = pdCodes.TrimEnd(seperator)

                            ' The header is filled from the first BMCSLNO of the patient's group,
                            ' even when the A/B lines span several bills.
                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                            ' DrawAuthorizedData gets only the current BMCSLNO, while the lists
                            ' may name lines that belong to the patient's other bills.
                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                            ' Along with the full BMCSLNO list, this gets the current row's
                            ' REPTYPE, which is A or B.
                            DrawBloodGroupTestCombined(Bmcslnos, pbcNos, pdCodes, subCodes, DTProcedure.Rows(i).Item("REPTYPE"), strMISResult, Headinginfo)
                            Combined_ucResultPrint.Text = Headinginfo
                        End If
                    ' C prints one page per DTProcedure row. A BMCSLNO with two serology
                    ' procedures gives two pages, because procedure rows stay apart by PDCODE.
                    Case "C"
                        ' The selection below always holds the current row's own lines, since that
                        ' row was taken from Dt with this BMCSLNO, type and PDCODE.
                        Dim Sero As DataTable
                        strMISResult = ""
                        ' C, F, L, M, P, U, E and T are not grouped. Each row prints its own page
                        ' from the rows of its BMCSLNO, type and PDCODE.
                        Sero = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('C') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' Serology reads its own section template. It is stripped of its header
                        ' block the same way as the other types below.
                        Dim SerfileInfo As New FileInfo(FolderName & "SerologyPrint.html")
                        Dim SerreadFile As StreamReader = SerfileInfo.OpenText()
                        strMISResult = Server.HtmlDecode(SerreadFile.ReadToEnd())
                        SerreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValueSer As String = "[HeaderStart]"
                        Dim delendValueSer As String = "[HeaderEnd]"
                        Dim delstartIndexSer As Integer
                        Dim delendIndexSer As Integer
                        delstartIndexSer = strMISResult.IndexOf(delstartValueSer)
                        delendIndexSer = strMISResult.IndexOf(delendValueSer)
                        If (delstartIndexSer > -1 AndAlso delendIndexSer > -1) Then
                            Dim delvalueSer As String = Mid(strMISResult, delstartIndexSer + delstartValueSer.Length + 1, delendIndexSer - delstartIndexSer - delstartValueSer.Length)
                            strMISResult = strMISResult.Replace(delvalueSer, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        ' With the PDCODE filter, every entry of pdCodes is the same code, once
                        ' per line: two lines of procedure P5 give "'P5','P5'".
                        For n As Integer = 0 To Sero.Rows.Count - 1
                            subCodes = subCodes & "'" & Sero.Rows(n).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Sero.Rows(n).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & Sero.Rows(n).Item("pdcode") & "',"
                        Next
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The serology call takes the section text first and the BMCSLNO second,
                        ' an argument order unlike the grouped types' calls.
                        DrawSerologyTestCombined(strMISResult, DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, Headinginfo)

                        Combined_ucResultPrint.Text = Headinginfo

                    ' D keeps its own PTNO and list guards, so a patient can get a D page beside
                    ' A/B and N/X/I pages in the same PDF.
                    Case "D"
                        strMISResult = ""
                        Headinginfo = ""
                        Dim seperator As Char() = New Char(0) {","c}
                        If dtDcBmno.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            dtDcBmno.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If
                        Dim Dcbmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        For Each row As DataRow In Dcbmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next
                        If dtDchisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dtDchisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            ' Only D lines survive this filter. BMCSLNO values in the list that
                            ' belong to other types simply match no D line.
                            Dim ResultDt As DataTable = Dt.Select("BMCSLNO IN(" & Bmcslnos & ") AND [REPTYPE]IN ('D')").CopyToDataTable()
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            ' The DC template is stripped of its [HeaderStart] to [HeaderEnd]
                            ' block below, like every other section template.
                            Dim DcfileInfo As New FileInfo(FolderName & "DCResultPrint.html")
                            Dim DcreadFile As StreamReader = DcfileInfo.OpenText()
                            strMISResult = Server.HtmlDecode(DcreadFile.ReadToEnd())
                            DcreadFile.Close()


                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()

                            Dim delstartValue As String = "[HeaderStart]"
                            Dim delendValue As String = "[HeaderEnd]"
                            Dim delstartIndex As Integer
                            Dim delendIndex As Integer
                            delstartIndex = strMISResult.IndexOf(delstartValue)
                            delendIndex = strMISResult.IndexOf(delendValue)
                            If (delstartIndex > -1 AndAlso delendIndex > -1) Then
                                Dim delvalue As String = Mid(strMISResult, delstartIndex + delstartValue.Length + 1, delendIndex - delstartIndex - delstartValue.Length)
                                strMISResult = strMISResult.Replace(delvalue, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                            ' One entry per D line in each list, in the order Dt holds those
                            ' lines.
                            For j As Integer = 0 To ResultDt.Rows.Count - 1
                                subCodes = subCodes & "'" & ResultDt.Rows(j).Item("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & ResultDt.Rows(j).Item("bmccnt") & "',"
                                pdCodes = pdCodes & "'" & ResultDt.Rows(j).Item("pdcode") & "',"
                            Next
                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            pdCodes = pdCodes.TrimEnd(seperator)


                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)
                            ' D's page-level call receives the patient's whole BMCSLNO list, as do
                            ' A/B, G, S and Y. The per-row types pass only the current BMCSLNO.
                            DrawDCResultCombined(Bmcslnos, pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)
                            Combined_ucResultPrint.Text = Headinginfo
                        End If
                    ' F is printed per row, like C: one page for each BMCSLNO and PDCODE pair of
                    ' free-form lines.
                    Case "F"
                        Dim Freeform As DataTable
                        strMISResult = ""
                        ' The filter repeats the current row's BMCSLNO, type and PDCODE, so it
                        ' returns at least that row's lines.
                        Freeform = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('F') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The free-form template is read fresh for this row; nothing from another
                        ' row's copy is reused.
                        Dim FreeformfileInfo As New FileInfo(FolderName & "FreeFormPrint.html")
                        Dim FreeformreadFile As StreamReader = FreeformfileInfo.OpenText()
                        strMISResult = Server.HtmlDecode(FreeformreadFile.ReadToEnd())
                        FreeformreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValueFree As String = "[HeaderStart]"
                        Dim delendValueFree As String = "[HeaderEnd]"
                        Dim delstartIndexFree As Integer
                        Dim delendIndexFree As Integer
                        delstartIndexFree = strMISResult.IndexOf(delstartValueFree)
                        delendIndexFree = strMISResult.IndexOf(delendValueFree)
                        If (delstartIndexFree > -1 AndAlso delendIndexFree > -1) Then
                            Dim delvalueFree As String = Mid(strMISResult, delstartIndexFree + delstartValueFree.Length + 1, delendIndexFree - delstartIndexFree - delstartValueFree.Length)
                            strMISResult = strMISResult.Replace(delvalueFree, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        For k As Integer = 0 To Freeform.Rows.Count - 1
                            subCodes = subCodes & "'" & Freeform.Rows(k).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Freeform.Rows(k).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & Freeform.Rows(k).Item("pdcode") & "',"
                        Next
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)
                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The free-form call receives the current BMCSLNO with the row's lists and
                        ' the section and shell texts.
                        DrawFreeFormResultCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)
                        Combined_ucResultPrint.Text = Headinginfo

                    ' G is grouped per patient like D. A second G row for the same PTNO skips on
                    ' the guard below.
                    Case "G"
                        strMISResult = ""
                        Headinginfo = ""
                        Dim seperator As Char() = New Char(0) {","c}
                        ' The GTT guard list is separate from the others, so a PTNO already
                        ' printed for another type still gets its G page.
                        If dtGTT.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            dtGTT.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If
                        Dim GTTbmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        For Each row As DataRow In GTTbmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next
                        If dtGTThisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dtGTThisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            Dim ResultDt As DataTable = Dt.Select("BMCSLNO IN(" & Bmcslnos & ") AND [REPTYPE]IN ('G')").CopyToDataTable()
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            ' This template has the .htm extension, as do the urine, Type/RH,
                            ' semen and cytology ones. The other types use .html.
                            Dim GTTinfo As New FileInfo(FolderName & "GttResultPrint.htm")
                            Dim GTTReadFile As StreamReader = GTTinfo.OpenText()
                            strMISResult = Server.HtmlDecode(GTTReadFile.ReadToEnd())
                            GTTReadFile.Close()


                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()

                            Dim delstartValue As String = "[HeaderStart]"
                            Dim delendValue As String = "[HeaderEnd]"
                            Dim delstartIndex As Integer
                            Dim delendIndex As Integer
                            delstartIndex = strMISResult.IndexOf(delstartValue)
                            delendIndex = strMISResult.IndexOf(delendValue)
                            If (delstartIndex > -1 AndAlso delendIndex > -1) Then
                                Dim delvalue As String = Mid(strMISResult, delstartIndex + delstartValue.Length + 1, delendIndex - delstartIndex - delstartValue.Length)
                                strMISResult = strMISResult.Replace(delvalue, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                            ' One entry per G line of the patient's bills, in Dt's row order.
                            For l As Integer = 0 To ResultDt.Rows.Count - 1
                                subCodes = subCodes & "'" & ResultDt.Rows(l).Item("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & ResultDt.Rows(l).Item("bmccnt") & "',"
                                pdCodes = pdCodes & "'" & ResultDt.Rows(l).Item("pdcode") & "',"
                            Next
                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            pdCodes = pdCodes.TrimEnd(seperator)

                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                            ' The GTT call, like the other grouped ones, gets the patient's whole
                            ' BMCSLNO list.
                            DrawGTTTestCombined(Bmcslnos, pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)
                            Combined_ucResultPrint.Text = Headinginfo
                        End If
                    ' H, J and K share one template and print per row and PDCODE. Unlike the other
                    ' types, each line is drawn into its own copy of the section.
                    Case "H", "J", "K"
                        Dim histoResult As DataTable
                        strMISResult = ""

                        ' REPTYPE comes from the procedure row of PDCODE, so the PDCODE filter
                        ' already fixes the type. Listing all three letters just accepts whichever
                        ' of them the row has.
                        histoResult = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('H','J','K') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' This first copy is stripped and drawn for the first line. The loop
                        ' reloads a fresh copy for every later line.
                        Dim histofileInfo As New FileInfo(FolderName & "HistopathologyPrint.html")
                        Dim histoReadFile As StreamReader = histofileInfo.OpenText()
                        strMISResult = Server.HtmlDecode(histoReadFile.ReadToEnd())
                        histoReadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValueigo As String = "[HeaderStart]"
                        Dim delendValueigo As String = "[HeaderEnd]"
                        Dim delstartIndexigo As Integer
                        Dim delendIndexigo As Integer
                        delstartIndexigo = strMISResult.IndexOf(delstartValueigo)
                        delendIndexigo = strMISResult.IndexOf(delendValueigo)
                        If (delstartIndexigo > -1 AndAlso delendIndexigo > -1) Then
                            Dim delvalueigo As String = Mid(strMISResult, delstartIndexigo + delstartValueigo.Length + 1, delendIndexigo - delstartIndexigo - delstartValueigo.Length)
                            strMISResult = strMISResult.Replace(delvalueigo, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                        ' subHeadinginfo gathers the drawn copies, one per histopathology line, in
                        ' histoResult row order.
                        Dim subHeadinginfo As String = ""
                        ' Each test fills its own copy of the template with single-value lists.
                        ' The filled copy is appended to subHeadinginfo, and the template is then
                        ' reloaded and stripped for the next test.
                        For x As Integer = 0 To histoResult.Rows.Count - 1
                            ' These lists grow across the loop into the full set used after it.
                            ' The draw calls inside the loop build their own single-value lists
                            ' from the current line.
                            subCodes = subCodes & "'" & histoResult.Rows(x).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & histoResult.Rows(x).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & histoResult.Rows(x).Item("pdcode") & "',"


                            ' The histopathology call gets the count and procedure code bare, and
                            ' only the sub-test quoted, e.g. "'S7'".
                            DrawHistopathologyresult(strMISResult, DTProcedure.Rows(i).Item("bmcslno"), histoResult.Rows(x).Item("bmccnt"), histoResult.Rows(x).Item("pdcode"), "'" & histoResult.Rows(x).Item("pdsubcode") & "'")
                            ' DrawAuthorizedData gets one-entry quoted lists here, so each copy is
                            ' drawn for its own line only.
                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), "'" & histoResult.Rows(x).Item("bmccnt") & "'", "'" & histoResult.Rows(x).Item("pdcode") & "'", "'" & histoResult.Rows(x).Item("pdsubcode") & "'", strMISResult)
                            ' String + String concatenates, so the section text is appended as it
                            ' stands after the two draw calls.
                            subHeadinginfo = subHeadinginfo + strMISResult

                            ' FolderName is reassigned to the same path. The fresh template
                            ' replaces the copy just appended, and the [HeaderStart] to
                            ' [HeaderEnd] block is cut again.
                            FolderName = Server.MapPath("~") & "/LabResult/html/"
                            Dim histofileInfo1 As New FileInfo(FolderName & "HistopathologyPrint.html")
                            Dim histoReadFile1 As StreamReader = histofileInfo1.OpenText()
                            strMISResult = Server.HtmlDecode(histoReadFile1.ReadToEnd())
                            histoReadFile1.Close()


                            Dim delstartValue1 As String = "[HeaderStart]"
                            Dim delendValue1 As String = "[HeaderEnd]"
                            Dim delstartIndex1 As Integer
                            Dim delendIndex1 As Integer
                            delstartIndex1 = strMISResult.IndexOf(delstartValue1)
                            delendIndex1 = strMISResult.IndexOf(delendValue1)
                            If (delstartIndex1 > -1 AndAlso delendIndex1 > -1) Then
                                Dim delvalue1 As String = Mid(strMISResult, delstartIndex1 + delstartValue1.Length + 1, delendIndex1 - delstartIndex1 - delstartValue1.Length)
                                strMISResult = strMISResult.Replace(delvalue1, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                            ' The header is filled once per line on the same Headinginfo, which
                            ' was loaded once before the loop. histoResult holds at least the
                            ' current row's line, so this runs at least once.
                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)
                        Next

                        ' After the loop the lists hold every test, comma-joined. The authorised data
                        ' of all the tests goes over the joined sections only now, where each test's
                        ' own call has filled its section, so no test gets an earlier test's data.
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)


                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, subHeadinginfo)

                        ' All per-test sections go into the one [Result] slot of the combined
                        ' page, in row order.
                        Headinginfo = Headinginfo.Replace("[Result]", subHeadinginfo.ToString)

                        For x As Integer = 0 To histoResult.Rows.Count - 1
                            subCodes = subCodes & "'" & histoResult.Rows(x).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & histoResult.Rows(x).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & histoResult.Rows(x).Item("pdcode") & "',"
                        Next

                        ' Headinginfo now carries the joined sections in its [Result] slot.
                        Combined_ucResultPrint.Text = Headinginfo

                    ' L prints per row and PDCODE. Each culture procedure of a bill gets its own
                    ' page.
                    Case "L"
                        Dim Culture As DataTable

                        ' The same three-way filter as the other per-row types returns at least
                        ' the current row's lines.
                        Culture = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('L') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()

                        strMISResult = ""
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The culture template is read for this row only and stripped of its
                        ' header block below.
                        Dim culturefileinfo As New FileInfo(FolderName & "CultureAndSensitivityPrint.html")
                        Dim culturereadFile As StreamReader = culturefileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(culturereadFile.ReadToEnd())
                        culturereadFile.Close()


                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValueCul As String = "[HeaderStart]"
                        Dim delendValueCul As String = "[HeaderEnd]"
                        Dim delstartIndexCul As Integer
                        Dim delendIndexCul As Integer
                        delstartIndexCul = strMISResult.IndexOf(delstartValueCul)
                        delendIndexCul = strMISResult.IndexOf(delendValueCul)
                        If (delstartIndexCul > -1 AndAlso delendIndexCul > -1) Then
                            Dim delvalueCul As String = Mid(strMISResult, delstartIndexCul + delstartValueCul.Length + 1, delendIndexCul - delstartIndexCul - delstartValueCul.Length)
                            strMISResult = strMISResult.Replace(delvalueCul, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        ' One entry per culture line in each list. pdCodes repeats the row's
                        ' PDCODE once per line.
                        For m As Integer = 0 To Culture.Rows.Count - 1
                            subCodes = subCodes & "'" & Culture.Rows(m).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Culture.Rows(m).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & Culture.Rows(m).Item("pdcode") & "',"
                        Next
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The culture call receives the current BMCSLNO, the lists and both texts.
                        DrawCultureResultTestCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)
                        Combined_ucResultPrint.Text = Headinginfo


                    ' M prints per row and PDCODE, like L.
                    Case "M"
                        Dim Microbiology As DataTable
                        strMISResult = ""
                        ' The filter is limited to the current row's BMCSLNO and PDCODE, so other
                        ' microbiology procedures of the bill get their own rows.
                        Microbiology = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('M') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The microbiology template is read fresh for this row.
                        Dim microbiologyfileinfo As New FileInfo(FolderName & "MicrobiologyResultPrint.html")
                        Dim microbiologyreadFile As StreamReader = microbiologyfileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(microbiologyreadFile.ReadToEnd())
                        microbiologyreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValuemic As String = "[HeaderStart]"
                        Dim delendValuemic As String = "[HeaderEnd]"
                        Dim delstartIndexmic As Integer
                        Dim delendIndexmic As Integer
                        delstartIndexmic = strMISResult.IndexOf(delstartValuemic)
                        delendIndexmic = strMISResult.IndexOf(delendValuemic)
                        If (delstartIndexmic > -1 AndAlso delendIndexmic > -1) Then
                            Dim delvaluemic As String = Mid(strMISResult, delstartIndexmic + delstartValuemic.Length + 1, delendIndexmic - delstartIndexmic - delstartValuemic.Length)
                            strMISResult = strMISResult.Replace(delvaluemic, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        ' One entry per microbiology line in each list.
                        For t As Integer = 0 To Microbiology.Rows.Count - 1
                            subCodes = subCodes & "'" & Microbiology.Rows(t).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Microbiology.Rows(t).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & Microbiology.Rows(t).Item("pdcode") & "',"
                        Next
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)
                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The microbiology call runs before DrawApprovedDoctorBasedOnUser, which
                        ' then gets the page text it produced and the sub-test list.
                        DrawMicrobiologyTestCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)
                        ' This runs after the microbiology merge and works on the combined page
                        ' text, Headinginfo, rather than on the per-test template.
                        DrawApprovedDoctorBasedOnUser(Headinginfo, DTProcedure.Rows(i).Item("bmcslno"), subCodes)

                        Combined_ucResultPrint.Text = Headinginfo

                    ' P prints per row and PDCODE, like L and M.
                    Case "P"
                        Dim MicroScopy As DataTable
                        strMISResult = ""
                        ' At least the current row's lines are selected, for the same reason as
                        ' the other per-row types.
                        MicroScopy = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('P') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The microscopy template is read fresh for this row.
                        Dim microscopyfileinfo As New FileInfo(FolderName & "MicroscopyResultPrint.html")
                        Dim microscopyreadFile As StreamReader = microscopyfileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(microscopyreadFile.ReadToEnd())
                        microscopyreadFile.Close()


                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValuemic As String = "[HeaderStart]"
                        Dim delendValuemic As String = "[HeaderEnd]"
                        Dim delstartIndexmic As Integer
                        Dim delendIndexmic As Integer
                        delstartIndexmic = strMISResult.IndexOf(delstartValuemic)
                        delendIndexmic = strMISResult.IndexOf(delendValuemic)
                        If (delstartIndexmic > -1 AndAlso delendIndexmic > -1) Then
                            Dim delvaluemic As String = Mid(strMISResult, delstartIndexmic + delstartValuemic.Length + 1, delendIndexmic - delstartIndexmic - delstartValuemic.Length)
                            strMISResult = strMISResult.Replace(delvaluemic, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        ' One entry per microscopy line in each list.
                        For u As Integer = 0 To MicroScopy.Rows.Count - 1
                            subCodes = subCodes & "'" & MicroScopy.Rows(u).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & MicroScopy.Rows(u).Item("bmccnt") & "',"
                            pdCodes = pdCodes & "'" & MicroScopy.Rows(u).Item("pdcode") & "',"
                        Next
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)
                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The microscopy call receives the current BMCSLNO only, not a
                        ' patient-wide list.
                        DrawMicroScopyTestCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)


                        Combined_ucResultPrint.Text = Headinginfo


                    ' R prints per row, and each formatted-result line of the procedure gets its
                    ' own section copy and its own QR code.
                    Case "R"
                        Dim DtFormatedresult As DataTable
                        strMISResult = ""

                        ' PDCODE is filtered as well, because procedure rows are distinct per
                        ' PDCODE, so each R row prints only its own code.
                        DtFormatedresult = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('R') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "' ").CopyToDataTable()
                        ' The template is read once before the loop and again at the end of each
                        ' pass, so every line starts from an unfilled copy.
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim FormatedfileInfo As New FileInfo(FolderName & "FormatedFormResultPrint.html")
                        Dim FormatedforReadFile As StreamReader = FormatedfileInfo.OpenText()
                        strMISResult = Server.HtmlDecode(FormatedforReadFile.ReadToEnd())
                        FormatedforReadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()

                        Dim delstartValueFormated As String = "[HeaderStart]"
                        Dim delendValueformated As String = "[HeaderEnd]"
                        Dim delstartIndexFormated As Integer
                        Dim delendIndexFomated As Integer
                        delstartIndexFormated = strMISResult.IndexOf(delstartValueFormated)
                        delendIndexFomated = strMISResult.IndexOf(delendValueformated)
                        If (delstartIndexFormated > -1 AndAlso delendIndexFomated > -1) Then
                            Dim delvalueformated As String = Mid(strMISResult, delstartIndexFormated + delstartValueFormated.Length + 1, delendIndexFomated - delstartIndexFormated - delstartValueFormated.Length)
                            strMISResult = strMISResult.Replace(delvalueformated, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                        ' strResultData collects the drawn sections, one per line, for the
                        ' [Result] slot.
                        Dim strResultData As String = ""

                        ' Each formatted result is drawn separately with single-value lists, such
                        ' as "'R1'" for pdCodes, so the lists are reset on every pass.
                        For v As Integer = 0 To DtFormatedresult.Rows.Count - 1
                            ' [combined] is set to 0 in each template copy before drawing.
                            strMISResult = strMISResult.Replace("[combined]", "0")
                            ' The lists are cleared at the top of each pass. After the loop they
                            ' hold only the last line's values.
                            subCodes = ""
                            pbcNos = ""
                            pbcNos = ""
                            pdCodes = ""
                            ' Each list is built without a trailing comma, for example "'S3'",
                            ' since it names one line.
                            subCodes = subCodes & "'" & DtFormatedresult.Rows(v).Item("pdsubcode") & "'"
                            pbcNos = pbcNos & "'" & DtFormatedresult.Rows(v).Item("bmccnt") & "'"
                            pdCodes = pdCodes & "'" & DtFormatedresult.Rows(v).Item("pdcode") & "'"


                            ' The formatted-result call gets no Headinginfo. Its section reaches
                            ' the page only through strResultData and the [Result] replacement
                            ' after the loop.
                            DrawFormattedFormTest(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)
                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                            ' Both strings start empty on every pass, so a hospital without a base
                            ' address gives no QR code for any line.
                            Dim QrvalueApi As String = ""
                            Dim maxhopath As String = ""

                            ' A new Criteria is built on every pass, so the hospital row is
                            ' queried again for each formatted line.
                            Dim criMultihp As New Criteria()
                            ' The QR base address comes from the hospital's MultiStaticIP. When
                            ' that is empty or the hospital row is missing, [QRCODE] is removed
                            ' and no code is printed.
                            criMultihp.Add("MH_Code", "=", Session("HoCode"), " ")
                            ' RetrieveAsDt exposes the hospital code as mh_code in a subquery, so
                            ' the MH_Code criterion filters on the session's hospital code.
                            Dim DTToken As DataTable = New MultiHospitalBLL().RetrieveAsDt(criMultihp)
                            If DTToken.Rows.Count > 0 Then
                                ' The column comes back as multistaticip. DataRow lookup falls
                                ' back to a case-insensitive match, so "MultiStaticIP" finds it. A
                                ' NULL value gives "".
                                maxhopath = DTToken.Rows(0).Item("MultiStaticIP").ToString()
                            End If
                            If maxhopath <> "" Then
                                ' The link points back at this page with Page=APIQRview, the
                                ' test's Pdcode and BmcSlno, Mode=P for upright output, and the
                                ' hospital and user codes from session.
                                QrvalueApi = maxhopath & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & DtFormatedresult.Rows(v).Item("pdcode") & "&BmcSlno=" & DTProcedure.Rows(i).Item("bmcslno") & "&Mode=P&HoCode=" & Session("HoCode") & "&uscode=" & Session("usercode")
                                ' Session carries an HMAC-SHA256 over Pdcode followed by BmcSlno,
                                ' so changing either value in the link no longer matches the
                                ' signature.
                                QrvalueApi += "&Session=" + _genFun.GetHMACSHA256(DtFormatedresult.Rows(v).Item("pdcode") & DTProcedure.Rows(i).Item("bmcslno"), ConfigurationManager.AppSettings("QRHmacKey"), True)
                                ' A new generator for each line. The code encodes the whole link
                                ' text built above.
                                Dim qrGenerator As New QRCodeGenerator()
                                ' Error correction level L gives the most capacity and the least
                                ' damage tolerance. GetGraphic(2) draws each module as 2 x 2
                                ' pixels, so the image grows with the link length.
                                Dim qrCodeData As QRCodeData = qrGenerator.CreateQrCode(QrvalueApi, QRCodeGenerator.ECCLevel.L)
                                ' Base64QRCode returns the image as Base64 text, PNG by default,
                                ' so it can be embedded in a data: URI without writing a file.
                                Dim qrCode As New Base64QRCode(qrCodeData)
                                Dim qrCodeGraphic As String = qrCode.GetGraphic(2)
                                ' The data: URI keeps the image inside the HTML. It therefore
                                ' reaches the img tag processor without any path, unlike the
                                ' ../Img/ paths rewritten later.
                                Dim imageURL As String = "data:image/png;base64," + qrCodeGraphic
                                strMISResult = strMISResult.Replace("[QRCODE]", "<img class='clsimgQrcode' src='" + imageURL + "'/>")
                            Else
                                ' With no base address the placeholder is removed, so the literal
                                ' text [QRCODE] does not print.
                                strMISResult = strMISResult.Replace("[QRCODE]", "")

                            End If

                            ' Sections are joined in DtFormatedresult order and placed in [Result]
                            ' after the loop.
                            strResultData = strResultData + strMISResult

                            ' A fresh, stripped template is loaded for the next result, since the
                            ' drawn copy has already been appended.
                            FolderName = Server.MapPath("~") & "/LabResult/html/"
                            ' A fresh copy for the next line. The stripping below matches the one
                            ' done before the loop.
                            Dim FormatedfileInfo1 As New FileInfo(FolderName & "FormatedFormResultPrint.html")
                            Dim FormatedforReadFile1 As StreamReader = FormatedfileInfo1.OpenText()
                            strMISResult = Server.HtmlDecode(FormatedforReadFile1.ReadToEnd())
                            FormatedforReadFile1.Close()

                            Dim delstartValuePort As String = "[HeaderStart]"
                            Dim delendValuePort As String = "[HeaderEnd]"
                            Dim delstartIndexPort As Integer
                            Dim delendIndexPort As Integer


                            delstartIndexPort = strMISResult.IndexOf(delstartValuePort)
                            delendIndexPort = strMISResult.IndexOf(delendValuePort)



                            If (delstartIndexPort > -1 AndAlso delendIndexPort > -1) Then
                                Dim delvaluePort As String = Mid(strMISResult, delstartIndexPort + delstartValuePort.Length + 1, delendIndexPort - delstartIndexPort - delstartValuePort.Length)
                                strMISResult = strMISResult.Replace(delvaluePort, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                            ' PatientInformationCombined runs once per result on the same
                            ' Headinginfo.
                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        Next

                        ' The lists have no trailing comma, so these calls leave them unchanged.
                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        ' Sections go into [Result] in DtFormatedresult row order.
                        Headinginfo = Headinginfo.Replace("[Result]", strResultData.ToString)
                        ' The Literal gets the shell with the joined formatted sections.
                        Combined_ucResultPrint.Text = Headinginfo

                    ' S is grouped per patient like D and G, with its own PTNO guard.
                    Case "S"
                        Dim stool As DataTable
                        strMISResult = ""
                        Headinginfo = ""
                        Dim seperator As Char() = New Char(0) {","c}
                        ' A PTNO already printed as S skips; the same patient still gets pages for
                        ' other types.
                        If DTstool.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            DTstool.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If
                        ' The patient's BMCSLNO values are gathered from rows of every type, as in
                        ' the other grouped cases.
                        Dim Stoolbmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        For Each row As DataRow In Stoolbmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next
                        If dtStoolhisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dtStoolhisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            ' Only the stool lines of those bills are kept. The selection holds at
                            ' least the current row's lines.
                            stool = Dt.Select("BMCSLNO IN (" & Bmcslnos & ") AND [REPTYPE]IN ('S')").CopyToDataTable()
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            ' The stool template is read fresh for the patient's page.
                            Dim stoolfileinfo As New FileInfo(FolderName & "StoolResultPrint.html")
                            Dim stoolreadFile As StreamReader = stoolfileinfo.OpenText()
                            strMISResult = Server.HtmlDecode(stoolreadFile.ReadToEnd())
                            stoolreadFile.Close()

                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()


                            Dim delstartValuestool As String = "[HeaderStart]"
                            Dim delendValuestool As String = "[HeaderEnd]"
                            Dim delstartIndexstool As Integer
                            Dim delendIndexstool As Integer
                            delstartIndexstool = strMISResult.IndexOf(delstartValuestool)
                            delendIndexstool = strMISResult.IndexOf(delendValuestool)
                            If (delstartIndexstool > -1 AndAlso delendIndexstool > -1) Then
                                Dim delvaluestool As String = Mid(strMISResult, delstartIndexstool + delstartValuestool.Length + 1, delendIndexstool - delstartIndexstool - delstartValuestool.Length)
                                strMISResult = strMISResult.Replace(delvaluestool, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                            ' One entry per stool line across the patient's bills.
                            For v As Integer = 0 To stool.Rows.Count - 1
                                subCodes = subCodes & "'" & stool.Rows(v).Item("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & stool.Rows(v).Item("bmccnt") & "',"
                                pdCodes = pdCodes & "'" & stool.Rows(v).Item("pdcode") & "',"
                            Next
                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            pdCodes = pdCodes.TrimEnd(seperator)

                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)
                            ' The stool call gets the patient's whole BMCSLNO list, like the other
                            ' grouped types.
                            DrawStoolTestCombined(Bmcslnos, pbcNos, pdCodes, subCodes, strMISResult, Headinginfo)

                            Combined_ucResultPrint.Text = Headinginfo
                        End If
                    ' U prints per row and PDCODE.
                    Case "U"
                        Dim Urine As DataTable
                        strMISResult = ""
                        ' At least the current row's urine lines are selected.
                        Urine = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('U') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The urine template is read fresh for this row.
                        Dim Urinemicrofileinfo As New FileInfo(FolderName & "urineMicroResult.htm")
                        Dim UrinemicroreadFile As StreamReader = Urinemicrofileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(UrinemicroreadFile.ReadToEnd())
                        UrinemicroreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()


                        Dim delstartValueUrine As String = "[HeaderStart]"
                        Dim delendValueUrine As String = "[HeaderEnd]"
                        Dim delstartIndexUrine As Integer
                        Dim delendIndexUrine As Integer
                        delstartIndexUrine = strMISResult.IndexOf(delstartValueUrine)
                        delendIndexUrine = strMISResult.IndexOf(delendValueUrine)
                        If (delstartIndexUrine > -1 AndAlso delendIndexUrine > -1) Then
                            Dim delvalueUrine As String = Mid(strMISResult, delstartIndexUrine + delstartValueUrine.Length + 1, delendIndexUrine - delstartIndexUrine - delstartValueUrine.Length)
                            strMISResult = strMISResult.Replace(delvalueUrine, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                        ' Urine rows add no pdcode, so pdCodes stays empty for DrawAuthorizedData
                        ' here; the same holds for the Y, E and T cases.
                        For w As Integer = 0 To Urine.Rows.Count - 1
                            ' Only sub-tests and counts are collected for urine.
                            subCodes = subCodes & "'" & Urine.Rows(w).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Urine.Rows(w).Item("bmccnt") & "',"
                        Next

                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        ' pdCodes is still "", and TrimEnd of "" stays "", so DrawAuthorizedData
                        ' below gets an empty procedure list.
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                        ' The urine call takes no procedure list at all, only the BMCSLNO, counts
                        ' and sub-tests.
                        DrawUrineMicroResultCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, subCodes, strMISResult, Headinginfo)
                        Combined_ucResultPrint.Text = Headinginfo

                    ' Y is grouped per patient like D, G and S, but, like U, it builds no
                    ' procedure list.
                    Case "Y"
                        Dim TypeRH As DataTable
                        strMISResult = ""
                        Headinginfo = ""
                        Dim seperator As Char() = New Char(0) {","c}

                        ' The Type/RH guard list is separate, so only a repeated Y row of the same
                        ' patient skips here.
                        If DTTypeRH.Contains(DTProcedure.Rows(i).Item("PTNO")) Then
                            Continue For
                        Else
                            DTTypeRH.Add(DTProcedure.Rows(i).Item("PTNO"))
                        End If
                        ' The patient's BMCSLNO values come from rows of every type.
                        Dim TypeRHbmno() As DataRow = DTProcedure.Select("[PTNO]='" & DTProcedure.Rows(i).Item("PTNO") & "'")
                        For Each row As DataRow In TypeRHbmno
                            Bmcslnos = Bmcslnos & "'" & row("BMCSLNO") & "',"
                        Next
                        If dtTypeRHhisBmno.Contains(Bmcslnos) Then
                            Continue For
                        Else
                            dtTypeRHhisBmno.Add(Bmcslnos)
                            Bmcslnos = Bmcslnos.TrimEnd(seperator)
                            ' Only Type/RH lines of those bills are kept.
                            TypeRH = Dt.Select("BMCSLNO IN (" & Bmcslnos & ") AND [REPTYPE]IN ('Y')").CopyToDataTable()
                            Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                            ' The Type/RH template is read fresh for the patient's page.
                            Dim typeinfo As New FileInfo(FolderName & "TypeRHprint.htm")
                            Dim typeReadFile As StreamReader = typeinfo.OpenText()
                            strMISResult = Server.HtmlDecode(typeReadFile.ReadToEnd())
                            typeReadFile.Close()


                            Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                            Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                            Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                            combinedreadFile.Close()


                            Dim delstartValueTypr As String = "[HeaderStart]"
                            Dim delendValueTypr As String = "[HeaderEnd]"
                            Dim delstartIndexTypr As Integer
                            Dim delendIndexTypr As Integer
                            delstartIndexTypr = strMISResult.IndexOf(delstartValueTypr)
                            delendIndexTypr = strMISResult.IndexOf(delendValueTypr)
                            If (delstartIndexTypr > -1 AndAlso delendIndexTypr > -1) Then
                                Dim delvalueTypr As String = Mid(strMISResult, delstartIndexTypr + delstartValueTypr.Length + 1, delendIndexTypr - delstartIndexTypr - delstartValueTypr.Length)
                                strMISResult = strMISResult.Replace(delvalueTypr, "")
                            End If
                            strMISResult = strMISResult.Replace("[HeaderStart]", "")
                            strMISResult = strMISResult.Replace("[HeaderEnd]", "")

                            ' Counts and sub-tests only; pdCodes stays "".
                            For z As Integer = 0 To TypeRH.Rows.Count - 1
                                subCodes = subCodes & "'" & TypeRH.Rows(z).Item("pdsubcode") & "',"
                                pbcNos = pbcNos & "'" & TypeRH.Rows(z).Item("bmccnt") & "',"
                            Next
                            subCodes = subCodes.TrimEnd(seperator)
                            pbcNos = pbcNos.TrimEnd(seperator)
                            ' Trimming "" gives "", which is passed on as the procedure list
                            ' below.
                            pdCodes = pdCodes.TrimEnd(seperator)

                            PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                            DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)

                            ' Like the other grouped types, this receives the whole BMCSLNO list
                            ' for the patient.
                            DrawTypeRHTestCombined(Bmcslnos, pbcNos, subCodes, strMISResult, Headinginfo)
                            Combined_ucResultPrint.Text = Headinginfo
                        End If
                    ' E prints per row and PDCODE, without a procedure list.
                    Case "E"
                        Dim Semen As DataTable
                        strMISResult = ""
                        ' At least the current row's semen-analysis lines are selected.
                        Semen = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('E') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The semen-analysis template is read fresh for this row.
                        Dim semenfileinfo As New FileInfo(FolderName & "SemenAnalysisResultPrint.htm")
                        Dim semenreadFile As StreamReader = semenfileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(semenreadFile.ReadToEnd())
                        semenreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()


                        Dim delstartValueCyto As String = "[HeaderStart]"
                        Dim delendValueCyto As String = "[HeaderEnd]"
                        Dim delstartIndexCyto As Integer
                        Dim delendIndexCyto As Integer
                        delstartIndexCyto = strMISResult.IndexOf(delstartValueCyto)
                        delendIndexCyto = strMISResult.IndexOf(delendValueCyto)
                        If (delstartIndexCyto > -1 AndAlso delendIndexCyto > -1) Then
                            Dim delvalueCyto As String = Mid(strMISResult, delstartIndexCyto + delstartValueCyto.Length + 1, delendIndexCyto - delstartIndexCyto - delstartValueCyto.Length)
                            strMISResult = strMISResult.Replace(delvalueCyto, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                        ' Only sub-tests and counts are collected.
                        For aa As Integer = 0 To Semen.Rows.Count - 1
                            subCodes = subCodes & "'" & Semen.Rows(aa).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Semen.Rows(aa).Item("bmccnt") & "',"
                        Next

                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)
                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)
                        ' The semen call takes the BMCSLNO, counts and sub-tests but no procedure
                        ' list.
                        DrawSemenAnalysisTestCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, subCodes, strMISResult, Headinginfo)


                        Combined_ucResultPrint.Text = Headinginfo
                    ' T prints per row and PDCODE, the same way as E.
                    Case "T"
                        Dim Cytology As DataTable
                        strMISResult = ""
                        ' At least the current row's cytology lines are selected.
                        Cytology = Dt.Select("BMCSLNO='" & DTProcedure.Rows(i).Item("BMCSLNO") & "' AND [REPTYPE]IN ('T') AND [PDCODE]='" & DTProcedure.Rows(i).Item("PDCODE") & "'").CopyToDataTable()
                        Dim FolderName As String = Server.MapPath("~") & "/LabResult/html/"
                        ' The cytology template is read fresh for this row.
                        Dim cytologyfileinfo As New FileInfo(FolderName & "CytologyResultPrint.htm")
                        Dim cytologyreadFile As StreamReader = cytologyfileinfo.OpenText()
                        strMISResult = Server.HtmlDecode(cytologyreadFile.ReadToEnd())
                        cytologyreadFile.Close()

                        Dim combinedFileinfo As New FileInfo(FolderName & "CombinedPrint.html")
                        Dim combinedreadFile As StreamReader = combinedFileinfo.OpenText()
                        Headinginfo = Server.HtmlDecode(combinedreadFile.ReadToEnd())
                        combinedreadFile.Close()


                        Dim delstartValueCyto As String = "[HeaderStart]"
                        Dim delendValueCyto As String = "[HeaderEnd]"
                        Dim delstartIndexCyto As Integer
                        Dim delendIndexCyto As Integer
                        delstartIndexCyto = strMISResult.IndexOf(delstartValueCyto)
                        delendIndexCyto = strMISResult.IndexOf(delendValueCyto)
                        If (delstartIndexCyto > -1 AndAlso delendIndexCyto > -1) Then
                            Dim delvalueCyto As String = Mid(strMISResult, delstartIndexCyto + delstartValueCyto.Length + 1, delendIndexCyto - delstartIndexCyto - delstartValueCyto.Length)
                            strMISResult = strMISResult.Replace(delvalueCyto, "")
                        End If
                        strMISResult = strMISResult.Replace("[HeaderStart]", "")
                        strMISResult = strMISResult.Replace("[HeaderEnd]", "")
                        ' Only sub-tests and counts are collected; pdCodes stays "".
                        For bb As Integer = 0 To Cytology.Rows.Count - 1
                            subCodes = subCodes & "'" & Cytology.Rows(bb).Item("pdsubcode") & "',"
                            pbcNos = pbcNos & "'" & Cytology.Rows(bb).Item("bmccnt") & "',"
                        Next

                        Dim seperator As Char() = New Char(0) {","c}
                        subCodes = subCodes.TrimEnd(seperator)
                        pbcNos = pbcNos.TrimEnd(seperator)
                        pdCodes = pdCodes.TrimEnd(seperator)

                        PatientInformationCombined(DTProcedure.Rows(i).Item("bmcslno"), Headinginfo)

                        DrawAuthorizedData(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, pdCodes, subCodes, strMISResult)
                        ' The cytology call gets the same arguments as the semen one: BMCSLNO,
                        ' counts, sub-tests and both texts.
                        DrawCytologyTestCombined(DTProcedure.Rows(i).Item("bmcslno"), pbcNos, subCodes, strMISResult, Headinginfo)

                        Combined_ucResultPrint.Text = Headinginfo

                    ' A REPTYPE not listed above, e.g. "Z", adds no page and does not open the
                    ' document for that row.
                    Case Else
                        Continue For
                End Select
                ' Each group starts on a new page through the footer event before its HTML is
                ' parsed; the first group opens the document.
                If varmyDocument.IsOpen() Then FooterEvent.newPage(varmyDocument, True) Else varmyDocument.Open()
                ' Relative image paths become physical paths under LabResult/Img, e.g.
                ' "../Img/x.png" becomes "<app root>/LabResult/Img/x.png", so the image tag
                ' processor can read the files from disk.
                Combined_ucResultPrint.Text = Combined_ucResultPrint.Text.Replace("../Img/", System.Web.HttpContext.Current.Server.MapPath("~") & "/LabResult/Img/")
                ' sw collects the rendered HTML. It is both the text that is parsed and the text
                ' written to the log file.
                Dim sw As StringWriter = New StringWriter()

                ' HtmlTextWriter writes into sw, so RenderControl below leaves the Literal's text
                ' in the StringWriter.
                Dim hw As HtmlTextWriter = New HtmlTextWriter(sw)
                ' Rendering the Literal gives the page HTML as it stands.
                Combined_ucResultPrint.RenderControl(hw)

                ' A new CSS resolver is built for each group, so no style state carries over from
                ' the previous group's parse.
                Dim cssResolver1 As StyleAttrCSSResolver = New StyleAttrCSSResolver()
                ' The same CommonStyles.css is applied to every group and is read again on each
                ' pass.
                Dim cssFile As ICssFile = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))
                cssResolver1.AddCss(cssFile)
                ' Font names met in the CSS or HTML are resolved through this provider.
                Dim fontProvider As XMLWorkerFontProvider = New XMLWorkerFontProvider()
                ' The CSS appliers turn the resolved styles into iTextSharp element properties,
                ' using the font provider above.
                Dim cssAppliers As CssAppliersImpl = New CssAppliersImpl(fontProvider)
                ' The context holds the tag factory and the CSS appliers that the HTML pipeline
                ' uses for this group.
                Dim htmlContext As HtmlPipelineContext = New HtmlPipelineContext(cssAppliers)
                ' This first factory is replaced below by the one with the custom img processor;
                ' the last SetTagFactory call is the one used.
                htmlContext.SetTagFactory(Tags.GetHtmlTagProcessorFactory())
                ' A fresh default factory, changed below without touching the one set on the line
                ' above.
                Dim TagFactory As DefaultTagProcessorFactory = Tags.GetHtmlTagProcessorFactory()
                ' Only the img handling is swapped. The MapPath'd file paths and the QR data: URIs
                ' both go through CustomImageTagProcessor.
                TagFactory.RemoveProcessor("img") ' remove the default processor
                TagFactory.AddProcessor("img", New CustomImageTagProcessor())
                ' SetAcceptUnknown(True) lets tags without a processor pass instead of failing the
                ' parse. AutoBookmark(True) lets headings create PDF bookmarks.
                htmlContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(TagFactory)
                ' Content passes through CSS resolution, then HTML to elements, and finally the
                ' PdfWriterPipeline, which adds the elements to varmyDocument through writer.
                Dim combined As CssResolverPipeline = New CssResolverPipeline(cssResolver1, New HtmlPipeline(htmlContext, New PdfWriterPipeline(varmyDocument, writer)))

                ' True for both the worker and the parser makes them treat the input as HTML
                ' rather than strict XML.
                Dim worker As XMLWorker = New XMLWorker(combined, True)
                ' The parser feeds the worker, which drives the pipeline built above.
                Dim xmlParser As XMLParser = New XMLParser(True, worker)
                ' With LogGenFile set to 1, each group's HTML is saved. A missing setting converts
                ' to 0.
                Dim logging As Integer = ConfigurationManager.AppSettings("LogGenFile")

                ' logging is an Integer and cannot be Nothing, so a missing setting has already
                ' become 0 by this point.
                If IsNothing(logging) Then logging = 0
                ' Only the value 1 logs; any other number leaves logging off. Text that is not a
                ' number fails the conversion above, and the print ends in the Catch.
                If (logging = 1) Then
                    Dim txtWriter As StreamWriter
                    Dim fs As FileStream = Nothing
                    ' ../Errorlog/ is resolved relative to this page, so it names an Errorlog
                    ' folder one level above LabResult.
                    Dim str As String = Server.MapPath("../Errorlog/")
                    ' The name uses a 12-hour clock without AM/PM. Two groups in the same second,
                    ' or at the same clock time twelve hours apart, share one file and the later
                    ' one is appended.
                    Dim fileName As String = str + "LR" + DateTime.Now.ToString("ddMMyyyyhhmmss") + ".html"
                    ' File.Create does not create folders, so the Errorlog folder has to exist for
                    ' the log file to be written.
                    If Not System.IO.File.Exists(fileName) Then
                        fs = System.IO.File.Create(fileName)
                    Else
                        fs = New FileStream(fileName, FileMode.Append)
                    End If
                    txtWriter = New StreamWriter(fs)
                    ' The log holds exactly the text handed to the parser, including the physical
                    ' image paths.
                    txtWriter.Write(sw.ToString())
                    txtWriter.Close()
                    fs.Dispose()
                End If

                ' The parse writes this group's content into the open document, after the new
                ' page.
                xmlParser.Parse(New StringReader(sw.ToString()))
                ' Flush pushes out whatever the parser still holds, so the group is complete
                ' before the next newPage or Close.
                xmlParser.Flush()
                ' When PrintStat is Y, the open action is set on each pass, and the viewer opens
                ' the print dialog when the PDF is shown.
                If PrintStat = "Y" Then
                    ' PRINTDIALOG is the named action that opens the viewer's print dialog. A
                    ' later group sets the same action again, and the last call is the one kept.
                    Dim action As PdfAction = New PdfAction(PdfAction.PRINTDIALOG)
                    writer.SetOpenAction(action)
                End If
            Next
            ' Closing finishes the PDF in the response stream; no content can be added after this.
            varmyDocument.Close()
            ' The guard lists are emptied only after the whole loop, so they applied across every
            ' row of this call.
            dthisBmno.Clear()
            dtBloodhisBmno.Clear()
            dtDchisBmno.Clear()
            dtGTThisBmno.Clear()
            dtStoolhisBmno.Clear()
            dtTypeRHhisBmno.Clear()
            dtNoBmno.Clear()
            dtBloodBmno.Clear()
            dtDcBmno.Clear()
            dtGTT.Clear()
            DTstool.Clear()
            DTTypeRH.Clear()

            ' Two prints in the same second get the same file name; the name only labels the
            ' inline response.
            Dim tempFileName As String
            ' The file name uses 24-hour time; a time of 14:05:09 gives a name ending
            ' _14_05_09.pdf.
            tempFileName = "LabResult_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"

            ' application/pdf tells the browser the body is a PDF. The iTextSharp output already
            ' in the stream is the body.
            Response.ContentType = "application/pdf"
            ' inline asks the browser to show the PDF instead of saving it.
            Response.AddHeader("content-disposition", "inline;filename=" & tempFileName)
            ' No-cache stops the browser from reusing an earlier copy when the same print is
            ' opened again.
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            ' CompleteRequest does not end this method. The next line still runs, and ASP.NET
            ' skips to EndRequest once the handler returns.
            HttpContext.Current.ApplicationInstance.CompleteRequest()
            ' This registers a SetWidth() startup call through RunScript, with a fresh GUID key
            ' like the earlier registrations.
            _genFun.RunScript(Me, "SetWidth();", True)

        Catch ex As Exception
            ' Errors are logged with the method name and raw URL and are not rethrown, so the
            ' client gets whatever was already written.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

#End Region


End Class
