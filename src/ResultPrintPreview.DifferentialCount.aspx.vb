' Fills an HTML report template for a differential count result by replacing placeholder tokens in
' a string passed by reference. DrawDCResult reads the result rows through LabResultBLL and writes
' the test group heading and a table body of cell counts. It then looks up the technician for each
' distinct lab code and writes their names, optional signature images, qualification and
' designation. Values from the data are HTML-encoded before insertion, through EncodeCell or
' HttpUtility.HtmlEncode. Errors are logged through _genFun rather than raised, so the caller
' keeps whatever replacements were made before the failure.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core.Infrastructure
Imports Cylaza.Mediware.CAS.Domain
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.xml

Imports System.Data.OleDb
Imports System.IO
Imports System.DateTime
Imports System.Text
Imports System.Configuration
Imports System.Runtime.CompilerServices

Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports SautinSoft.RtfToHtml

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Used only in the catch block; if it is Nothing when an error occurs, the log call itself
    ''' throws out of the catch block.
    ''' </summary>
    Dim _genFun As GenFunction
    ''' <summary>
    ''' DrawDCResult compares this only with "D", and only for rows whose TSC_PRINTED is "Y", to
    ''' decide on the duplicate label.
    ''' </summary>
    Dim PrintStat As String

#Region "DC Button"
    ''' <summary>
    ''' Replaces [TestGroup], [DCResult], [LabTechnician], [LabTechQualification] and [LabTechDesig]
    ''' in _FileData, which is ByRef so the caller's template string changes in place; result rows
    ''' are fetched by bmcslno and pdcode.
    ''' </summary>
    Private Sub DrawDCResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim _TestChdDC As New StringBuilder
        Try
            Dim DcResult As DataTable

            Dim dtTestGroup As New DataTable
            DcResult = (New LabResultBLL).GetDCResultPrint(bmcslno, pdcode, "")

            If Not IsNothing(DcResult) Then
                Dim dvGrp As New DataView(DcResult)
                ' Distinct (ResultGroup, LT_CODE) pairs, so a technician code repeated across
                ' result rows of one group is looked up once in the signature loop.
                dtTestGroup = dvGrp.ToTable(True, "ResultGroup", "LT_CODE")
                Dim VerifyCompute As Object = DcResult.Compute("SUM(VerifyStat)", "")
                ' String.Replace swaps every [TestGroup] at once, so the first row decides the
                ' heading and later rows find nothing left to replace; for example TSC_CHECKED "P"
                ' with ResultGroup "DC" gives "DC(PROVISIONAL RESULT)".
                For iRow As Integer = 0 To DcResult.Rows.Count - 1
                    'Provisional & Verification
                    If DcResult.Rows(iRow)("TSC_CHECKED") = "P" Then
                        _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")) & "(PROVISIONAL RESULT)")
                    ElseIf DcResult.Rows(iRow)("TSC_CHECKED") = "N" Then
                        _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")) & "(UNVERIFIED RESULT)")
                    ElseIf DcResult.Rows(iRow)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            ' The setting is converted to Integer and only a value of 1 adds
                            ' "(DUPLICATE)"; a non-numeric value throws into the catch block and
                            ' ends the whole fill early.
                            Dim VDup As Integer = ConfigurationManager.AppSettings.Item("ShowDuplicate")
                            If IsNothing(VDup) Then VDup = 0
                            If VDup = 1 Then
                                _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")) & "(DUPLICATE)")
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")))
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")))
                        End If
                    Else
                        _FileData = _FileData.Replace("[TestGroup]", EncodeCell(DcResult.Rows(iRow)("ResultGroup")))
                    End If
                    ' Ten cells at 10% width each fill the row exactly, one row per result record.
                    _TestChdDC.AppendLine("<tr>")
                    _TestChdDC.AppendLine(" <td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_NEUTRO")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_LYMPH")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_EOSIN")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_BASO")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_MONO")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_BLAST")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_PMYELO")) & "</td>")
                    _TestChdDC.AppendLine(" <td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_MYELO")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_MMYELO")) & "</td>")
                    _TestChdDC.AppendLine("<td align='center' style='width: 10%;'>" & EncodeCell(DcResult.Rows(iRow)("DCC_STAB")) & "</td>")
                    _TestChdDC.AppendLine("</tr>")

                    ' The free-text DCC_OTHERS value gets its own row spanning all ten columns.
                    _TestChdDC.AppendLine("<tr>")
                    _TestChdDC.AppendLine("<td align='left' colspan='10'><b>Others : </b> " & EncodeCell(DcResult.Rows(iRow)("DCC_OTHERS")) & "</td>")
                    _TestChdDC.AppendLine("</tr>")
                Next
            End If
            ' With no result rows the table body becomes an empty string, and [TestGroup] then
            ' stays unreplaced in the template.
            _FileData = _FileData.Replace("[DCResult]", _TestChdDC.ToString)

            Dim dtLabTech As DataTable, dtLabTechSig As DataTable
            ' Both lookups run once, outside the loop; signatures are matched on DO_CODE and
            ' technicians on LT_CODE, both against the group's LT_CODE.
            dtLabTechSig = (New LabResultBLL).GetLabTechnicianSignatures("L"c)
            dtLabTech = (New LabResultBLL).GetLabTechnician("", "")
            Dim SigText As String, LabQualf As String, LabDesg As String, TechnicianName As String, TechnicianNames As String
            Dim drSel() As DataRow, drAcpt() As DataRow

            SigText = "" : LabQualf = "" : LabDesg = "" : TechnicianName = "" : TechnicianNames = ""
            ' SigText builds up across every technician pair, a line break between one technician
            ' and the next, and TechnicianNames gathers every name; LabQualf and LabDesg keep only
            ' the last match, which the later placeholders then use.
            For i As Integer = 0 To dtTestGroup.Rows.Count - 1
                If Not IsNothing(dtLabTech) Then
                    ' Only the first matching technician row is used for each lab code.
                    drSel = dtLabTech.Select("[LT_CODE]='" + dtTestGroup.Rows(i)("LT_CODE").ToString() + "'")
                    If Not IsNothing(drSel) Then
                        If drSel.Count > 0 Then
                            TechnicianName = drSel(0)("LTC_DESC")
                            LabQualf = If(IsDBNull(drSel(0)("LTC_QUALIFICATION")), "", drSel(0)("LTC_QUALIFICATION").ToString)
                            LabDesg = If(IsDBNull(drSel(0)("LTC_DESG")), "", drSel(0)("LTC_DESG").ToString)
                            ' Example: matches A then B, with a signature only for B, end as
                            ' TechnicianNames "A <br/>B" and SigText "A <br/><img src='data:…'
                            ' height='50' /> <br/>B".
                            If TechnicianNames <> "" Then
                                SigText &= " <br/>"
                                TechnicianNames &= " <br/>"
                            End If

                            If Not IsNothing(dtLabTechSig) Then
                                If dtLabTechSig.Rows.Count > 0 Then
                                    drAcpt = dtLabTechSig.Select("[DO_CODE]='" + dtTestGroup.Rows(i)("LT_CODE").ToString() + "'")
                                    If Not IsNothing(drAcpt) Then
                                        If drAcpt.Count > 0 Then
                                            Dim signatureBytes As Byte() = DirectCast(drAcpt(0)("SIG"), Byte())
                                            Dim stream As New MemoryStream(signatureBytes)
                                            ' The SIG bytes are embedded as a base64 data URI
                                            ' labelled PNG, so the page needs no separate image
                                            ' request.
                                            Dim imageUrl As String = "data:image/png;base64," & Convert.ToBase64String(stream.ToArray, 0, stream.ToArray.Length)
                                            SigText &= "<img src='" & imageUrl & "'  height='50' /> <br/>"
                                        End If
                                    End If
                                End If
                            End If

                            ' Names are encoded one by one here, while SigText as a whole is not,
                            ' because it already holds the <img> and <br/> markup.
                            SigText &= HttpUtility.HtmlEncode(TechnicianName)
                            TechnicianNames &= HttpUtility.HtmlEncode(TechnicianName)
                        End If
                    End If
                End If
            Next


            Dim DtUrMenuDetails As DataTable
            ' The menu lookup uses the session's HoCode, UserCode and UserName, so whether
            ' signature images appear depends on the signed-in user.
            DtUrMenuDetails = (New MenuBLL).GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
            If Not IsNothing(DtUrMenuDetails) Then
                If DtUrMenuDetails.Rows.Count > 0 Then
                    Dim ISLabSignature As Integer = DtUrMenuDetails.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    ' Without the SIGNATURE menu entry, the names of every matched technician
                    ' replace all the accumulated images and names.
                    If ISLabSignature <= 0 Then SigText = TechnicianNames
                Else
                    ' An empty or missing menu table is treated the same as lacking the SIGNATURE
                    ' entry.
                    SigText = TechnicianNames
                End If
            Else
                SigText = TechnicianNames
            End If

            ' If no technician matched, all three technician placeholders become empty strings.
            _FileData = _FileData.Replace("[LabTechnician]", SigText)
            _FileData = _FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(LabQualf))
            _FileData = _FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(LabDesg))
        Catch ex As Exception
            ' Logs the method name, message and request URL and rethrows nothing, so the caller
            ' keeps any replacements already made in _FileData.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string before encoding, so null
    ''' columns print as blank cells; for example "&lt;5" becomes "&amp;lt;5".
    ''' </summary>
    Private Shared Function EncodeCell(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
#End Region

End Class
