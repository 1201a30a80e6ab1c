' Fills the culture-and-sensitivity section of a combined lab result print preview, as part of the
' LabResult_ResultPrintPreview page class. The single method gets general culture data, prescribed
' antibiotics, sensitivity rows, technician records, signature images and the user's menu rights
' through the domain BLL classes. It then swaps the bracketed placeholders in the HTML section
' template FileData for encoded values. The filled section is placed into FileDataCombined at its
' [Result] marker, so callers pass both templates by reference and read them back afterwards. When
' no general data comes back the placeholders are blanked instead, and any exception is shown in
' the browser and logged.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html


Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Globalization.DateTimeFormatInfo
Imports System.Globalization
Imports System.Configuration

Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Works only through the two ByRef strings: FileData is the per-section HTML template whose
    ''' placeholders are replaced step by step, and FileDataCombined is the outer report that
    ''' receives the finished section. Every Replace call swaps all occurrences of its placeholder,
    ''' so a marker that appears twice in the template is filled twice with the same value.
    ''' </summary>
    Private Sub DrawCultureResultTestCombined(bmcSlno As String, bmccnt As String, mastpdcode As String, pdcode As String, ByRef FileData As String, ByRef FileDataCombined As String)
        Dim gnfn As New GenFunction
        Dim BllLab As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim GenData As DataTable
        Dim AntibioticsData As DataTable

        Try

            ' Both lookups pass the same slip number, count and test code with the flag "P".
            ' GenData supplies every header field and the technician codes, while AntibioticsData
            ' feeds only the [Antibiotics] table.
            GenData = BllLab.GetCultureAndSencitivityGenInfoLoad(bmcSlno, bmccnt, pdcode, "P")
            AntibioticsData = BllLab.GetAntibioticsForResult(bmcSlno, bmccnt, pdcode, "P")
            If GenData.Rows.Count > 0 Then
                Dim view As DataView = New DataView(GenData)
                ' Takes the distinct LT_CODE values across all GenData rows, so each technician
                ' appears once in the signature block even if several rows name them. Every other
                ' field below is read from row 0 alone.
                Dim distinctValues As DataTable = view.ToTable(True, "LT_CODE")

                Dim TestGroup As String = ""
                ' TSC_CHECKED equal to "P" wins over the printed state, so a provisional result
                ' never gets the duplicate suffix. The suffix is added only when TSC_PRINTED is
                ' "Y", PrintStat is "D" and the ShowDuplicate setting equals 1. In every other
                ' case the plain group name is used.
                If GenData.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGroup = GenData.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf GenData.Rows(0)("TSC_PRINTED") = "Y" Then
                    If PrintStat = "D" Then
                        Dim ShowDuplicate As Integer
                        ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(ShowDuplicate) Then
                            ShowDuplicate = 0
                        End If

                        If ShowDuplicate = 1 Then
                            TestGroup = GenData.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            TestGroup = GenData.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGroup = GenData.Rows(0)("TESTGROUPNAME")
                    End If
                Else
                    TestGroup = GenData.Rows(0)("TESTGROUPNAME")
                End If
                ' Values are HTML-encoded before insertion because FileData is markup, so text
                ' such as "<5" in a name shows as text instead of breaking the layout.
                FileData = FileData.Replace("[TestGroup]", HttpUtility.HtmlEncode(TestGroup))

                Dim EsCliDet As String
                EsCliDet = ""
                ' A null CLINICAL_DETL becomes an empty string, because putting DBNull straight
                ' into a String would fail; the same null-to-empty pattern repeats for the fields
                ' below.
                If IsDBNull(GenData.Rows(0)("CLINICAL_DETL")) Then
                    EsCliDet = ""
                Else
                    EsCliDet = GenData.Rows(0)("CLINICAL_DETL")
                End If
                FileData = FileData.Replace("[EsCliDetails]", HttpUtility.HtmlEncode(EsCliDet))

                Dim ProDiagnosis As String
                ProDiagnosis = ""
                If IsDBNull(GenData.Rows(0)("MRC_DIAGNOSIS")) Then
                    ProDiagnosis = ""
                Else
                    ProDiagnosis = GenData.Rows(0)("MRC_DIAGNOSIS")
                End If
                FileData = FileData.Replace("[ProDiagnosis]", HttpUtility.HtmlEncode(ProDiagnosis))

                Dim Antibiotics As String
                Antibiotics = ("")
                ' The antibiotics table, with a shaded header row and one encoded row per
                ' antibiotic, is built only when rows exist. With none, [Antibiotics] is replaced
                ' by an empty string and no table appears.
                If AntibioticsData.Rows.Count > 0 Then
                    Antibiotics = Antibiotics & "<table   style='width:100%;'><tr>"
                    Antibiotics = Antibiotics & "<th  style='background-color: #e5e5e5' ><b>Name</b></th>"
                    Antibiotics = Antibiotics & "<th style='background-color: #e5e5e5' ><b>Doze</b></th>"
                    Antibiotics = Antibiotics & "<th style='background-color: #e5e5e5'  ><b>Duration</b></th></tr>"
                    For Each row As DataRow In AntibioticsData.Rows
                        Antibiotics = Antibiotics & "<tr>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("AntbioticsName"))) & "</td>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("Doze"))) & "</td>"
                        Antibiotics = Antibiotics & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(row.Item("Duration"))) & "</td>"
                        Antibiotics = Antibiotics & "</tr>"
                    Next
                    Antibiotics = Antibiotics & "</table>"
                End If
                ' This value is not encoded again here, since it already holds table markup whose
                ' cell text was encoded one cell at a time.
                FileData = FileData.Replace("[Antibiotics]", Antibiotics)

                Dim SpecimentName As String
                SpecimentName = ("")
                If IsDBNull(GenData.Rows(0)("SMC_DESC")) Then
                    SpecimentName = ""
                Else
                    SpecimentName = GenData.Rows(0)("SMC_DESC")
                End If
                FileData = FileData.Replace("[Specimen]", HttpUtility.HtmlEncode(SpecimentName))

                Dim DateCollection As String
                DateCollection = ("")
                ' The collection date is formatted with the invariant culture in a 12-hour layout,
                ' so a collection at 14:05:09 prints its time as 02:05:09 PM whatever the server's
                ' regional settings are.
                If IsDBNull(GenData.Rows(0)("MRD_COLLDATE")) Or IsNothing(GenData.Rows(0)("MRD_COLLDATE")) Then
                    DateCollection = ""
                Else
                    DateCollection = CDate(GenData.Rows(0)("MRD_COLLDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                End If
                FileData = FileData.Replace("[DateCollection]", DateCollection)

                Dim Site As String
                Site = ("")
                If IsDBNull(GenData.Rows(0)("MRC_SITE")) Then
                    Site = ""
                Else
                    Site = GenData.Rows(0)("MRC_SITE")
                End If
                FileData = FileData.Replace("[Site]", HttpUtility.HtmlEncode(Site))

                Dim Test As String
                Test = ("")
                If IsDBNull(GenData.Rows(0)("PDC_DESC")) Then
                    Test = ""
                Else
                    Test = GenData.Rows(0)("PDC_DESC")
                End If
                FileData = FileData.Replace("[Test]", HttpUtility.HtmlEncode(Test))

                Dim CentralLine As String
                CentralLine = ("")
                ' Only the exact value "Y" prints Yes; any other stored value prints No.
                ' NOSOCOMIAL below follows the same rule.
                If GenData.Rows(0)("CENTRALLINE") = "Y" Then
                    CentralLine = "Yes"
                Else
                    CentralLine = "No"
                End If
                FileData = FileData.Replace("[CentralLine]", CentralLine)

                Dim NosInfection As String
                NosInfection = ("")
                If GenData.Rows(0)("NOSOCOMIAL") = "Y" Then
                    NosInfection = "Yes"
                Else
                    NosInfection = "No"
                End If
                FileData = FileData.Replace("[NosInfection]", NosInfection)

                ' This combined section never shows a collection time or a medical officer
                ' signature, so both markers are always cleared.
                FileData = FileData.Replace("[ColDateTime]", "")
                FileData = FileData.Replace("[SigMedOfficer]", "")

                Dim Organism1 As String
                Organism1 = ""
                If IsDBNull(GenData.Rows(0)("Organism1")) Then
                    Organism1 = ""
                Else
                    Organism1 = GenData.Rows(0)("Organism1")
                End If
                FileData = FileData.Replace("[Organism1]", HttpUtility.HtmlEncode(Organism1))

                Dim Growth1 As String
                Growth1 = ""
                ' Growth text is not passed through HtmlEncode; only the angle brackets become
                ' numeric entities, so a growth such as ">100000" is inserted as "&#62;100000" and
                ' shows its sign. Growth2 to Growth4 repeat this handling.
                If Not IsDBNull(GenData.Rows(0)("Growth1")) Then
                    Growth1 = GenData.Rows(0)("Growth1").ToString.Replace("<", "&#60;").Replace(">", "&#62;")
                End If
                FileData = FileData.Replace("[Growth1]", Growth1)

                Dim Organism2 As String
                Organism2 = ""
                ' Organism2 to Organism4 follow the Organism1 rule: a null value is left as an
                ' empty string and anything else is HTML-encoded when inserted.
                If Not IsDBNull(GenData.Rows(0)("organism2")) Then
                    Organism2 = GenData.Rows(0)("organism2")
                End If
                FileData = FileData.Replace("[Organism2]", HttpUtility.HtmlEncode(Organism2))

                Dim Growth2 As String
                Growth2 = ""
                If Not IsDBNull(GenData.Rows(0)("Growth2")) Then
                    Growth2 = GenData.Rows(0)("Growth2").ToString.Replace("<", "&#60;").Replace(">", "&#62;")
                End If

                FileData = FileData.Replace("[Growth2]", Growth2)

                Dim Organism3 As String
                Organism3 = ""
                If Not IsDBNull(GenData.Rows(0)("organism3")) Then
                    Organism3 = GenData.Rows(0)("organism3")
                End If
                FileData = FileData.Replace("[Organism3]", HttpUtility.HtmlEncode(Organism3))

                Dim Growth3 As String
                Growth3 = ""
                If Not IsDBNull(GenData.Rows(0)("Growth3")) Then
                    Growth3 = GenData.Rows(0)("Growth3").ToString.Replace("<", "&#60;").Replace(">", "&#62;")
                End If
                FileData = FileData.Replace("[Growth3]", Growth3)

                Dim Organism4 As String
                Organism4 = ""
                If Not IsDBNull(GenData.Rows(0)("organism4")) Then
                    Organism4 = GenData.Rows(0)("organism4")
                End If
                FileData = FileData.Replace("[Organism4]", HttpUtility.HtmlEncode(Organism4))

                Dim Growth4 As String
                Growth4 = ""
                If Not IsDBNull(GenData.Rows(0)("Growth4")) Then
                    Growth4 = GenData.Rows(0)("Growth4").ToString.Replace("<", "&#60;").Replace(">", "&#62;")
                End If
                FileData = FileData.Replace("[Growth4]", Growth4)

                Dim AntibioticRanges As String
                AntibioticRanges = ""
                ' Sensitivity rows come from a separate query keyed by slip number, count and test
                ' code only, with no flag argument.
                Dim SencitivitiiesList1 As DataTable = (New Cylaza.Mediware.CAS.Domain.LabResultBLL).GetAntiBioticResultInCultrureSesitivity(bmcSlno, bmccnt, pdcode)

                If SencitivitiiesList1.Rows.Count > 0 Then
                    ' Two sensitivity rows share one table row, so the loop steps by two and each
                    ' <tr> gets twelve cells: name, four sensitivity values and minimum for each
                    ' of the two rows. With three rows, Row=0 prints rows 0 and 1, and Row=2
                    ' prints row 2 followed by six &nbsp; cells so the table keeps its column
                    ' count.
                    For Row As Integer = 0 To SencitivitiiesList1.Rows.Count - 1 Step +2

                        AntibioticRanges = AntibioticRanges & "<tr>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("ANC_DESC"))) & "</td>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("MRC_SEN1"))) & "</td>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("MRC_SEN2"))) & "</td>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("MRC_SEN3"))) & "</td>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("MRC_SEN4"))) & "</td>"
                        AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row)("ANC_MINIMUM"))) & "</td>"
                        ' This check stops the read of Row + 1 past the end when the row count is
                        ' odd.
                        If Row + 1 < SencitivitiiesList1.Rows.Count Then
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("ANC_DESC"))) & "</td>"
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("MRC_SEN1"))) & "</td>"
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("MRC_SEN2"))) & "</td>"
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("MRC_SEN3"))) & "</td>"
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("MRC_SEN4"))) & "</td>"
                            AntibioticRanges = AntibioticRanges & "<td>" & HttpUtility.HtmlEncode(Convert.ToString(SencitivitiiesList1.Rows(Row + 1)("ANC_MINIMUM"))) & "</td>"
                        Else
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                            AntibioticRanges = AntibioticRanges & "<td>&nbsp;</td>"
                        End If
                        AntibioticRanges = AntibioticRanges & "</tr>"
                    Next
                End If
                ' AntibioticRanges holds only <tr> rows, so the template must provide the
                ' surrounding table and its headings. With no sensitivity rows the marker becomes
                ' empty.
                FileData = FileData.Replace("[AntibioticRanges]", AntibioticRanges)
                ' The smear block and the sensitivity heading belong to the single report.
                FileData = FileData.Replace("[Smear]", "").Replace("[AntiHead]", "")

                Dim Comments As String
                Comments = ""
                ' The opinion text fills [Comments], with null treated as empty.
                If Not IsDBNull(GenData.Rows(0)("MRC_OPINION")) Then
                    Comments = GenData.Rows(0)("MRC_OPINION")
                Else
                    Comments = ""
                End If
                FileData = FileData.Replace("[Comments]", HttpUtility.HtmlEncode(Comments))

                Dim SignData As DataTable
                Dim LabTechData As DataTable
                ' The signature table is fetched with the flag "L" and the technician table with
                ' empty filters, then both are searched in memory for each technician code.
                SignData = (New Cylaza.Mediware.CAS.Domain.LabResultBLL).GetLabTechnicianSignatures("L")
                LabTechData = (New Cylaza.Mediware.CAS.Domain.LabResultBLL).GetLabTechnician("", "")

                Dim LabTechSig As String
                LabTechSig = ""

                Dim LabTechName As String
                LabTechName = ""
                Dim LabTechNames As String
                LabTechNames = ""
                Dim LabTechQualification As String
                LabTechQualification = ""

                Dim LabTechDesig As String
                LabTechDesig = ""

                ' Builds two parallel strings for the technicians: LabTechSig holds signature
                ' images plus names, and LabTechNames holds names only, which the menu check below
                ' may use instead. Codes that have no technician record are skipped completely.
                For i As Integer = 0 To distinctValues.Rows.Count - 1
                    If Not IsNothing(LabTechData) Then
                        ' Only the first technician row that matches the code is used.
                        Dim StaffSeldect() As System.Data.DataRow = LabTechData.Select("[LT_CODE]='" + distinctValues.Rows(i)("LT_CODE").ToString + "'")
                        If Not IsNothing(StaffSeldect) Then
                            If StaffSeldect.Count > 0 Then
                                ' Qualification and designation are overwritten for each matched
                                ' technician, so after the loop they hold the values of the last
                                ' one found, not a joined list.
                                LabTechName = StaffSeldect(0)("LTC_DESC")
                                If IsDBNull(StaffSeldect(0)("LTC_QUALIFICATION")) Then
                                    LabTechQualification = ""
                                Else
                                    LabTechQualification = StaffSeldect(0)("LTC_QUALIFICATION").ToString
                                End If
                                If IsDBNull(StaffSeldect(0)("LTC_DESG")) Then
                                    LabTechDesig = ""
                                Else
                                    LabTechDesig = StaffSeldect(0)("LTC_DESG").ToString
                                End If
                                ' A line break parts each technician from the one before.
                                If LabTechNames <> "" Then
                                    LabTechSig = LabTechSig & " <br/>"
                                    LabTechNames = LabTechNames & " <br/>"
                                End If

                                If Not IsNothing(SignData) Then
                                    If SignData.Rows.Count > 0 Then
                                        ' Signatures are matched by DO_CODE against the
                                        ' technician's LT_CODE, and only the first matching row is
                                        ' used. A technician without a signature row still gets
                                        ' their name.
                                        Dim SignSeldect() As System.Data.DataRow = SignData.Select("[DO_CODE]='" + distinctValues.Rows(i)("LT_CODE").ToString + "'")
                                        If Not IsNothing(SignSeldect) Then
                                            If SignSeldect.Count > 0 Then
                                                ' The SIG bytes are base64-encoded into a PNG data
                                                ' URI, so the image is embedded in the HTML and
                                                ' needs no separate request. It is shown 50 pixels
                                                ' high with a line break before the name.
                                                Dim bytes As Byte() = SignSeldect(0)("SIG")
                                                Dim ms As New MemoryStream(bytes)

                                                Dim imageAsString As String = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray, 0, ms.ToArray.Length)

                                                LabTechSig = LabTechSig + "<img src='" + imageAsString + "'  height='50' /> <br/>"
                                            End If
                                        End If

                                    End If
                                End If
                                ' Names are encoded here and not later, because LabTechSig also
                                ' holds the <img> markup that has to stay unencoded. For two
                                ' matched technicians, LabTechNames becomes "NameA <br/>NameB".
                                LabTechSig = LabTechSig & "" & HttpUtility.HtmlEncode(LabTechName) & ""
                                LabTechNames = LabTechNames & HttpUtility.HtmlEncode(LabTechName)

                            End If
                        End If
                    End If
                Next
