' Fills an HTML report template for a combined print by replacing bracketed placeholders in
' _FileData, for a stool test and for a Type RH test. Each method pulls a result table from
' LabResultBLL and sets a heading from the row's status flags, PrintStat and the ShowDuplicate
' setting. It then writes HTML-encoded result rows grouped by sample number and a technician
' block, and puts the filled _FileData into _FileDataCombined at "[Result]". Both read the session
' keys HoCode, UserCode and UserName, and show signature images only when that user's menu data
' grants them. Because String.Replace swaps every occurrence, the first substitution of a
' placeholder fixes its value for the whole template.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core.GlobalConstants
Imports Cylaza.Mediware.CAS.Core.ServerPath
Imports Cylaza.Mediware.CAS.Domain.Helper

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Configuration


Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "Lab Tests"

#Region "DrawStoolTestCombined"
    ''' <summary>
    ''' Both strings are ByRef, so the caller gets back the substituted _FileData as well as the
    ''' combined document. _dtTestName starts as an empty table rather than Nothing, so the
    ''' technician loop further down runs zero times when no stool rows come back.
    ''' </summary>
    Private Sub DrawStoolTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Dim _dtTestName As New DataTable
        Dim _dtStoolResult As DataTable
        Dim StoolResults As String = ""

        ' The "C" argument is passed through to the data layer unchanged; the returned rows carry
        ' both the group and technician columns and the per-sample result columns read below.
        _dtStoolResult = New LabResultBLL().GetStoolResultForPrint(bmcslno, bmccnt, pdcode, "C")
        Try
            If Not IsNothing(_dtStoolResult) Then
                If _dtStoolResult.Rows.Count > 0 Then
                    ' Distinct on four columns gives one row per group, status and technician
                    ' combination, so one technician can appear in several rows if the status
                    ' flags differ.
                    _dtTestName = New DataView(_dtStoolResult).ToTable(True, "TESTGROUPNAME", "TSC_CHECKED", "TSC_PRINTED", "LT_CODE")
                    Dim j, DuplicateResult As Integer
                    ' Only the first pass can change anything: its Replace swaps every
                    ' "[TestGroup]" in the template, so later rows find no placeholder left. The
                    ' heading therefore comes from the first distinct row alone.
                    For j = 0 To _dtTestName.Rows.Count - 1
                        If _dtTestName.Rows(j).Item("TSC_CHECKED") = "P" Then
                            _FileData = _FileData.Replace("[TestGroup]", _dtTestName.Rows(j).Item("TESTGROUPNAME").ToString & "(PROVISIONAL RESULT)")
                        Else
                            If _dtTestName.Rows(j).Item("TSC_PRINTED") = "Y" Then
                                If PrintStat = "D" Then
                                    ' The setting is read as text and converted to Integer. A
                                    ' missing setting converts to 0, and a non-numeric one throws
                                    ' into the Catch, leaving the remaining placeholders unfilled.
                                    DuplicateResult = ConfigurationManager.AppSettings("ShowDuplicate")
                                    If IsNothing(DuplicateResult) Then
                                        DuplicateResult = 0
                                    End If
                                    If DuplicateResult = 1 Then
                                        _FileData = _FileData.Replace("[TestGroup]", _dtTestName.Rows(j).Item("TESTGROUPNAME").ToString & "(DUPLICATE)")
                                    Else
                                        _FileData = _FileData.Replace("[TestGroup]", _dtTestName.Rows(j).Item("TESTGROUPNAME").ToString)
                                    End If
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", _dtTestName.Rows(j).Item("TESTGROUPNAME").ToString)
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", _dtTestName.Rows(j).Item("TESTGROUPNAME").ToString)
                            End If
                        End If
                    Next
                    ' One header row per distinct sample number, spanning the seven result
                    ' columns, is followed by that sample's result rows. For example, two samples
                    ' with one row each produce four table rows.
                    Dim dtSno As DataTable = New DataView(_dtStoolResult).ToTable(True, "SMC_SLNO")

                    For Each sno As DataRow In dtSno.Rows
                        StoolResults += "<tr style='background:#fcfcfc;'><td colspan='7' style='text-align:left;'><b>Sample# " & HttpUtility.HtmlEncode(sno("SMC_SLNO").ToString) & "</b></td></tr>"

                        ' The filter string is built by wrapping the sample number in single
                        ' quotes, so it matches on exact text.
                        For Each RowTestDataLF As DataRow In _dtStoolResult.Select("[SMC_SLNO]='" & sno("SMC_SLNO") & "'")
                            StoolResults += "<tr style='background:#fcfcfc;'>"
                            ' The cell order is fixed (pus, RBC, ova, cyst, TRUPO, others, occult)
                            ' and must match the seven header columns the template is expected to
                            ' supply.
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_PUS").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_RBC").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_OVA").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_CYST").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_TRUPO").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_OTHERS").ToString) & "</td>"
                            StoolResults += "<td>" & HttpUtility.HtmlEncode(RowTestDataLF("SRC_OCCULT").ToString) & "</td>"
                            StoolResults += "</tr>"
                        Next

                    Next

                End If
            End If

            ' This runs even when there are no rows, so the placeholders become empty instead of
            ' staying in the output.
            _FileData = _FileData.Replace("[StoolResult]", StoolResults.ToString)
            _FileData = _FileData.Replace("[TestGroup]", "")
            Dim dtSign As DataTable
            dtSign = New LabResultBLL().GetLabTechnicianSignatures("L")
            Dim dtLabTech As DataTable
            dtLabTech = New LabResultBLL().GetLabTechnician("", "")
            Dim LabTechNameDetailNew As String
            Dim LabTechNameDetail, LabTechQualification, LabTechDesig, LabTechNames As String
            LabTechNameDetailNew = ""
            LabTechQualification = ""
            LabTechNameDetail = ""
            LabTechDesig = ""
            LabTechNames = ""
            Dim LabTechRows() As DataRow, SignRows() As DataRow
            ' Technicians are looked up per row of _dtTestName, so a technician listed under two
            ' distinct rows is appended twice to both name lists.
            For k = 0 To _dtTestName.Rows.Count - 1
                If IsNothing(dtLabTech) = False Then
                    ' dtLabTech is the full technician list; only the first row matching LT_CODE
                    ' is used.
                    LabTechRows = dtLabTech.Select("[LT_CODE]='" & _dtTestName.Rows(k).Item("LT_CODE").ToString & "'")
                    If IsNothing(LabTechRows) = False Then
                        If LabTechRows.Count > 0 Then
                            ' Name, qualification and designation are overwritten for each
                            ' technician, so they hold the last match. LabTechNameDetailNew
                            ' meanwhile gets every matched technician's signature and name
                            ' appended, a line break parting each from the one before, and
                            ' LabTechNames every name.
                            LabTechNameDetail = LabTechRows(0)("LTC_DESC")
                            LabTechNames &= If(LabTechNames.Length > 0, " <br/>", "") & LabTechNameDetail
                            LabTechQualification = If(IsDBNull(LabTechRows(0)("LTC_QUALIFICATION")), "", LabTechRows(0)("LTC_QUALIFICATION").ToString)
                            LabTechDesig = If(IsDBNull(LabTechRows(0)("LTC_DESG")), "", LabTechRows(0)("LTC_DESG").ToString)
                            ' The separator goes in before the next entry, never after the last
                            ' one, so the block does not end with a trailing break.
                            If LabTechNameDetailNew <> "" Then LabTechNameDetailNew &= " <br/>"

                            If Not IsNothing(dtSign) AndAlso dtSign.Rows.Count > 0 Then
                                ' Signatures are keyed by DO_CODE but matched against the same
                                ' LT_CODE value used for the technician lookup.
                                SignRows = dtSign.Select("[DO_CODE]='" & _dtTestName.Rows(k).Item("LT_CODE").ToString & "'")
                                If IsNothing(SignRows) = False Then
                                    If SignRows.Count > 0 Then
                                        Dim ImgToBind() As Byte
                                        ' The stored bytes are embedded as base64 in a data URI
                                        ' declared as PNG, so the image travels inside the HTML
                                        ' and needs no separate file.
                                        ImgToBind = SignRows(0)("SIG")
                                        Dim _ms As MemoryStream = New MemoryStream(ImgToBind)
                                        Dim _converted As String = "data:image/png;base64," + Convert.ToBase64String(_ms.ToArray(), 0, _ms.ToArray().Length)
                                        LabTechNameDetailNew = LabTechNameDetailNew & "<img src='" & _converted & "'  height='50' /> <br/>"
                                    End If
                                End If
                            End If
                            ' The name is always appended after the optional signature image, so a
                            ' technician without a signature still shows up by name.
                            LabTechNameDetailNew = LabTechNameDetailNew & "" & LabTechNameDetail & ""


                        End If
                    End If
                End If

            Next


            Dim dt As DataTable
            ' The menu rows for the session's user under the "LR" module decide whether signatures
            ' may be shown.
            dt = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

            If IsNothing(dt) = False Then
                If dt.Rows.Count > 0 Then

                    ' Signatures stay only when the user's menu data holds a SIGNATURE entry.
                    ' Without one, or when the menu table is Nothing or empty, the
                    ' technicians' plain names are printed.
                    Dim signatureRights As Integer = dt.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    ' The empty Then branch is deliberate: keeping LabTechNameDetailNew leaves the
                    ' signature images in place.
                    If signatureRights > 0 Then
                    Else
                        LabTechNameDetailNew = LabTechNames
                    End If

                Else
                    LabTechNameDetailNew = LabTechNames
                End If
            Else
                LabTechNameDetailNew = LabTechNames
            End If


            _FileData = _FileData.Replace("[LabTechnician]", LabTechNameDetailNew.ToString)
            ' Qualification and designation are single values taken from the last matched
            ' technician, while the name block may list several technicians.
            _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString)
            _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesig.ToString)


            ' _FileDataCombined must still hold a "[Result]" placeholder; once it is replaced, a
            ' later call has nothing to insert into.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString)

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller goes on with whatever
            ' substitutions happened before the failure.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region


#Region "DrawTypeRHTest Result"
    ''' <summary>
    ''' This follows the same template contract as the stool method. The differences are that
    ''' results go into "[LabresultData]", the test name fills "[TestName]", and an empty result
    ''' prints a message.
    ''' </summary>
    Public Sub DrawTypeRHTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)


        Dim objgen As New GenFunction
        Try

            Dim dt As DataTable

            ' The result count is read straight from this table, so a Nothing return throws and is
            ' handled by the Catch below.
            dt = New LabResultBLL().GetRHTypeResultPrintingDetails(bmcslno, bmccnt, pdcode, "C")

            Dim LabResult As String = ""

            If dt.Rows.Count > 0 Then
                ' Unlike the stool method, technicians come from distinct LT_CODE values, so each
                ' one is listed only once.
                Dim dtLabTech As DataTable = New DataView(dt).ToTable(True, "LT_CODE")
                Dim dtSno As DataTable = New DataView(dt).ToTable(True, "SMC_SLNO")
                Dim TestGroupName As String = ""
                ' The heading, provisional or duplicate marker included, is decided only from the
                ' first row's flags. Rows for other tests or samples do not change it.
                If dt.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroupName = dt.Rows(0)("PGC_DESC") & "(PROVISIONAL RESULT)"
                Else
                    If dt.Rows(0)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            Dim DuplicateResult As Integer
                            DuplicateResult = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(DuplicateResult) Then
                                DuplicateResult = 0
                            End If
                            If DuplicateResult = 1 Then
                                TestGroupName = dt.Rows(0)("PGC_DESC") & "(DUPLICATE)"
                            Else
                                TestGroupName = dt.Rows(0)("PGC_DESC")
                            End If
                        Else
                            TestGroupName = dt.Rows(0)("PGC_DESC")
                        End If
                    Else
                        TestGroupName = dt.Rows(0)("PGC_DESC")
                    End If
                End If
                _FileData = _FileData.Replace("[TestGroup]", TestGroupName)
                ' A null PDC_DESC yields an empty test name instead of a null being concatenated
                ' into the template.
                _FileData = _FileData.Replace("[TestName]", IIf(Not IsDBNull(dt.Rows(0)("PDC_DESC")), dt.Rows(0)("PDC_DESC"), ""))
                LabResult &= "<div>"
                ' The output is one outer div holding, for each sample, a bold sample header and a
                ' small table per result row. For example, one sample with two rows gives one
                ' header and two tables.
                For Each sno As DataRow In dtSno.Rows
                    LabResult &= "<div><b>Sample# : " & HttpUtility.HtmlEncode(sno("SMC_SLNO").ToString) & "</b></div>"
                    For Each RowTestDataLF As DataRow In dt.Select("[SMC_SLNO]='" & sno("SMC_SLNO") & "'")
                        LabResult = LabResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                        LabResult = LabResult & "<tr> "
                        LabResult = LabResult & "       <td nowrap style='width:3%;text-align:right;'>Type RH&nbsp;:&nbsp;</td>"
                        ' Each result table has three rows: the Type RH value, a 10px spacer, and
                        ' the remarks.
                        LabResult = LabResult & "       <td nowrap  style='font-size: 12px;'> " & HttpUtility.HtmlEncode(RowTestDataLF("RHdesc").ToString) & "</td>"
                        LabResult = LabResult & "</tr>"

                        LabResult = LabResult & "<tr> "
                        LabResult = LabResult & "       <td colspan='2' nowrap style='height:10px;'></td>"
                        LabResult = LabResult & "</tr> "


                        LabResult = LabResult & "<tr> "
                        LabResult = LabResult & "       <td nowrap style='text-align:right;' >Remarks&nbsp;:&nbsp;</td>"
                        LabResult = LabResult & "       <td nowrap  style='font-size: 12px;'>" & HttpUtility.HtmlEncode(RowTestDataLF("BGC_REMARKS_TYPE").ToString) & "</td>"
                        LabResult = LabResult & "</tr>"

                        LabResult = LabResult & "</table>"
                    Next
                Next
                LabResult &= "</div>"

                Dim dtSign As DataTable
                dtSign = New LabResultBLL().GetLabTechnicianSignatures("L")
                Dim dtLabTech1 As DataTable
                dtLabTech1 = New LabResultBLL().GetLabTechnician("", "")
                Dim LabTechNameDetailNew As String
                Dim LabTechNameDetail, LabTechQualification, LabTechDesig, LabTechNames As String
                LabTechNameDetailNew = ""
                LabTechQualification = ""
                LabTechNameDetail = ""
                LabTechDesig = ""
                LabTechNames = ""

                Dim LabTechRows() As DataRow, SignRows() As DataRow
                ' dtLabTech here holds distinct codes from the result table, while dtLabTech1 is
                ' the full technician list the names and qualifications come from.
                For k = 0 To dtLabTech.Rows.Count - 1
                    If IsNothing(dtLabTech1) = False Then
                        LabTechRows = dtLabTech1.Select("[LT_CODE]='" & dtLabTech.Rows(k).Item("LT_CODE").ToString & "'")
                        If IsNothing(LabTechRows) = False Then
                            If LabTechRows.Count > 0 Then
                                LabTechNameDetail = LabTechRows(0)("LTC_DESC")
                                LabTechNames &= If(LabTechNames.Length > 0, " <br/>", "") & LabTechNameDetail
                                LabTechQualification = If(IsDBNull(LabTechRows(0)("LTC_QUALIFICATION")), "", LabTechRows(0)("LTC_QUALIFICATION").ToString)
                                LabTechDesig = If(IsDBNull(LabTechRows(0)("LTC_DESG")), "", LabTechRows(0)("LTC_DESG").ToString)
                                ' Entries are parted by a break before each new one, as in the
                                ' stool method.
                                If LabTechNameDetailNew <> "" Then LabTechNameDetailNew &= " <br/>"


                                If Not IsNothing(dtSign) AndAlso dtSign.Rows.Count > 0 Then
                                    ' Signature rows are matched on DO_CODE with the technician's
                                    ' LT_CODE, and only the first match is drawn.
                                    SignRows = dtSign.Select("[DO_CODE]='" & dtLabTech.Rows(k).Item("LT_CODE").ToString & "'")
                                    If IsNothing(SignRows) = False Then
                                        If SignRows.Count > 0 Then
                                            Dim ImgToBind() As Byte
                                            ImgToBind = SignRows(0)("SIG")
                                            Dim _ms As MemoryStream = New MemoryStream(ImgToBind)
                                            Dim _converted As String = "data:image/png;base64," + Convert.ToBase64String(_ms.ToArray(), 0, _ms.ToArray().Length)
                                            ' The image goes ahead of the name, with its own line
                                            ' break, so the signature sits above the printed name.
                                            LabTechNameDetailNew = LabTechNameDetailNew & "<img src='" & _converted & "'  height='50' /> <br/>"
                                        End If
                                    End If
                                End If
                                ' The name is appended even when no signature was found.
                                LabTechNameDetailNew = LabTechNameDetailNew & "" & LabTechNameDetail & ""
                            End If
                        End If
                    End If

                Next

                Dim dt1 As DataTable
                ' The same session-based menu lookup as in the stool method gates whether
                ' signatures stay in the output.
                dt1 = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

                If IsNothing(dt1) = False Then
                    If dt1.Rows.Count > 0 Then

                        Dim signatureRights As Integer = dt1.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        ' The empty Then branch keeps the signature version; every other path
                        ' falls back to plain names.
                        If signatureRights > 0 Then
                        Else
                            LabTechNameDetailNew = LabTechNames
                        End If

                    Else
                        LabTechNameDetailNew = LabTechNames
                    End If
                Else
                    LabTechNameDetailNew = LabTechNames
                End If


                _FileData = _FileData.Replace("[LabTechnician]", LabTechNameDetailNew.ToString)
                _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString)
                ' Qualification and designation again come from the last technician matched in the
                ' loop.
                _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesig.ToString)


            Else

                ' With no rows, the heading, test name and technician are blanked and a "No Result
                ' Found" table replaces the results.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[TestName]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "")
                _FileData = _FileData.Replace("[LabTechQualification]", "")
                _FileData = _FileData.Replace("[LabTechDesig]", "")
                ' This message is written into "[LabresultData]" by the shared replacement below,
                ' after the other placeholders have already been blanked.
                LabResult = "<table><tr><td>No Result Found</td></tr></table>"
            End If

            ' This runs on both branches, so the result placeholder never stays in the output when
            ' the method gets this far.
            _FileData = _FileData.Replace("[LabresultData]", LabResult.ToString)
            ' The combined document receives this test's filled template at its first remaining
            ' "[Result]" marker.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString)
        Catch ex As Exception
            objgen.AddToLogFile("ResultPrintPreview.aspx > DrawTypeRHTest()", ex, "", "")
            ' Besides logging, the page registers a client-side ShowError call. The exception
            ' message is JavaScript-encoded so quotes in it cannot end the script string early.
            objgen.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString) & "');", True)
        End Try
    End Sub

#End Region



#End Region




End Class
