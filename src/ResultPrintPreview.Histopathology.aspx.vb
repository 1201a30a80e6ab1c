#Region "NameSpace"
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports System.Net.Mail
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Drawing
Imports System.Web.UI
#End Region

#Region "Class"

Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
#Region "Fucntion"
#Region "Draw Histopathologyresult"
    ''' <summary>
    ''' Fills the histopathology placeholders in FileData, which is passed by reference and changed
    ''' in place. Header, dates and section text all come from the first row returned for the
    ''' sample; the other rows only add lab technician codes and verifying doctor codes. Each
    ''' section is shown or cleared according to the histopathology settings rows. If the query
    ''' returns no rows, every listed placeholder is cleared instead. On an exception the error is
    ''' logged and reported to the page, and FileData keeps whatever replacements were made before
    ''' the failure.
    ''' </summary>
    Private Sub DrawHistopathologyresult(ByRef FileData As String, ByVal BmcSlno As String, ByVal Bmccnt As String, ByVal MastPdCode As String, ByVal pd_Code As String)
        ' Used only for logging and for sending the error script to the page in the Catch block.
        Dim objGenFun As New GenFunction
        Dim _lab As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim ds As DataTable
        Try

            ' Sample number and test code are trimmed before the query, but the count is passed
            ' unchanged.
            ds = _lab.GetHistoPathologyResult(BmcSlno.Trim, pd_Code.Trim, Bmccnt, "P")
            Dim strAddEntered As String
            ' Every branch below reads row 0, so fields that differ between rows are taken from
            ' the first row only.
            If ds.Rows.Count > 0 Then
                ' A null addendum flag counts as "N", so the dated addendum entries further down
                ' are skipped and their placeholder is cleared.
                If Not IsDBNull(ds.Rows(0)("Tsc_Addendumentered")) Then
                    strAddEntered = ds.Rows(0)("Tsc_Addendumentered")
                Else
                    strAddEntered = "N"
                End If
                Dim dvlabtech As New DataView(ds)
                ' Passing True to ToTable keeps each LT_CODE once, so a technician who appears on
                ' several rows is listed only once.
                Dim dtLabTechCode As DataTable = dvlabtech.ToTable(True, "LT_CODE")
                Dim dvDoccode As New DataView(ds)
                ' Distinct first-check doctor codes, which can include a null. Each one is looked
                ' up again in ds to build the verified-by block.
                Dim dtDoccode As DataTable = dvDoccode.ToTable(True, "HPC_FCHECKDOCODE")
                Dim TestGroup As String = ""
                ' Provisional and unverified marks are tested first, so they take priority over
                ' any printed or duplicate mark.
                If ds.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroup = ds.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf ds.Rows(0)("TSC_CHECKED") = "N" Then
                    TestGroup = ds.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf ds.Rows(0)("TSC_PRINTED") = "Y" Then
                    ' The duplicate mark needs a printed result, PrintStat "D" and the
                    ' ShowDuplicate setting equal to 1. Failing any of these leaves the plain
                    ' group name.
                    If PrintStat = "D" Then
                        Dim ShowDuplicate As Integer = 0
                        ' A missing setting comes back as Nothing and converts to 0 when assigned
                        ' to the Integer, so the duplicate mark is not shown.
                        ShowDuplicate = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(ShowDuplicate) Then
                            ShowDuplicate = 0
                        End If
                        If ShowDuplicate = 1 Then
                            TestGroup = ds.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            TestGroup = ds.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGroup = ds.Rows(0)("TESTGROUPNAME")

                    End If
                Else
                    TestGroup = ds.Rows(0)("TESTGROUPNAME")
                End If

                FileData = FileData.Replace("[TestGroup]", TestGroup)
                'For Print Status
                Dim dtSettings As DataTable
                ' Each section below reads a fixed row of this table by position: 0 is the
                ' specimen count, 1 the site, 2 clinical history, 3 clinical impression, 4 gross,
                ' 5 microscopic, 6 diagnosis and 7 comments. With fewer than eight rows the
                ' indexing throws, and the Catch ends the method with the later placeholders still
                ' in place.
                dtSettings = _lab.GetHistopathologySettings()

                ' Each date placeholder is cleared when its column is null. Otherwise it is
                ' formatted as two-digit day, two-digit month and four-digit year, separated by
                ' slashes.
                If IsDBNull(ds.Rows(0)("HPD_COLLECT")) Then
                    FileData = FileData.Replace("[Collected]", "")
                Else
                    FileData = FileData.Replace("[Collected]", _genFun.GetDateString(ds.Rows(0)("HPD_COLLECT"), "dd/MM/yyyy"))
                End If
                If IsDBNull(ds.Rows(0)("HPD_RECVD")) Then
                    FileData = FileData.Replace("[ReceivedDate]", "")
                Else
                    FileData = FileData.Replace("[ReceivedDate]", _genFun.GetDateString(ds.Rows(0)("HPD_RECVD"), "dd/MM/yyyy"))
                End If
                If IsDBNull(ds.Rows(0)("HPD_REPORTON")) Then
                    FileData = FileData.Replace("[ReportDate]", "")
                Else
                    FileData = FileData.Replace("[ReportDate]", _genFun.GetDateString(ds.Rows(0)("HPD_REPORTON"), "dd/MM/yyyy"))
                End If

                If IsDBNull(ds.Rows(0)("pdc_desc")) Then
                    FileData = FileData.Replace("[TestName]", "")

                Else
                    ' Free-text header fields are HTML-encoded, so characters such as < or & in
                    ' the stored text cannot break the template markup.
                    FileData = FileData.Replace("[TestName]", Server.HtmlEncode(ds.Rows(0)("pdc_desc").ToString()))
                End If
                If IsDBNull(ds.Rows(0)("LAB_NO")) Then
                    FileData = FileData.Replace("[LabNo]", "")
                Else
                    FileData = FileData.Replace("[LabNo]", Server.HtmlEncode(ds.Rows(0)("LAB_NO").ToString()))
                End If
                If IsDBNull(ds.Rows(0)("HDC_HOSP")) Then
                    FileData = FileData.Replace("[RefHospital]", "")
                Else
                    FileData = FileData.Replace("[RefHospital]", Server.HtmlEncode(ds.Rows(0)("HDC_HOSP").ToString()))
                End If
                If IsDBNull(ds.Rows(0)("HPC_DOCTOR")) Then
                    FileData = FileData.Replace("[RefDoctor]", "")
                Else
                    FileData = FileData.Replace("[RefDoctor]", Server.HtmlEncode(ds.Rows(0)("HPC_DOCTOR").ToString()))
                End If
                If IsDBNull(ds.Rows(0)("HDC_ADDITIONAL")) Then
                    FileData = FileData.Replace("[AddComment]", "")
                Else
                    FileData = FileData.Replace("[AddComment]", Server.HtmlEncode(ds.Rows(0)("HDC_ADDITIONAL").ToString()))
                End If

                'NoOfSpecimen
                Dim p3 As String = " @<(?=.*? .*?\/ ?>|br|hr|input|!--|wbr)[a-z]+.*?>|<([a-z]+).*?<\/\1>"
                ' The pattern matches tag-like markup. Its second branch matches an opening tag
                ' followed by a closing tag of the same name, such as "<b>x</b>". IgnoreCase lets
                ' upper-case tags match too.
                Dim options3 As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase
                ' When a section's HPC_STATUS is not "Y", its heading, text and colon placeholders
                ' are all cleared. The same happens when the status is "Y" but the column is null.
                If dtSettings.Rows(0)("HPC_STATUS") = "Y" Then
                    If IsDBNull(ds.Rows(0)("HPC_SPECIMEN")) Then
                        FileData = FileData.Replace("[NoOfSpecimenHead]", "")
                        FileData = FileData.Replace("[NoOfSpecimen]", "")
                        FileData = FileData.Replace("[NoOfSpecimencol]", "")
                    Else
                        ' The heading is the display name from the settings row in bold. This name
                        ' is not HTML-encoded.
                        FileData = FileData.Replace("[NoOfSpecimenHead]", "<b>" & dtSettings.Rows(0)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""
                        ' Prepares the stored text for use as markup. Every & gets spaces around
                        ' it, and the known entities are then joined back up. For example,
                        ' "x&amp;y" becomes "x & amp;y" and then "x &amp;y", while a bare "a&b"
                        ' stays as "a & b". Each "<br />" is wrapped in a span.
                        input3 = ds.Rows(0)("HPC_SPECIMEN").ToString().Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        ' Err3 ends up holding the last match, so it is empty only when the
                        ' prepared text contains no tag-like markup at all.
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        ' The empty Then branch keeps the prepared text as markup. The Else branch
                        ' treats the field as plain text instead.
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            ' Plain text is encoded from the raw column value, and its line breaks
                            ' become "<br />". Ampersands are replaced first, so the & that the
                            ' next two replacements add is not encoded twice. For example, "a < b"
                            ' then a newline and "c" becomes "a  &lt; b<br />c".
                            input3 = ds.Rows(0)("HPC_SPECIMEN").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")
                        End If
                        ' The colon placeholder is filled only when the section has text, so an
                        ' empty section leaves no stray separator.
                        FileData = FileData.Replace("[NoOfSpecimen]", input3)
                        FileData = FileData.Replace("[NoOfSpecimencol]", ":")
                    End If

                Else
                    FileData = FileData.Replace("[NoOfSpecimen]", "")
                    FileData = FileData.Replace("[NoOfSpecimenHead]", "")
                    FileData = FileData.Replace("[NoOfSpecimencol]", "")
                End If
                'SpecimenSite
                If dtSettings.Rows(1)("HPC_STATUS") = "Y" Then
                    ' Site section, driven by settings row 1. It uses the same markup test and
                    ' encoding as the specimen count.
                    If IsDBNull(ds.Rows(0)("HPC_SITETAKEN")) Then
                        FileData = FileData.Replace("[SiteTypeSpecimenHead]", "")
                        FileData = FileData.Replace("[SiteTypeSpecimen]", "")
                        FileData = FileData.Replace("[SiteTypeSpecimencol]", "")

                    Else
                        FileData = FileData.Replace("[SiteTypeSpecimenHead]", "<b>" & dtSettings.Rows(1)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""

                        input3 = "" & ds.Rows(0)("HPC_SITETAKEN").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_SITETAKEN").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")
                        End If
                        FileData = FileData.Replace("[SiteTypeSpecimen]", input3)
                        FileData = FileData.Replace("[SiteTypeSpecimencol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[SiteTypeSpecimen]", "")
                    FileData = FileData.Replace("[SiteTypeSpecimenHead]", "")
                    FileData = FileData.Replace("[SiteTypeSpecimencol]", "")
                End If

                'ClinicalHistory
                If dtSettings.Rows(2)("HPC_STATUS") = "Y" Then
                    ' Clinical history, driven by settings row 2, with the same
                    ' markup-or-plain-text handling.
                    If IsDBNull(ds.Rows(0)("HPC_HISTORY")) Then
                        FileData = FileData.Replace("[ClinicalHistoryHead]", "")
                        FileData = FileData.Replace("[ClinicalHistorycol]", "")
                        FileData = FileData.Replace("[ClinicalHistory]", "")
                    Else
                        FileData = FileData.Replace("[ClinicalHistoryHead]", "<b>" & dtSettings.Rows(2)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""

                        input3 = "" + ds.Rows(0)("HPC_HISTORY").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_HISTORY").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[ClinicalHistory]", input3)
                        FileData = FileData.Replace("[ClinicalHistorycol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[ClinicalHistory]", "")
                    FileData = FileData.Replace("[ClinicalHistorycol]", "")
                    FileData = FileData.Replace("[ClinicalHistoryHead]", "")
                End If
                'ClinicalImpression
                If dtSettings.Rows(3)("HPC_STATUS") = "Y" Then
                    ' Clinical impression, driven by settings row 3.
                    If IsDBNull(ds.Rows(0)("HPC_CLINICAL")) Then
                        FileData = FileData.Replace("[ClinicalImpressionHead]", "")
                        FileData = FileData.Replace("[ClinicalImpression]", "")
                        FileData = FileData.Replace("[ClinicalImpressioncol]", "")

                    Else
                        FileData = FileData.Replace("[ClinicalImpressionHead]", "<b>" & dtSettings.Rows(3)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""

                        input3 = "" + ds.Rows(0)("HPC_CLINICAL").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_CLINICAL").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[ClinicalImpression]", input3)
                        FileData = FileData.Replace("[ClinicalImpressioncol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[ClinicalImpression]", "")
                    FileData = FileData.Replace("[ClinicalImpressionHead]", "")
                    FileData = FileData.Replace("[ClinicalImpressioncol]", "")
                End If
                'GrossDescription
                If dtSettings.Rows(4)("HPC_STATUS") = "Y" Then
                    ' Gross description, driven by settings row 4. The text comes from
                    ' HPC_MACROSCOPIC.
                    If IsDBNull(ds.Rows(0)("HPC_MACROSCOPIC")) Then
                        FileData = FileData.Replace("[GrossDescriptionHead]", "")
                        FileData = FileData.Replace("[GrossDescription]", "")
                        FileData = FileData.Replace("[GrossDescriptioncol]", "")

                    Else
                        FileData = FileData.Replace("[GrossDescriptionHead]", "<b>" & dtSettings.Rows(4)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""
                        input3 = "" & ds.Rows(0)("HPC_MACROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_MACROSCOPIC").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[GrossDescription]", input3)
                        FileData = FileData.Replace("[GrossDescriptioncol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[GrossDescription]", "")
                    FileData = FileData.Replace("[GrossDescriptioncol]", "")
                    FileData = FileData.Replace("[GrossDescriptionHead]", "")
                End If
                'MicroscopicDescription
                If dtSettings.Rows(5)("HPC_STATUS") = "Y" Then
                    ' Microscopic description, driven by settings row 5.
                    If IsDBNull(ds.Rows(0)("HPC_MICROSCOPIC")) Then
                        FileData = FileData.Replace("[MicroDescriptionHead]", "")
                        FileData = FileData.Replace("[MicroDescriptioncol]", "")
                        FileData = FileData.Replace("[MicroDescription]", "")

                    Else
                        FileData = FileData.Replace("[MicroDescriptionHead]", "<b>" & dtSettings.Rows(5)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""
                        input3 = "" + ds.Rows(0)("HPC_MICROSCOPIC").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_MICROSCOPIC").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[MicroDescription]", input3)
                        FileData = FileData.Replace("[MicroDescriptioncol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[MicroDescription]", "")
                    FileData = FileData.Replace("[MicroDescriptioncol]", "")
                    FileData = FileData.Replace("[MicroDescriptionHead]", "")
                End If
                'Diagnosis
                If dtSettings.Rows(6)("HPC_STATUS") = "Y" Then
                    ' Diagnosis, driven by settings row 6. The placeholder names are spelled
                    ' "Daignosis", so the template must use the same spelling.
                    If IsDBNull(ds.Rows(0)("HPC_DIAGNOSIS")) Then
                        FileData = FileData.Replace("[Daignosis]", "")
                        FileData = FileData.Replace("[DaignosisHead]", "")
                        FileData = FileData.Replace("[Daignosiscol]", "")
                    Else
                        FileData = FileData.Replace("[DaignosisHead]", "<b>" & dtSettings.Rows(6)("HPC_DISPNAME") & "</b>")
                        Dim input3 As String = ""
                        input3 = "" + ds.Rows(0)("HPC_DIAGNOSIS").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Dim boErrFlag As Boolean = True
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HPC_DIAGNOSIS").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[Daignosis]", input3)
                        FileData = FileData.Replace("[Daignosiscol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[Daignosis]", "")
                    FileData = FileData.Replace("[Daignosiscol]", "")
                    FileData = FileData.Replace("[DaignosisHead]", "")
                End If
                'Comments
                If dtSettings.Rows(7)("HPC_STATUS") = "Y" Then
                    ' Comments, driven by settings row 7. Whether the section shows depends only
                    ' on the detail column; the heading column is optional.
                    If IsDBNull(ds.Rows(0)("HDC_COMMENTDETL")) Then
                        FileData = FileData.Replace("[CommentDetl]", "")
                        FileData = FileData.Replace("[Comment]", "")
                        FileData = FileData.Replace("[CommentDetlcol]", "")
                    Else
                        If IsDBNull(ds.Rows(0)("HDC_COMMENT")) Then
                            ' With no stored heading, a bold "Comment" label followed by
                            ' non-breaking spaces is used. A stored heading is HTML-encoded and
                            ' shown in bold.
                            FileData = FileData.Replace("[Comment]", "<b>Comment&nbsp;&nbsp;&nbsp;</b>")
                        Else
                            FileData = FileData.Replace("[Comment]", "<b>" & Server.HtmlEncode(ds.Rows(0)("HDC_COMMENT").ToString()) & "</b>")
                        End If


                        Dim input3 As String = ""
                        input3 = "" & ds.Rows(0)("HDC_COMMENTDETL").Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                        Dim Err3 As String = ""
                        Dim boErrFlag As Boolean = True
                        Dim Matches3 As MatchCollection
                        Dim Match3 As Match
                        Matches3 = Regex.Matches(input3, p3, options3)
                        For Each Match3 In Matches3
                            Err3 = Match3.Value
                        Next Match3
                        If Not Err3 = "" Then
                        Else
                            boErrFlag = False
                            input3 = ds.Rows(0)("HDC_COMMENTDETL").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")

                        End If
                        FileData = FileData.Replace("[CommentDetl]", input3)
                        FileData = FileData.Replace("[CommentDetlcol]", ":")
                    End If
                Else
                    FileData = FileData.Replace("[Comment]", "")
                    FileData = FileData.Replace("[CommentDetl]", "")
                    FileData = FileData.Replace("[CommentDetlcol]", "")
                End If
                'Addendum
                If IsDBNull(ds.Rows(0)("HPC_ADDENDUM")) Then
                    ' The addendum section has no settings row. It is shown whenever HPC_ADDENDUM
                    ' has a value, with the fixed heading "Addendum".
                    FileData = FileData.Replace("[Addendum]", "")
                    FileData = FileData.Replace("[Addendumcol]", "")
                    FileData = FileData.Replace("[AddendumHead]", "")
                Else
                    Dim input3 As String = ""
                    input3 = "" + ds.Rows(0)("HPC_ADDENDUM").ToString.Replace("&", " & ").Replace("& amp;", "&amp;").Replace("& lt;", "&lt;").Replace("& gt;", "&gt;").Replace("& nbsp;", "&nbsp;").Replace("& quot;", " &quot; ").Replace("& ndash;", " &ndash; ").Replace("& mdash;", " &mdash; ").Replace("& #39;", " &#39; ").Replace("<br />", " <span><br /></span> ")
                    ' As in the fields above, text without markup is encoded and keeps its line breaks.
                    If Regex.Matches(input3, p3, options3).Count = 0 Then
                        input3 = ds.Rows(0)("HPC_ADDENDUM").ToString().Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />")
                    End If
                    FileData = FileData.Replace("[Addendum]", input3)
                    FileData = FileData.Replace("[Addendumcol]", ":")
                    FileData = FileData.Replace("[AddendumHead]", "Addendum")
                End If
                'Added On 9/1/2012 Addendum last Entry will be dispalyed with date time
                If strAddEntered <> "N" Then
                    ' Single quotes are removed from the count and codes before they are passed to
                    ' DrawAddendumData, which fills the dated addendum entries.
                    DrawAddendumData(FileData, BmcSlno, Bmccnt.Replace("'", ""), MastPdCode.Replace("'", ""), pd_Code.Replace("'", ""))
                Else
                    FileData = FileData.Replace("[AddendumEntry]", "")
                End If

                'Approved Doctor
                Dim dtDocSign As DataTable
                ' Technician signatures come from the "L" signature list and technician details
                ' from the full technician list, which is loaded once with empty filters.
                Dim dtLabtech As DataTable
                dtDocSign = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L")
                dtLabtech = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim doctext As String = ""
                Dim stechname As String = ""
                Dim stechnames As String = ""
                Dim strLADesig As String = ""
                Dim strLAquali As String = ""

                ' For each distinct technician code, doctext gets the signature image if one
                ' exists, then the name and a break. stechnames keeps only the names, joined by
                ' breaks. For example, technician A with a signature and B without give doctext
                ' "<img .../> <br/>A <br/>B <br/>" and stechnames "A <br/>B".
                For iL As Integer = 0 To dtLabTechCode.Rows.Count - 1
                    If Not IsNothing(dtLabtech) Then
                        Dim foundRows As DataRow()
                        foundRows = dtLabtech.Select("[LT_CODE]='" & dtLabTechCode.Rows(iL)("LT_CODE").ToString & "'")
                        If Not IsNothing(foundRows) Then
                            If foundRows.Count > 0 Then
                                ' Qualification and designation are overwritten on every match, so
                                ' the last matched technician's values are printed.
                                stechname = Server.HtmlEncode(foundRows(0)("LTC_DESC").ToString())
                                strLAquali = If(IsDBNull(foundRows(0)("LTC_QUALIFICATION")), "", Server.HtmlEncode(foundRows(0)("LTC_QUALIFICATION").ToString))
                                strLADesig = If(IsDBNull(foundRows(0)("LTC_DESG")), "", Server.HtmlEncode(foundRows(0)("LTC_DESG").ToString))
                                If Not IsNothing(dtDocSign) Then
                                    If dtDocSign.Rows.Count > 0 Then
                                        Dim foundRowss As DataRow()
                                        ' The signature table keys on DO_CODE, and here it is
                                        ' matched against the technician's LT_CODE.
                                        foundRowss = dtDocSign.Select("[DO_CODE]='" & dtLabTechCode.Rows(iL)("LT_CODE").ToString & "'")
                                        If Not IsNothing(foundRowss) Then
                                            If foundRowss.Count > 0 Then
                                                Dim data As Byte() = foundRowss(0)("SIG")
                                                Dim ms As MemoryStream = New MemoryStream(data)
                                                Dim Signature As String = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                                ' The signature bytes are embedded as a base64 PNG
                                                ' data URI at a fixed height of 50, so no separate
                                                ' image file is needed.
                                                doctext = doctext & "<img src='" & Signature & "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                doctext = doctext & "" & stechname & " <br/>"
                                ' The separator goes in front of every name except the first, so
                                ' stechnames has no leading or trailing break.
                                stechnames &= If(stechnames.Length > 0, " <br/>", "") & stechname
                            End If
                        End If
                    End If

                Next
                ' The verified-by block, built from the distinct first-check doctor codes.
                ' Qualification and designation are overwritten on each doctor, so the last one's
                ' values are printed.
                Dim VerifiedDoctors As String = ""
                Dim VeriQuali As String = ""
                Dim VeriDesg As String = ""
                If Not dtDoccode Is Nothing Then


                    If dtDoccode.Rows.Count > 0 Then


                        ' Each verifying doctor adds a signature and the name from a line of that
                        ' doctor's; the qualification and designation are the last doctor's.
                        For Doc As Integer = 0 To dtDoccode.Rows.Count - 1
                            If Not IsDBNull(dtDoccode.Rows(Doc)("HPC_FCHECKDOCODE")) Then
                                ' The "D" signature list is fetched again for every doctor code
                                ' inside the loop.
                                Dim dtSinVer As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("D")
                                Dim foundRows As DataRow()
                                foundRows = dtSinVer.Select("[DO_CODE]='" & dtDoccode.Rows(Doc)("HPC_FCHECKDOCODE").ToString & "'")
                                ' The code comes from ds itself, so the Select returns at least
                                ' one row, and the first row supplies the name, qualification and
                                ' designation.
                                Dim docRow As DataRow = ds.Select("[HPC_FCHECKDOCODE]='" & dtDoccode.Rows(Doc)("HPC_FCHECKDOCODE").ToString & "'")(0)
                                Dim VerifiedBy As String = Server.HtmlEncode(docRow("FCHECKDOCTOR").ToString)
                                VeriQuali = Server.HtmlEncode(docRow("DOC_QUAL").ToString)
                                VeriDesg = Server.HtmlEncode(docRow("DTC_DESC").ToString)
                                ' Each doctor adds a signature image when one exists, then the
                                ' name and a break. For example, D1 with a signature and D2
                                ' without give "<img .../> <br/>Name1 <br/>Name2 <br/>".
                                If Not IsNothing(foundRows) AndAlso foundRows.Count > 0 Then
                                    Dim data As Byte() = foundRows(0)("SIG")
                                    Dim ms As MemoryStream = New MemoryStream(data)
                                    Dim Signature As String = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                    VerifiedDoctors = VerifiedDoctors & "<img src='" & Signature & "'  height='50' /> <br/>"
                                    VerifiedDoctors = VerifiedDoctors & "" & VerifiedBy & " <br/>"
                                Else
                                    VerifiedDoctors = VerifiedDoctors & "" & VerifiedBy & " <br/>"
                                End If
                            End If
                        Next
                        ' If every doctor code was null, nothing was appended, so the three
                        ' verified placeholders are cleared.
                        If VerifiedDoctors.Length = 0 Then
                            FileData = FileData.Replace("[VerifiedDoctor]", "")
                            FileData = FileData.Replace("[VerifiedDocQual]", "")
                            FileData = FileData.Replace("[VerifiedDocDesig]", "")

                        Else
                            FileData = FileData.Replace("[VerifiedDoctor]", VerifiedDoctors)
                            FileData = FileData.Replace("[VerifiedDocQual]", VeriQuali)
                            FileData = FileData.Replace("[VerifiedDocDesig]", VeriDesg)
                        End If
                    Else
                        FileData = FileData.Replace("[VerifiedDoctor]", "")
                        FileData = FileData.Replace("[VerifiedDocQual]", "")
                        FileData = FileData.Replace("[VerifiedDocDesig]", "")

                    End If
                Else
                    FileData = FileData.Replace("[VerifiedDoctor]", "")
                    FileData = FileData.Replace("[VerifiedDocQual]", "")
                    FileData = FileData.Replace("[VerifiedDocDesig]", "")

                End If

                Dim dtMenu As DataTable
                ' Signature images are printed only when the user's menu data has a SIGNATURE
                ' entry. In every other case doctext is replaced by stechnames, which holds names
                ' only.
                dtMenu = New Cylaza.Mediware.CAS.Domain.MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtMenu) Then
                    If dtMenu.Rows.Count > 0 Then
                        Dim foundRowsMenu As DataRow()
                        foundRowsMenu = dtMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'")
                        ' The empty Then branch keeps doctext with its images.
                        If foundRowsMenu.Count > 0 Then

                        Else
                            doctext = stechnames
                        End If
                    Else
                        doctext = stechnames
                    End If
                Else
                    doctext = stechnames

                End If

                ' The technician block, qualification and designation are filled last. When no
                ' code matched, all three become empty.
                FileData = FileData.Replace("[LabTechnician]", doctext.ToString)
                FileData = FileData.Replace("[LabTechQualification]", strLAquali.ToString)
                FileData = FileData.Replace("[LabTechDesig]", strLADesig.ToString)

                'FooterNote
                Dim dtInterPretation As DataTable
                ' Only the first interpretation row is used. A null table, no rows or a null value
                ' all clear the footer.
                dtInterPretation = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetInterPretation(BmcSlno, Bmccnt, pd_Code, pd_Code, "N", "Y", "P")
                If Not dtInterPretation Is Nothing Then
                    If dtInterPretation.Rows.Count > 0 Then
                        If Not IsDBNull(dtInterPretation.Rows(0)("interepretation")) Then
                            FileData = FileData.Replace("[FooterNote]", dtInterPretation.Rows(0)("interepretation"))
                        Else
                            FileData = FileData.Replace("[FooterNote]", "")
                        End If
                    Else
                        FileData = FileData.Replace("[FooterNote]", "")
                    End If
                Else
                    FileData = FileData.Replace("[FooterNote]", "")
                End If
            Else
                ' With no result row, every header, section, heading, colon, addendum, verifier,
                ' technician and footer placeholder is cleared, so no bracketed names reach the
                ' printout.
                FileData = FileData.Replace("[LabNo]", "")
                FileData = FileData.Replace("[TestGroup]", "")
                FileData = FileData.Replace("[TestName]", "")
                FileData = FileData.Replace("[NoOfSpecimen]", "")
                FileData = FileData.Replace("[SiteTypeSpecimen]", "")
                FileData = FileData.Replace("[ClinicalHistory]", "")
                FileData = FileData.Replace("[ClinicalImpression]", "")
                FileData = FileData.Replace("[GrossDescription]", "")
                FileData = FileData.Replace("[MicroDescription]", "")
                FileData = FileData.Replace("[Daignosis]", "")
                FileData = FileData.Replace("[Comment]", "")
                FileData = FileData.Replace("[CommentDetl]", "")
                'EmptyHead
                FileData = FileData.Replace("[NoOfSpecimenHead]", "")
                FileData = FileData.Replace("[SiteTypeSpecimenHead]", "")
                FileData = FileData.Replace("[ClinicalHistoryHead]", "")
                FileData = FileData.Replace("[ClinicalImpressionHead]", "")
                FileData = FileData.Replace("[GrossDescriptionHead]", "")
                FileData = FileData.Replace("[MicroDescriptionHead]", "")
                FileData = FileData.Replace("[DaignosisHead]", "")
                FileData = FileData.Replace("[LabTechnician]", "")
                FileData = FileData.Replace("[Collected]", "")
                FileData = FileData.Replace("[ReceivedDate]", "")
                FileData = FileData.Replace("[ReportDate]", "")
                FileData = FileData.Replace("[RefHospital]", "")
                FileData = FileData.Replace("[RefDoctor]", "")
                FileData = FileData.Replace("[AddComment]", "")
                FileData = FileData.Replace("[NoOfSpecimencol]", "")
                FileData = FileData.Replace("[SiteTypeSpecimencol]", "")
                FileData = FileData.Replace("[ClinicalHistorycol]", "")
                FileData = FileData.Replace("[ClinicalImpressioncol]", "")
                FileData = FileData.Replace("[GrossDescriptioncol]", "")
                FileData = FileData.Replace("[MicroDescriptioncol]", "")
                FileData = FileData.Replace("[Daignosiscol]", "")
                FileData = FileData.Replace("[CommentDetlcol]", "")
                FileData = FileData.Replace("[Addendum]", "")
                FileData = FileData.Replace("[Addendumcol]", "")
                FileData = FileData.Replace("[AddendumHead]", "")
                FileData = FileData.Replace("[AddendumEntry]", "")
                FileData = FileData.Replace("[VerifiedDoctor]", "")
                FileData = FileData.Replace("[VerifiedDocQual]", "")
                FileData = FileData.Replace("[VerifiedDocDesig]", "")
                FileData = FileData.Replace("[LabTechQualification]", "")
                FileData = FileData.Replace("[LabTechDesig]", "")
                FileData = FileData.Replace("[FooterNote]", "")

            End If
        Catch ex As Exception
            ' The exception is logged first. Replacements made before the failure stay in
            ' FileData, and later placeholders are left as they are.
            objGenFun.AddToLogFile("ResultPrintPreview.aspx > DrawHistopathologyresult()", ex, "", "")
            ' The message is JavaScript-string-encoded, so quotes or line breaks in it cannot
            ' break the generated ShowError call.
            objGenFun.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString) & "');", True)
        End Try
    End Sub
#End Region

#End Region

#Region "Events"
#End Region
End Class
#End Region
