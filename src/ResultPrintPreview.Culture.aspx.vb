' Fills a culture-and-sensitivity report template with one test's data for the print preview page.
' The template is an HTML string with bracketed placeholders such as [TestGroup] and [Growth1].
' DrawCultureResultTest loads general info, prescribed antibiotics and sensitivity rows through
' LabResultBLL and takes the header fields from the first general-info row. It then builds HTML
' fragments for the antibiotics, the smear and lab number, the two-column sensitivity grid and the
' technician signatures, and substitutes them into the template. Most database text passes through
' HtmlText before insertion, while the generated table markup is inserted as it is. With no
' general-info rows every placeholder is blanked, and any exception is logged and shown to the
' browser instead of being rethrown.
Imports System.Data
Imports System.IO
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain


Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' FileData is changed in place. Each handled placeholder is replaced in the caller's string,
    ''' so the caller has to pass the template with these tokens still present and spelled exactly,
    ''' brackets included. bmcSlno, bmccnt and pdcode select the test for every data call below, so
    ''' all sections of the report describe the same test.
    ''' </summary>
    Private Sub DrawCultureResultTest(bmcSlno As String, bmccnt As String, mastpdcode As String, pdcode As String, ByRef FileData As String)
        ' objGen is used only in the Catch block, to push the error script to the page and to
        ' write the log entry.
        Dim objGen As GenFunction = New GenFunction()
        Dim objlabresult As New LabResultBLL()
        Dim GenInfo As DataTable
        Dim DtAntibiotics As DataTable

        Try


            ' Only row 0 supplies the header fields below. The other rows matter only for their
            ' LT_CODE values, which decide which technicians are listed and signed.
            GenInfo = objlabresult.GetCultureAndSencitivityGenInfoLoad(bmcSlno, bmccnt, pdcode, "P")

            Dim DtAntibioticsGrid As String
            DtAntibiotics = objlabresult.GetAntibioticsForResult(bmcSlno, bmccnt, pdcode, "P")

            If GenInfo.Rows.Count > 0 Then


                ' ToTable with distinct set to True keeps one row per technician code, so a
                ' technician found on several GenInfo rows is listed once. For example, codes A,
                ' B, A give A, B, in order of first appearance.
                Dim UniqueLTCcode As DataTable = New DataView(GenInfo).ToTable(True, "LT_CODE")
                Dim TestGroup As String
                Dim AntibioticsDet As String
                Dim SensitivityLegend As String
                Dim AntiHead As String

                Dim Growth1 As String
                Dim Growth2 As String
                Dim Growth3 As String
                Dim Growth4 As String

                TestGroup = ""
                ' The checks run in order, so verification status beats print status. A row with
                ' TSC_CHECKED 'P' or 'N' is labelled provisional or unverified even when
                ' TSC_PRINTED is 'Y', and the duplicate suffix is only considered for rows that
                ' are neither.
                If GenInfo.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroup = GenInfo.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf GenInfo.Rows(0)("TSC_CHECKED") = "N" Then
                    TestGroup = GenInfo.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf GenInfo.Rows(0)("TSC_PRINTED") = "Y" Then
                    ' The duplicate label needs three things together: a printed row, the class
                    ' member PrintStat equal to 'D', and the ShowDuplicate setting equal to 1. Any
                    ' other combination prints the plain group name.
                    If PrintStat = "D" Then
                        Dim showdata As Integer = 0
                        ' The setting string is converted to Integer on assignment, and a missing
                        ' setting converts to 0. Only the value 1 adds '(DUPLICATE)'.
                        showdata = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(showdata) Then
                            showdata = 0
                        End If
                        If showdata = 1 Then
                            TestGroup = GenInfo.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            TestGroup = GenInfo.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGroup = GenInfo.Rows(0)("TESTGROUPNAME")
                    End If
                Else
                    TestGroup = GenInfo.Rows(0)("TESTGROUPNAME")
                End If

                ' The composed label is encoded, so characters such as & or < in a group name
                ' print literally instead of being read as markup.
                FileData = FileData.Replace("[TestGroup]", HtmlText(TestGroup))

                Dim CltDetl As String
                CltDetl = ""
                ' The same pattern recurs for each text field below: a DBNull column becomes an
                ' empty string, so its placeholder disappears from the report rather than showing
                ' a null marker.
                If IsDBNull(GenInfo.Rows(0)("CLINICAL_DETL")) Then
                    CltDetl = ""
                Else
                    CltDetl = GenInfo.Rows(0)("CLINICAL_DETL")
                End If
                FileData = FileData.Replace("[EsCliDetails]", HtmlText(CltDetl))

                Dim Diagnosis As String
                Diagnosis = ""
                If IsDBNull(GenInfo.Rows(0)("MRC_DIAGNOSIS")) Then
                    Diagnosis = ""
                Else
                    Diagnosis = GenInfo.Rows(0)("MRC_DIAGNOSIS")
                End If


                FileData = FileData.Replace("[ProDiagnosis]", HtmlText(Diagnosis))

                'Drawing Antibiotics table
                DtAntibioticsGrid = ""

                ' The grid is built only when prescribed antibiotics exist. Otherwise
                ' [Antibiotics] is replaced with an empty string rather than with a header-only
                ' table.
                If DtAntibiotics.Rows.Count > 0 Then
                    DtAntibioticsGrid &= "<table   style='width:100%;'><tr>"
                    DtAntibioticsGrid &= "<th  style='background-color: #e5e5e5' ><b>Name</b></th>"
                    DtAntibioticsGrid &= "<th style='background-color: #e5e5e5' ><b>Doze</b></th>"
                    DtAntibioticsGrid &= "<th style='background-color: #e5e5e5'  ><b>Duration</b></th></tr>"
                    For Each dr As DataRow In DtAntibiotics.Rows
                        DtAntibioticsGrid &= "<tr>"
                        ' Each cell goes through HtmlText, so a DBNull name, dose or duration
                        ' shows as an empty cell instead of failing.
                        DtAntibioticsGrid = DtAntibioticsGrid & "<td>" & HtmlText(dr("AntbioticsName")) & "</td>"
                        DtAntibioticsGrid = DtAntibioticsGrid & "<td>" & HtmlText(dr("Doze")) & "</td>"
                        DtAntibioticsGrid = DtAntibioticsGrid & "<td>" & HtmlText(dr("Duration")) & "</td>"
                        DtAntibioticsGrid &= "</tr>"
                    Next
                    DtAntibioticsGrid &= "</table>"
                End If
                FileData = FileData.Replace("[Antibiotics]", DtAntibioticsGrid)

                'Specimen
                Dim Sample As String
                Sample = ""
                If IsDBNull(GenInfo.Rows(0)("SMC_DESC")) Then
                    Sample = ""
                Else
                    Sample = GenInfo.Rows(0)("SMC_DESC")
                End If
                'Smear/Deposit/Lab No
                Dim DumSmear As String = ""
                ' Three cases choose the layout. Both values give one row with a 60/40 split, and
                ' only one value gives a single full-width cell. When both are DBNull, DumSmear
                ' stays empty and [Smear] vanishes.
                If Not IsDBNull(GenInfo.Rows(0)("MRC_SMEAR")) AndAlso Not IsDBNull(GenInfo.Rows(0)("MRC_LABNO")) Then
                    DumSmear &= " <table style='width: 100%'> <tr><td style='border: solid 1px;width:60%;'>"
                    DumSmear &= "<b>Smear/Deposit :</b> " & HtmlText(GenInfo.Rows(0)("MRC_SMEAR")) & "</td>"

                    DumSmear &= "<td style='border: solid 1px;width:40%;'><b>Lab No :</b> " & HtmlText(GenInfo.Rows(0)("MRC_LABNO")) & "</td>"

                    DumSmear &= " </tr></table>"

                ElseIf IsDBNull(GenInfo.Rows(0)("MRC_SMEAR")) AndAlso Not IsDBNull(GenInfo.Rows(0)("MRC_LABNO")) Then
                    DumSmear &= " <table style='width: 100%'> <tr><td style='border: solid 1px;width:100%;'>"
                    DumSmear &= "<b>Lab No :</b> " & HtmlText(GenInfo.Rows(0)("MRC_LABNO")) & "</td>"

                    DumSmear &= " </tr></table>"
                ElseIf Not IsDBNull(GenInfo.Rows(0)("MRC_SMEAR")) AndAlso IsDBNull(GenInfo.Rows(0)("MRC_LABNO")) Then
                    DumSmear &= " <table style='width: 100%'> <tr><td style='border: solid 1px;width:100%;'>"
                    DumSmear &= "<b>Smear/Deposit :</b> " & HtmlText(GenInfo.Rows(0)("MRC_SMEAR")) & "</td>"


                    DumSmear &= " </tr></table>"
                End If

                ' [Smear] receives DumSmear unencoded because it is already markup whose two data
                ' values were encoded one by one.
                FileData = FileData.Replace("[Specimen]", HtmlText(Sample))
                FileData = FileData.Replace("[Smear]", DumSmear)

                Dim ColEctDate As String
                ColEctDate = ""
                If IsDBNull(GenInfo.Rows(0)("MRD_COLLDATE")) Or IsNothing(GenInfo.Rows(0)("MRD_COLLDATE")) Then
                    ColEctDate = ""
                Else
                    ' The invariant culture and a 12-hour pattern keep the output independent of
                    ' the server's culture. For example, a time of 14:05:09 prints as 02:05:09 PM
                    ' after the day/month/year part.
                    ColEctDate = CDate(GenInfo.Rows(0)("MRD_COLLDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                End If
                FileData = FileData.Replace("[DateCollection]", ColEctDate)

                Dim site As String
                site = ""
                If IsDBNull(GenInfo.Rows(0)("MRC_SITE")) Then
                    site = ""
                Else
                    site = GenInfo.Rows(0)("MRC_SITE")
                End If
                FileData = FileData.Replace("[Site]", HtmlText(site))

                Dim Test As String
                Test = ""
                If IsDBNull(GenInfo.Rows(0)("PDC_DESC")) Then
                    Test = ""
                Else
                    Test = GenInfo.Rows(0)("PDC_DESC")
                End If
                FileData = FileData.Replace("[Test]", HtmlText(Test))

                Dim CenterVein As String
                CenterVein = ""
                ' Only the exact value 'Y' prints Yes. Any other value, including 'N', prints No;
                ' the nosocomial flag below follows the same rule.
                If GenInfo.Rows(0)("CENTRALLINE") = "Y" Then
                    CenterVein = "Yes"
                Else
                    CenterVein = "No"
                End If
                FileData = FileData.Replace("[CentralLine]", CenterVein)
                Dim nosInfection As String
                nosInfection = ""
                If GenInfo.Rows(0)("NOSOCOMIAL") = "Y" Then
                    nosInfection = "Yes"
                Else
                    nosInfection = "No"
                End If
                FileData = FileData.Replace("[NosInfection]", nosInfection)


                ' These two tokens are cleared here whatever the data holds, so their slots in the
                ' template always print empty.
                FileData = FileData.Replace("[ColDateTime]", "")

                FileData = FileData.Replace("[SigMedOfficer]", "")

                Dim Organism As String


                Organism = ""
                ' The template has four organism slots, each paired with a growth slot; organism1
                ' to organism4 and Growth1 to Growth4 fill them one by one.
                If IsDBNull(GenInfo.Rows(0)("Organism1")) Then
                    Organism = ""
                Else
                    Organism = GenInfo.Rows(0)("Organism1")
                End If
                FileData = FileData.Replace("[Organism1]", HtmlText(Organism))

                Growth1 = ""
                If Not IsDBNull(GenInfo.Rows(0)("Growth1")) Then
                    ' Growth text is escaped only for angle brackets, which become numeric
                    ' entities; for example, >10^5 becomes &#62;10^5. Other characters, including
                    ' &, are inserted exactly as stored.
                    Growth1 = GenInfo.Rows(0)("Growth1").ToString().Replace("<", "&#60;").Replace(">", "&#62;")
                End If

                FileData = FileData.Replace("[Growth1]", Growth1)

                Organism = ""
                If Not IsDBNull(GenInfo.Rows(0)("organism2")) Then
                    Organism = GenInfo.Rows(0)("organism2")
                End If
                FileData = FileData.Replace("[Organism2]", HtmlText(Organism))

                Growth2 = ""
                If Not IsDBNull(GenInfo.Rows(0)("Growth2")) Then
                    Growth2 = GenInfo.Rows(0)("Growth2").ToString().Replace("<", "&#60;").Replace(">", "&#62;")
                End If

                FileData = FileData.Replace("[Growth2]", Growth2)

                Organism = ""
                If Not IsDBNull(GenInfo.Rows(0)("organism3")) Then
                    Organism = GenInfo.Rows(0)("organism3")
                End If
                FileData = FileData.Replace("[Organism3]", HtmlText(Organism))

                Growth3 = ""
                If Not IsDBNull(GenInfo.Rows(0)("Growth3")) Then
                    Growth3 = GenInfo.Rows(0)("Growth3").ToString().Replace("<", "&#60;").Replace(">", "&#62;")
                End If

                FileData = FileData.Replace("[Growth3]", Growth3)

                Organism = ""
                If Not IsDBNull(GenInfo.Rows(0)("organism4")) Then
                    Organism = GenInfo.Rows(0)("organism4")
                End If
                FileData = FileData.Replace("[Organism4]", HtmlText(Organism))

                Growth4 = ""
                If Not IsDBNull(GenInfo.Rows(0)("Growth4")) Then
                    Growth4 = GenInfo.Rows(0)("Growth4").ToString().Replace("<", "&#60;").Replace(">", "&#62;")
                End If
                FileData = FileData.Replace("[Growth4]", Growth4)

                AntibioticsDet = ""
                SensitivityLegend = ""
                AntiHead = ""

                ' This result drives both the [AntiHead] title and the grid. Both stay empty
                ' strings when no sensitivity rows come back, so the whole section disappears.
                Dim AntiInfo As DataTable = New LabResultBLL().GetAntiBioticResultInCultrureSesitivity(bmcSlno, bmccnt, pdcode)
                If AntiInfo.Rows.Count > 0 Then

                    AntiHead = "ANTIBIOTIC SENSITIVITY"
                    ' The header spans two rows. The first row has Antibiotic, an Organism group
                    ' four columns wide and Min.Zone, repeated for a left and a right half. The
                    ' second row numbers the organism columns 1 to 4 under each group, for 12
                    ' columns in all.
                    AntibioticsDet &= "  <table width='100%' border='1' cellpadding='2' cellspacing='0'><tr>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5' rowspan='2'>"
                    AntibioticsDet &= "<b>Antibiotic</b>"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td colspan='4' align='center' style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "<b>Organism</b>"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td rowspan='2' style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "<b>Min.Zone</b>"
                    AntibioticsDet &= "</td>"

                    AntibioticsDet &= "<td rowspan='2' style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "<b>Antibiotic</b>"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td colspan='4' align='center' style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "<b>Organism</b>"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td rowspan='2' style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "<b>Min.Zone</b>"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "</tr>"
                    AntibioticsDet &= "<tr>"

                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "1"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "2"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "3"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "4"
                    AntibioticsDet &= "</td>"

                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "1"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "2"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "3"
                    AntibioticsDet &= "</td>"
                    AntibioticsDet &= "<td style='background-color: #e5e5e5'>"
                    AntibioticsDet &= "4"
                    AntibioticsDet &= "</td>"
                    ' The tbody opened here, and the table itself, are closed only by the legend
                    ' row built after the loop.
                    AntibioticsDet &= "</tr><tbody>"
                    ' Step 2 puts two antibiotics on each table row: index RowCount on the left
                    ' and RowCount+1 on the right. With 5 antibiotics the loop runs for 0, 2 and
                    ' 4, giving three table rows.
                    For RowCount As Integer = 0 To (AntiInfo.Rows.Count - 1) Step 2
                        AntibioticsDet &= "<tr>"
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(AntiInfo.Rows(RowCount)("ANC_DESC")) & "</td>"
                        ' A sensitivity stored as "0" prints as an empty cell. Any other value is
                        ' encoded and shown. MRC_SEN1 to MRC_SEN4 fall under organism headers 1 to
                        ' 4, in the same order on both halves.
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount)("MRC_SEN1") = "0", "", AntiInfo.Rows(RowCount)("MRC_SEN1"))) & "</td>"
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount)("MRC_SEN2") = "0", "", AntiInfo.Rows(RowCount)("MRC_SEN2"))) & "</td>"
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount)("MRC_SEN3") = "0", "", AntiInfo.Rows(RowCount)("MRC_SEN3"))) & "</td>"
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount)("MRC_SEN4") = "0", "", AntiInfo.Rows(RowCount)("MRC_SEN4"))) & "</td>"
                        AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(AntiInfo.Rows(RowCount)("ANC_MINIMUM")) & "</td>"
                        ' With an odd count the last table row has no partner. Its right half is
                        ' padded with six blank cells, so every row keeps 12 cells and the columns
                        ' stay aligned.
                        If (RowCount + 1) < AntiInfo.Rows.Count Then
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(AntiInfo.Rows(RowCount + 1)("ANC_DESC")) & "</td>"
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount + 1)("MRC_SEN1") = "0", "", AntiInfo.Rows(RowCount + 1)("MRC_SEN1"))) & "</td>"
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount + 1)("MRC_SEN2") = "0", "", AntiInfo.Rows(RowCount + 1)("MRC_SEN2"))) & "</td>"
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount + 1)("MRC_SEN3") = "0", "", AntiInfo.Rows(RowCount + 1)("MRC_SEN3"))) & "</td>"
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(If(AntiInfo.Rows(RowCount + 1)("MRC_SEN4") = "0", "", AntiInfo.Rows(RowCount + 1)("MRC_SEN4"))) & "</td>"
                            AntibioticsDet = AntibioticsDet & "<td>" & HtmlText(AntiInfo.Rows(RowCount + 1)("ANC_MINIMUM")) & "</td>"
                        Else
                            AntibioticsDet &= "<td>&nbsp;</td>"
                            AntibioticsDet &= "<td>&nbsp;</td>"
                            AntibioticsDet &= "<td>&nbsp;</td>"
                            AntibioticsDet &= "<td>&nbsp;</td>"
                            AntibioticsDet &= "<td>&nbsp;</td>"
                            AntibioticsDet &= "<td>&nbsp;</td>"
                        End If

                        AntibioticsDet &= "</tr>"
                    Next


                    ' The legend also closes the tbody and table opened above, which is why the
                    ' grid and the legend are concatenated into one placeholder. colspan 12
                    ' matches the two six-cell halves.
                    SensitivityLegend &= "<tr><td colspan='12'><b>Sensitivity Code:</b>&nbsp;&nbsp;&nbsp;<b>S=Sensitive</b>&nbsp;&nbsp;<b>MS=Moderately Sensitive</b>&nbsp;&nbsp;<b>R=Resistant</b></td></tr></tbody></table>"

                End If
                FileData = FileData.Replace("[AntiHead]", AntiHead)
                FileData = FileData.Replace("[AntibioticRanges]", AntibioticsDet + SensitivityLegend)

                Dim Cmnts As String
                Cmnts = ""
                ' The opinion text fills [Comments], encoded; a DBNull opinion leaves the comments
                ' area empty.
                If Not IsDBNull(GenInfo.Rows(0)("MRC_OPINION")) Then
                    Cmnts = GenInfo.Rows(0)("MRC_OPINION")
                Else
                    Cmnts = ""
                End If
                FileData = FileData.Replace("[Comments]", HtmlText(Cmnts))
                Dim LabTech As String
                Dim LabTechNames As String
                Dim LabTechQualification As String
                Dim Desig As String
                Dim Signaturelist As DataTable
                Dim LabTechList As DataTable
                Dim NewDrSignature As String
                NewDrSignature = ""
                LabTechQualification = ""

                LabTech = ""
                LabTechNames = ""
                Desig = ""


                ' Both lookup tables are loaded once, before the loop. Technician details are
                ' matched on LT_CODE and signature rows on DO_CODE, both against the same
                ' technician code.
                Signaturelist = New LabResultBLL().GetLabTechnicianSignatures("L")
                LabTechList = New LabResultBLL().GetLabTechnician("", "")
                Dim findrow() As DataRow
                Dim findrow2() As DataRow

                ' For each distinct technician code, the signature image (if one is stored) goes
                ' first, then the name and a line break. LabTechNames gathers the names alone. The
                ' qualification and designation come from the last matched technician.
                For i As Integer = 0 To (UniqueLTCcode.Rows.Count - 1)
                    If Not (IsNothing(LabTechList)) Then
                        ' Select builds a filter expression from the code. Only the first matching
                        ' row is used when several share a code.
                        findrow = LabTechList.Select("[LT_CODE]='" & UniqueLTCcode.Rows(i)("LT_CODE").ToString() & "'")
                        If Not (IsNothing(findrow)) AndAlso (findrow.Count > 0) Then
                            LabTech = HtmlText(findrow(0)("LTC_DESC"))
                            LabTechQualification = HtmlText(findrow(0)("LTC_QUALIFICATION"))
                            Desig = HtmlText(findrow(0)("LTC_DESG"))
                            If Not IsNothing(Signaturelist) AndAlso Signaturelist.Rows.Count > 0 Then
                                findrow2 = Signaturelist.Select("[DO_CODE]='" & UniqueLTCcode.Rows(i)("LT_CODE").ToString() & "'")
                                If Not (IsNothing(findrow2)) AndAlso (findrow2.Count > 0) Then
                                    Dim bytes As Byte()
                                    ' The SIG bytes are cast directly to a byte array and embedded
                                    ' as a PNG data URI, so the image travels inside the HTML with
                                    ' no separate file. A height of 50 fixes its printed size.
                                    bytes = DirectCast(findrow2(0)("SIG"), Byte())

                                    Dim base64String As String
                                    Dim ms As System.IO.MemoryStream
                                    ms = New System.IO.MemoryStream(bytes)


                                    base64String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray(), 0, ms.ToArray().Length)
                                    NewDrSignature &= "<img src='" & base64String & "'  height='50' /> <br/>"
                                End If
                            End If
                            ' The name line is added whether or not a signature image was found,
                            ' so every matched technician appears in the signature block.
                            NewDrSignature &= "" & LabTech & " <br/>"
                            ' The separator goes only between names. For example, technicians A
                            ' and B give 'A <br/>B', with no leading break.
                            LabTechNames &= If(LabTechNames.Length > 0, " <br/>", "") & LabTech
                        End If
                    End If
                Next

                ' The signature images are kept only when the user's menu data has a SIGNATURE
                ' entry. Otherwise, or when the menu table is missing or has no rows, the text
                ' becomes the matched technicians' names alone.
                Dim UserMenu As DataTable = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(UserMenu) Then
                    If UserMenu.Rows.Count > 0 Then
                        If UserMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count > 0 Then

                        Else
                            NewDrSignature = LabTechNames

                        End If
                    Else
                        NewDrSignature = LabTechNames
                    End If

                Else
                    NewDrSignature = LabTechNames
                End If


                ' [LabTechQualification] and [LabTechDesig] get one value each, even when several
                ' names are listed. They stay empty when no technician code matched.
                FileData = FileData.Replace("[LabTechnician]", NewDrSignature.ToString())
                FileData = FileData.Replace("[LabTechQualification]", LabTechQualification.ToString())
                FileData = FileData.Replace("[LabTechDesig]", Desig.ToString())

            Else
                ' With no general-info rows, each of the tokens the other branch fills is blanked
                ' here, so no bracketed text reaches the printout. A token added to one branch has
                ' to be added to the other to keep that true.
                FileData = FileData.Replace("[TestGroup]", "")
                FileData = FileData.Replace("[EsCliDetails]", "")
                FileData = FileData.Replace("[ProDiagnosis]", "")
                FileData = FileData.Replace("[Antibiotics]", "")
                FileData = FileData.Replace("[Specimen]", "")
                FileData = FileData.Replace("[DateCollection]", "")
                FileData = FileData.Replace("[Site]", "")
                FileData = FileData.Replace("[Test]", "")
                FileData = FileData.Replace("[CentralLine]", "")
                FileData = FileData.Replace("[NosInfection]", "")
                FileData = FileData.Replace("[ColDateTime]", "")
                FileData = FileData.Replace("[SigMedOfficer]", "")
                FileData = FileData.Replace("[Organism1]", "")
                FileData = FileData.Replace("[Growth1]", "")
                FileData = FileData.Replace("[Organism2]", "")
                FileData = FileData.Replace("[Growth2]", "")
                FileData = FileData.Replace("[Organism3]", "")
                FileData = FileData.Replace("[Growth3]", "")
                FileData = FileData.Replace("[Organism4]", "")
                FileData = FileData.Replace("[Growth4]", "")
                FileData = FileData.Replace("[AntibioticRanges]", "")
                FileData = FileData.Replace("[Comments]", "")
                FileData = FileData.Replace("[Smear]", "")
                FileData = FileData.Replace("[AntiHead]", "")
                FileData = FileData.Replace("[LabTechnician]", "")
                FileData = FileData.Replace("[LabTechQualification]", "")
                FileData = FileData.Replace("[LabTechDesig]", "")
            End If

        Catch ex As Exception

            ' Because FileData is ByRef, the replacements made before the failure stay in it, so
            ' the caller may get a partly filled template. The user sees a generic message, and
            ' the exception details go to the log file.
            objGen.RunScript(Me, "ShowError('Error','Error on load Culture Result ');", True)
            objGen.AddToLogFile("ResultPrintPreview.aspx > DrawCultureResultTest()", ex, "", "")
        End Try
    End Sub 'Culture

    ''' <summary>
    ''' Used for database values: Nothing and DBNull give an empty string, so a missing value prints
    ''' blank. Anything else is converted with ToString and HTML-encoded; for example, 'A &amp; B'
    ''' becomes 'A &amp;amp; B'.
    ''' </summary>
    Private Function HtmlText(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return HttpUtility.HtmlEncode(value.ToString())
    End Function


End Class
