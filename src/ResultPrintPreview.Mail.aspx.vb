Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.tool.xml
Imports iTextSharp.tool.xml.pipeline.html
Imports iTextSharp.tool.xml.pipeline.end
Imports iTextSharp.tool.xml.css
Imports iTextSharp.tool.xml.pipeline.css
Imports iTextSharp.tool.xml.parser
Imports iTextSharp.tool.xml.html


Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds one password-protected PDF of lab results from the rows in Dt, emails it as an
    ''' attachment, and reports the outcome by writing a short code to the response. Dt is first
    ''' reduced to distinct report units keyed by bill, sample and report type, plus page group when
    ''' the page-break parameter is "Y". Each unit loads the HTML template for its REPTYPE and fills
    ''' it through PatientInformation and the matching Draw helper. The result is parsed into the
    ''' shared iTextSharp document by an XMLWorker pipeline, one page per unit. After the loop the
    ''' document is closed into a memory stream. The recipient and name come from the patient record
    ''' or the EmailID request value, and the response is "S" on success, "PS" when an unviewed
    ''' panic result stops the print, and "F" on any other exception.
    ''' </summary>
    Private Sub PrintMail(ByVal Dt As DataTable, Optional ByVal PrintStat As String = "")
        ' Patient record used after the loop to choose the mail recipient and fill [PatientName].
        ' It is declared outside the Try but only filled once the PDF is finished.
        Dim PatTbl As DataTable
        Try
            ' A4 portrait with margins in points given as left 30, right 30, top 10 and bottom 70.
            ' The page size can still be changed below because nothing is laid out until the
            ' document is opened inside the loop.
            Dim doc As New Document(PageSize.A4, 30.0F, 30.0F, 10.0F, 70.0F)
            Dim isLandScape As Boolean
            Dim DtDistinct As DataTable
            Dim FileReader As StreamReader

            ' Mode "L" selects landscape. Mode "P", a missing Mode, or any other value leaves
            ' isLandScape False, which is its default.
            If Not IsNothing(Request("Mode")) Then
                If Request("Mode") = "L" Then
                    isLandScape = True
                ElseIf Request("Mode") = "P" Then
                    isLandScape = False
                End If
            Else
                isLandScape = False
            End If
            If isLandScape Then
                ' Rotate swaps width and height, so the A4 page becomes landscape. This must run
                ' before the first doc.Open in the loop, because iTextSharp applies the page size
                ' when a page is started.
                doc.SetPageSize(PageSize.A4.Rotate())
            End If

            ' One DataView over Dt serves both the distinct-unit table and the distinct bill list
            ' for the footer.
            Dim Dv As New DataView(Dt)
            ' The head office's page-break parameter is stored in the class-level Pagebrk and
            ' decides how units are split. With "Y", PGCODE joins the distinct key, so each page
            ' group of a bill becomes its own unit, and several cases below also filter their rows
            ' by PGCODE.
            Pagebrk = New LabResultBLL().GetPageBreakParam(Session("HoCode"))
            If Pagebrk = "Y" Then
                ' ToTable(True, ...) keeps one row per distinct combination of the listed columns.
                ' Select with an empty filter then sorts by PGCODE ascending and REPTYPE
                ' descending, and CopyToDataTable rebuilds a table. If Dt has no rows,
                ' CopyToDataTable throws and the method ends in the catch with "F".
                DtDistinct = Dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "PGCODE", "pdCode", "SMC_SLNO").Select("", " [PGCODE] ASC,[REPTYPE] DESC").CopyToDataTable
            Else
                ' Without page breaks PGCODE is not part of the key, so tests from different page
                ' groups of the same bill and report type fall into one unit, and no sort is
                ' applied.
                DtDistinct = Dv.ToTable(True, "BmcSlno", "BmNo", "REPTYPE", "pdCode", "SMC_SLNO")
            End If

            ' The PDF is written only to this memory stream; it is later rewound and handed to the
            ' mail sender as the attachment.
            Dim mstream As New MemoryStream()
            ' GetInstance ties the writer to doc. Everything the XMLWorker pipeline adds to doc
            ' below ends up in mstream.
            Dim mPdfWriter As PdfWriter = PdfWriter.GetInstance(doc, mstream)


            ' Appending "" turns a missing ptno into an empty string before Trim, so Pat is never
            ' Nothing here.
            Dim Pat As String = (Request("ptno") & "").Trim
            Dim PdfPassword As String = ""
            If ((Not IsNothing(Pat)) AndAlso (Pat.Trim.Length > 0)) Then
                ' The user password is the last five characters of the patient number. For
                ' example, ptno "PT0012345" gives "12345", and a number shorter than five
                ' characters is used whole. With no ptno the user password stays empty.
                PdfPassword = Right(Pat, 5)
            End If
            Dim UTF As New UTF8Encoding()

            ' Encryption must be configured before the document is opened. ALLOW_ASSEMBLY is the
            ' only permission flag passed, and STRENGTH128BITS selects 128-bit encryption. Both
            ' passwords are converted to UTF-8 bytes.
            mPdfWriter.SetEncryption(UTF.GetBytes(PdfPassword), UTF.GetBytes("PDF_OWNER_PASSWORD_PLACEHOLDER"), PdfWriter.ALLOW_ASSEMBLY, PdfWriter.STRENGTH128BITS)

            ' These metadata entries are set before Open so they are written into the PDF's
            ' document information.
            doc.AddAuthor("Example Lab Systems")
            doc.AddCreationDate()
            doc.AddProducer()
            doc.AddHeader("Labresult", "Bill")
            doc.AddSubject("Lab Test Print")
            doc.AddTitle("Lab Result Print Formats")

            'Chk and set Print Status in BMCSLNO-BMCCNT Level
            Dim DupDistBmcSlnoTab As DataTable

            DupDistBmcSlnoTab = Dt.AsEnumerable().GroupBy(Function(r) r("BmcSlno").ToString()).[Select](Function(g) g.First).CopyToDataTable()

            ' One row per distinct BmcSlno, handed to the PDFFooter page-event helper together
            ' with "Y".
            Dim DtDistBmcSlno As DataTable = Dv.ToTable(True, "BmcSlno")
            ' Assigning the helper as PageEvent makes the writer call it on page events for every
            ' page of this document. Later pages are also started through its newPage method.
            Dim FtrPDFEvnt As New PDFFooter(DtDistBmcSlno, "Y")
            'add a instance of PdfPageEventHelper to handle page events  
            mPdfWriter.PageEvent = FtrPDFEvnt

            ' FileHTML is reused for every unit and, after the loop, for the mail body, so each
            ' case reloads it from its template before filling it.
            Dim FileHTML As String = ""
            ' The four Prev values hold the code lists and bill serial of the last N/X/I unit that
            ' was drawn. They let an identical following N/X/I unit be skipped.
            Dim PrevPdSubCode As String = ""
            Dim PrevBmcCnt As String = ""
            Dim PrevpdCode As String = ""
            Dim PrevBmcSlno As String = ""

            'Pagewise Rows for Indiviual tests
            For i As Integer = 0 To DtDistinct.Rows.Count - 1
                ' A new Literal per unit holds the finished HTML for that page. Each Case sets its
                ' Text, and a REPTYPE matched by no Case leaves Text empty.
                Dim LabelPDF As New Literal
                ' The three lists are rebuilt for every unit as quoted, comma-separated values
                ' such as "'10','11'".
                Dim bmcsubcode As String = ""
                Dim bmccnt As String = ""
                Dim pdcode As String = ""
                Dim LabCode As String = ""

                ' The lab code comes from the session when set, otherwise from the head office's
                ' outlet. It and the lab parameters are fetched again on every pass of the loop.
                If Not IsNothing(Session("LbCode")) Then
                    LabCode = Session("LbCode").ToString().Trim()
                Else
                    LabCode = New LabResultBLL().GetLabOutLet(Session("HoCode"))
                End If
                Dim ParameterDetails As LABParameterSettingDTO
                ' ParameterDetails drives the panic check, the interpretation section and which
                ' checked user the normal-value signature uses.
                ParameterDetails = New LabResultBLL().GetLabParameter(Session("HoCode"), LabCode)


                ' The session value is overwritten with each unit's bill serial, so after the loop
                ' it holds the serial of the last unit processed.
                Session("CurBmcSlno") = DtDistinct.Rows(i)("BMCSLNO")

                ' REPTYPE chooses the template file and the Draw helper for this unit. Every case
                ' follows the same order: filter Dt to the unit's rows, load the template, build
                ' the code lists, fill the patient header, draw the results, then strip the header
                ' markers.
                Select Case DtDistinct.Rows(i)("REPTYPE")
                    Case "N", "X", "I"

                        ' Clears the previous unit's HTML before the template is read.
                        FileHTML = ""
                        ' Only the trailing comma left by the list-building loop is trimmed with
                        ' this array.
                        Dim BmcSlnoChar As Char() = {","}
                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' The rows kept are those of the same bill, the same sample when
                            ' SMC_SLNO is not null, any of N/X/I, and the same page group. Unlike
                            ' most other cases there is no pdCode filter, so all normal-value
                            ' tests of the bill and page group land on one page. OrderBy on each
                            ' row's index in Dt restores Dt's row order before copying.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('N','X','I') AND [PGCODE] ='" & DtDistinct.Rows(i)("PGCODE") & "'").OrderBy(Function(r) Dt.Rows.IndexOf(r)).CopyToDataTable()
                        Else
                            ' This is the same filter without the page group, so every N/X/I row
                            ' of the bill and sample is gathered into one unit.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('N','X','I') ").OrderBy(Function(r) Dt.Rows.IndexOf(r)).CopyToDataTable()
                        End If


                        ' Templates are read from LabResult/html under the application root.
                        ' HtmlDecode turns entity-encoded markup in the file back into plain HTML
                        ' before the placeholders are replaced.
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "NormalValueResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        ' Each row adds its quoted code plus a comma. For example, rows with
                        ' pdsubcode 10 and 11 give "'10','11',", and the trim below makes it
                        ' "'10','11'". The three lists stay aligned row by row.
                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        ' TrimEnd removes only the final comma, so the lists can be passed to the
                        ' result queries as they are.
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        ' This skips a unit whose bill serial and three code lists equal the last
                        ' drawn N/X/I unit. Because DtDistinct also keys on pdCode, two N rows of
                        ' one bill with different pdCode produce identical groups here, since the
                        ' filter ignores pdCode. The second of them is therefore skipped instead
                        ' of printing the same page twice.
                        If PrevPdSubCode = bmcsubcode And PrevpdCode = pdcode And PrevBmcCnt = bmccnt And PrevBmcSlno = DtDistinct.Rows(i)("bmcslno") Then
                            Continue For
                        End If

                        ' PatientInformation receives the bill serial, the sample serial (a null
                        ' becomes "" through the concatenation) and the template. It runs before
                        ' DrawTest in this case.
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' Registers a client script that sets display:block on the jQuery UI
                        ' dialog title bar in the parent window.
                        _genFun.RunScript(Me, "$('.ui-dialog-titlebar', window.parent.document).css('display','block');", True)
                        ' The panic check runs only when the lab's PanicResultAfterDRview setting
                        ' contains "Y".
                        If ParameterDetails.PanicResultAfterDRview.ToString().Contains("Y") Then
                            Dim PanicResultDetails As DataTable
                            ' The query is given this unit's bill serial and quoted code lists.
                            ' Only its first returned row is examined below.
                            PanicResultDetails = New LabResultBLL().ConfirmPanicResultDoctorViewed(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode)
                            If PanicResultDetails.Rows.Count > 0 Then
                                ' Printing is blocked when the first row is marked panic, not yet
                                ' doctor-viewed and checked. All three flags are compared in upper
                                ' case, so "y" counts as "Y".
                                If PanicResultDetails.Rows(0)("TSC_PANIC").ToString.ToUpper() = "Y" AndAlso PanicResultDetails.Rows(0)("TDC_DOCTORVIEW").ToString().ToUpper = "N" AndAlso PanicResultDetails.Rows(0)("TSC_CHECKED").ToString().ToUpper = "Y" Then
                                    ' A one-row table carrying the unit's codes with the quotes
                                    ' stripped, e.g. "'5','6'" becomes "5,6", in the shape
                                    ' UpdatePrintStatus takes.
                                    Dim PanicData As New DataTable
                                    PanicData.Columns.Add("BmcSlno")
                                    PanicData.Columns.Add("BmcCnt")
                                    PanicData.Columns.Add("PdCode")
                                    PanicData.Columns.Add("PdSubCode")
                                    Dim dDR As DataRow
                                    dDR = PanicData.NewRow()
                                    dDR("BmcSlno") = DtDistinct.Rows(i)("bmcslno")
                                    dDR("BmcCnt") = bmccnt.Replace("'", "")
                                    dDR("PdCode") = pdcode.Replace("'", "")
                                    dDR("PdSubCode") = bmcsubcode.Replace("'", "")
                                    PanicData.Rows.Add(dDR)
                                    ' The print status for these codes is updated with "N" before
                                    ' printing is abandoned.
                                    Dim IsPrinted As Boolean = New LabResultBLL().UpdatePrintStatus(PanicData, "N")

                                    ' On this path the response is cleared and replaced with "PS".
                                    ' Exit Sub leaves at once: the document is never closed, pages
                                    ' built for earlier units are discarded, and no mail is sent.
                                    LBLerror.Visible = True
                                    Response.Clear()
                                    Response.Write("PS")
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' DrawTest fills the normal-value results for the unit's code lists into
                        ' the template, with Nothing passed as its sixth argument.
                        DrawTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML, Nothing, ParameterDetails)

                        ' Traced through: when interprtn is absent, both tests are False, so
                        ' showIntprtn becomes "Y". When it is present, showIntprtn takes its
                        ' value, even an empty one, so "N" suppresses the interpretation.
                        If Not Request("interprtn") = "" Or Not IsNothing(Request("interprtn")) Then
                            showIntprtn = Request("interprtn")
                        Else
                            showIntprtn = "Y"
                        End If

                        ' Interpretation is added only when the lab setting and the request both
                        ' allow it, and only for the first code of each list. For example, bmccnt
                        ' "'5','6'" is unquoted and split, so "5" is used.
                        If ParameterDetails.ShowInterpretation = "Y" AndAlso showIntprtn = "Y" Then
                            Dim bmccnt1 = bmccnt.Replace("'", "")
                            Dim bmcsCntSpt As String() = bmccnt1.Split(",")
                            Dim pdcode1 = pdcode.Replace("'", "")
                            Dim pdcodesSpt As String() = pdcode1.Split(",")
                            ' The interpretation status is checked for the first pdcode only; the
                            ' same pdcode is then passed twice to GetInterPretation.
                            If New LabResultBLL().LoadInterpretationStatus(pdcodesSpt(0), Session("HoCode")) = "Y" Then
                                Dim InterpretData As DataTable
                                InterpretData = New LabResultBLL().GetInterPretation(DtDistinct.Rows(i)("bmcslno"), bmcsCntSpt(0), pdcodesSpt(0), pdcodesSpt(0), "Y", "Y", "N")
                                If InterpretData.Rows.Count > 0 Then
                                    If Not IsDBNull(InterpretData.Rows(0)("interepretation")) Then
                                        ' The first row's interpretation replaces the placeholder
                                        ' only when it is not null.
                                        FileHTML = FileHTML.Replace("[GroupInterpretation]", InterpretData.Rows(0)("interepretation"))
                                    End If
                                End If
                            End If
                        End If
                        ' This clears the placeholder whenever no interpretation was inserted
                        ' above; after a replacement it finds nothing left.
                        FileHTML = FileHTML.Replace("[GroupInterpretation]", "")

                        ' GetResult is called with the same code lists and "N" so the unit's
                        ' result remarks can be read.
                        Dim ResultData As DataTable = New LabResultBLL().GetResult(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, "N")
                        Dim ResultView As New DataView(ResultData)
                        ' Distinct remarks sorted ascending; only the first is printed. For
                        ' example, "Repeat" and "Hemolysed" print "Hemolysed".
                        Dim RemarkRows As DataRow() = ResultView.ToTable(True, "PDC_RESULTREMARK").Select("", "PDC_RESULTREMARK ASC")

                        ' The "Remarks:" label and the remark text are replaced together, so the
                        ' heading shows only when there is at least one remark row.
                        If RemarkRows.Count > 0 Then
                            FileHTML = FileHTML.Replace("[Remarks:]", "Remarks:")
                            FileHTML = FileHTML.Replace("[ProcedureRemarks]", RemarkRows(0)("PDC_RESULTREMARK").ToString())
                        Else
                            FileHTML = FileHTML.Replace("[Remarks:]", "")
                            FileHTML = FileHTML.Replace("[ProcedureRemarks]", "")

                        End If
                        ' Authorization details are drawn after the results and remarks, into the
                        ' same template.
                        DrawAuthorizedData(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)

                        ' The signature block uses the lab's CheckedUserForMacineResultPrint
                        ' setting to choose whose signature is drawn.
                        DrawSignatureForNormalValue(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML, ParameterDetails.CheckedUserForMacineResultPrint)

                        ' The header markers are removed only after all fill steps have run, so no
                        ' marker text reaches the PDF. Every case does the same before setting
                        ' LabelPDF.Text.
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML
                        ' These values are updated only in the N/X/I case. A unit of another type
                        ' between two identical N/X/I units therefore does not stop the second one
                        ' from being skipped.
                        PrevPdSubCode = bmcsubcode
                        PrevpdCode = pdcode
                        PrevBmcCnt = bmccnt
                        PrevBmcSlno = DtDistinct.Rows(i)("bmcslno").ToString()

                    Case "A", "B"

                        ' Blood group units filter by pdCode but never by page group, and the rows
                        ' are not re-sorted.
                        Dim DtGrp As DataTable = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('A','B') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        ' Both A and B units use this one template.
                        Dim normalvaluefile As New FileInfo(filepath & "BloodBroupDeterminationPrint.html")

                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        ' The patient header is filled before the results, in the same order as
                        ' the other cases.
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")

                        ' REPTYPE is passed on because A and B share the template and helper.
                        DrawBloodGroupTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, DtDistinct.Rows(i)("REPTYPE"), FileHTML)
                        ' Besides N/X/I, this is the only case that clears [GroupInterpretation].
                        FileHTML = FileHTML.Replace("[GroupInterpretation]", "")
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "C"
                        ' Serology units filter by bill, sample and pdCode only, even when page
                        ' breaks are on.
                        Dim DtGrp As DataTable = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('C') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "SerologyPrint.html")

                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawSerologyTest takes the template as its first argument, unlike most
                        ' Draw helpers.
                        DrawSerologyTest(FileHTML, DtDistinct.Rows(i).Item("bmcslno"), bmccnt, pdcode, bmcsubcode)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML


                    Case "D"
                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' With page breaks the unit is narrowed to the page group as well as
                            ' the procedure code.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('D')AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('D') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        ' Template for REPTYPE D results, filled by DrawDCResult below.
                        Dim normalvaluefile As New FileInfo(filepath & "DCResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1

                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")

                        ' DrawDCResult fills the D template from the unit's code lists.
                        DrawDCResult(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "F"
                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Free-form units follow the same filter pattern as D, adding PGCODE
                            ' only when page breaks are on.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('F')AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('F') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "FreeFormPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1

                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")

                        ' DrawFreeFormResult writes the free-form result text into the template.
                        DrawFreeFormResult(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)

                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML
                    Case "G"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' GTT units are also narrowed by page group when page breaks are on.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('G') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('G') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"

                        ' This template has the .htm extension, unlike most others in the folder.
                        Dim normalvaluefile As New FileInfo(filepath & "GttResultPrint.htm")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1

                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")

                        ' DrawGTTTest fills the GTT template from the unit's code lists.
                        DrawGTTTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "H", "J", "K"

                        ' H, J and K share one histopathology template and filter by pdCode only,
                        ' never by page group.
                        Dim DtGrp As DataTable = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('H','J','K') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "HistopathologyPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' Histopathology results are drawn with the template passed first, as in
                        ' the serology case.
                        DrawHistopathologyresult(FileHTML, DtDistinct.Rows(i).Item("bmcslno"), bmccnt, pdcode, bmcsubcode)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "L"

                        ' Culture and sensitivity units filter by bill, sample and pdCode only.
                        Dim DtGrp As DataTable = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('L') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "CultureAndSensitivityPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawCultureResultTest fills the culture template from the unit's code
                        ' lists.
                        DrawCultureResultTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "M"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Microbiology units add the page group filter when page breaks are
                            ' on.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('M') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('M') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "MicrobiologyResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()


                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"

                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' The approving doctor is filled from the bill serial and subcode list
                        ' before the microbiology results are drawn.
                        DrawApprovedDoctorBasedOnUser(FileHTML, DtDistinct.Rows(i)("bmcslno"), bmcsubcode)
                        DrawMicrobiologyTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML


                    Case "P"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Microscopy units follow the same filter pattern as microbiology.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('P') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('P') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "MicroscopyResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawMicroScopyTest fills the microscopy template from the unit's code
                        ' lists.
                        DrawMicroScopyTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "R"
                        '-------[Formated Form-------]----- 
                        FileHTML = ""

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('R') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('R') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "FormatedFormResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        ' Only the first matching row is used, so each list holds one quoted
                        ' value, such as "'7'". If no row matched, CopyToDataTable above has
                        ' already thrown.
                        bmcsubcode = bmcsubcode & "'" & DtGrp.Rows(0)("pdsubcode") & "',"
                        bmccnt = bmccnt & "'" & DtGrp.Rows(0)("bmccnt") & "',"
                        pdcode = pdcode & "'" & DtGrp.Rows(0)("pdcode") & "',"

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' The formatted form is drawn before the QR code placeholder is handled.
                        DrawFormattedFormTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")

                        ' The QR code needs the head office's static address; without it no code
                        ' is drawn.
                        Dim QrCodeUrl As String = ""
                        Dim HospIp As String = ""
                        Dim mltCrt As New Criteria
                        mltCrt.Add("MH_Code", "=", Session("HoCode"), " ")
                        ' Hospital rows are fetched with a single criterion matching MH_Code to
                        ' the session head office code; only the first row's MultiStaticIP is
                        ' read.
                        Dim multidt As DataTable = New MultiHospitalBLL().RetrieveAsDt(mltCrt)

                        If multidt.Rows.Count > 0 Then
                            HospIp = multidt.Rows(0).Item("MultiStaticIP").ToString()
                        End If
                        ' A missing hospital row or a blank MultiStaticIP removes the [QRCODE]
                        ' placeholder instead of drawing a code.
                        If HospIp <> "" Then
                            ' The URL opens this page in APIQRview mode, portrait, for the first
                            ' row's pdcode and this unit's bill serial, carrying the head office
                            ' code and the usercode request value.
                            QrCodeUrl = HospIp & "/Labresult/ResultPrintPreview.aspx?Page=APIQRview&Pdcode=" & DtGrp.Rows(0)("pdcode") & "&BmcSlno=" & DtDistinct.Rows(i)("bmcslno") & "&Mode=P&HoCode=" & Session("HoCode") & "&uscode=" & Request("usercode")
                            ' The Session parameter is the value GetHMACSHA256 computes over
                            ' pdcode joined directly to the bill serial, using the QRHmacKey app
                            ' setting. For example, pdcode "12" and bill "345" give the input
                            ' "12345".
                            QrCodeUrl = QrCodeUrl & "&Session=" & _genFun.GetHMACSHA256(DtGrp.Rows(0)("pdcode") & DtDistinct.Rows(i)("bmcslno"), ConfigurationManager.AppSettings("QRHmacKey"), True)
                            Dim objQrc As QRCoder.QRCodeGenerator = New QRCoder.QRCodeGenerator
                            ' ECC level L is QRCoder's lowest error-correction level, giving the
                            ' smallest symbol for the whole URL.
                            Dim objQrcDat As QRCoder.QRCodeData = objQrc.CreateQrCode(QrCodeUrl, QRCoder.QRCodeGenerator.ECCLevel.L)
                            Dim qrCode = New QRCoder.Base64QRCode(objQrcDat)
                            ' GetGraphic(2) draws each QR module as 2 pixels and returns the image
                            ' as a base64 string.
                            Dim qrCodeImage As String = qrCode.GetGraphic(2)
                            Dim uriSource As String = "data:image/png;base64," & qrCodeImage
                            ' The image is embedded as a data URI, so no image file has to exist
                            ' on disk for the PDF step.
                            FileHTML = FileHTML.Replace("[QRCODE]", "<img class='clsimgQrcode' src='" & uriSource & "'/>")
                        Else
                            FileHTML = FileHTML.Replace("[QRCODE]", "")
                        End If

                        LabelPDF.Text = FileHTML
                    Case "S"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Stool units use the same PGCODE-when-page-break filter pattern.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('S') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('S') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "StoolResultPrint.html")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                            pdcode = pdcode + "'" & DtGrp.Rows(j)("pdcode") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)

                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawStoolTest fills the stool template from the unit's code lists.
                        DrawStoolTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, pdcode, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "U"
                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Urine microscopy units add the page group only when page breaks are
                            ' on.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('U') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('U') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "urineMicroResult.htm")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        ' Only subcode and count lists are built here; pdcode stays empty, and the
                        ' helper below does not take it.
                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}

                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawUrineMicroResult receives the bill serial, count list and subcode
                        ' list.
                        DrawUrineMicroResult(DtDistinct.Rows(i)("bmcslno"), bmccnt, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "Y"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Same conditions as the other cases, with the page group placed
                            ' before the sample clause in the filter string.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' AND [REPTYPE]IN ('Y') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & "  and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' AND [REPTYPE]IN ('Y') " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & "  and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "TypeRHprint.htm")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        ' As with U, only subcode and count lists are collected for this type.
                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawTypeRHTest receives the bill serial, count list and subcode list.
                        DrawTypeRHTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                    Case "E"

                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Semen analysis units filter by page group only when page breaks are
                            ' on.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('E') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('E') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "SemenAnalysisResultPrint.htm")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawSemenAnalysisTest receives the bill serial, count list and subcode
                        ' list.
                        DrawSemenAnalysisTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML


                    Case "T"
                        Dim DtGrp As DataTable
                        If Pagebrk = "Y" Then
                            ' Cytology units follow the same filter pattern as E.
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('T') AND [PGCODE]='" & DtDistinct.Rows(i)("pgcode") & "' and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        Else
                            DtGrp = Dt.Select("BMCSLNO='" & DtDistinct.Rows(i)("BMCSLNO") & "' " & IIf(IsDBNull(DtDistinct.Rows(i)("SMC_SLNO")), "", "AND SMC_SLNO='" & DtDistinct.Rows(i)("SMC_SLNO") & "'") & " AND [REPTYPE]IN ('T') and [pdCode]='" & DtDistinct.Rows(i)("pdCode") & "'").CopyToDataTable()
                        End If
                        Dim filepath As String = Server.MapPath("~") & "/LabResult/html/"
                        Dim normalvaluefile As New FileInfo(filepath & "CytologyResultPrint.htm")
                        FileReader = normalvaluefile.OpenText()
                        FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
                        FileReader.Close()

                        For j As Integer = 0 To DtGrp.Rows.Count - 1
                            bmcsubcode = bmcsubcode + "'" & DtGrp.Rows(j)("pdsubcode") & "',"
                            bmccnt = bmccnt + "'" & DtGrp.Rows(j)("bmccnt") & "',"
                        Next

                        Dim BmcSlnoChar As Char() = {","}
                        bmcsubcode = bmcsubcode.TrimEnd(BmcSlnoChar)
                        bmccnt = bmccnt.TrimEnd(BmcSlnoChar)
                        pdcode = pdcode.TrimEnd(BmcSlnoChar)
                        PatientInformation(DtDistinct.Rows(i)("bmcslno"), DtDistinct.Rows(i)("SMC_SLNO") & "", FileHTML, "")
                        ' DrawCytologyTest receives the bill serial, count list and subcode list,
                        ' with no pdcode.
                        DrawCytologyTest(DtDistinct.Rows(i)("bmcslno"), bmccnt, bmcsubcode, FileHTML)
                        FileHTML = FileHTML.Replace("[HeaderStart]", "")
                        FileHTML = FileHTML.Replace("[HeaderEnd]", "")
                        LabelPDF.Text = FileHTML

                End Select


                ' The first unit that reaches here opens the document, after encryption and page
                ' size are set. Each later unit starts a new page through the footer helper, so
                ' every unit begins on its own page. Units skipped by Continue For never reach
                ' this line.
                If doc.IsOpen() Then FtrPDFEvnt.newPage(doc) Else doc.Open()

                ' Relative "../Img/" paths in the template are rewritten to absolute file paths
                ' under LabResult/Img, so images can be loaded from disk while the PDF is built.
                LabelPDF.Text = LabelPDF.Text.Replace("../Img/", HttpContext.Current.Server.MapPath("~") & "/LabResult/Img/")


                'html writing code
                Dim htmlWrite As New StringWriter()
                ' RenderControl writes the Literal's text unchanged into the StringWriter, giving
                ' the HTML string that is parsed below.
                Dim htmlTextWriter As New HtmlTextWriter(htmlWrite)
                LabelPDF.RenderControl(htmlTextWriter)

                Dim cssResolver As StyleAttrCSSResolver = New StyleAttrCSSResolver()
                ' The shared stylesheet is read from disk again for every unit and added to a new
                ' resolver, so style attributes and CommonStyles.css both apply.
                Dim css As ICssFile = XMLWorkerHelper.GetCSS(New FileStream(Server.MapPath("~") & "/LabResult/css/CommonStyles.css", FileMode.Open))

                cssResolver.AddCss(css)

                ' The pipeline context is created with Nothing for its CSS appliers and then given
                ' the default HTML tag processors.
                Dim htmlPipelineContext As iTextSharp.tool.xml.pipeline.html.HtmlPipelineContext = New iTextSharp.tool.xml.pipeline.html.HtmlPipelineContext(Nothing)
                htmlPipelineContext.SetTagFactory(iTextSharp.tool.xml.html.Tags.GetHtmlTagProcessorFactory())
                ' The img processor is swapped for CustomImageTagProcessor, so every img tag,
                ' including the QR data URI and the rewritten file paths, is handled by that
                ' class.
                Dim tagProcessors As DefaultTagProcessorFactory = CType(iTextSharp.tool.xml.html.Tags.GetHtmlTagProcessorFactory(), DefaultTagProcessorFactory)
                tagProcessors.RemoveProcessor("img")
                tagProcessors.AddProcessor("img", New CustomImageTagProcessor)
                ' SetAcceptUnknown(True) lets tags with no processor pass instead of failing, and
                ' AutoBookmark(True) lets headings create PDF bookmarks.
                htmlPipelineContext.SetAcceptUnknown(True).AutoBookmark(True).SetTagFactory(tagProcessors)


                ' Chain end: the HTML pipeline hands its elements to PdfWriterPipeline, which adds
                ' them to doc through mPdfWriter.
                Dim pdfPipeline As iTextSharp.tool.xml.pipeline.html.HtmlPipeline = New iTextSharp.tool.xml.pipeline.html.HtmlPipeline(htmlPipelineContext, New PdfWriterPipeline(doc, mPdfWriter))

                Dim cssPipeline As iTextSharp.tool.xml.pipeline.css.CssResolverPipeline = New iTextSharp.tool.xml.pipeline.css.CssResolverPipeline(cssResolver, pdfPipeline)
                ' The chain runs XMLParser, then the XMLWorker in HTML mode, then the CSS
                ' resolver, then the HTML pipeline, then the PDF writer.
                Dim cssWorker As iTextSharp.tool.xml.XMLWorker = New iTextSharp.tool.xml.XMLWorker(cssPipeline, True)
                Dim xmlParser As iTextSharp.tool.xml.parser.XMLParser = New iTextSharp.tool.xml.parser.XMLParser(True, cssWorker)

                ' Parsing the rendered HTML adds the unit's content to the page started above.
                ' Flush pushes any pending content before the next unit.
                xmlParser.Parse(New StringReader(htmlWrite.ToString()))
                xmlParser.Flush()

            Next


            'Send Mail
            mPdfWriter.CloseStream = False
            ' CloseStream was set to False just before, so Close finishes the PDF without closing
            ' mstream. Rewinding it to position 0 lets the attachment be read from the start.
            doc.Close()
            mstream.Position = 0
            ' The patient lookup runs only when a ptno was supplied; otherwise PatTbl stays an
            ' empty table.
            Dim PatientBLL As New PatientBLL()
            PatTbl = New DataTable
            If Not Pat = "" Then
                PatTbl = PatientBLL.GetPatientById(Pat, "", "", "", "")
            End If
            Dim Mailid As String = ""

            ' The mail body template lives in /html/ under the application root, not in the
            ' LabResult template folder.
            Dim MailFilePath As String = Server.MapPath("~") & "/html/"
            Dim File As New FileInfo(MailFilePath & "ResultMail.html")
            FileReader = File.OpenText()
            FileHTML = Server.HtmlDecode(FileReader.ReadToEnd())
            FileReader.Close()
            Dim ret As Boolean
            ' Hospital details are filled into the mail body first; any [HospitalName] or
            ' [Address] placeholders still left are then blanked.
            ret = HospitalInformationIncReport(FileHTML)
            FileHTML = FileHTML.Replace("[HospitalName]", "")
            FileHTML = FileHTML.Replace("[Address]", "")
            ' With a patient row, the recipient is its PTC_EMAIL and [PatientName] takes
            ' PTC_PTNAME when not null. With no row, the EmailID request value is used and the
            ' name is blanked.
            If PatTbl.Rows.Count > 0 Then
                Mailid = PatTbl.Rows(0)("PTC_EMAIL").ToString()
                If Not IsDBNull(PatTbl.Rows(0)("PTC_PTNAME")) Then
                    If Not IsDBNull(PatTbl.Rows(0)("PTC_TITLE")) Then
                        FileHTML = FileHTML.Replace("[PatientName]", PatTbl.Rows(0)("PTC_PTNAME"))
                    Else
                        FileHTML = FileHTML.Replace("[PatientName]", PatTbl.Rows(0)("PTC_PTNAME"))
                    End If
                Else
                    FileHTML = FileHTML.Replace("[PatientName]", "")
                End If
            Else
                FileHTML = FileHTML.Replace("[PatientName]", "")
                Mailid = Request("EmailID")
            End If
            ' The module name in the mail body is set to " Lab ".
            FileHTML = FileHTML.Replace("[Modulename]", " Lab ")
            ' Image paths in the mail body are rewritten to absolute paths under Labresult/Img, as
            ' was done for the PDF pages.
            FileHTML = FileHTML.Replace("../Img/", Server.MapPath("~") & "/Labresult/Img/")
            ' The PDF stream is attached as Lab_Result.pdf with subject "Lab Results". A False
            ' return is turned into an exception, so the catch reports "F".
            If Not _genFun.SendAttachedMail(Mailid, "Lab Results", FileHTML, "", "", True, mstream, "Lab_Result.pdf") Then
                Throw New System.Exception("Error on mail sending method.Mail Not Send")
            End If
            ' Clearing first leaves "S" as the only text in the response.
            Response.Clear()
            Response.Write("S")
        Catch ex As Exception
            ' An exception with exactly this message is still reported as success.
            If ex.Message.Trim = "Thread was being aborted." Then
                Response.Write("S")
            Else
                ' The log entry records the method name, the exception message and the raw request
                ' URL before "F" is written.
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

                Response.Clear()
                Response.Write("F")
            End If
        End Try
    End Sub

End Class
