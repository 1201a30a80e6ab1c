' Builds a lab result PDF and streams it straight into the HTTP response. One method takes a table
' of result rows and works out the report sections to print. It fills an HTML template for each
' section and renders it with the iTextSharp XMLWorker into one A4 document. Rows are reduced to
' distinct sections, split per child test for configured breakable procedures, and sorted by
' page-group order or report type. Seen-lists kept across the loop stop a sample or blood group
' from printing twice. The document opens on the first section not skipped, and response headers
' are set after it closes.
#Region "Directives"
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail
Imports System.Configuration
Imports System.Web.Mail

#Region "iText"

Imports QRCoder
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Text
Imports System.IO
Imports iTextSharp.tool.xml.css.CssFileImp

Imports iTextSharp.tool.xml

Imports System.Web.Configuration
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.html
Imports iTextSharp.tool.xml.parser
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.pipeline.end
Imports iTextSharp.tool.xml.pipeline.html
#End Region
#End Region


Partial Class LabResult_ResultPrintPreview

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
#Region "Methods"
    ''' <summary>
    ''' Renders every printable section of Dt into one PDF written to Response.OutputStream. Dt must
    ''' carry BmcSlno, BmNo, REPTYPE, SMC_SLNO, PDCODE, pdsubcode and bmccnt, plus PGCODE when the
    ''' lab's page-break setting is Y, and the session must hold HoCode. PrintStat Y makes the
    ''' finished PDF open the print dialog. Any exception is logged and swallowed, so a failure
    ''' partway through leaves whatever was already streamed rather than an error page.
    ''' </summary>
    Private Sub PrintMethod(ByVal Dt As DataTable, Optional ByVal PrintStat As String = "")
        Dim Landsc As Boolean
        Dim currentUrl As String = Request.Url.ToString()
        Dim LabwisePara As New LABParameterSettingDTO
        Try
            ' The margin setting is a comma list read in left, right, top, bottom order, matching
            ' the Document constructor. With the setting absent, the default gives 30 points left
            ' and right, 10 at the top and 70 at the bottom. A list with fewer than four entries
            ' makes the index lookups throw, which ends the print through the catch block.
            Dim margin As String = ConfigurationManager.AppSettings("LabResultPrintMarginLeftRightTopBottom")
            If IsNothing(margin) Then
                margin = "30,30,10,70"
            End If
            Dim mar() As String = margin.Split(",")
            Dim document As New Document(PageSize.A4, CDbl(mar(0)), CDbl(mar(1)), CDbl(mar(2)), CDbl(mar(3)))
            ' Mode L turns the page to landscape. P, a missing Mode or any other value leaves
            ' portrait, because Landsc starts as False.
            If Not IsNothing(Request("Mode")) Then
                If Request("Mode") = "L" Then
                    Landsc = True
                ElseIf Request("Mode") = "P" Then
                    Landsc = False
                End If
            Else
                Landsc = False
            End If
            If Landsc Then
                ' Rotate swaps the width and height of A4, and the margins set above keep their
                ' left, right, top and bottom meaning on the wider page.
                document.SetPageSize(PageSize.A4.Rotate())
            End If
            ' DT1 collects the candidate sections. DT2 first holds the normal-value rows and is
            ' later reused for each section's full set of result lines.
            Dim DT1, DT2, DT3 As DataTable
            Dim dv As New DataView(Dt)
            DT1 = New DataTable
            DT2 = New DataTable
            Dim Labcode As String = ""
            ' The lab code comes from the session when set, otherwise from the outlet linked to
            ' the hospital code. The lab settings fetched with it drive page breaking, panic
            ' checks, interpretation and signatures further down.
            If Not IsNothing(Session("LbCode")) Then
                Labcode = Session("LbCode").ToString().Trim()
            Else
                ' Session HoCode is required on this path. If it is missing, ToString throws and
                ' the catch block ends the print.
                Labcode = New LabResultBLL().GetLabOutLet(Session("HoCode").ToString().Trim).Trim()
            End If
            LabwisePara = New LabResultBLL().GetLabParameter(Session("HoCode"), Labcode)
            ' The service-number search flag is kept in view state so it survives postbacks of
            ' this page.
            Me.ViewState("ServiceNoWiseSearch") = LabwisePara.EnableSrvceNosearch
            ' Pagebrk is a page-level field, not a local. From here on, its value Y adds the
            ' procedure group code PGCODE to every row filter and sort.
            Pagebrk = LabwisePara.PrintPageBreak
            If Pagebrk = "Y" Then
                ' Non-normal report types keep PDCODE and BmcCnt in the distinct projection, so
                ' they yield one section per procedure. The sort here is PGCODE ascending, then
                ' REPTYPE descending, though a later sort replaces it.
                Dim DrRows1() As DataRow = dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PGCODE", "PDCODE", "BmcCnt", "SMC_SLNO").Select("[REPTYPE] NOT IN ('N','X','I')", " [PGCODE] ASC,[REPTYPE] DESC")
                If DrRows1.Count > 0 Then
                    DT1 = DrRows1.CopyToDataTable()
                End If
                Dim DrRows2() As DataRow = dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PGCODE", "SMC_SLNO").Select("[REPTYPE] IN ('N','X','I')", "[PGCODE] ASC,[REPTYPE] DESC")
                If DrRows2.Count > 0 Then
                    DT2 = DrRows2.CopyToDataTable()
                End If
                ' Merge appends DT2's rows under DT1's schema, leaving PDCODE and BmcCnt null on
                ' normal-value rows. If no non-normal row exists, DT1 is still the empty table
                ' with no columns, so it takes DT2's narrower schema without PDCODE.
                DT1.Merge(DT2)
            Else
                ' Without page breaks, PGCODE is left out of both projections. The same split
                ' between normal and other types still applies.
                Dim DrRows1() As DataRow = dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PDCODE", "BmcCnt", "SMC_SLNO").Select("[REPTYPE] NOT IN ('N','X','I')", " [REPTYPE] DESC")
                If DrRows1.Count > 0 Then
                    DT1 = DrRows1.CopyToDataTable()
                End If
                Dim DrRows2() As DataRow = dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "SMC_SLNO").Select("[REPTYPE] IN ('N','X','I')", " [REPTYPE] DESC")
                If DrRows2.Count > 0 Then
                    DT2 = DrRows2.CopyToDataTable()
                End If
                DT1.Merge(DT2)
            End If
            ' Re-sorting by REPTYPE ascending gives the merged rows one order. If Dt yields no
            ' rows at all, CopyToDataTable throws and the catch block only logs it, so no PDF is
            ' produced.
            DT1 = DT1.Select("", "[REPTYPE] ASC").CopyToDataTable()
            ' Binding the writer to Response.OutputStream means pages go straight to the client as
            ' they are written. The PDF is never held as a separate file.
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, Response.OutputStream)
            ' Document metadata must be added before Open, so these calls have to stay ahead of
            ' the first section.
            document.AddAuthor("Cylaza Info Solutions")
            document.AddCreationDate()
            document.AddProducer()
            document.AddHeader("Labresult", "Bill")
            document.AddSubject("Lab Test Print")
            document.AddTitle("Lab Result Print Formats")
            DT3 = Dt.AsEnumerable().GroupBy(Function(r) r.Field(Of String)("BmcSlno")).Select(Function(grp) grp.First()).CopyToDataTable() ' Select DISTINCT BmcSlno 
            ' The distinct bill numbers go to the footer event before the document opens, so the
            ' event is in place for the very first page. Each section also reports its own bill
            ' number later.
            Dim DtDistBmcSlno As DataTable = dv.ToTable(True, "BmcSlno")
            Dim FooterEvent As New PDFFooter(DtDistBmcSlno, "N")
            writer.PageEvent = FooterEvent
            Dim FileHTML As String = ""
            ' These three lists are seen-sets that live for the whole loop. They hold the keys of
            ' normal-value sections already printed, the page groups already printed, and the
            ' bills whose blood group page is done.
            Dim PrintPgncode As New ArrayList
            Dim ShowbmcSno As New ArrayList
            Dim ShowBloodGrpSno As New ArrayList
            Dim filename As String
            Dim BreakableProcedureGroups As String
            ' These are running indexes into the lines of a free-form (F) or microbiology (M)
            ' procedure. Consecutive DT1 rows of such a procedure each print a different line.
            Dim PagePharcount, MicroPagecount As Integer
            Dim IsBloodSugNrm As Boolean = False
            ' DTDetails copies DT1's columns and then gains PGN_ORDER, PDCODESUB and, when
            ' missing, PDCODE. Every row below can then be written the same way.
            Dim DTDetails As DataTable = DT1.Clone
            Dim colms As DataColumnCollection = DT1.Columns
            Dim dr1 As Data.DataRow
            Dim dr2 As Data.DataRow

            ' PDCODE exists only when DT1 had at least one non-normal row, as the merge above
            ' shows. IsBloodSugNrm records that.
            If colms.Contains("PDCODE") Then
                IsBloodSugNrm = True
            End If

            ' The breakable list is a raw configuration string. A missing setting becomes empty,
            ' so the Contains test further down returns False for any non-empty code.
            BreakableProcedureGroups = ConfigurationManager.AppSettings("BreakableProcedureGroups")
            If IsNothing(BreakableProcedureGroups) Then
                BreakableProcedureGroups = ""
            End If

            ' PGN_ORDER is typed Integer so that sorting by it is numeric. For example, 10 sorts
            ' after 9 rather than before it.
            DTDetails.Columns.Add("PGN_ORDER", GetType(Integer))
            DTDetails.Columns.Add("PDCODESUB")
            If Not IsBloodSugNrm Then
                DTDetails.Columns.Add("PDCODE")
            End If

            ' Each DT1 row becomes one or more DTDetails rows. Each copies the bill, sample and
            ' report type, plus the group and its display order when page breaks are on.
            For Each dr As DataRow In DT1.Rows
                dr2 = DTDetails.NewRow
                dr2("BmcSlno") = dr("BmcSlno")
                dr2("BmNo") = dr("BmNo")
                ' SMC_SLNO may be DBNull. The section filters later add a sample condition only
                ' when it is not null.
                dr2("SMC_SLNO") = dr("SMC_SLNO")

                If IsBloodSugNrm Then
                    dr2("pdcode") = dr("pdcode")
                Else
                    dr2("pdcode") = ""
                End If

                Dim ResultBLL As New LabResultBLL
                dr2("REPTYPE") = dr("REPTYPE")
                If Pagebrk = "Y" Then
                    dr2("PGCODE") = dr("PGCODE")
                    ' PGN_ORDER is an Integer column, so the later sort is numeric. A group with
                    ' no order keeps DBNull. The lookup runs once per row.
                    Dim Pgnord As String = ResultBLL.GetPgnorder(dr("PGCODE").ToString)
                    If Not IsNothing(Pgnord) Then
                        dr2("PGN_ORDER") = Pgnord
                    End If
                End If

                ' A null or blank procedure code, as on every normal-value row, passes straight
                ' through with an empty PDCODESUB.
                Dim pdcode As Object = If(Not IsDBNull(dr2("pdcode")), dr2("pdcode"), "")
                If pdcode.ToString().Trim().Length > 0 Then
                    Dim GetChildPD() As DataRow
                    ' Contains checks the code against the raw config string, so a code found
                    ' anywhere in it counts as breakable. A breakable procedure is replaced by one
                    ' row per matching Dt row for the same procedure and report type; three
                    ' sub-tests give three rows. If Dt has no such rows, the procedure adds no row
                    ' at all.
                    If BreakableProcedureGroups.Contains(pdcode) Then
                        GetChildPD = Dt.Select("[PDCODE]='" & pdcode & "' AND [REPTYPE]='" & dr2("REPTYPE") & "'")
                        For Each cpd As DataRow In GetChildPD
                            dr1 = DTDetails.NewRow
                            ' ItemArray copies every value of dr2 at once. Each child row
                            ' therefore inherits bill, sample, group and order, and only PDCODESUB
                            ' differs.
                            dr1.ItemArray = dr2.ItemArray
                            dr1("PDCODESUB") = cpd("PdSubCode")
                            DTDetails.Rows.Add(dr1)
                        Next
                    Else
                        dr2("PDCODESUB") = ""
                        DTDetails.Rows.Add(dr2)
                    End If
                Else
                    dr2("PDCODESUB") = ""
                    DTDetails.Rows.Add(dr2)
                End If
            Next

            ' The final order is by page-group display order with page breaks, otherwise by report
            ' type. In a DataView sort DBNull comes first, so groups with no order print ahead of
            ' ordered ones. CopyToDataTable throws if DTDetails ended up empty.
            If Pagebrk = "Y" Then
                DTDetails = DTDetails.Select("", "PGN_ORDER ASC").CopyToDataTable()
            Else
                DTDetails = DTDetails.Select("", "REPTYPE ASC").CopyToDataTable()
            End If


            ' From here DT1 drives the section loop, and Dt is queried again for each row to get
            ' that section's full result lines.
            DT1 = DTDetails
            MicroPagecount = 0
            PagePharcount = 0
            ' Each pass handles one candidate section. It either skips the row (already printed,
            ' held back or unknown type) or fills a template into litarr and renders it as new
            ' page content.
            For Cnt As Integer = 0 To DT1.Rows.Count - 1

                ' Each pass starts with a fresh literal and fresh comma lists. Only the seen-lists
                ' and the F and M counters carry over between sections.
                Dim litarr As New Literal
                Dim PdSubcodes As String = ""
                Dim pdcodes As String = ""
                Dim BmcCnts As String = ""

                Dim interpreatnDtl As New List(Of InterpretationList)

                Dim interpretnDt As DataTable
                ' The bill number goes to the footer event and into session before the section is
                ' built. This happens even for rows that are skipped later in the same pass.
                FooterEvent.AddBmcSlnos(DT1.Rows(Cnt)("BMCSLNO"))
                Session("CurBmcSlno") = DT1.Rows(Cnt)("BMCSLNO")
                Select Case DT1.Rows(Cnt)("REPTYPE")
                    Case "N", "X", "I"


                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            ' This selects the result lines for this bill, its sample when
                            ' SMC_SLNO is not null, the normal-value types and this page group.
                            ' Ordering by each row's index in Dt keeps the tests in their original
                            ' Dt order on the page.
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('N','X','I') AND [PGCODE] ='" & DT1.Rows(Cnt)("PGCODE") & "'").OrderBy(Function(r) Dt.Rows.IndexOf(r)).CopyToDataTable()
                            ' A key of bill, sample and group means only the first DT1 row with
                            ' that key prints. DT2 already holds all of that key's tests, so later
                            ' rows with the same key are skipped.
                            If ShowbmcSno.Contains(DT1.Rows(Cnt)("BMCSLNO") & "|" & DT1.Rows(Cnt)("SMC_SLNO") & "|" & DT1.Rows(Cnt)("PGCODE")) Then
                                If PrintPgncode.Contains(DT1.Rows(Cnt)("PGCODE")) Then
                                    Continue For
                                Else
                                    PrintPgncode.Add(DT1.Rows(Cnt)("PGCODE"))
                                End If
                            Else
                                ShowbmcSno.Add(DT1.Rows(Cnt)("BMCSLNO") & "|" & DT1.Rows(Cnt)("SMC_SLNO") & "|" & DT1.Rows(Cnt)("PGCODE"))
                                PrintPgncode.Add(DT1.Rows(Cnt)("PGCODE"))
                            End If
                        Else
                            ' Without page breaks the selection ignores PGCODE, so all
                            ' normal-value tests of one bill and sample share a single section.
                            ' The seen-key drops the group as well.
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('N','X','I') ").OrderBy(Function(r) Dt.Rows.IndexOf(r)).CopyToDataTable()
                            If ShowbmcSno.Contains(DT1.Rows(Cnt)("BMCSLNO") & "|" & DT1.Rows(Cnt)("SMC_SLNO")) Then
                                Continue For
                            Else
                                ShowbmcSno.Add(DT1.Rows(Cnt)("BMCSLNO") & "|" & DT1.Rows(Cnt)("SMC_SLNO"))
                            End If
                        End If

                        Dim FilePath As String
                        ' Templates live under LabResult/html in the site root. Each report type
                        ' reads its own file again on every pass.
                        FilePath = Server.MapPath("~") & "/LabResult/html/"

                        Dim fl2 As New FileInfo(FilePath & "NormalValueResultPrint.html")
                        Dim fromfl2 As StreamReader = fl2.OpenText()
                        ' HtmlDecode turns entity-encoded markup in the template file into real
                        ' tags before the placeholders are filled.
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            ' This builds three quoted comma lists in step. For example, sub-tests
                            ' S1 and S2 give 'S1','S2', after the trailing comma is trimmed.
                            ' Position n in each list refers to the same DT2 row.
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                            pdcodes = pdcodes & "'" & DT2.Rows(Cnt1)("pdcode") & "',"

                            ' Per-test interpretation entries are gathered only when Dt has an
                            ' InterPrint column. Otherwise the list reaches DrawTest empty.
                            If DT2.Columns.Contains("InterPrint") Then
                                interpreatnDtl.Add(New InterpretationList(DT2.Rows(Cnt1)("pdsubcode").ToString(), DT2.Rows(Cnt1)("pdcode").ToString(), DT2.Rows(Cnt1)("BMCSLNO").ToString(), DT2.Rows(Cnt1)("bmccnt").ToString(), DT2.Rows(Cnt1)("InterPrint").ToString()))
                            End If

                        Next

                        ' Only the marker tokens are removed. Whatever the template holds between
                        ' them stays in the output.
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        ' >>>>>>>>>   Starting Panic Result Clics Coding <<<<<<<<<<<<<<<
                        _genFun.RunScript(Me, "$('.ui-dialog-titlebar', window.parent.document).css('display','block');", True)
                        ' Only the first returned row is checked. A panic result that is checked
                        ' but not yet viewed by a doctor has its print status updated with "N" and
                        ' the error label shown, and its section is held back: no page is added.
                        If LabwisePara.PanicResultAfterDRview.ToString().Contains("Y") Then
                            ' The panic check runs only when the lab setting contains Y. The BLL
                            ' call receives the bill number and the three quoted lists.
                            Dim dt_Req As DataTable
                            dt_Req = New LabResultBLL().ConfirmPanicResultDoctorViewed(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes)
                            If dt_Req.Rows.Count > 0 Then
                                If dt_Req.Rows(0)("TSC_PANIC").ToString().ToUpper() = "Y" Then
                                    If dt_Req.Rows(0)("TDC_DOCTORVIEW").ToString().ToUpper() = "N" Then
                                        If dt_Req.Rows(0)("TSC_CHECKED").ToString().ToUpper() = "Y" Then
                                            Dim Bmcdt As New DataTable
                                            Bmcdt.Columns.Add("BmcSlno")
                                            Bmcdt.Columns.Add("BmcCnt")
                                            Bmcdt.Columns.Add("PdCode")
                                            Bmcdt.Columns.Add("PdSubCode")

                                            Dim Bmcdr As DataRow
                                            Bmcdr = Bmcdt.NewRow

                                            Bmcdr("BmcSlno") = DT1.Rows(Cnt)("bmcslno")
                                            ' Quotes are stripped so the held-back tests are
                                            ' stored as plain comma lists in a single row. For
                                            ' example, 'C1','C2' becomes C1,C2.
                                            Bmcdr("BmcCnt") = BmcCnts.Replace("'", "")
                                            Bmcdr("PdCode") = pdcodes.Replace("'", "")
                                            Bmcdr("PdSubCode") = PdSubcodes.Replace("'", "")
                                            Bmcdt.Rows.Add(Bmcdr)

                                            Dim PanicRes As Boolean
                                            ' Print status N is recorded for the held-back tests.
                                            ' The Boolean result is not checked, and the section
                                            ' is skipped either way.
                                            PanicRes = New LabResultBLL().UpdatePrintStatus(Bmcdt, "N")

                                            ' The error label becomes visible, and the loop
                                            ' carries on with the remaining sections.
                                            Me.LBLerror.Visible = True
                                            Continue For
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' ^^^^^^<<<<<<  Ending Panic Result Clics Coding >>>>>>>
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        ' Patient details are handled before the test body and the signatures.
                        ' Normal-value sections pass an empty sub-code list here.
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")
                        DrawTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML, interpreatnDtl, LabwisePara)

                        ' When the request carries an interprtn value, that value is used as it
                        ' is. Only a missing parameter falls back to Y.
                        If Not (Request("interprtn") = "") Or Not IsNothing(Request("interprtn")) Then
                            showIntprtn = Request("interprtn")
                        Else
                            showIntprtn = "Y"
                        End If
                        ' A group interpretation prints only when all three hold: the lab enables
                        ' it, the request allows it, and the first test's procedure has its print
                        ' option set to Y.
                        If LabwisePara.ShowInterpretation = "Y" Then
                            If showIntprtn = "Y" Then
                                ' Only the first entry of each list is used, so the group
                                ' interpretation comes from the first test of the section.
                                Dim bmccnt() As String = BmcCnts.Replace("'", "").Split(",")
                                Dim pdcode() As String = pdcodes.Replace("'", "").Split(",")
                                Dim CheckIsPrintOptionEnable As String = New LabResultBLL().LoadInterpretationStatus(pdcode(0), Session("HoCode"))
                                If CheckIsPrintOptionEnable = "Y" Then
                                    interpretnDt = New LabResultBLL().GetInterPretation(DT1.Rows(Cnt)("bmcslno"), bmccnt(0), pdcode(0), pdcode(0), "Y"c, "Y"c, "N")
                                    If interpretnDt.Rows.Count > 0 Then
                                        If Not IsDBNull(interpretnDt.Rows(0)("interepretation")) Then
                                            ' A null interpretation leaves the placeholder in
                                            ' place, and the replacement just below then clears
                                            ' it.
                                            FileHTML = FileHTML.Replace("[GroupInterpretation]", interpretnDt.Rows(0)("interepretation"))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Clearing the placeholder keeps the literal token out of the PDF whenever
                        ' no interpretation was inserted.
                        FileHTML = FileHTML.Replace("[GroupInterpretation]", "")
                        ' Signature lines for normal-value sections are given the lab setting for
                        ' showing the checked user on machine results. The authorization block
                        ' follows.
                        DrawSignatureForNormalValue(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML, LabwisePara.CheckedUserForMacineResultPrint)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        litarr.Text = FileHTML

                    ' Blood group sections print at most once per bill, whatever procedure the row
                    ' names, and only from DT2's first line.
                    Case "A", "B"

                        Dim Param As Char() = {","}
                        FileHTML = ""
                        If Pagebrk = "Y" Then
                            ' The filter narrows to this bill, type, sample and procedure, and to
                            ' the group when page breaks are on. CopyToDataTable throws if no line
                            ' matches, and the catch block then ends the whole print; the same
                            ' holds for every section type below.
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('A','B') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "' " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('A','B') " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        Dim FilePath As String
                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "BloodBroupDeterminationPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()


                        ' This seen-check comes after the template file is read. A repeated bill
                        ' therefore costs one file read but prints nothing.
                        If ShowBloodGrpSno.Contains(DT1.Rows(Cnt)("BMCSLNO")) Then
                            Continue For
                        Else
                            ShowBloodGrpSno.Add(DT1.Rows(Cnt)("BMCSLNO"))
                        End If

                        ' Only DT2's first line feeds the lists, so each list holds a single
                        ' quoted value such as 'B1'.
                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        ' Unlike normal-value sections, this one passes the sub-code list to
                        ' PatientInformation.
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        DrawBloodGroupTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, DT1.Rows(Cnt)("REPTYPE"), FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        litarr.Text = FileHTML


                    ' Serology sections have no seen-check. Each C row of DT1 prints its own page
                    ' from the first matching line.
                    Case "C"
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('C') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "' " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('C') " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        Dim FilePath As String
                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "SerologyPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)
                        DrawSerologyTest(FileHTML, DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    ' As with serology, each D row prints one page built from the first matching
                    ' line only.
                    Case "D"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('D') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "' " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('D')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND  [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "DCResultPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawDCResult(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    Case "F"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('F') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('F')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND  [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        ' For free-form procedures split into child rows, each DT1 row takes the
                        ' next DT2 line by PagePharcount. With three lines the index runs 0, 1, 2,
                        ' and on a fourth pass 2 < 3 resets it to 0. The counter is shared by
                        ' every F section in the document.
                        If (DT2.Rows.Count - 1) < PagePharcount Then
                            PagePharcount = 0
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "FreeFormPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        ' PagePharcount, not 0, picks the line, so the lists hold the single
                        ' sub-test for this page.
                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(PagePharcount)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(PagePharcount)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(PagePharcount)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawFreeFormResult(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        litarr.Text = FileHTML
                        ' The increment comes after the section is built, so the next F row moves
                        ' on to the following line.
                        PagePharcount = PagePharcount + 1

                    ' G sections take the first matching line and fill GttResultPrint.htm through
                    ' DrawGTTTest.
                    Case "G"
                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('G') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & "  AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('G')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND  [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "GttResultPrint.htm")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()


                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawGTTTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    ' Three report types share one template and draw routine. The filter accepts
                    ' any of the three for this procedure.
                    Case "H", "J", "K"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('H','J','K') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('H','J','K')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "HistopathologyPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawHistopathologyresult(FileHTML, DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML


                    ' L sections, like C, D and G, print one page per DT1 row from the first
                    ' matching line.
                    Case "L"
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('L') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else

                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('L')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        Dim FilePath As String
                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "CultureAndSensitivityPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawCultureResultTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML


                    Case "M"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('M') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()

                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "'  AND [REPTYPE]IN ('M') " & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()

                        End If

                        ' This is the same rolling index as for free-form sections, kept in
                        ' MicroPagecount. With two lines it goes 0, 1 and then resets to 0 on the
                        ' third pass.
                        If (DT2.Rows.Count - 1) < MicroPagecount Then
                            MicroPagecount = 0
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "MicrobiologyResultPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(MicroPagecount)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(MicroPagecount)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(MicroPagecount)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        ' In this section the authorization block is drawn before the approving
                        ' doctor and the test body.
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        ' The approving doctor is looked up with the sub-code list here, whereas
                        ' the R section passes the procedure list.
                        DrawApprovedDoctorBasedOnUser(FileHTML, DT1.Rows(Cnt)("bmcslno"), PdSubcodes)
                        DrawMicrobiologyTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML
                        ' The increment moves the next M row of this procedure on to the following
                        ' line.
                        MicroPagecount = MicroPagecount + 1

                    ' Microscopy sections, like stool ones, put every matching line into the
                    ' lists, so one page carries all sub-tests of the procedure.
                    Case "P"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('P') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('P')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", " AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "MicroscopyResultPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        ' Each line adds one quoted entry to all three lists. For example, two
                        ' lines give 'S1','S2', '1','2' and 'P','P'.
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                            pdcodes = pdcodes & "'" & DT2.Rows(Cnt1)("pdcode") & "',"
                        Next
                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawMicroScopyTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    ' R sections take the first matching line and can carry a QR code that links
                    ' back to this report.
                    Case "R"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('R') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('R')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "' ").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "FormatedFormResultPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()

                        PdSubcodes = PdSubcodes & "'" & DT2.Rows(0)("pdsubcode") & "',"
                        BmcCnts = BmcCnts & "'" & DT2.Rows(0)("bmccnt") & "',"
                        pdcodes = pdcodes & "'" & DT2.Rows(0)("pdcode") & "',"

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, PdSubcodes)

                        DrawFormattedFormTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        ' The approving doctor here is found with the procedure list, after the
                        ' form body is drawn.
                        DrawApprovedDoctorBasedOnUser(FileHTML, DT1.Rows(Cnt)("bmcslno"), pdcodes)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        ' The QR link needs the hospital's configured address. Without one, the
                        ' placeholder is removed and no code prints.
                        Dim appurl As String = ""
                        Dim IP As String = "" ' configured URL of the hospital
                        Dim DtRec As DataTable
                        Dim Criteria As New Criteria
                        Criteria.Add("MH_Code", "=", Session("HoCode"), " ")
                        ' Hospitals are filtered by the session's hospital code, and only the
                        ' first match's MultiStaticIP is used.
                        DtRec = New MultiHospitalBLL().RetrieveAsDt(Criteria)
                        If DtRec.Rows.Count > 0 Then
                            IP = DtRec.Rows(0)("MultiStaticIP").ToString
                        End If
                        If IP <> "" Then
                            ' The link points back to this page in APIQRview mode with portrait
                            ' layout. It carries the procedure, bill, hospital, user code and the
                            ' request's NABL value.
                            appurl = IP & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & DT2.Rows(0)("pdcode") & "&BmcSlno=" & DT1.Rows(Cnt)("bmcslno") & "&Mode=P&HoCode=" & Session("HoCode") & "&uscode=" & Session("usercode") & "&NABL=" & Request("NABL")
                            ' Session holds an HMAC-SHA256 of the procedure code followed by the
                            ' bill number, keyed with the QRHmacKey setting. A link with a changed
                            ' Pdcode or BmcSlno no longer matches that hash.
                            appurl = appurl & "&Session=" & _genFun.GetHMACSHA256(DT2.Rows(0)("pdcode") & DT1.Rows(Cnt)("bmcslno"), ConfigurationManager.AppSettings("QRHmacKey"), True)
                            Dim qrGenerator_App As New QRCoder.QRCodeGenerator
                            ' Error-correction level L keeps the symbol as small as possible for a
                            ' long URL. GetGraphic(2) draws each module as 2 pixels, and the PNG
                            ' is embedded as a data URI in the img tag.
                            Dim qrCodeData_APP = qrGenerator_App.CreateQrCode(appurl, QRCoder.QRCodeGenerator.ECCLevel.L)
                            Dim qrCode_APP As New QRCoder.Base64QRCode(qrCodeData_APP)
                            Dim qrCodeImageAsBase64_APP = qrCode_APP.GetGraphic(2)
                            Dim imageUrl As String = "data:image/png;base64," & qrCodeImageAsBase64_APP
                            FileHTML = FileHTML.Replace("[QRCODE]", "<img class='clsimgQrcode' src='" & imageUrl & "'/>")


                        Else
                            FileHTML = FileHTML.Replace("[QRCODE]", "")

                        End If

                        litarr.Text = FileHTML

                    ' S sections collect every matching line, like microscopy, but pass an empty
                    ' sub-code list to PatientInformation.
                    Case "S"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('S') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('S')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "StoolResultPrint.html")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                            pdcodes = pdcodes & "'" & DT2.Rows(Cnt1)("pdcode") & "',"
                        Next

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)

                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")

                        DrawStoolTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    Case "U"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('U') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('U')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        ' U, Y, E and T sections collect sub-codes and counts from every line but
                        ' never add procedure codes. As a result, pdcodes stays empty and
                        ' DrawAuthorizedData receives an empty list.
                        Dim fl1 As New FileInfo(FilePath & "urineMicroResult.htm")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                        Next

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")

                        ' This draw routine takes only the counts and sub-codes, with no procedure
                        ' list.
                        DrawUrineMicroResult(DT1.Rows(Cnt)("bmcslno"), BmcCnts, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    Case "Y"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('Y') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('Y')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "TypeRHprint.htm")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                        Next

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")

                        ' Type RH drawing, like urine microscopy, works from the counts and
                        ' sub-codes alone.
                        DrawTypeRHTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    Case "E"

                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('E') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('E')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "SemenAnalysisResultPrint.htm")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                        Next

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")

                        ' Semen analysis follows the same pattern: all lines collected and no
                        ' procedure codes passed.
                        DrawSemenAnalysisTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML

                    Case "T"
                        Dim FilePath As String
                        FileHTML = ""
                        Dim Param As Char() = {","}
                        If Pagebrk = "Y" Then
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('T') AND [PGCODE]='" & DT1.Rows(Cnt)("pgcode") & "'" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        Else
                            DT2 = Dt.Select("BMCSLNO='" & DT1.Rows(Cnt)("BMCSLNO") & "' AND [REPTYPE]IN ('T')" & IIf(IsDBNull(DT1.Rows(Cnt)("SMC_SLNO")), "", "AND SMC_SLNO='" & DT1.Rows(Cnt)("SMC_SLNO") & "'") & " AND [PDCODE]='" & DT1.Rows(Cnt)("PDCODE") & "'").CopyToDataTable()
                        End If

                        FilePath = Server.MapPath("~") & "/LabResult/html/"
                        Dim fl1 As New FileInfo(FilePath & "CytologyResultPrint.htm")
                        Dim fromfl2 As StreamReader = fl1.OpenText()
                        FileHTML = Server.HtmlDecode(fromfl2.ReadToEnd())
                        fromfl2.Close()
                        For Cnt1 As Integer = 0 To DT2.Rows.Count - 1
                            PdSubcodes = PdSubcodes & "'" & DT2.Rows(Cnt1)("pdsubcode") & "',"
                            BmcCnts = BmcCnts & "'" & DT2.Rows(Cnt1)("bmccnt") & "',"
                        Next

                        PdSubcodes = PdSubcodes.TrimEnd(Param)
                        BmcCnts = BmcCnts.TrimEnd(Param)
                        pdcodes = pdcodes.TrimEnd(Param)
                        PatientInformation(DT1.Rows(Cnt)("bmcslno"), DT1.Rows(Cnt)("SMC_SLNO") & "", FileHTML, "")

                        ' Cytology sections also pass only counts and sub-codes to their draw
                        ' routine.
                        DrawCytologyTest(DT1.Rows(Cnt)("bmcslno"), BmcCnts, PdSubcodes, FileHTML)
                        DrawAuthorizedData(DT1.Rows(Cnt)("bmcslno"), BmcCnts, pdcodes, PdSubcodes, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        litarr.Text = FileHTML
                    ' Any other report type is skipped. No page is added and nothing is rendered
                    ' for it.
                    Case Else

                        Continue For
                End Select

                ' Reached only by sections not skipped above, so skipped rows add no page. The first
                ' section opens the document, so every section begins on a page of its own.
                If document.IsOpen() Then FooterEvent.newPage(document) Else document.Open()

                ' Templates refer to images as ../Img/. Swapping in the physical folder path lets
                ' the image handling load them from disk.
                litarr.Text = litarr.Text.Replace("../Img/", HttpContext.Current.Server.MapPath("~") + "/LabResult/Img/")
                ' Rendering the Literal writes its Text unchanged, which gives the HTML string
                ' that the parser reads.
                Dim sw_sr As New StringWriter()
                Dim hw_sr As New HtmlTextWriter(sw_sr)
                litarr.RenderControl(hw_sr)
                ' A fresh CSS resolver and HTML pipeline are built for each section. They all feed
                ' the one shared document and writer, so every section's pages land in the same
                ' PDF.
                Dim cssResolver As New iTextSharp.tool.xml.css.StyleAttrCSSResolver()
                ' CommonStyles.css is opened on every pass and is the only stylesheet added,
                ' besides the inline style attributes the resolver handles.
                Dim styles As ICssFile = iTextSharp.tool.xml.XMLWorkerHelper.GetCSS(New System.IO.FileStream(Server.MapPath("~") + "/LabResult/css/CommonStyles.css", FileMode.Open))
                cssResolver.AddCss(styles)
                Dim fontProvider As New XMLWorkerFontProvider()
                Dim cssAppliers As New CssAppliersImpl(fontProvider)
                Dim htmlContext As New HtmlPipelineContext(cssAppliers)
                htmlContext.SetTagFactory(iTextSharp.tool.xml.html.Tags.GetHtmlTagProcessorFactory())
                Dim tagProcessorFactory As DefaultTagProcessorFactory = Tags.GetHtmlTagProcessorFactory
                ' Swapping the img processor means every img in the section, including the base64
                ' QR image, is handled by CustomImageTagProcessor.
                tagProcessorFactory.RemoveProcessor(HTML.Tag.IMG)
                tagProcessorFactory.AddProcessor(HTML.Tag.IMG, New CustomImageTagProcessor())

                ' AcceptUnknown lets tags without a processor pass instead of raising an error,
                ' and AutoBookmark adds bookmarks for headings. This factory, with the custom img
                ' handler, replaces the one set just above.
                htmlContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagProcessorFactory)
                ' The stages run in this order: CSS resolution, then mapping HTML tags to
                ' elements, then writing those elements into the document.
                Dim pipeline As IPipeline = New CssResolverPipeline(cssResolver, New HtmlPipeline(htmlContext, New PdfWriterPipeline(document, writer)))
                Dim worker As XMLWorker = New XMLWorker(pipeline, True)
                ' Both the worker and the parser run in HTML mode, so the input is treated as HTML
                ' rather than strict XML.
                Dim htmlParser As XMLParser = New XMLParser(True, worker)

                Dim LogGenFile As Integer = 0
                ' A value of 1 writes each section's HTML to a file under ../Errorlog for
                ' inspection. A missing setting converts to 0 and leaves logging off.
                LogGenFile = CInt(ConfigurationManager.AppSettings("LogGenFile"))
                If IsNothing(LogGenFile) Then
                    LogGenFile = 0
                End If
                If LogGenFile = 1 Then
                    Dim LogStream As FileStream = Nothing
                    ' The name holds the day, month, year and a 12-hour clock to the second. Two
                    ' sections rendered in the same second map to one name, so only the first is
                    ' written.
                    Dim LogFileName As String = Server.MapPath("../Errorlog/") & "LR" & DateTime.Now.ToString("ddMMyyyyhhmmss") & ".html"
                    If Not File.Exists(LogFileName) Then
                        LogStream = File.Create(LogFileName)
                    End If
                    Dim LogContent As String = sw_sr.ToString()
                    If Not IsNothing(LogStream) Then
                        Dim LogWriter As New StreamWriter(LogStream)
                        LogWriter.Write(LogContent)
                        LogWriter.Close()
                        LogStream.Dispose()
                    End If
                End If

                ' Parsing adds the section's content to the open document. Flushing and closing
                ' the worker end this pass, and clearing the resolver drops the stylesheet before
                ' the next section builds its own.
                htmlParser.Parse(New StringReader(sw_sr.ToString()))
                htmlParser.Flush()
                worker.Close()
                cssResolver.Clear()

                ' Setting the print-dialog open action on any rendered pass is enough. Repeated
                ' calls just set the same action again.
                If PrintStat = "Y" Then

                    Dim action As PdfAction = New PdfAction(PdfAction.PRINTDIALOG)
                    writer.SetOpenAction(action)

                End If

            Next
            ' Closing finalizes the PDF and writes its closing structures to the response stream.
            document.Close()

            ' The inline disposition asks the browser to show the PDF rather than download it. The
            ' file name carries a day, month, year, hour, minute and second stamp.
            filename = "LabResult_" & Date.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" & filename)
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            ' CompleteRequest makes ASP.NET skip the remaining application pipeline events for
            ' this request.
            HttpContext.Current.ApplicationInstance.CompleteRequest()

            _genFun.RunScript(Me, "SetWidth();", True)
        Catch ex As Exception
            ' The log entry names the method and the raw URL. Nothing is rethrown, so the caller
            ' sees a normal return.
            _genFun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
