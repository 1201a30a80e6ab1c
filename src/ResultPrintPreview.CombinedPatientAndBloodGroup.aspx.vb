' Fills an HTML lab-result print template for a combined patient and blood-group report by
' replacing bracketed placeholders in strings passed ByRef. PatientInformationCombined reads the
' rows cached in ViewState("PrintData") for one bill child serial, fetches the patient header and
' writes demographics, dates, inpatient and ward details into the page. DrawBloodGroupTestCombined
' fetches blood-group results, renders one section per sample with technician names and, when the
' user's menu rights allow, signature images. It then copies the filled page into a combined
' document at "[Result]". Because that copy is its last step, any filling of the same page string
' has to run before it to reach the combined output.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Text.RegularExpressions
Imports System.Web.UI.HtmlControls
Imports System.Drawing.Printing
Imports System.Configuration
Imports Cylaza.Mediware.CAS.Domain
Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the patient header placeholders of _FileData in place for one bill child serial. The
    ''' ViewState lookup, the row filter and the header query run before the Try, so their
    ''' exceptions reach the caller, while failures inside the Try are only logged.
    ''' </summary>
    Private Sub PatientInformationCombined(ByVal bmcslno As String, ByRef _FileData As String)

        Dim genderstr As String = ""
        Dim AgeYrs As String = ""
        Dim _patTableCombined As DataTable
        Dim _patTablenew As DataTable
        _patTableCombined = ViewState("PrintData")
        ' The serial is placed inside a quoted DataTable filter; when no row matches,
        ' CopyToDataTable throws InvalidOperationException rather than returning an empty table.
        _patTablenew = _patTableCombined.Select("[Bmcslno] = '" + bmcslno + "'").CopyToDataTable
        Dim delimiters As Char() = New Char(0) {}
        Dim pdcode As String = ""
        Dim GridPDcode As String = ""
        Dim i As Integer = 0
        ' Builds quoted, comma-separated lists for the query: rows with PdSubCode P1 and P2 give
        ' "'P1','P2',", and the TrimEnd below drops the last comma to leave "'P1','P2'". The
        ' bmccnt values form GridPDcode the same way.
        For i = 0 To _patTablenew.Rows.Count - 1
            pdcode += "'" + _patTablenew.Rows(i).Item("PdSubCode").ToString() + "',"
            GridPDcode += "'" + _patTablenew.Rows(i).Item("bmccnt").ToString() + "',"
        Next
        delimiters(0) = ","c
        pdcode = pdcode.TrimEnd(delimiters)
        GridPDcode = GridPDcode.TrimEnd(delimiters)
        Dim _labresult As New LabResultBLL
        ' The bill number is taken from the first filtered row only.
        Dim _patTable As DataTable = _labresult.GetPatientInfoInPrint(bmcslno, GridPDcode, _patTablenew.Rows(0).Item("bmno"), pdcode)
        Try
            If (Not IsNothing(_patTable) AndAlso _patTable.Rows.Count > 0) Then
                Dim patcounts As Integer = 0
                ' String.Replace swaps every occurrence, so the first returned row fills each
                ' placeholder and later rows find those placeholders already gone.
                For patcounts = 0 To _patTable.Rows.Count - 1
                    _FileData = _FileData.Replace("[PatientNo]", HttpUtility.HtmlEncode(IIf(Not IsDBNull(_patTable.Rows(patcounts)("PT_NO")), _patTable.Rows(patcounts)("PT_NO"), "")))
                    _FileData = _FileData.Replace("[InvoiceNo]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("BM_NO")))
                    ' The salutation alias loses its trailing dots and then gets exactly one, so
                    ' "Mr." and "Mr" both print as "Mr." before the name.
                    _FileData = _FileData.Replace("[Name]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("SAC_ALIAS").ToString().TrimEnd("."c) + "." & _patTable.Rows(patcounts)("PTC_NAME").ToString()))
                    ' Dates print as day/month/year with a 12-hour clock and AM/PM.
                    _FileData = _FileData.Replace("[InvoiceDate]", _genFun.GetDateString(_patTable.Rows(patcounts)("BMD_DATE"), "dd/MM/yyyy hh:mm:ss tt"))
                    _FileData = _FileData.Replace("[PatAddress]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("Address").ToString().TrimEnd(","c)))
                    ' An unlisted sex code leaves genderstr at its previous value, which is "" on
                    ' the first row.
                    Select Case _patTable.Rows(patcounts)("PTC_SEX")
                        Case "F"
                            genderstr = "Female"
                        Case "M"
                            genderstr = "Male"
                        Case "T"
                            genderstr = "Transgender"
                        Case "O"
                            genderstr = "Other"
                    End Select
                    ' Age always comes from the first row; with a DBNull age, AgeYrs stays "" and
                    ' the text reads e.g. "Female / ".
                    If (Not IsDBNull(_patTable.Rows(0)("PTN_YEARAGE"))) Then
                        AgeYrs = _patTable.Rows(0)("PTN_YEARAGE") & " Yrs"
                    End If
                    _FileData = _FileData.Replace("[GenderAge]", genderstr + " / " + AgeYrs)
                    _FileData = _FileData.Replace("[contactno]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("BMC_MOBILENO").ToString))
                    ' Unless the request carries TreeView=Y, the detail fields are filled here;
                    ' with TreeView=Y they are all blanked in the Else branch below.
                    If Request("TreeView") <> "Y" Then
                        If Not IsDBNull(_patTable.Rows(patcounts)("SECSAMDATE")) Then
                            _FileData = _FileData.Replace("[SampleDate]", _genFun.GetDateString(_patTable.Rows(patcounts)("SECSAMDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[SampleDate]", "")
                        End If
                        If Not IsDBNull(_patTable.Rows(patcounts)("SAMACCEPTDATE")) Then
                            _FileData = _FileData.Replace("[AcceptDate]", _genFun.GetDateString(_patTable.Rows(patcounts)("SAMACCEPTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            ' The "[AcceptDate:]" separator becomes ":" only when an accept date
                            ' exists, and is removed along with the date otherwise.
                            _FileData = _FileData.Replace("[AcceptDate:]", ":")
                        Else
                            _FileData = _FileData.Replace("[AcceptDate]", "")
                            _FileData = _FileData.Replace("[AcceptDate:]", "")
                        End If
                        ' The "Dr." prefix is written even when the doctor name is empty.
                        _FileData = _FileData.Replace("[RefBy]", "Dr." & HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("DOC_NAME").ToString()))
                        If Not IsDBNull(_patTable.Rows(patcounts)("RSLTEDT")) Then
                            _FileData = _FileData.Replace("[ResultReady]", _genFun.GetDateString(_patTable.Rows(patcounts)("RSLTEDT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultReady]", "")
                        End If
                        If Not IsDBNull(_patTable.Rows(patcounts)("RSLTCKT")) Then
                            _FileData = _FileData.Replace("[ResultVerified]", _genFun.GetDateString(_patTable.Rows(patcounts)("RSLTCKT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultVerified]", "")
                        End If
                        ' Each label's "[:]" is set once its label is: ":" after label text, "" after a
                        ' blanked label.
                        Dim labelledSeparator As New Regex("(?<=[^>\]\s]\s*)\[:\]"), blankSeparator As New Regex("(?<=>\s*)\[:\]")
                        ' For "<td>[IP #] [:]</td>", filling the label gives "IP # [:]"; that
                        ' "[:]" follows "#" and a space, so labelledSeparator turns it into ":". A
                        ' "[:]" still behind an unfilled "[Label]" follows "]" and is skipped.
                        ' Blanking gives "<td> [:]</td>", where ">" and a space precede it, so
                        ' blankSeparator removes it.
                        If Not IsDBNull(_patTable.Rows(patcounts)("IP_NO")) Then
                            _FileData = _FileData.Replace("[IP #]", "IP #")
                            ' The separator of this label only: the labels not yet handled keep
                            ' their "[:]".
                            _FileData = labelledSeparator.Replace(_FileData, ":")
                            _FileData = _FileData.Replace("[IpNo]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("IP_NO").ToString()))
                        Else
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = blankSeparator.Replace(_FileData, "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                        End If
                        ' IP_NO decides the inpatient flag: present gives "IPD" and lets the bed
                        ' and ward labels fill from BDC_NO and NSC_DESC; absent gives "OPD" and
                        ' blanks bed and ward.
                        If Not IsDBNull(_patTable.Rows(patcounts)("IP_NO")) Then
                            _FileData = _FileData.Replace("[IP #]", "IP #")
                            _FileData = labelledSeparator.Replace(_FileData, ":")
                            _FileData = _FileData.Replace("[IpNo]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("IP_NO").ToString()))
                            _FileData = _FileData.Replace("[IPOPDIND]", "IPD")
                            If Not IsDBNull(_patTable.Rows(patcounts)("BDC_NO")) Then
                                _FileData = _FileData.Replace("[Bed #]", "Bed #")
                                _FileData = labelledSeparator.Replace(_FileData, ":")
                                _FileData = _FileData.Replace("[BedNo]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("BDC_NO").ToString()))
                            Else
                                ' The bed label becomes a single space rather than "", which is
                                ' still whitespace after ">", so blankSeparator removes its
                                ' separator.
                                _FileData = _FileData.Replace("[Bed #]", " ")
                                _FileData = blankSeparator.Replace(_FileData, "")
                                _FileData = _FileData.Replace("[BedNo]", "")
                            End If
                            If Not IsDBNull(_patTable.Rows(patcounts)("NSC_DESC")) Then
                                _FileData = _FileData.Replace("[Ward]", "Ward")
                                _FileData = labelledSeparator.Replace(_FileData, ":")
                                _FileData = _FileData.Replace("[WardName]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("NSC_DESC").ToString()))
                            Else
                                _FileData = _FileData.Replace("[Ward]", "")
                                _FileData = blankSeparator.Replace(_FileData, "")
                                _FileData = _FileData.Replace("[WardName]", "")
                            End If
                        Else
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = blankSeparator.Replace(_FileData, "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                            _FileData = _FileData.Replace("[IPOPDIND]", "OPD")
                            _FileData = _FileData.Replace("[Bed #]", " ")
                            _FileData = blankSeparator.Replace(_FileData, "")
                            _FileData = _FileData.Replace("[BedNo]", "")
                            _FileData = _FileData.Replace("[Ward]", "")
                            _FileData = blankSeparator.Replace(_FileData, "")
                            _FileData = _FileData.Replace("[WardName]", "")
                        End If
                        ' The label depends on PT_NO while the value comes from PTC_DESC;
                        ' concatenating "" turns a DBNull description into an empty string before
                        ' encoding.
                        If Not IsDBNull(_patTable.Rows(patcounts)("PT_NO")) Then
                            _FileData = _FileData.Replace("[PatType]", "Patient Type")
                            _FileData = labelledSeparator.Replace(_FileData, ":")
                            _FileData = _FileData.Replace("[PatientType]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("PTC_DESC") & ""))
                        Else
                            _FileData = _FileData.Replace("[PatientType]", "")
                            _FileData = _FileData.Replace("[PatType]", "")
                            _FileData = blankSeparator.Replace(_FileData, "")
                        End If
                        If Not IsDBNull(_patTable.Rows(patcounts)("DPC_DESC")) Then
                            _FileData = _FileData.Replace("[Dept./Unit]", "Dept./Unit")
                            _FileData = labelledSeparator.Replace(_FileData, ":")
                            _FileData = _FileData.Replace("[Dept]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("DPC_DESC").ToString()))
                        Else
                            _FileData = _FileData.Replace("[Dept]", "")
                            _FileData = _FileData.Replace("[Dept./Unit]", "")
                            _FileData = blankSeparator.Replace(_FileData, "")
                        End If
                        If Not IsDBNull(_patTable.Rows(patcounts)("SMC_SLNO")) Then
                            _FileData = _FileData.Replace("[SampleNo]", HttpUtility.HtmlEncode(_patTable.Rows(patcounts)("SMC_SLNO").ToString()))
                        Else
                            _FileData = _FileData.Replace("[SampleNo]", "")
                        End If
                        ' The request date is looked up only when the template holds the
                        ' "<!--[RequestedDate]-->" marker past its first character; without it
                        ' "[RequestedDate]" and "[RequestedDateHead]" stay unreplaced here.
                        ' Replacing "[RequestedDate]" also fills the copy inside that marker.
                        If (_FileData.IndexOf("<!--[RequestedDate]-->") > 0) Then
                            Dim _billBll As New BillingBLL
                            Dim dtReqDetails As DataTable
                            dtReqDetails = _billBll.GetLabRequestDetails(bmcslno, _patTable.Rows(patcounts)("pt_no").ToString())
                            If dtReqDetails.Rows.Count > 0 Then
                                _FileData = _FileData.Replace("[RequestedDate]", HttpUtility.HtmlEncode(dtReqDetails.Rows(0)("PRD_date").ToString()))
                                _FileData = _FileData.Replace("[RequestedDateHead]", "Requested Date")
                            Else
                                _FileData = _FileData.Replace("[RequestedDate]", "")
                                _FileData = _FileData.Replace("[RequestedDateHead]", "")
                            End If
                        End If
                        Dim ismlc As Boolean = False
                        If Not IsDBNull(_patTable.Rows(patcounts)("BMC_MLC")) Then
                            If _patTable.Rows(patcounts)("BMC_MLC") = "Y" Then
                                _FileData = _FileData.Replace("[MLC]", "<span><b>MLC</b></span>")
                                ismlc = True
                            Else
                                _FileData = _FileData.Replace("[MLC]", "")
                            End If
                        Else
                            _FileData = _FileData.Replace("[MLC]", "")
                        End If
                        ' With MLC shown, the insured badge gets a "- " prefix so the pair reads
                        ' "MLC - Insured"; without MLC it prints "Insured" alone.
                        If (_patTable.Rows(patcounts)("insured") = "Y") Then
                            If ismlc Then
                                _FileData = _FileData.Replace("[Insured]", "<span><b>- Insured</b></span>")
                            Else
                                _FileData = _FileData.Replace("[Insured]", "<span><b>Insured</b></span>")
                            End If
                        Else
                            _FileData = _FileData.Replace("[Insured]", "")
                        End If
                    Else
                        ' In the TreeView view every detail placeholder is blanked, the inpatient
                        ' flag defaults to "OPD" and the bed label to a space. The first "[:]"
                        ' Replace already removes every separator, so the later two find none.
                        _FileData = _FileData.Replace("[SampleDate]", "")
                        _FileData = _FileData.Replace("[AcceptDate]", "")
                        _FileData = _FileData.Replace("[AcceptDate:]", "")
                        _FileData = _FileData.Replace("[RefBy]", "")
                        _FileData = _FileData.Replace("[RequestedDate]", "")
                        _FileData = _FileData.Replace("[RequestedDateHead]", "")
                        _FileData = _FileData.Replace("[ResultReady]", "")
                        _FileData = _FileData.Replace("[ResultVerified]", "")
                        _FileData = _FileData.Replace("[IP #]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[IpNo]", "")
                        _FileData = _FileData.Replace("[IPOPDIND]", "OPD")
                        _FileData = _FileData.Replace("[Bed #]", " ")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[BedNo]", "")
                        _FileData = _FileData.Replace("[Ward]", "")
                        _FileData = _FileData.Replace("[:]", "")
                        _FileData = _FileData.Replace("[WardName]", "")
                        _FileData = _FileData.Replace("[PatientType]", "")
                        _FileData = _FileData.Replace("[Dept]", "")
                        _FileData = _FileData.Replace("[SampleNo]", "")
                        _FileData = _FileData.Replace("[MLC]", "")
                        _FileData = _FileData.Replace("[Insured]", "")
                        _FileData = _FileData.Replace("[Dept./Unit]", "")
                        _FileData = _FileData.Replace("[PatType]", "")
                    End If
                Next
            End If
        Catch ex As Exception
            ' Logs the method name, exception message and the request's raw URL; _FileData keeps
            ' whatever was replaced before the failure.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Draw Blood Group Test
    ''' </summary>
    ''' <param name="bmcslno"> BILL MASTER CHILD BMCSLNO</param>
    ''' <param name="bmccnt"> BILL MASTER CHILD BMCCNT</param>
    ''' <param name="mastpdcode"> PRODUCT DETAIL CODE</param>
    ''' <param name="pdcode"> PRODUCT DETAIL CODE</param>
    ''' <param name="BloodGrpType">BLOOD GROUP TYPE (A or B)</param>
    ''' <param name="_FileData"> _FileData of _RESULT_PRINT.HTML page</param>
    Private Function DrawBloodGroupTestCombined(ByVal bmcslno As String,
                                        ByVal bmccnt As String,
                                        ByVal mastpdcode As String,
                                        ByVal pdcode As String,
                                        ByVal BloodGrpType As Char,
                                        ByRef _FileData As String,
                                        ByRef _FileDataCombined As String) As String
        Dim _genFunction As New GenFunction()
        Try
            ' Each returned row is one procedure result, read below with its sample number
            ' (SMC_SLNO) and technician code (LT_CODE).
            Dim _resulttable As DataTable = (New LabResultBLL).GetBloodGrpDetermEntry(bmcslno, pdcode, bmccnt, "C"c)
            Dim resultvalue As String = ""
            If _resulttable.Rows.Count > 0 Then
                Dim _dv_ltcode As New DataView(_resulttable)
                ' Distinct technician codes, so a technician who entered several results appears
                ' once in the signature block.
                Dim _dt_ltcode As DataTable = _dv_ltcode.ToTable(True, "LT_CODE")
                Dim TestGroup As String = ""
                ' Heading suffix: a checked status of "P" marks the result provisional and wins
                ' over the printed state. A printed "Y" result reprinted with PrintStat "D" gets
                ' "(DUPLICATE)" only when the ShowDuplicate setting is 1, and every other case
                ' keeps the plain group name.
                If _resulttable.Rows(0).Item("TSC_CHECKED") = "P" Then
                    TestGroup = _resulttable.Rows(0).Item("TESTGROUPNAME") & ("(PROVISIONAL RESULT)")
                ElseIf _resulttable.Rows(0).Item("TSC_PRINTED") = "Y" Then
                    If (PrintStat = "D") Then 'RePrint with Duplicate
                        Dim _showdupli As Integer
                        _showdupli = ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(_showdupli) Then
                            _showdupli = 0
                        End If
                        If _showdupli = 1 Then
                            TestGroup = _resulttable.Rows(0).Item("TESTGROUPNAME") & ("(DUPLICATE)")
                        Else
                            TestGroup = _resulttable.Rows(0).Item("TESTGROUPNAME")
                        End If

                    Else 'Re Print
                        TestGroup = _resulttable.Rows(0).Item("TESTGROUPNAME")
                    End If
                Else
                    TestGroup = _resulttable.Rows(0).Item("TESTGROUPNAME")
                End If
                _FileData = _FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(TestGroup.Trim()))
                Dim _dv_smcslno As New DataView(_resulttable)
                ' Distinct sample numbers drive the outer loop, so results are grouped under one
                ' "Sample#" heading per sample.
                Dim _dt_smcslno As DataTable = _dv_smcslno.ToTable(True, "SMC_SLNO")
                Dim _testgrpname As String = ""
                Select Case BloodGrpType
                    Case "A"c
                        _testgrpname = "Abo Grouping"
                    Case "B"c
                        _testgrpname = "Blood Group Determination"
                End Select
                resultvalue += "<div >"
                For Each _rowSample As Object In _dt_smcslno.Rows
                    resultvalue = resultvalue & "<div style='margin-top: 50px;border-bottom:1px solid black;'><b>Sample# : " & HttpUtility.HtmlEncode(_rowSample("SMC_SLNO").ToString()) & "  </b></div>"
                    ' Each row matching the sample adds a procedure line and a three-row table of
                    ' group, Rh type and remarks.
                    For Each _rowPrint As DataRow In _resulttable.Select("[SMC_SLNO]='" & _rowSample("SMC_SLNO") & "'")
                        resultvalue = resultvalue & "<div style='margin-top: 50px;'>Procedure:&nbsp;<span style='margin-left:50px;'>" & HttpUtility.HtmlEncode(_rowPrint("PDC_DESC").ToString()) & "</span></div>"
                        resultvalue += "<table style='margin-top: 5px;line-height:25px;' width='100%'   cellspacing='0' cellpadding='0' >"
                        resultvalue += "<tr>"
                        resultvalue += "       <td width='20%' >Blood Group:</td>"
                        ' Sign characters are stripped from the group name because Rh has its own
                        ' row: "AB+" prints as "AB" with "Positive" below.
                        resultvalue += "       <td  width='40%' style='font-size: 12px;'>" & HttpUtility.HtmlEncode(_rowPrint("grpname").ToString().Replace("-", "").Replace("+", "")) & "</td>"
                        resultvalue += "</tr><tr>"
                        resultvalue += "       <td  width='20%'>Type RH:</td>"
                        ' Only "P" prints Positive; any other Rh code prints Negative.
                        resultvalue = resultvalue & "       <td width='20%' style='font-size: 12px;'> " & IIf(_rowPrint("BGC_RHTYPE") = "P", "Positive", "Negative") & "</td>"
                        resultvalue += "</tr><tr >"
                        resultvalue += "       <td  width='20%'>Remarks:</td>"
                        resultvalue = resultvalue & "       <td  width='40%'  style='font-size: 12px;'>" & HttpUtility.HtmlEncode(_rowPrint("bgc_remarks").ToString()) & "</td>"
                        resultvalue += "</tr>"
                        resultvalue += "</table>"
                    Next
                Next
                resultvalue += "</div>"
                Dim _dt_sig As DataTable = (New LabResultBLL).GetLabTechnicianSignatures("L"c)
                Dim _dt_reptech As DataTable = (New LabResultBLL).GetLabTechnician("", "")
                Dim techsign As String = ""
                Dim techNames As String = ""
                Dim tech_QUALIFICATION As String = ""
                Dim tech_DESC As String = ""
                Dim tech_DESIG As String = ""
                ' For each distinct technician with a matching record, the name (LTC_DESC) and an
                ' optional signature image are appended. Qualification and designation are
                ' overwritten on each pass, so with two technicians both names print but only the
                ' second one's qualification and designation.
                For i As Integer = 0 To _dt_ltcode.Rows.Count - 1
                    If Not IsNothing(_dt_reptech) Then
                        Dim row As DataRow() = _dt_reptech.Select("[LT_CODE]='" + _dt_ltcode.Rows(i).Item("LT_CODE").ToString() + "'")
                        If Not IsNothing(row) AndAlso row.Count > 0 Then
                            tech_QUALIFICATION = If(IsDBNull(row(0)("LTC_QUALIFICATION")), "", row(0)("LTC_QUALIFICATION").ToString())
                            tech_DESIG = If(IsDBNull(row(0)("LTC_DESG")), "", row(0)("LTC_DESG").ToString())
                            tech_DESC = row(0)("LTC_DESC")
                            If Not IsNothing(_dt_sig) AndAlso _dt_sig.Rows.Count > 0 Then
                                Dim row1 As DataRow() = _dt_sig.Select("[DO_CODE]='" + _dt_ltcode.Rows(i).Item("LT_CODE").ToString() + "'")
                                If Not IsNothing(row1) AndAlso row1.Count > 0 Then
                                    ' The stored signature bytes are embedded inline as a base64
                                    ' PNG data URI, so the page carries the image itself.
                                    Dim bytes As Byte() = DirectCast(row1(0)("SIG"), Byte())
                                    Dim memstream As New MemoryStream(bytes)
                                    Dim imageString As String = "data:image/png;base64," + Convert.ToBase64String(memstream.ToArray(), 0, memstream.ToArray().Length)
                                    techsign += "<img src='" & imageString & "'  height='50' /> <br/>"
                                End If
                            End If
                            ' techsign collects images plus names and techNames collects names
                            ' only; the menu check below picks which one is printed.
                            techsign += "" & HttpUtility.HtmlEncode(tech_DESC) & " <br/>"
                            techNames += "" & HttpUtility.HtmlEncode(tech_DESC) & " <br/>"
                        End If
                    End If
                Next
                ' Signatures stay only when the user's "LR" menu holds a SIGNATURE entry. Without
                ' it, or with a returned table with no rows or a missing table, only the names stay.
                Dim _da_menu As DataTable = (New MenuBLL).GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(_da_menu) Then
                    If (_da_menu.Rows.Count > 0) Then
                        Dim _signature_rights As Integer = _da_menu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If (_signature_rights > 0) Then
                        Else
                            techsign = techNames
                        End If
                    Else
                        techsign = techNames
                    End If
                Else
                    techsign = techNames
                End If
                ' techsign holds markup, so it is inserted unencoded; the names inside it were
                ' encoded when appended.
                _FileData = _FileData.Replace("[LabTechnician]", techsign.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(tech_QUALIFICATION.ToString()))
                _FileData = _FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(tech_DESIG.ToString()))
            Else
                ' With no result rows, the heading and technician placeholders are blanked and a
                ' "No Result Found" table takes the result slot.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "")
                _FileData = _FileData.Replace("[LabTechQualification]", "")
                _FileData = _FileData.Replace("[LabTechDesig]", "")
                resultvalue = "<table><tr><td>No Result Found</td></tr></table>"
            End If
            ' The filled page replaces every "[Result]" in _FileDataCombined; the return value is
            ' only the result HTML, not the full page.
            _FileData = _FileData.Replace("[LabresultData]", resultvalue.ToString().Trim())
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())
            Return resultvalue
        Catch ex As Exception
            ' Any failure is logged and returns "Error !". _FileData may be left partly filled.
            _genFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return "Error !"
        End Try
    End Function
End Class
