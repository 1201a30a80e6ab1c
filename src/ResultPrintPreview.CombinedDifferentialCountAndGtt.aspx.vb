' Builds the HTML for two kinds of lab result in a combined print preview: ten-cell count rows,
' each with an Others line, and six-cell rows per test entry. Each method fetches rows through
' LabResultBLL. It writes one header row per sample followed by that sample's result rows, and
' sets the [TestGroup] heading from the rows' status flags. It then lists the technicians linked
' to the rows, with signature images only when the user's menu data holds a SIGNATURE entry.
' Finally it fills the remaining placeholders of the per-test template _FileData and inserts that
' into _FileDataCombined at [Result]. Both strings are ByRef, so the caller sees every replacement
' made before any exception.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Data.DataTable
Imports System.Text
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml
Imports System.Security.Cryptography
Imports System.Configuration
Imports System.Security.Permissions
Imports QRCoder
Imports System.Reflection
Imports System.Web
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SautinSoft
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports Cylaza.Sysatro.CAS.Domain.LabResult
Imports System.Web.UI.HtmlControls.HtmlGenericControl

#End Region

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "Global Variable Used"

#Region "Object Initialization"

#End Region

#Region "Function to Draw Haemogram Combined Result"

    ''' <summary>
    ''' Renders the count rows returned for bmcslno and pdcode, requested with "C", into [DCResult]
    ''' of _FileData, then places the finished _FileData into _FileDataCombined at [Result].
    ''' </summary>
    Private Sub DrawDCResultCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Dim DCResult As New System.Text.StringBuilder
        Try
            Dim dtgroup As DataTable
            dtgroup = New DataTable
            Dim gdtdcData As DataTable = New LabResultBLL().GetDCResultPrint(bmcslno, pdcode, "C")
            Dim i As Int32
            If Not IsNothing(gdtdcData) Then

                Dim view2 As New DataView(gdtdcData)
                ' Distinct (ResultGroup, LT_CODE) pairs drive the technician loop below. A
                ' technician code that appears under two result groups is therefore visited twice
                ' and listed twice.
                dtgroup = view2.ToTable(True, "ResultGroup", "LT_CODE")

                Dim counts As Object = gdtdcData.Compute("SUM(VerifyStat)", "")
                Dim dtsample As DataTable
                Dim drow As DataRow

                Dim viewsample As New DataView(gdtdcData)

                dtsample = viewsample.ToTable(True, "SMC_SLNO")

                For Each drow In dtsample.Rows
                    ' Takes every row of the current sample, comparing the sample number as a
                    ' quoted string in the filter expression.
                    Dim drRow() As Data.DataRow = gdtdcData.Select("[SMC_SLNO]='" & drow("SMC_SLNO") & "'")

                    ' As in the GTT method, one "Sample#" header row per sample, followed by all of
                    ' that sample's result rows.
                    DCResult.AppendLine("<tr>")
                    DCResult.AppendLine("<td align='left' colspan='10' style='text-align:left;'><b>Sample#</b> " & drow("SMC_SLNO") & "</td>")
                    DCResult.AppendLine("</tr>")
                    For Each data As DataRow In drRow
                        ' String.Replace changes every [TestGroup] at once, so only the first row
                        ' to reach here sets the heading, and later rows find no token left.
                        ' Example: if the first row has TSC_CHECKED = "P" and ResultGroup G, the
                        ' heading becomes "G(PROVISIONAL RESULT)" whatever the other rows hold.
                        If (data("TSC_CHECKED")) = "P" Then
                            _FileData = _FileData.Replace("[TestGroup]", data("ResultGroup") & "(PROVISIONAL RESULT)")
                        ElseIf (data("TSC_PRINTED")) = "Y" Then
                            ' A printed result is marked as a duplicate only when PrintStat is "D"
                            ' and ShowDuplicate is 1. Every other case shows the plain group name.
                            If PrintStat = "D" Then
                                Dim ShowDuplicate As Integer = 0
                                ' A missing ShowDuplicate setting converts to 0. A non-numeric one
                                ' throws, which the Catch below logs, leaving the later
                                ' placeholders unfilled.
                                ShowDuplicate = CType(ConfigurationManager.AppSettings("ShowDuplicate"), Integer)
                                If IsNothing(ShowDuplicate) Then
                                    ShowDuplicate = 0
                                End If
                                If ShowDuplicate = 1 Then
                                    _FileData = _FileData.Replace("[TestGroup]", data("ResultGroup") & "(DUPLICATE)")
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", CType(data("ResultGroup"), String))
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", CType(data("ResultGroup"), String))
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", CType(data("ResultGroup"), String))
                        End If
                        DCResult.AppendLine("<tr>")
                        ' Ten cells of 10% width fill the row, matching the colspan of 10 used by
                        ' the sample header and the Others row.
                        DCResult.AppendLine(" <td align='center' style='width: 10%;'>" & data("DCC_NEUTRO") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_LYMPH") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_EOSIN") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_BASO") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_MONO") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_BLAST") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_PMYELO") & "</td>")
                        DCResult.AppendLine(" <td align='center' style='width: 10%;'>" & data("DCC_MYELO") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_MMYELO") & "</td>")
                        DCResult.AppendLine("<td align='center' style='width: 10%;'>" & data("DCC_STAB") & "</td>")
                        DCResult.AppendLine("</tr>")

                        DCResult.AppendLine("<tr>")
                        ' Each result row is followed by its own full-width Others line.
                        DCResult.AppendLine("<td align='left' colspan='10'><b>Others : </b> " & data("DCC_OTHERS") & "</td>")
                        DCResult.AppendLine("</tr>")
                    Next

                Next
            End If
            ' With no data, this clears [DCResult] to an empty string, so the template shows no
            ' rows, and [TestGroup], which no row has set, is cleared too.
            _FileData = _FileData.Replace("[DCResult]", DCResult.ToString())
            _FileData = _FileData.Replace("[TestGroup]", "")
            ' Signatures are fetched with "L" and matched below by DO_CODE against the technician
            ' code. The technician list is fetched unfiltered and matched by LT_CODE.
            Dim dtSign As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L"c)
            Dim dtLabTech As DataTable = New LabResultBLL().GetLabTechnician("", "")
            Dim LabTechnician As String = ""
            Dim LabTechQualification As String = ""
            Dim LabTech As String = ""
            Dim LabTechs As String = ""
            Dim LabTechDesg As String = ""
            ' LabTechnician gathers each technician's signature and name in turn, LabTechs the
            ' names alone. Qualification and designation are overwritten, so they end up holding
            ' the last matched technician's values.
            For i = 0 To dtgroup.Rows.Count - 1
                If Not IsNothing(dtLabTech) Then
                    Dim drowLabTech As DataRow() = dtLabTech.Select("[LT_CODE]='" & dtgroup.Rows(i)("LT_CODE").ToString() & "'")
                    If Not IsNothing(drowLabTech) AndAlso drowLabTech.Count > 0 Then
                        ' Only the first matching technician row is used for the name,
                        ' qualification and designation.
                        LabTech = drowLabTech(0)("LTC_DESC")
                        LabTechQualification = If(IsDBNull(drowLabTech(0)("LTC_QUALIFICATION")), "", drowLabTech(0)("LTC_QUALIFICATION").ToString())
                        LabTechDesg = If(IsDBNull(drowLabTech(0)("LTC_DESG")), "", drowLabTech(0)("LTC_DESG").ToString())
                        If LabTechs <> "" Then
                            LabTechnician &= " <br/>"
                            LabTechs &= " <br/>"
                        End If
                        If Not IsNothing(dtSign) AndAlso dtSign.Rows.Count > 0 Then
                            Dim drSign As DataRow() = dtSign.Select("[DO_CODE]='" & dtgroup.Rows(i)("LT_CODE").ToString() & "'")
                            If Not IsNothing(drSign) AndAlso drSign.Count > 0 Then
                                Dim imageBytes As Byte() = CType(drSign(0)("SIG"), Byte())
                                Dim imagestream As New System.IO.MemoryStream(imageBytes)
                                ' The signature bytes are base64-encoded into a PNG data URI, so
                                ' the image travels inside the HTML with no separate file.
                                Dim imageURL As String = "data:image/png;base64," & Convert.ToBase64String(imagestream.ToArray(), 0, imagestream.ToArray().Length)
                                LabTechnician &= "<img src='" & imageURL & "' height='50' /> <br/>"
                            End If
                        End If
                        ' A line break parts each technician from the one before, and one
                        ' follows a signature image.
                        LabTechnician &= "" & LabTech & ""
                        ' Example: technicians A then B, with a signature for B only, give
                        ' LabTechnician = "A <br/><img ... /> <br/>B" and LabTechs = "A <br/>B".
                        LabTechs &= LabTech
                    End If
                End If
            Next i

            Dim dtUserMenulevel As DataTable

            ' Reads the current user's menu rows using session values. The signature images are
            ' kept only if those rows include a CMENU_UNIQUEID of SIGNATURE.
            dtUserMenulevel = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

            If Not IsNothing(dtUserMenulevel) Then
                If dtUserMenulevel.Rows.Count > 0 Then
                    Dim result_ As Integer = dtUserMenulevel.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    If result_ > 0 Then
                        'do display
                    Else
                        ' Without that entry, or with an empty menu table, the images are dropped
                        ' and every matched technician's name is kept. If no technician matched,
                        ' this is empty.
                        LabTechnician = LabTechs
                    End If
                Else
                    LabTechnician = LabTechs
                End If
            Else
                LabTechnician = LabTechs
            End If

            ' With no matched technician, all three technician placeholders become empty strings.
            _FileData = _FileData.Replace("[LabTechnician]", LabTechnician.ToString())
            _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString())
            _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesg.ToString())
            ' The finished fragment replaces every [Result] token in _FileDataCombined. This must
            ' therefore come after all of _FileData's own placeholders are filled, or their tokens
            ' would be copied in unfilled.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())
        Catch ex As Exception
            ' Any exception ends the method after logging its message, the method name and the
            ' request URL. Replacements already made to the ByRef strings stay, and [Result] stays
            ' unfilled if the failure came before that step.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Function to Draw GTT Combined Result"

    ''' <summary>
    ''' Renders the six-cell rows from GetGttResultForPrint into [GttResult]. It follows the same
    ''' steps as DrawDCResultCombined, but builds its HTML by string concatenation and takes the
    ''' heading from TESTGROUPNAME.
    ''' </summary>
    Private Sub DrawGTTTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Dim gttResult As String = ""
        ' This fetch runs before the Try, so an exception from it reaches the caller instead of
        ' being logged here.
        Dim gtttstData As DataTable = New LabResultBLL().GetGttResultForPrint(bmcslno, bmccnt, pdcode, "C")
        ' As in the DC method, dtgroup stays empty when no table comes back.
        Dim dtgroup As DataTable = New DataTable

        Try
            If Not IsNothing(gtttstData) Then
                Dim view As DataView = New DataView(gtttstData)
                ' Only distinct LT_CODE values are kept, so each technician code is visited once,
                ' unlike the ResultGroup pairs in the DC method.
                dtgroup = view.ToTable(True, "LT_CODE")

                Dim counts As Object = gtttstData.Compute("SUM(VerifyStat)", "")

                ' With zero rows, gttResult stays empty and [TestGroup] is cleared below.
                If gtttstData.Rows.Count > 0 Then

                    Dim dtsample As DataTable
                    Dim drow As DataRow = Nothing
                    Dim drowgtt As DataRow = Nothing
                    Dim view1 As New DataView(gtttstData)

                    dtsample = view1.ToTable(True, "SMC_SLNO")
                    For Each drow In dtsample.Rows
                        ' The sample header spans all six result columns.
                        gttResult &= "<tr><td colspan='6' style='text-align:left;'><b>Sample# : " & drow("SMC_SLNO") & "</b></td></tr>"
                        Dim drRow() As Data.DataRow = gtttstData.Select("[SMC_SLNO]='" & drow("SMC_SLNO") & "'")

                        For Each drowgtt In drRow
                            ' The same first-row rule sets the heading as in the DC method. Here
                            ' the provisional tag is "( PROVISIONAL RESULT )", with inner spaces.
                            If (drowgtt("TSC_CHECKED")) = "P" Then
                                _FileData = _FileData.Replace("[TestGroup]", drowgtt("TESTGROUPNAME").ToString() & "( PROVISIONAL RESULT )")
                            ElseIf (drowgtt("TSC_PRINTED")) = "Y" Then
                                If PrintStat = "D" Then
                                    Dim ShowDuplicate As Integer = 0
                                    ' As above, a missing setting becomes 0, and a non-numeric
                                    ' value throws into the Catch.
                                    ShowDuplicate = CType(ConfigurationManager.AppSettings("ShowDuplicate"), Integer)
                                    If IsNothing(ShowDuplicate) Then
                                        ShowDuplicate = 0
                                    End If
                                    If ShowDuplicate = 1 Then
                                        _FileData = _FileData.Replace("[TestGroup]", drowgtt("TESTGROUPNAME").ToString() & "(DUPLICATE)")
                                    Else
                                        _FileData = _FileData.Replace("[TestGroup]", drowgtt("TESTGROUPNAME").ToString())
                                    End If
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", drowgtt("TESTGROUPNAME").ToString())
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", drowgtt("TESTGROUPNAME").ToString())
                            End If

                            gttResult &= "<tr>"
                            ' Six cells per row, in the column order the template's header has to
                            ' match.
                            gttResult &= "<td>" & drowgtt("GTC_DESC") & "</td>"
                            gttResult &= "<td>" & drowgtt("GTC_FAST") & "</td>"
                            gttResult &= "<td>" & drowgtt("GTC_UNIT") & "</td>"
                            gttResult &= "<td>" & drowgtt("GTC_NORMAL") & "</td>"
                            gttResult &= "<td>" & drowgtt("GTC_URINE") & "</td>"
                            gttResult &= "<td>" & drowgtt("GTC_URUNIT") & "</td>"
                            gttResult &= "</tr>"

                        Next
                    Next
                End If
            End If
            ' With no table or no rows, [GttResult] is cleared to an empty string.
            _FileData = _FileData.Replace("[GttResult]", gttResult.ToString())
            _FileData = _FileData.Replace("[TestGroup]", "")
            Dim dtSign As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L"c)
            Dim dtLabTech As DataTable = New LabResultBLL().GetLabTechnician("", "")
            Dim LabTechnician As String = ""
            Dim LabTechQualification As String = ""
            Dim LabTech As String = ""
            Dim LabTechs As String = ""
            Dim LabTechDesg As String = ""
            Dim i As Int32
            ' Same technician listing as the DC method: names are joined with " <br/>", a
            ' signature image precedes a name when one is found, and qualification and designation
            ' keep the last match's values.
            For i = 0 To dtgroup.Rows.Count - 1
                If Not IsNothing(dtLabTech) Then
                    Dim drowLabTech As DataRow() = dtLabTech.Select("[LT_CODE]='" & dtgroup.Rows(i)("LT_CODE").ToString() & "'")
                    If Not IsNothing(drowLabTech) AndAlso drowLabTech.Count > 0 Then
                        LabTech = drowLabTech(0)("LTC_DESC")
                        LabTechQualification = If(IsDBNull(drowLabTech(0)("LTC_QUALIFICATION")), "", drowLabTech(0)("LTC_QUALIFICATION").ToString())
                        LabTechDesg = If(IsDBNull(drowLabTech(0)("LTC_DESG")), "", drowLabTech(0)("LTC_DESG").ToString())
                        If LabTechs <> "" Then
                            LabTechnician &= " <br/>"
                            LabTechs &= " <br/>"
                        End If
                        If Not IsNothing(dtSign) AndAlso dtSign.Rows.Count > 0 Then
                            ' Signature rows are matched by DO_CODE against the technician code,
                            ' as in the DC method.
                            Dim drSign As DataRow() = dtSign.Select("[DO_CODE]='" & dtgroup.Rows(i)("LT_CODE").ToString() & "'")
                            If Not IsNothing(drSign) AndAlso drSign.Count > 0 Then
                                Dim imageBytes As Byte() = CType(drSign(0)("SIG"), Byte())
                                Dim imagestream As New System.IO.MemoryStream(imageBytes)
                                Dim imageURL As String = "data:image/png;base64," & Convert.ToBase64String(imagestream.ToArray(), 0, imagestream.ToArray().Length)
                                LabTechnician &= "<img src='" & imageURL & "'  height='50' /> <br/>"
                            End If
                        End If
                        LabTechnician &= "" & LabTech & ""
                        LabTechs &= LabTech
                    End If
                End If
            Next i

            Dim dtUserMenulevel As DataTable

            ' Same menu check as the DC method. Without a SIGNATURE entry, or with no menu rows,
            ' only the names are printed.
            dtUserMenulevel = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

            If Not IsNothing(dtUserMenulevel) Then
                If dtUserMenulevel.Rows.Count > 0 Then
                    Dim result_ As Integer = dtUserMenulevel.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    If result_ > 0 Then
                        'do display
                    Else
                        LabTechnician = LabTechs
                    End If
                Else
                    LabTechnician = LabTechs
                End If
            Else
                LabTechnician = LabTechs
            End If

            _FileData = _FileData.Replace("[LabTechnician]", LabTechnician.ToString())
            _FileData = _FileData.Replace("[LabTechQualification]", LabTechQualification.ToString())
            _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesg.ToString())
            ' As in the DC method, this has to come last so every placeholder inside _FileData is
            ' already filled when it is inserted.
            _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())
        Catch ex As Exception
            ' Logs the method name, message and request URL. Edits already made to the ByRef
            ' strings are kept.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#End Region

End Class
