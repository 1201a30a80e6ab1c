Imports Cylaza.Mediware.CAS.Domain
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "---Variable Declaration---"
#End Region

#Region "Print resulr"


    ''' <summary>
    ''' Fills the histopathology template in FileData from one result query, then puts the finished
    ''' section into FileDataCombined in place of "[Result]". The steps run in a fixed order:
    ''' heading and status, header fields, the eight configurable sections, addendum, technicians,
    ''' checking doctors, footer note, and last the merge into FileDataCombined. Both strings are
    ''' passed ByRef and changed in place. On any exception the error is logged and shown through
    ''' the page's ShowError script, and FileDataCombined keeps whatever state it had when the
    ''' exception was raised.
    ''' </summary>
    Private Sub DrawHistopathologyresultCombined(ByRef FileData As String, ByVal BmcSlno As String, ByVal Bmccnt As String, ByVal MastPdCode As String, ByVal pd_Code As String, ByRef FileDataCombined As String)
        Dim gn As New GenFunction
        Dim lRes As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim DT_HPR As DataTable
        Try
            ' Every single value below comes from the first row of this result. Other rows are
            ' used only through the distinct views built from them, so header fields never mix
            ' values from different rows.
            DT_HPR = lRes.GetHistoPathologyResult(BmcSlno.Trim(), pd_Code.Trim(), Bmccnt, "P"c)
            If DT_HPR.Rows.Count > 0 Then

                Dim Addendum As String
                ' A DBNull flag is treated as "N". That value later selects the branch that only
                ' blanks the [AddendumEntry] token.
                If IsDBNull(DT_HPR.Rows(0).Item("Tsc_Addendumentered")) Then
                    Addendum = "N"
                Else
                    Addendum = CStr(DT_HPR.Rows(0).Item("Tsc_Addendumentered"))
                End If

                Dim dxLABT As New DataView(DT_HPR)
                ' Distinct LT_CODE values drive the technician loop. Codes repeated across result
                ' rows collapse here, so each technician is looked up once.
                Dim DT_LABT As DataTable = dxLABT.ToTable(True, "LT_CODE")

                Dim fcheck As String

                Dim Dv_Fcheck As DataView = New DataView(DT_HPR)
                ' Distinct pairs of checking-doctor code and name. Each pair with a non-null code
                ' yields one signature block further down, in the order the view returns them.
                Dim Dt_Fcheck As DataTable = Dv_Fcheck.ToTable(True, "HPC_FCHECKDOCODE", "FCHECKDOCTOR")

                Dim TestGroupName As String = ""
                ' The heading suffix has a fixed precedence. TSC_CHECKED "P" always gives
                ' "(PROVISIONAL RESULT)", even for printed results. Otherwise "(DUPLICATE)" is
                ' added only when TSC_PRINTED is "Y", PrintStat is "D" and the ShowDuplicate
                ' setting is 1. Example: a printed result with PrintStat "D" and setting 0 prints
                ' the plain group name.
                If DT_HPR.Rows(0).Item("TSC_CHECKED") = "P" Then
                    TestGroupName = DT_HPR.Rows(0).Item("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                Else
                    If DT_HPR.Rows(0).Item("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            Dim ShowDuplicate As Integer
                            ShowDuplicate = CInt(ConfigurationManager.AppSettings("ShowDuplicate"))
                            If IsNothing(ShowDuplicate) Then ShowDuplicate = 0
                            If ShowDuplicate = 1 Then
                                TestGroupName = DT_HPR.Rows(0).Item("TESTGROUPNAME") & "(DUPLICATE)"
                            Else
                                TestGroupName = DT_HPR.Rows(0).Item("TESTGROUPNAME")
                            End If
                        Else
                            TestGroupName = DT_HPR.Rows(0).Item("TESTGROUPNAME")
                        End If
                    Else
                        TestGroupName = DT_HPR.Rows(0).Item("TESTGROUPNAME")
                    End If
                End If
                ' The heading is HTML-encoded after the suffix is attached, so a group name
                ' containing "<" or "&" prints as text.
                FileData = FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(TestGroupName))

                Dim Dt_HpCriteria As DataTable
                ' The settings table is read by position. Rows 0 to 7 govern, in order: specimen
                ' count, site, clinical history, clinical impression, gross description,
                ' microscopic description, diagnosis and comment. With fewer than eight rows an
                ' index lookup throws, and the Catch logs it.
                Dt_HpCriteria = lRes.GetHistopathologySettings()
                ' As in the single report, a field's text without markup is encoded and keeps its
                ' line breaks; text with markup (a "<br />" counts) is kept as markup.
                Dim markupPattern As String = " @<(?=.*? .*?\/ ?>|br|hr|input|!--|wbr)[a-z]+.*?>|<([a-z]+).*?<\/\1>"
                ' Every "<br />" is first wrapped as "<span><br /></span>" so the paired-tag
                ' alternative of the pattern matches it, and any match returns the value
                ' unchanged. Without a match, "&" is replaced first so the entities added
                ' afterwards are not escaped again. CR-LF is replaced before lone CR and LF, so
                ' one line break gives one "<br />". Example: "Line1" & vbCrLf & "Line2" has no
                ' markup and becomes "Line1<br />Line2".
                Dim AsTyped As Func(Of String, String) = Function(Value As String) If(System.Text.RegularExpressions.Regex.Matches(Value.Replace("<br />", " <span><br /></span> "), markupPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count > 0, Value, Value.Replace("&", " &amp;").Replace("<", " &lt;").Replace(">", " &gt;").Replace(vbCrLf, "<br />").Replace(Chr(13), "<br />").Replace(Chr(10), "<br />"))

                ' The test name and lab number are encoded as plain text. The three dates go
                ' through _genFun.GetDateString with a day/month/four-digit-year pattern. A DBNull
                ' field simply removes its token.
                If IsDBNull(DT_HPR.Rows(0).Item("pdc_desc")) Then FileData = FileData.Replace("[TestName]", "") Else FileData = FileData.Replace("[TestName]", HttpUtility.HtmlEncode(DT_HPR.Rows(0).Item("pdc_desc").ToString))
                If IsDBNull(DT_HPR.Rows(0).Item("HPD_COLLECT")) Then FileData = FileData.Replace("[Collected]", "") Else FileData = FileData.Replace("[Collected]", _genFun.GetDateString(DT_HPR.Rows(0).Item("HPD_COLLECT"), "dd/MM/yyyy"))
                If IsDBNull(DT_HPR.Rows(0).Item("HPD_RECVD")) Then FileData = FileData.Replace("[ReceivedDate]", "") Else FileData = FileData.Replace("[ReceivedDate]", _genFun.GetDateString(DT_HPR.Rows(0).Item("HPD_RECVD"), "dd/MM/yyyy"))
                If IsDBNull(DT_HPR.Rows(0).Item("HPD_REPORTON")) Then FileData = FileData.Replace("[ReportDate]", "") Else FileData = FileData.Replace("[ReportDate]", _genFun.GetDateString(DT_HPR.Rows(0).Item("HPD_REPORTON"), "dd/MM/yyyy"))
                If IsDBNull(DT_HPR.Rows(0).Item("LAB_NO")) Then
                    FileData = FileData.Replace("[LabNo]", "")
                Else
                    FileData = FileData.Replace("[LabNo]", HttpUtility.HtmlEncode(DT_HPR.Rows(0).Item("LAB_NO").ToString))
                End If
                ' Each enabled section writes a bold heading: the HPC_DISPNAME text, three
                ' non-breaking spaces and a colon. Its body goes through AsTyped. A disabled
                ' section removes both the heading token and the body token, so no caption is left
                ' without content.
                If Dt_HpCriteria.Rows(0).Item("HPC_STATUS") = "Y" Then
                    FileData = FileData.Replace("[NoOfSpecimenHead]", "<b>" & Dt_HpCriteria.Rows(0).Item("HPC_DISPNAME").ToString & "" & "&nbsp;&nbsp;&nbsp;:</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_SPECIMEN")) Then
                        FileData = FileData.Replace("[NoOfSpecimen]", "")
                    Else
                        FileData = FileData.Replace("[NoOfSpecimen]", AsTyped(DT_HPR.Rows(0).Item("HPC_SPECIMEN").ToString))
                    End If
                Else
                    FileData = FileData.Replace("[NoOfSpecimen]", "")
                    FileData = FileData.Replace("[NoOfSpecimenHead]", "")
                End If
                If Dt_HpCriteria.Rows(1).Item("HPC_STATUS") = "Y" Then
                    FileData = FileData.Replace("[SiteTypeSpecimenHead]", "<b>" & Dt_HpCriteria.Rows(1).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_SITETAKEN")) Then FileData = FileData.Replace("[SiteTypeSpecimen]", "") Else FileData = FileData.Replace("[SiteTypeSpecimen]", AsTyped(DT_HPR.Rows(0).Item("HPC_SITETAKEN").ToString))
                Else
                    FileData = FileData.Replace("[SiteTypeSpecimen]", "")
                    FileData = FileData.Replace("[SiteTypeSpecimenHead]", "")
                End If
                If Dt_HpCriteria.Rows(2).Item("HPC_STATUS") = "Y" Then
                    FileData = FileData.Replace("[ClinicalHistoryHead]", "<b>" & Dt_HpCriteria.Rows(2).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_HISTORY")) Then FileData = FileData.Replace("[ClinicalHistory]", "") Else FileData = FileData.Replace("[ClinicalHistory]", AsTyped(DT_HPR.Rows(0).Item("HPC_HISTORY").ToString))
                Else
                    FileData = FileData.Replace("[ClinicalHistory]", "")
                    FileData = FileData.Replace("[ClinicalHistoryHead]", "")
                End If
                If Dt_HpCriteria.Rows(3).Item("HPC_STATUS") = "Y" Then

                    FileData = FileData.Replace("[ClinicalImpressionHead]", "<b>" & Dt_HpCriteria.Rows(3).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_CLINICAL")) Then FileData = FileData.Replace("[ClinicalImpression]", "") Else FileData = FileData.Replace("[ClinicalImpression]", AsTyped(DT_HPR.Rows(0).Item("HPC_CLINICAL").ToString))
                Else
                    FileData = FileData.Replace("[ClinicalImpression]", "")
                    FileData = FileData.Replace("[ClinicalImpressionHead]", "")
                End If
                If Dt_HpCriteria.Rows(4).Item("HPC_STATUS") = "Y" Then

                    FileData = FileData.Replace("[GrossDescriptionHead]", "<b>" & Dt_HpCriteria.Rows(4).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_MACROSCOPIC")) Then FileData = FileData.Replace("[GrossDescription]", "") Else FileData = FileData.Replace("[GrossDescription]", AsTyped(DT_HPR.Rows(0).Item("HPC_MACROSCOPIC").ToString))
                Else
                    FileData = FileData.Replace("[GrossDescription]", "")
                    FileData = FileData.Replace("[GrossDescriptionHead]", "")
                End If
                If Dt_HpCriteria.Rows(5).Item("HPC_STATUS") = "Y" Then

                    FileData = FileData.Replace("[MicroDescriptionHead]", "<b>" & Dt_HpCriteria.Rows(5).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_MICROSCOPIC")) Then FileData = FileData.Replace("[MicroDescription]", "") Else FileData = FileData.Replace("[MicroDescription]", AsTyped(DT_HPR.Rows(0).Item("HPC_MICROSCOPIC").ToString))
                Else
                    FileData = FileData.Replace("[MicroDescription]", "")
                    FileData = FileData.Replace("[MicroDescriptionHead]", "")
                End If
                If Dt_HpCriteria.Rows(6).Item("HPC_STATUS") = "Y" Then

                    FileData = FileData.Replace("[DaignosisHead]", "<b>" & Dt_HpCriteria.Rows(6).Item("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HPC_DIAGNOSIS")) Then FileData = FileData.Replace("[Daignosis]", "") Else FileData = FileData.Replace("[Daignosis]", AsTyped(DT_HPR.Rows(0).Item("HPC_DIAGNOSIS").ToString))
                Else
                    FileData = FileData.Replace("[Daignosis]", "")
                    FileData = FileData.Replace("[DaignosisHead]", "")
                End If
                If Dt_HpCriteria.Rows(7).Item("HPC_STATUS") = "Y" Then
                    ' The comment section differs from the others. Its heading comes from the
                    ' result row's HDC_COMMENT, encoded, or the fixed text "Comment Head" when
                    ' that column is DBNull. [Comment] receives this heading markup and
                    ' [CommentDetl] receives the body through AsTyped.
                    If IsDBNull(DT_HPR.Rows(0).Item("HDC_COMMENT")) Then FileData = FileData.Replace("[Comment]", "<b>" & "Comment Head " & "&nbsp;&nbsp;&nbsp;:</b>") Else FileData = FileData.Replace("[Comment]", "<b>" & HttpUtility.HtmlEncode(DT_HPR.Rows(0).Item("HDC_COMMENT").ToString) & "&nbsp;&nbsp;&nbsp;:</b>")
                    If IsDBNull(DT_HPR.Rows(0).Item("HDC_COMMENTDETL")) Then FileData = FileData.Replace("[CommentDetl]", "") Else FileData = FileData.Replace("[CommentDetl]", AsTyped(DT_HPR.Rows(0).Item("HDC_COMMENTDETL").ToString))
                Else
                    FileData = FileData.Replace("[Comment]", "")
                    FileData = FileData.Replace("[CommentDetl]", "")
                End If

                ' Any flag value other than "N" hands FileData and the identifiers to
                ' DrawAddendumData. Bmccnt, MastPdCode and pd_Code have single quotes removed
                ' first; BmcSlno is passed as received.
                If Addendum <> "N" Then
                    Call DrawAddendumData(FileData, BmcSlno, Bmccnt.Replace("'", ""), MastPdCode.Replace("'", ""), pd_Code.Replace("'", ""))
                Else
                    FileData = FileData.Replace("[AddendumEntry]", "")
                End If



                ' Signature rows are keyed by a DO_CODE column, which the loop matches against
                ' each technician's LT_CODE.
                Dim dtLabTch As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnicianSignatures("L"c)

                Dim dtLabTech As DataTable = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetLabTechnician("", "")
                Dim row As DataRow()

                Dim dtIntr As DataTable
                Dim ttlRow As Integer
                Dim Techname As String = "", LabTechName As String = "", LabTechQualification As String = "", LabTechDesig As String = "", TechNames As String = ""
                ' For each distinct technician code found in the technician list, TechNames
                ' collects names only. LabTechName collects each signature image, when one exists,
                ' followed by the name. Both use " <br/>" between technicians. Qualification and
                ' designation are overwritten on every match, so the last matched technician
                ' supplies them. Example: A with a signature and B without give TechNames "A
                ' <br/>B" and LabTechName "<img .../> <br/>A <br/>B".
                For ttlRow = 0 To DT_LABT.Rows.Count - 1

                    If Not IsNothing(dtLabTech) Then
                        row = dtLabTech.Select("[LT_CODE]='" & DT_LABT.Rows(ttlRow)("LT_CODE").ToString & "'")
                        If Not IsNothing(row) Then
                            If row.Count > 0 Then

                                Techname = HttpUtility.HtmlEncode(CStr(row(0)("LTC_DESC")))
                                TechNames &= If(TechNames.Length > 0, " <br/>", "") & Techname
                                LabTechQualification = If(IsDBNull(row(0)("LTC_QUALIFICATION")), "", HttpUtility.HtmlEncode(row(0)("LTC_QUALIFICATION").ToString))
                                LabTechDesig = If(IsDBNull(row(0)("LTC_DESG")), "", HttpUtility.HtmlEncode(row(0)("LTC_DESG").ToString))
                                If LabTechName <> "" Then LabTechName &= " <br/>"


                                If Not IsNothing(dtLabTch) = True Then
                                    If dtLabTch.Rows.Count > 0 Then
                                        row = dtLabTch.Select("[DO_CODE]='" & DT_LABT.Rows(ttlRow)("LT_CODE").ToString & "'")
                                        If Not IsNothing(row) Then
                                            If row.Count > 0 Then
                                                Dim bytes As Byte() = CType(row(0)("SIG"), Byte())
                                                Dim ms As New MemoryStream(bytes)
                                                ' The stored bytes become an inline PNG data URI, so
                                                ' the image travels inside the generated HTML at a
                                                ' fixed height of 50.
                                                Dim imageBase64Data As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                                LabTechName &= "<img src='" & imageBase64Data & "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                LabTechName &= "" & Techname & ""
                            End If
                        End If
                    End If
                Next
                Dim VerifiedDoctor As String = ""
                Dim Signature As String = ""
                ' Rows whose doctor code is DBNull are skipped entirely. A doctor with no stored
                ' signature still gets the encoded name. The separator is added before every block
                ' after the first, including blocks without an image.
                If Not Dt_Fcheck Is Nothing AndAlso Dt_Fcheck.Rows.Count > 0 Then
                    For i As Integer = 0 To Dt_Fcheck.Rows.Count - 1
                        If Not IsDBNull(Dt_Fcheck.Rows(i)("HPC_FCHECKDOCODE")) Then
                            Dim DrSign As DataTable = New Cylaza.Mediware.CAS.Domain.DoctorBLL().GetDoctorSignature(Dt_Fcheck.Rows(i)("HPC_FCHECKDOCODE").ToString)
                            fcheck = HttpUtility.HtmlEncode(Dt_Fcheck.Rows(i).Item("FCHECKDOCTOR").ToString)
                            If Signature.Length > 0 Then Signature &= " <br/>"
                            If Not DrSign Is Nothing AndAlso DrSign.Rows.Count > 0 Then
                                Dim Bytes As Byte() = CType(DrSign.Rows(0)("SIG"), Byte())
                                Dim ms As New MemoryStream(Bytes)
                                Dim imageBase64Data As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                Signature &= "<img src='" & imageBase64Data & "'  height='50' /> <br/>"
                                Signature &= "" & fcheck & ""
                            Else
                                Signature &= "" & fcheck & ""
                            End If
                        End If

                    Next
                    ' Every checking doctor's signature and name, or "" when no code is set.
                    FileData = FileData.Replace("[VerifiedDoctor]", Signature.ToString())
                Else
                    FileData = FileData.Replace("[VerifiedDoctor]", "")
                End If

                ' The SIGNATURE menu entry decides whether technician images appear. When the
                ' user's "LR" menu data is Nothing, empty, or lacks that entry, LabTechName is
                ' replaced by the names-only TechNames. Doctor signatures are inserted either way.
                Dim dt As DataTable = New Cylaza.Mediware.CAS.Domain.MenuBLL().GetUserMenuData(CStr(Session("HoCode")), CStr(Session("UserCode")), CStr(Session("UserName")), "LR", "S", "")
                If Not IsNothing(dt) Then
                    If dt.Rows.Count > 0 Then
                        Dim chk As Integer = dt.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If chk <= 0 Then
                            LabTechName = TechNames
                        End If
                    Else
                        LabTechName = TechNames
                    End If
                Else
                    LabTechName = TechNames
                End If


                FileData = FileData.Replace("[LabTechnician]", LabTechName.ToString)
                FileData = FileData.Replace("[LabTechQualification]", LabTechQualification.ToString)
                FileData = FileData.Replace("[LabTechDesig]", LabTechDesig.ToString)

                ' pd_Code is passed in two argument positions. The first row's interepretation
                ' text goes into [FooterNote] as stored, without encoding. A DBNull value, an
                ' empty table and Nothing all blank the token.
                dtIntr = New Cylaza.Mediware.CAS.Domain.LabResultBLL().GetInterPretation(BmcSlno, Bmccnt, pd_Code, pd_Code, "N"c, "Y"c, "P")


                If Not IsNothing(dtIntr) = True Then
                    If dtIntr.Rows.Count > 0 Then
                        If Not IsDBNull(dtIntr.Rows(0)("interepretation")) Then

                            FileData = FileData.Replace("[FooterNote]", CStr(dtIntr.Rows(0)("interepretation")))
                        Else
                            FileData = FileData.Replace("[FooterNote]", "")
                        End If
                    Else

                        FileData = FileData.Replace("[FooterNote]", "")
                    End If
                Else

                    FileData = FileData.Replace("[FooterNote]", "")

                End If
                ' String.Replace swaps every "[Result]" in FileDataCombined for the finished
                ' section. It must therefore come after all tokens in FileData are filled.
                FileDataCombined = FileDataCombined.Replace("[Result]", FileData.ToString)

            Else
                ' With no result rows only the listed body and heading tokens are blanked.
                ' FileDataCombined is not changed in this branch, so its "[Result]" token is left
                ' in place.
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

                FileData = FileData.Replace("[NoOfSpecimenHead]", "")
                FileData = FileData.Replace("[SiteTypeSpecimenHead]", "")
                FileData = FileData.Replace("[ClinicalHistoryHead]", "")
                FileData = FileData.Replace("[ClinicalImpressionHead]", "")
                FileData = FileData.Replace("[GrossDescriptionHead]", "")
                FileData = FileData.Replace("[MicroDescriptionHead]", "")
                FileData = FileData.Replace("[DaignosisHead]", "")
                FileData = FileData.Replace("[LabTechnician]", "")
            End If

        Catch ex As Exception
            ' The exception is logged under a fixed location label. Its message is shown through
            ' the page's ShowError script, JavaScript-encoded so quotes in the message cannot end
            ' the script's string literal.
            gn.AddToLogFile("ResultPrintPreview.aspx > DrawSerologyTest()", ex, "", "")
            gn.RunScript(Me, "ShowError('Error','Error ! " & HttpUtility.JavaScriptStringEncode(ex.Message.ToString) & "');", True)
        End Try

    End Sub

#End Region

End Class
