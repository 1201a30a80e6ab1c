' Fills a serology report's HTML template by replacing bracketed placeholders in a string that is
' passed by reference. DrawSerologyTest reads a microscopy master table and an antibiotics table
' for one sample. It then substitutes a heading, the clinical fields, an antibiotics table,
' specimen and report text, and a technician signature block. Each label placeholder such as
' "[Site:]" is filled only when its value column holds data, and database text is HTML-encoded
' before insertion. It also reads the page's PrintStat and _genFun members and the session values
' HoCode, UserCode and UserName.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain

Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.pdf
Imports System.IO
Imports iTextSharp.text.html.simpleparser
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Linq

Partial Class LabResult_ResultPrintPreview


    Inherits System.Web.UI.Page

#Region "Serology"
    ''' <summary>
    ''' FileData is ByRef, so every Replace below rewrites the caller's template in place. BmcSlno,
    ''' Bmccnt and pd_Code select the rows. They are trimmed for the master query but passed as
    ''' given to the antibiotics query.
    ''' </summary>
    Private Sub DrawSerologyTest(ByRef FileData As String, ByVal BmcSlno As String, ByVal Bmccnt As String, ByVal MastPdCode As String, ByVal pd_Code As String)

        Dim gFun As New GenFunction
        Dim resultBll As New LabResultBLL


        Dim dtSeromaste As New DataTable
        Dim dtAntibiotics As New DataTable

        Try
            ' Only row 0 of this table supplies the header and report fields; the other rows
            ' matter only for their LT_CODE values.
            dtSeromaste = resultBll.GetMicroscopyMaster(BmcSlno.Trim, Bmccnt.Trim, pd_Code.Trim, "P"c)

            dtAntibiotics = resultBll.GetAntibioticsForResult(BmcSlno, Bmccnt, pd_Code, "P"c)

            If dtSeromaste.Rows.Count > 0 Then

                Dim dtLabTech As DataTable
                Dim dtLTSign As DataTable
                Dim dtLT As DataTable

                ' The distinct LT_CODE values make each technician appear once in the signature
                ' block, even when several master rows carry the same code.
                dtLT = New DataView(dtSeromaste).ToTable(True, "LT_CODE")

                Dim TestGroup As String = ""

                ' The heading suffix is chosen in priority order. TSC_CHECKED "P" gives
                ' provisional and "N" gives unverified; only after that is TSC_PRINTED checked.
                ' For example, TSC_CHECKED "N" with TSC_PRINTED "Y" yields "(UNVERIFIED RESULT)".
                If dtSeromaste.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf dtSeromaste.Rows(0)("TSC_CHECKED") = "N" Then
                    TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf dtSeromaste.Rows(0)("TSC_PRINTED") = "Y" Then
                    ' A printed result gets the "(DUPLICATE)" suffix only when PrintStat is "D"
                    ' and the ShowDuplicate setting is 1; every other case shows the bare group
                    ' name.
                    If PrintStat = "D" Then 'duplicate
                        Dim ShowDuplicate As Integer = 0

                        ' The app setting is a string that is converted to Integer on assignment.
                        ' A missing key gives Nothing, which converts to 0 and keeps the suffix
                        ' off. A non-numeric value throws and ends in the Catch block.
                        ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")

                        If IsNothing(ShowDuplicate) Then
                            ShowDuplicate = 0
                        End If

                        If ShowDuplicate = 1 Then
                            TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME")
                    End If
                Else
                    TestGroup = dtSeromaste.Rows(0)("TESTGROUPNAME")

                End If

                ' The suffix is appended before encoding, so the whole heading is encoded once.
                FileData = FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(TestGroup))


                ' Value and label are removed together on DBNull, so the template never shows a
                ' caption with nothing after it. A non-null empty string still shows the label.
                If Not IsDBNull(dtSeromaste.Rows(0)("CLINICAL_DETL")) Then
                    FileData = FileData.Replace("[EsCliDetails]", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("CLINICAL_DETL").ToString))
                    FileData = FileData.Replace("[EssentialClinicalDetails:]", "Essential Clinical Details:")
                Else
                    FileData = FileData.Replace("[EsCliDetails]", "")
                    FileData = FileData.Replace("[EssentialClinicalDetails:]", "")
                End If


                If Not IsDBNull(dtSeromaste.Rows(0)("MRC_DIAGNOSIS")) Then
                    FileData = FileData.Replace("[ProDiagnosis]", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("MRC_DIAGNOSIS").ToString))
                    FileData = FileData.Replace("[ProvisionalDiagnosis:]", "Provisional Diagnosis:")
                Else
                    FileData = FileData.Replace("[ProDiagnosis]", "")
                    FileData = FileData.Replace("[ProvisionalDiagnosis:]", "")
                End If

                Dim Antibiotics As String = ""

                ' The table is built only when antibiotic rows exist. Convert.ToString turns a
                ' DBNull cell into an empty string rather than throwing, and each cell is encoded.
                If dtAntibiotics.Rows.Count > 0 Then
                    Antibiotics += "<table   style='border: solid 1px black;width:80%;' rules='rows' >" & _
                              "<tr>"
                    Antibiotics += "<th ><b>Name</b></th>"
                    Antibiotics += "<th ><b>Doze</b></th>"
                    Antibiotics += "<th  ><b>Duration</b></th>" & _
                            "</tr>"

                    For Each dtRow1 As DataRow In dtAntibiotics.Rows

                        Antibiotics += "<tr>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(dtRow1.Item("AntbioticsName"))) & "</td>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(dtRow1.Item("Doze"))) & "</td>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(dtRow1.Item("Duration"))) & "</td>"
                        Antibiotics += "</tr>"

                    Next
                    Antibiotics += "</table>"
                End If

                ' When there are no antibiotic rows, Antibiotics is still empty here. In that case
                ' [Antibiotics] is replaced with nothing and the "[BasedOnAnti]" caption is
                ' dropped.
                If Antibiotics.Trim().Length > 0 Then
                    FileData = FileData.Replace("[Antibiotics]", Antibiotics)


                    FileData = FileData.Replace("[BasedOnAnti]", "Whether onantibiotics or not;if so:")
                Else

                    FileData = FileData.Replace("[Antibiotics]", Antibiotics)

                    FileData = FileData.Replace("[BasedOnAnti]", "")


                End If


                ' Each value/label pair below tests the same column for DBNull, so the label
                ' appears exactly when its value does.
                FileData = FileData.Replace("[Specimen]", If(IsDBNull(dtSeromaste.Rows(0)("SMC_DESC")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("SMC_DESC").ToString)))
                FileData = FileData.Replace("[Specimen:]", If(IsDBNull(dtSeromaste.Rows(0)("SMC_DESC")), "", "Specimen:"))

                ' [DateCollection] has no label pair and uses a 12-hour format; a collection time
                ' of 14:05 prints as "02:05 PM".
                FileData = FileData.Replace("[DateCollection]", _genFun.GetDateString(dtSeromaste.Rows(0)("mrd_colldate"), "dd/MM/yyyy hh:mm tt"))

                FileData = FileData.Replace("[Site]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_SITE")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("MRC_SITE").ToString)))
                FileData = FileData.Replace("[Site:]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_SITE")), "", "Site:"))

                ' [Test] has no label placeholder, so it is always replaced, with an empty string
                ' when PDC_DESC is null.
                FileData = FileData.Replace("[Test]", If(IsDBNull(dtSeromaste.Rows(0)("PDC_DESC")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("PDC_DESC").ToString)))

                FileData = FileData.Replace("[Report1]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_PRELIMINARY")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("MRC_PRELIMINARY").ToString)))
                FileData = FileData.Replace("[Report1:]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_PRELIMINARY")), "", "Report 1:"))

                FileData = FileData.Replace("[Report2]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_REPORT")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("MRC_REPORT").ToString)))
                FileData = FileData.Replace("[Report2:]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_REPORT")), "", "Report 2:"))

                FileData = FileData.Replace("[Opinion]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_OPINION")), "", HttpUtility.HtmlEncode(dtSeromaste.Rows(0)("MRC_OPINION").ToString)))
                FileData = FileData.Replace("[Opinion:]", If(IsDBNull(dtSeromaste.Rows(0)("MRC_OPINION")), "", "Opinion:"))

                ' Signatures are fetched with the "L" flag and matched later on DO_CODE, against
                ' each technician's LT_CODE. The technician list is fetched with empty filters.
                dtLTSign = New LabResultBLL().GetLabTechnicianSignatures("L"c)

                dtLabTech = New LabResultBLL().GetLabTechnician("", "")
                Dim strSign As String = ""
                Dim ltcCode As String = ""
                Dim ltcDesc As String = ""
                Dim ltcDescs As String = ""
                Dim ltcQualification As String = ""
                Dim ltcDiseg As String = ""


                ' Loops over every distinct technician. strSign gathers an optional signature
                ' image plus the name for each one in turn, but ltcDesc, ltcQualification and
                ' ltcDiseg are overwritten, so the qualification and designation always come from
                ' the last technician matched. ltcDescs gathers every matched name.
                For i As Integer = 0 To dtLT.Rows.Count - 1
                    If Not IsNothing(dtLabTech) Then

                        ' Only the first matching technician row is used; a code with no match
                        ' adds nothing to strSign or ltcDescs.
                        Dim Row1() As DataRow = dtLabTech.Select("[LT_CODE]='" + dtLT.Rows(i)("LT_CODE").ToString + "'")

                        If Not IsNothing(Row1) Then
                            If (Row1.Count > 0) Then

                                ltcDesc = HttpUtility.HtmlEncode(CStr(Row1(0)("LTC_DESC")))
                                ltcQualification = If(IsDBNull(Row1(0)("LTC_QUALIFICATION")), "", HttpUtility.HtmlEncode(Row1(0)("LTC_QUALIFICATION").ToString))
                                ltcDiseg = If(IsDBNull(Row1(0)("LTC_DESG")), "", HttpUtility.HtmlEncode(Row1(0)("LTC_DESG").ToString))
                                If Not IsNothing(dtLTSign) Then

                                    If dtLTSign.Rows.Count > 0 Then
                                        Dim SignRow() As DataRow = dtLTSign.Select("[DO_CODE]='" + dtLT.Rows(i)("LT_CODE").ToString + "'")
                                        If Not IsNothing(SignRow) Then
                                            If (SignRow.Count > 0) Then
                                                ' The stored bytes are emitted as a PNG data URI.
                                                ' The image therefore travels inside the HTML at a
                                                ' fixed height of 50, with no separate image
                                                ' request.
                                                Dim SigBytes As Byte() = SignRow(0)("SIG")
                                                Dim ms As New MemoryStream(SigBytes)
                                                Dim imageString As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)

                                                strSign += "<img src='" + imageString + "' height='50' /> <br/>"
                                            End If
                                        End If
                                    End If

                                End If

                                ' The name always follows its optional image. ltcDescs keeps names
                                ' only, separated by " <br/>"; technicians A and B give "A
                                ' <br/>B".
                                strSign += "" & ltcDesc & " <br/>"
                                ltcDescs &= If(ltcDescs.Length > 0, " <br/>", "") & ltcDesc

                            End If
                        End If

                    End If

                Next

                ' The SIGNATURE menu permission decides the signature block. With it, every
                ' technician's image and name stays; without it, or with no or an empty
                ' permission table, the block becomes the matched technicians' names only.
                Dim dtMenu As DataTable
                Dim menuBll As New MenuBLL
                dtMenu = menuBll.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

                If Not IsNothing(dtMenu) Then
                    If dtMenu.Rows.Count > 0 Then

                        ' A SIGNATURE entry leaves strSign as built, with images and names.
                        If dtMenu.Select("[CMENU_UNIQUEID]='" + "SIGNATURE" + "'").Count > 0 Then

                        Else
                            strSign = ltcDescs

                        End If
                    Else
                        strSign = ltcDescs
                    End If
                Else
                    strSign = ltcDescs

                End If

                ' When no technician matched, all three technician placeholders become empty
                ' strings.
                FileData = FileData.Replace("[LabTechnician]", strSign.ToString)
                FileData = FileData.Replace("[LabTechQualification]", ltcQualification.ToString)
                FileData = FileData.Replace("[LabTechDesig]", ltcDiseg.ToString)


            Else
                ' The value, label and technician placeholders are cleared here.
                FileData = FileData.Replace("[TestGroup]", "")
                FileData = FileData.Replace("[EsCliDetails]", "")
                FileData = FileData.Replace("[ProDiagnosis]", "")
                FileData = FileData.Replace("[Antibiotics]", "")
                FileData = FileData.Replace("[Specimen]", "")
                FileData = FileData.Replace("[DateCollection]", "")
                FileData = FileData.Replace("[Site]", "")
                FileData = FileData.Replace("[Test]", "")
                FileData = FileData.Replace("[Report1]", "")
                FileData = FileData.Replace("[Report2]", "")
                FileData = FileData.Replace("[Opinion]", "")
                FileData = FileData.Replace("[EssentialClinicalDetails:]", "")
                FileData = FileData.Replace("[ProvisionalDiagnosis:]", "")
                FileData = FileData.Replace("[BasedOnAnti]", "")
                FileData = FileData.Replace("[Specimen:]", "")
                FileData = FileData.Replace("[Site:]", "")
                FileData = FileData.Replace("[Report1:]", "")
                FileData = FileData.Replace("[Report2:]", "")
                FileData = FileData.Replace("[Opinion:]", "")
                FileData = FileData.Replace("[LabTechnician]", "")
                FileData = FileData.Replace("[LabTechQualification]", "")
                FileData = FileData.Replace("[LabTechDesig]", "")

            End If
        Catch ex As Exception
            ' The message is passed through JavaScriptStringEncode, so quotes in it cannot end the
            ' script string passed to ShowError.
            gFun.AddToLogFile("ResultPrintPreview.aspx > DrawSerologyTest()", ex, "", "")
            gFun.RunScript(Me, "ShowError('Error','Error ! " + HttpUtility.JavaScriptStringEncode(ex.Message.ToString) + "');", True)
            ' Only the eleven value placeholders are cleared on failure. The label placeholders
            ' such as "[Site:]" and the three technician placeholders stay in FileData as the
            ' template wrote them, as do any replacements made before the exception.
            FileData = FileData.Replace("[TestGroup]", "")
            FileData = FileData.Replace("[EsCliDetails]", "")
            FileData = FileData.Replace("[ProDiagnosis]", "")
            FileData = FileData.Replace("[Antibiotics]", "")
            FileData = FileData.Replace("[Specimen]", "")
            FileData = FileData.Replace("[DateCollection]", "")
            FileData = FileData.Replace("[Site]", "")
            FileData = FileData.Replace("[Test]", "")
            FileData = FileData.Replace("[Report1]", "")
            FileData = FileData.Replace("[Report2]", "")
            FileData = FileData.Replace("[Opinion]", "")
        End Try

    End Sub
#End Region

End Class