#Region "MENU"

                Dim dt As DataTable
                ' Signature images stay only if the user's menu rights include the SIGNATURE
                ' entry. Without that entry, or when no menu table or one with no rows comes back,
                ' LabTechSig is replaced with the matched technicians' names alone.
                dt = (New MenuBLL).GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dt) Then
                    If dt.Rows.Count > 0 Then
                        Dim signatureCount As Integer = dt.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count()

                        If signatureCount > 0 Then

                        Else
                            LabTechSig = LabTechNames
                        End If
                    Else
                        LabTechSig = LabTechNames
                    End If
                Else
                    LabTechSig = LabTechNames
                End If
#End Region
                ' LabTechSig goes in unencoded since it contains <img> and <br/> markup. The
                ' qualification and designation on the next lines are plain text and are encoded.
                FileData = FileData.Replace("[LabTechnician]", LabTechSig.ToString)
                FileData = FileData.Replace("[LabTechQualification]", HttpUtility.HtmlEncode(LabTechQualification.ToString))
                FileData = FileData.Replace("[LabTechDesig]", HttpUtility.HtmlEncode(LabTechDesig.ToString))

                ' The finished section is put into the outer report only after every placeholder
                ' above has been replaced, so the combined report never receives a half-filled
                ' section on this path.
                FileDataCombined = FileDataCombined.Replace("[Result]", FileData.ToString)

            Else
                ' With no general culture data, the result and technician placeholders listed here
                ' are blanked. The section is still put into the combined report, so the rest of the
                ' report renders.
                FileData = FileData.Replace("[TestGroup]", "")
                ' This list mirrors the placeholders filled in the branch above, so adding a
                ' placeholder to the template means adding it to both branches, or it stays
                ' visible as literal bracket text.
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
                FileData = FileData.Replace("[LabTechnician]", "")
                FileData = FileData.Replace("[LabTechQualification]", "")
                FileData = FileData.Replace("[LabTechDesig]", "")
                FileData = FileData.Replace("[Smear]", "").Replace("[AntiHead]", "")
                ' The blanked section still replaces [Result], so the combined report never shows
                ' the raw marker when data is missing.
                FileDataCombined = FileDataCombined.Replace("[Result]", FileData.ToString)
            End If

        Catch ex As Exception
            ' On any exception the user sees a generic error through client script and the details
            ' are logged. FileData and FileDataCombined keep whatever replacements were made
            ' before the failure, and [Result] may remain unreplaced.
            gnfn.RunScript(Me, "ShowError('Error','Error on load culture result ');", True)
            gnfn.AddToLogFile("ResultPrintPreview.aspx > DrawCultureResultTest()", ex, "", "")
        End Try
    End Sub

End Class
