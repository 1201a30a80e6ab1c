' Builds a printable sample-collection slip for a lab result page. It loads an HTML template,
' fills its bracketed tokens and writes the result into PrintAreaDiv. SampleDosPrint passes one
' template string by reference through the hospital, patient and sample-table steps in that order,
' and each step replaces only its own tokens. The table builders reduce the caller's rows to
' distinct sample, test and sub-procedure codes, fetch detail rows through LabResultBLL, and emit
' HTML rows grouped by group name. Patient header data depends on a DataTable that must already be
' stored in session under "SampleData".
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Domain

Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Receives the finished template as inner HTML at the end of SampleDosPrint.
    ''' </summary>
    Protected WithEvents PrintAreaDiv As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Renders the sample table for the single department given by PgCode into [SampleData], then
    ''' fills [ReceivedBy] from the first fetched row; the caller's template string is changed in
    ''' place through ByRef.
    ''' </summary>
    Private Sub DrawSamplewithsubprocedures(ByVal DtData As DataTable, ByRef _FileData As String, ByVal PgCode As String)
        Dim dv As DataView = New DataView(DtData)
        Dim DISTINCTbmcslno As Boolean = True
        Dim bmcslnoList As String
        Dim tempbmcslno As DataTable
        Dim temppdcode As DataTable
        Dim tmpscpdcode As DataTable
        Dim delimeters() As Char
        Dim pdcodeList As String
        Dim tmppdcode As String
        Dim tmpscpdcdoe As String
        Dim strbuild As StringBuilder
        Dim tmpdtrow As DataRow
        Dim tmpParentDt As DataTable
        Dim tmpGrpWise As DataTable
        Dim drParent As DataRow
        Dim drChild As DataRow
        Dim drGrpChild As DataRow
        Dim tmpstr As String
        Dim tmpgrpname As String
        Dim tmppdcodewith As String

        ' Distinct triples, not distinct values, so a code can still repeat in a list: rows
        ' (B1,P1,S1) and (B1,P2,S2) give "'B1','B1'" for samples and "'P1','P2'" for tests.
        tempbmcslno = dv.ToTable(DISTINCTbmcslno, "BMC_SLNO", "PD_CODE", "SMC_TSCPDCODE")

        bmcslnoList = ""
        pdcodeList = ""
        tmppdcode = ""

        Dim arow As DataRow
        For Each arow In tempbmcslno.Rows
            bmcslnoList = bmcslnoList & "'" & arow("BMC_SLNO") & "',"
            pdcodeList = pdcodeList & "'" & arow("PD_CODE") & "',"
            tmpscpdcdoe = tmpscpdcdoe & "'" & arow("SMC_TSCPDCODE") & "',"
        Next
        delimeters = New Char() {","}
        ' Each list is built with a trailing comma after every quoted item; TrimEnd drops that
        ' final comma so the lists read like "'P1','P2'".
        bmcslnoList = bmcslnoList.TrimEnd(delimeters)
        pdcodeList = pdcodeList.TrimEnd(delimeters)
        tmpscpdcdoe = tmpscpdcdoe.TrimEnd(delimeters)

        Dim dtbl As DataTable = New LabResultBLL().GetSampleCollectionDataForPrint(bmcslnoList, pdcodeList, tmpscpdcdoe)
        strbuild = New StringBuilder()

        ' The header row and closing tag are written whether or not any data comes back, so
        ' [SampleData] is always replaced, at worst with an empty table.
        strbuild.AppendLine("<table width='100%' style='font-size: 50px !important;' class='LBBTable sampletbl' cellpadding='2' cellspacing='2'>")
        strbuild.AppendLine("<tr>")
        strbuild.AppendLine("<th>&nbsp;&nbsp;Sample#</th>")
        strbuild.AppendLine("<th>Test</th>")
        strbuild.AppendLine("<th>Sample Date</th>")
        strbuild.AppendLine("</tr>")

        tmpgrpname = ""
        tmppdcodewith = ""
        If IsNothing(dtbl) = False Then
            If dtbl.Rows.Count > 0 Then
                ' Narrows dtbl to the rows whose SMC_SLNO equals the maximum Compute finds, so
                ' only the latest sample is printed; for example, rows with SMC_SLNO 101, 101 and
                ' 102 leave just the 102 row.
                If dtbl.Select("SMC_SLNO='" & dtbl.Compute("MAX(SMC_SLNO)", "") & "'").Count > 0 Then
                    dtbl = dtbl.Select("SMC_SLNO='" & dtbl.Compute("MAX(SMC_SLNO)", "") & "'").CopyToDataTable()
                End If
            End If
            Dim dv1 As DataView = New DataView(dtbl)
            Dim DISTINCTgroupname As Boolean = True
            tmpGrpWise = dv1.ToTable(DISTINCTgroupname, "GROUPNAME", "PG_CODE")

            Dim dv4 As DataView = New DataView(dtbl)
            Dim DISTINCTmainpdcode As Boolean = True
            tmpParentDt = dv4.ToTable(DISTINCTmainpdcode, "MAINTEST", "PD_CODE", "ISGRP")

            ' Walks this department's rows in dtbl order; tmpgrpname and tmppdcodewith remember
            ' the last group and test written, so a header row appears only when the value changes
            ' from the previous printed row.
            For Each drParent In dtbl.Select("[PG_CODE]='" & PgCode & "'")
                ' Rows flagged ISGRP "Y" each print as their own line, under a group header and a
                ' test header taken from the first row sharing the PD_CODE.
                If drParent("ISGRP") = "Y" Then
                    ' The group name comes from column position 8 of the first row with this
                    ' PD_CODE across all departments, so it relies on the column order returned by
                    ' GetSampleCollectionDataForPrint.
                    drChild = dtbl.Select("[PD_CODE]='" & drParent("PD_CODE") & "'").FirstOrDefault()
                    If IsNothing(drChild) = False Then


                        If tmpgrpname <> drChild.ItemArray(8).ToString Then
                            strbuild.AppendLine("<tr>")
                            strbuild.AppendLine("<td colspan='3' style='text-align:center;'><b>" & HttpUtility.HtmlEncode(drChild.ItemArray(8).ToString) & "</b></td>")
                            strbuild.AppendLine("</tr>")
                        End If
                        If tmppdcodewith <> drParent("PD_CODE").ToString Then
                            strbuild.AppendLine("<tr>")
                            strbuild.AppendLine("<td colspan='3' style='text-align:left;'><b>" & HttpUtility.HtmlEncode(drParent("MAINTEST").ToString) & "</b></td>")
                            strbuild.AppendLine("</tr>")
                        End If

                        strbuild.AppendLine("<tr>")
                        ' Rows whose outside value is "Y" get a "* " marker; the others get two
                        ' non-breaking spaces so sample numbers stay aligned.
                        strbuild.AppendLine("<td style='width:20%;'>" & If(drParent("outside") = "Y", "* ", "&nbsp;&nbsp;") & HttpUtility.HtmlEncode(drParent("SMC_SLNO").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(drParent("SUBTEST").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & _genFun.GetDateString(drParent("SMC_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                        strbuild.AppendLine("</tr>")
                    End If
                    ' Updated after the row is written so the next parent row compares against
                    ' what was just printed.
                    tmpgrpname = drChild.ItemArray(8).ToString
                    tmppdcodewith = drParent("PD_CODE")
                Else
                    ' Rows are matched on both PD_CODE and department, so sub-tests from other
                    ' departments never appear here. In this branch the "outside" flag is taken
                    ' from the parent row, not the sub-test row. All sub-test rows of the test are
                    ' written at the first row of each consecutive run of its PD_CODE, so each
                    ' prints once.
                    If tmppdcodewith = drParent("PD_CODE").ToString Then Continue For
                    tmppdcodewith = drParent("PD_CODE")
                    For Each drGrpChild In dtbl.Select("[PD_CODE]='" & drParent("PD_CODE") & "' AND [PG_CODE]='" & PgCode & "'")
                        ' Within one test's sub-test rows the group header repeats only when
                        ' GROUPNAME changes from the row before, including the last group printed
                        ' by an earlier test.
                        If tmpgrpname.Equals(drGrpChild("GROUPNAME")) = False Then
                            strbuild.AppendLine("<tr>")
                            strbuild.AppendLine("<td colspan='3' style='text-align:center;'><b>" & HttpUtility.HtmlEncode(drGrpChild("GROUPNAME").ToString) & "</b></td>")
                            strbuild.AppendLine("</tr>")
                        End If
                        ' Sub-test rows carry a heavier top border than rows from the grouped
                        ' branch.
                        strbuild.AppendLine("<tr style='border-top: #b2afaf 2px solid;' >")
                        strbuild.AppendLine("<td style='width:20%;'>" & If(drParent("outside") = "Y", "* ", "&nbsp;&nbsp;") & HttpUtility.HtmlEncode(drGrpChild("SMC_SLNO").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(drGrpChild("SUBTEST").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & _genFun.GetDateString(drGrpChild("SMC_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                        strbuild.AppendLine("</tr>")
                        tmpgrpname = drGrpChild("GROUPNAME")
                    Next
                End If
            Next

        End If
        strbuild.AppendLine("</table>")


        ' String.Replace substitutes every occurrence of the token, so the table appears wherever
        ' [SampleData] is placed in the template.
        _FileData = _FileData.Replace("[SampleData]", strbuild.ToString())
        ' [ReceivedBy] is touched only when detail rows exist; with no rows the token text stays
        ' in the output.
        If IsNothing(dtbl) = False AndAlso dtbl.Rows.Count > 0 Then
            If Not IsDBNull(dtbl.Rows(0).Item("usname")) Then
                _FileData = _FileData.Replace("[ReceivedBy]", HttpUtility.HtmlEncode(CStr(dtbl.Rows(0).Item("usname"))))
            Else
                _FileData = _FileData.Replace("[ReceivedBy]", "")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Fills the patient and visit header tokens for one bill number, using the bill's rows from
    ''' the session table to gather the sub-procedure codes passed to GetPatientInfoInPrint.
    ''' </summary>
    Private Sub PatientInformationForSample(ByVal bmcslno As String, ByRef _FileData As String)

        Dim straddress As String = ""
        Dim strage As String = ""
        Dim gender As String
        Dim ptno As DataTable

        Dim dt_SampleData As DataTable
        Dim dt_bmcdata As DataTable
        gender = ""


        ' Requires the "SampleData" session entry to hold a DataTable with BMC_SLNO, SMC_TSCPDCODE
        ' and BMC_CNT columns.
        dt_SampleData = DirectCast(HttpContext.Current.Session("SampleData"), DataTable)
        ' CopyToDataTable throws when no session row matches the bill; this line is outside the
        ' Try, so the exception reaches the handler in SampleDosPrint and the div is never filled.
        dt_bmcdata = dt_SampleData.Select("[BMC_SLNO] = '" & bmcslno & "'").CopyToDataTable()

        Dim tmpstsodpcode As String = ""
        Dim tmp_bmcno As String = ""

        Dim delimeters() As Char
        Dim tmpbmcno As String = ""
        Dim bmcslno1 As String = ""
        For i As Integer = 0 To dt_bmcdata.Rows.Count - 1
            ' Unlike the table builders, these codes are not made distinct first, so a code shared
            ' by two rows appears twice in the list.
            tmpstsodpcode = tmpstsodpcode & "'" & dt_bmcdata.Rows(i).Item("SMC_TSCPDCODE").ToString() & "',"
        Next
        delimeters = New Char() {","}

        tmpstsodpcode = tmpstsodpcode.TrimEnd(delimeters)
        tmp_bmcno = tmp_bmcno.TrimEnd(delimeters)
        ' BMC_CNT is taken from the first matching session row only.
        ptno = New LabResultBLL().GetPatientInfoInPrint(bmcslno, dt_bmcdata.Rows(0).Item("BMC_CNT"), "", tmpstsodpcode)

        Try
            If IsNothing(ptno) = False Then
                If ptno.Rows.Count > 0 Then
                    ' String.Replace consumes each token on the first pass, so only row 0's values
                    ' reach the template; with two rows whose PT_NO are A and B, the slip shows A
                    ' and later passes find nothing to replace.
                    For p As Integer = 0 To ptno.Rows.Count - 1
                        _FileData = _FileData.Replace("[PatientNo]", HttpUtility.HtmlEncode(ptno.Rows(p)("PT_NO").ToString()))
                        _FileData = _FileData.Replace("[InvoiceNo]", HttpUtility.HtmlEncode(ptno.Rows(p)("BM_NO").ToString()))
                        ' Trailing dots are trimmed from the alias before one dot is added, so
                        ' "Mr." and "Mr" both become "Mr." ahead of the name.
                        _FileData = _FileData.Replace("[Name]", HttpUtility.HtmlEncode(ptno.Rows(p)("SAC_ALIAS").ToString().TrimEnd(".") & "." & ptno.Rows(p)("PTC_NAME").ToString()))
                        _FileData = _FileData.Replace("[InvoiceDate]", _genFun.GetDateString(ptno.Rows(p)("BMD_DATE"), "dd/MM/yyyy hh:mm:ss tt"))
                        _FileData = _FileData.Replace("[PatAddress]", HttpUtility.HtmlEncode(ptno.Rows(p)("Address").ToString().TrimEnd(",")))
                        ' Codes other than F, M, T and O leave gender at its previous value, which
                        ' is empty on the first row.
                        Select Case ptno.Rows(p)("PTC_SEX")
                            Case "F"
                                gender = "Female"
                            Case "M"
                                gender = "Male"
                            Case "T"
                                gender = "Transgender"
                            Case "O"
                                gender = "Other"
                        End Select

                        ' Age always reads row 0 and uses the first positive unit among years,
                        ' months and days; Val turns empty or non-numeric text into 0, so years 0
                        ' and months 7 give "7 Months", and all zeros leave an empty age after
                        ' "Female / ".
                        If Val(ptno.Rows(0).Item("PTN_YEARAGE").ToString()) > 0 Then
                            strage = ptno.Rows(0).Item("PTN_YEARAGE") & " Yrs"
                        ElseIf Val(ptno.Rows(0).Item("PTN_MONTHAGE").ToString()) > 0 Then
                            strage = ptno.Rows(0).Item("PTN_MONTHAGE") & " Months"
                        ElseIf Val(ptno.Rows(0).Item("PTN_DAYAGE").ToString()) > 0 Then
                            strage = ptno.Rows(0).Item("PTN_DAYAGE") & " Days"
                        End If

                        _FileData = _FileData.Replace("[contactno]", HttpUtility.HtmlEncode(ptno.Rows(p)("BMC_MOBILENO").ToString()))
                        _FileData = _FileData.Replace("[GenderAge]", HttpUtility.HtmlEncode(gender & " / " & strage))
                        _FileData = _FileData.Replace("[SampleDate]", _genFun.GetDateString(ptno.Rows(p)("SAMPLEDT"), "dd/MM/yyyy hh:mm:ss tt"))
                        _FileData = _FileData.Replace("[RefBy]", HttpUtility.HtmlEncode(ptno.Rows(p)("DOC_NAME").ToString()))
                        If Not IsDBNull(ptno.Rows(p)("RSLTEDT")) Then
                            _FileData = _FileData.Replace("[ResultReady]", _genFun.GetDateString(ptno.Rows(p)("RSLTEDT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultReady]", "")
                        End If
                        If Not IsDBNull(ptno.Rows(p)("RSLTCKT")) Then
                            _FileData = _FileData.Replace("[ResultVerified]", _genFun.GetDateString(ptno.Rows(p)("RSLTCKT"), "dd/MM/yyyy hh:mm:ss tt"))
                        Else
                            _FileData = _FileData.Replace("[ResultVerified]", "")
                        End If

                        ' [:] is a shared token, and Replace changes all of them at once, so the
                        ' first branch to replace it decides every colon: an inpatient gets ":"
                        ' everywhere here, and the later [:] replacements in the bed and
                        ' nursing-station branches find nothing.
                        If Not IsDBNull(ptno.Rows(p)("IP_NO")) Then
                            _FileData = _FileData.Replace("[IP #]", "IP #")
                            _FileData = _FileData.Replace("[:]", ":")
                            _FileData = _FileData.Replace("[IpNo]", HttpUtility.HtmlEncode(CStr(ptno.Rows(p)("IP_NO"))))
                            _FileData = _FileData.Replace("[IPOPDIND]", "IPD")
                        Else
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                            _FileData = _FileData.Replace("[IPOPDIND]", "OPD")
                        End If
                        ' Bed and nursing-station details are looked up only for inpatients, since
                        ' they depend on the IP number.
                        If Not IsDBNull(ptno.Rows(p)("IP_NO")) Then
                            Dim ipcode As String = ptno.Rows(p)("IP_NO")
                            If Not IsDBNull(ptno.Rows(p)("BDC_NO")) Then
                                _FileData = _FileData.Replace("[Bed #]", "Bed #")
                                _FileData = _FileData.Replace("[:]", ":")
                                _FileData = _FileData.Replace("[BedNo]", HttpUtility.HtmlEncode(CStr(ptno.Rows(p)("BDC_NO"))))
                                ' The nursing station comes from InPatientBLL by IP number; when
                                ' no bed-info row returns, the label becomes a single space and
                                ' the value empty.
                                Dim dtBedInfo As DataTable = New InPatientBLL().GetPatientBedInfoById(ipcode, "")
                                If IsNothing(dtBedInfo) = False Then
                                    If dtBedInfo.Rows.Count > 0 Then
                                        _FileData = _FileData.Replace("[NURSTATION]", "Nursing Station ")
                                        _FileData = _FileData.Replace("[:]", ":")
                                        ' A DBNull nursing station is printed as empty text.
                                        _FileData = _FileData.Replace("[NURSINGSTATION]", HttpUtility.HtmlEncode(CStr(If(IsDBNull(dtBedInfo.Rows(0).Item("Nursing_Station")) = False, dtBedInfo.Rows(0).Item("Nursing_Station"), ""))))
                                    Else
                                        _FileData = _FileData.Replace("[NURSTATION]", " ")
                                        _FileData = _FileData.Replace("[:]", "")
                                        _FileData = _FileData.Replace("[NURSINGSTATION]", "")
                                    End If
                                Else
                                    _FileData = _FileData.Replace("[NURSTATION]", " ")
                                    _FileData = _FileData.Replace("[:]", "")
                                    _FileData = _FileData.Replace("[NURSINGSTATION]", "")
                                End If

                            Else
                                ' The bed and nursing station labels become a single space
                                ' rather than empty text, which keeps the template cells occupied.
                                _FileData = _FileData.Replace("[Bed #]", " ")
                                _FileData = _FileData.Replace("[:]", "")
                                _FileData = _FileData.Replace("[BedNo]", "")
                                _FileData = _FileData.Replace("[NURSTATION]", " ")
                                _FileData = _FileData.Replace("[NURSINGSTATION]", "")
                            End If
                        Else
                            ' Only outpatient slips hide the sections marked with [display]; for
                            ' inpatients that token is left as it is.
                            _FileData = _FileData.Replace("[display]", "display:none;")
                            _FileData = _FileData.Replace("[IP #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[IpNo]", "")
                            _FileData = _FileData.Replace("[Bed #]", "")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[BedNo]", "")
                            _FileData = _FileData.Replace("[NURSTATION]", " ")
                            _FileData = _FileData.Replace("[:]", "")
                            _FileData = _FileData.Replace("[NURSINGSTATION]", "")
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' The exception is logged and swallowed, so tokens not yet replaced stay in the
            ' template and the rest of the print still runs.
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns empty text for Nothing or zero-length input; otherwise it escapes only angle
    ''' brackets, so "a&lt;5" becomes "a&amp;lt;5" while ampersands and quotes pass through
    ''' unchanged.
    ''' </summary>
    Public Function FormatLesserGreaterSymbols(Optional ByVal str As Object = Nothing) As String
        If IsNothing(str) OrElse Len(str) = 0 Then
            Return ""
        End If
        Return str.ToString.Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' Builds the full slip: Billno serves as the BMC_SLNO used to find patient data, and DtData
    ''' supplies the sample rows for the table.
    ''' </summary>
    Private Sub SampleDosPrint(ByVal DtData As DataTable, ByVal Billno As String, ByVal PrintStat As String)
        Dim _FileData As String
        Try
            _FileData = ""
            Dim _fileUrl As String
            Dim _FileInfo As IO.FileInfo
            Dim sr As StreamReader
            ' The template is read from LabResult/html/SampleCollectionPrint.html under the
            ' application root.
            _fileUrl = Server.MapPath("~") & "/LabResult/html/"
            _FileInfo = New FileInfo(_fileUrl & "SampleCollectionPrint.html")
            sr = _FileInfo.OpenText()
            ' HtmlDecode is applied to the whole template before any token is filled, so entities
            ' stored in the file become literal characters; the values inserted later are encoded
            ' separately.
            _FileData = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            ' Every step edits the same string in turn, so each sees the tokens earlier steps left
            ' behind.
            Call HospitalInformationIncReport(_FileData)
            Call PatientInformationForSample(Billno, _FileData)
            Call DrawSampleforDos(DtData, _FileData)

            ' Reached only when every step succeeds; any exception skips this assignment and
            ' leaves the div unchanged.
            PrintAreaDiv.InnerHtml = _FileData
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Renders the sample table for all departments and every sample number, ordered by distinct
    ''' parent test, then fills [PRINTEDUSER] from the session user name.
    ''' </summary>
    Private Sub DrawSampleforDos(ByVal DtData As DataTable, ByRef _FileData As String)
        Dim dv As DataView = New DataView(DtData)
        Dim DISTINCTbmcslno As Boolean = True
        Dim bmcslnoList As String
        Dim tempbmcslno As DataTable
        Dim delimeters() As Char
        Dim pdcodeList As String
        Dim tmppdcode As String
        Dim tmpscpdcdoe As String
        Dim strbuild As StringBuilder
        Dim tmpdtrow As DataRow
        Dim tmpParentDt As DataTable
        Dim tmpGrpWise As DataTable
        Dim drParent As DataRow
        Dim drChild As DataRow
        Dim drGrpChild As DataRow
        Dim tmpstr As String
        Dim tmpgrpname As String

        tempbmcslno = dv.ToTable(DISTINCTbmcslno, "BMC_SLNO", "PD_CODE", "SMC_TSCPDCODE")

        bmcslnoList = ""
        pdcodeList = ""
        tmppdcode = ""

        Dim arow As DataRow
        For Each arow In tempbmcslno.Rows
            bmcslnoList = bmcslnoList & "'" & arow("BMC_SLNO") & "',"
            pdcodeList = pdcodeList & "'" & arow("PD_CODE") & "',"
            tmpscpdcdoe = tmpscpdcdoe & "'" & arow("SMC_TSCPDCODE") & "',"
        Next
        delimeters = New Char() {","}
        bmcslnoList = bmcslnoList.TrimEnd(delimeters)
        pdcodeList = pdcodeList.TrimEnd(delimeters)
        tmpscpdcdoe = tmpscpdcdoe.TrimEnd(delimeters)

        Dim dtbl As DataTable = New LabResultBLL().GetSampleCollectionDataForPrint(bmcslnoList, pdcodeList, tmpscpdcdoe)
        strbuild = New StringBuilder()

        strbuild.AppendLine("<table width='100%' class='LBBTable' cellpadding='2' cellspacing='0'>")
        strbuild.AppendLine("<tr>")
        strbuild.AppendLine("<td><b>Sample#</b></td>")
        strbuild.AppendLine("<td><b>Test</b></td>")
        strbuild.AppendLine("<td><b>Sample Date/Time</b></td>")
        strbuild.AppendLine("</tr>")

        tmpgrpname = ""
        Dim j As Integer = 0

        If IsNothing(dtbl) = False Then
            Dim dv1 As DataView = New DataView(dtbl)
            Dim DISTINCTgroupname As Boolean = True
            tmpGrpWise = dv1.ToTable(DISTINCTgroupname, "GROUPNAME", "PG_CODE")

            Dim dv4 As DataView = New DataView(dtbl)
            Dim DISTINCTmainpdcode As Boolean = True
            ' Each distinct MAINTEST, PD_CODE and ISGRP combination drives one pass of the loop
            ' below, so a test is listed once even when many detail rows share it.
            tmpParentDt = dv4.ToTable(DISTINCTmainpdcode, "MAINTEST", "PD_CODE", "ISGRP")

            For Each drParent In tmpParentDt.Rows
                If drParent("ISGRP") = "Y" Then
                    ' The first row for the test supplies the values by column position: 0 as the
                    ' sample number, 1 as the sample date and 8 as the group name.
                    drChild = dtbl.Select("[PD_CODE]='" & drParent("PD_CODE") & "'").FirstOrDefault()
                    If IsNothing(drChild) = False Then

                        If tmpgrpname <> drChild.ItemArray(8).ToString Then
                            ' j counts sub-test rows written and rises only in the non-group
                            ' branch, so a spacer row comes before a group header only after at
                            ' least one sub-test row has been printed.
                            If j <> 0 Then
                                strbuild.AppendLine("<tr>")
                                strbuild.AppendLine("<td colspan='3' style='border:none;'>&nbsp;</td>")
                                strbuild.AppendLine("</tr>")
                                strbuild.AppendLine("<tr>")
                            End If

                            strbuild.AppendLine("<td colspan='3' style='text-align:center;'><b>" & HttpUtility.HtmlEncode(drChild.ItemArray(8).ToString) & "</b></td>")
                            strbuild.AppendLine("</tr>")
                        End If


                        strbuild.AppendLine("<tr>")
                        strbuild.AppendLine("<td>" & HttpUtility.HtmlEncode(drChild.ItemArray(0).ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(drParent("MAINTEST").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:30%;'>" & _genFun.GetDateString(drChild.ItemArray(1), "dd/MM/yyyy hh:mm tt") & "</td>")
                        strbuild.AppendLine("</tr>")
                    End If
                    tmpgrpname = drChild.ItemArray(8).ToString
                Else
                    ' Unlike DrawSamplewithsubprocedures, rows are matched on PD_CODE alone, so
                    ' sub-tests from every department are listed.
                    For Each drGrpChild In dtbl.Select("[PD_CODE]='" & drParent("PD_CODE") & "'")
                        If tmpgrpname.Equals(drGrpChild("GROUPNAME")) = False Then
                            If j <> 0 Then
                                strbuild.AppendLine("<tr>")
                                strbuild.AppendLine("<td colspan='3' style='border:none;'>&nbsp;</td>")
                                strbuild.AppendLine("</tr>")
                                strbuild.AppendLine("<tr>")
                            End If


                            strbuild.AppendLine("<tr>")
                            strbuild.AppendLine("<td colspan='3' style='text-align:center;'><b>" & HttpUtility.HtmlEncode(drGrpChild("GROUPNAME").ToString) & "</b></td>")
                            strbuild.AppendLine("</tr>")
                        End If

                        strbuild.AppendLine("<tr>")
                        strbuild.AppendLine("<td>" & HttpUtility.HtmlEncode(drGrpChild("SMC_SLNO").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & HttpUtility.HtmlEncode(drGrpChild("SUBTEST").ToString) & "</td>")
                        strbuild.AppendLine("<td style='width:40%;'>" & _genFun.GetDateString(drGrpChild("SMC_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                        strbuild.AppendLine("</tr>")
                        tmpgrpname = drGrpChild("GROUPNAME")
                        j = j + 1
                    Next
                End If
            Next

        End If
        strbuild.AppendLine("</table>")

        _FileData = _FileData.Replace("[SampleData]", strbuild.ToString())
        ' Requires a "UserName" entry in the session.
        _FileData = _FileData.Replace("[PRINTEDUSER]", HttpUtility.HtmlEncode(Session("UserName").ToString()))
    End Sub

End Class
