#Region " Imports "

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Imports System.Net.Mail
Imports System.Configuration
Imports System.Windows
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml


#End Region

Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region " Cytology "
    ''' <summary>
    ''' Fills a report template for one cytology result. The caller's template string is changed in
    ''' place. Placeholders used are [TestGroup], [TestName], [LabresultData], [LabTechnician],
    ''' [LabTechQualification] and [LabTechDesig]. Errors are logged and shown to the user, never
    ''' rethrown.
    ''' </summary>
    Public Sub DrawCytologyTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String)
        ' objGen is created before the Try so that the Catch block can use it for both logging and
        ' showing the error, even when the very first data call fails.
        Dim objGen As New GenFunction
        Try
            ' Every later step reads this table of result rows for the given bmcslno, bmccnt and
            ' pdcode. If this call throws, or returns Nothing so that the Rows access below
            ' throws, control goes to the Catch before any placeholder has been replaced, and
            ' _FileData reaches the caller unchanged.
            Dim dtSKResult As DataTable = New LabResultBLL().GetCytologyResultPrintingDetails(bmcslno, bmccnt, pdcode)

            ' strResult collects all the markup that finally replaces [LabresultData]. The row
            ' loop appends to it, or the empty-result branch sets it to a single message table.
            Dim strResult As String

            ' Starting from an empty string lets every later step append with the & operator
            ' without checking for Nothing first.
            strResult = ""

            ' With at least one row, the title, findings and technician text are built. With zero
            ' rows, only the "No Result Found" table is produced in the Else branch.
            If dtSKResult.Rows.Count > 0 Then
                ' dtLabTechnician holds the distinct technician codes from the results.
                ' dtTechnician is the technician list those codes are looked up in.
                ' dtAuthenticationInMenuSecurity holds the user's menu rights, which decide
                ' whether signature images are kept.
                Dim dtLabTechnician, dtTechnician, dtAuthenticationInMenuSecurity As DataTable
                ' strLabTechnician builds signature images plus descriptions. strLabs builds the
                ' descriptions alone. strLab is the description of the technician matched in the
                ' current pass. strQualification and strDesig feed their own placeholders.
                Dim strLabTechnician, strLab, strLabs, strQualification, strDesig As String
                ' The DataView is used only as the source for the distinct LT_CODE table. The
                ' result rows themselves are read straight from dtSKResult.
                Dim dv As New DataView(dtSKResult)
                ' Passing True to ToTable returns distinct values, so a technician on several
                ' result rows is listed and signed only once.
                dtLabTechnician = dv.ToTable(True, "LT_CODE")
                ' newline is the current result row in the findings loop. Every flag and free-text
                ' field below is read from it by column name.
                Dim newline As DataRow
                ' i walks the distinct technician codes. j numbers the squamous items and k
                ' numbers the glandular items, and both are reset for each result row.
                Dim i, j, k As Integer
                Dim strTestName As String
                ' newbyte, ms and imageSrc carry one technician's signature from the raw SIG bytes
                ' to the inline image source.
                Dim newbyte() As Byte
                Dim ms As MemoryStream
                Dim imageSrc As String
                ' IdentifyPrintDuplicate is read only in the duplicate-print branch. It decides
                ' whether the "(DUPLICATE)" suffix is added to the title.
                Dim IdentifyPrintDuplicate As Integer

                ' strTestName is replaced by whichever branch below matches, so this empty value
                ' never reaches the template while rows exist.
                strTestName = ""
                ' The title is taken from the first result row only. Precedence is provisional
                ' ("P"), then unverified ("N"), then the printed check. A row that is both
                ' unverified and already printed shows the unverified marker.
                If dtSKResult.Rows(0)("TSC_CHECKED") = "P" Then
                    ' There is no space before the marker. Example: a PGC_DESC of "X" with
                    ' TSC_CHECKED "P" gives the title "X(PROVISIONAL RESULT)".
                    strTestName = dtSKResult.Rows(0)("PGC_DESC") & "(PROVISIONAL RESULT)"
                ElseIf dtSKResult.Rows(0)("TSC_CHECKED") = "N" Then
                    ' This is reached only when TSC_CHECKED is not "P". A row checked as "N" shows
                    ' the unverified marker whether or not it was already printed.
                    strTestName = dtSKResult.Rows(0)("PGC_DESC") & "(UNVERIFIED RESULT)"
                ElseIf dtSKResult.Rows(0)("TSC_PRINTED") = "Y" Then
                    ' The duplicate branch applies only when the result was already printed and
                    ' PrintStat is "D". It takes its name from TESTGROUPNAME, while every other
                    ' branch uses PGC_DESC.
                    If PrintStat = "D" Then
                        ' Only a ShowDuplicate setting of 1 adds the "(DUPLICATE)" suffix. A
                        ' non-numeric setting makes CInt throw, which lands in the Catch below.
                        IdentifyPrintDuplicate = CInt(ConfigurationManager.AppSettings("ShowDuplicate"))
                        If IsNothing(IdentifyPrintDuplicate) Then
                            IdentifyPrintDuplicate = 0
                        End If
                        ' Example: a ShowDuplicate setting of "1" with TESTGROUPNAME "G" gives
                        ' "G(DUPLICATE)". A setting of "0" or "2" gives just "G".
                        If IdentifyPrintDuplicate = 1 Then
                            strTestName = dtSKResult.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            ' Without the setting at 1, a duplicate print still takes its title
                            ' from TESTGROUPNAME, not PGC_DESC. Only the suffix is left off.
                            strTestName = dtSKResult.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        ' An already printed result outside duplicate mode gets the same plain
                        ' PGC_DESC title as a fresh result.
                        strTestName = dtSKResult.Rows(0)("PGC_DESC")
                    End If
                Else
                    ' This is the default title when the row is neither provisional, unverified
                    ' nor already printed.
                    strTestName = dtSKResult.Rows(0)("PGC_DESC")
                End If
                ' [TestGroup] and [TestName] are filled from the first result row, even when there
                ' are several rows.
                _FileData = _FileData.Replace("[TestGroup]", strTestName)
                ' [TestName] comes from PDC_DESC, a different column from the title sources above.
                ' Like every Replace here, it fills every occurrence of the placeholder in the
                ' template.
                _FileData = _FileData.Replace("[TestName]", dtSKResult.Rows(0)("PDC_DESC"))

                ' A single wrapper div encloses all per-row tables, and it is closed only after
                ' the loop ends.
                strResult = strResult & "<div>"

                ' Each result row renders its own complete table block, stacked inside the single
                ' div.
                For Each newline In dtSKResult.Rows

                    strResult = strResult & "<table style='margin-top: 0px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    strResult = strResult & "<tr> "
                    ' The colspan of 2 lets the nested top band use the full width of the outer
                    ' table.
                    strResult = strResult & "<td nowrap colspan='2'>"
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    strResult = strResult & "<tr> "
                    ' The left 70% cell holds a two-column label and value table for clinical
                    ' diagnosis and specimen.
                    strResult = strResult & "<td style='width:70%;'> "
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    strResult = strResult & "<tr> "
                    ' The label cells are nowrap with a small width, so they shrink to the label
                    ' text and leave the rest of the line to the value.
                    strResult = strResult & "       <td nowrap width='5%'>Clinical Diagnosis</td>"
                    ' Free-text fields are HTML-encoded so markup in stored text cannot break the
                    ' report table. The fixed labels and finding texts are written as they are.
                    strResult = strResult & "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(newline("CYC_CLINICAL").ToString) & "</td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "<tr> "
                    ' This empty 10px row puts vertical space between the clinical diagnosis line
                    ' and the specimen line.
                    strResult = strResult & "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "<tr> "
                    strResult = strResult & "       <td nowrap width='1%'>Specimen Received</td>"
                    ' Specimen text is encoded the same way as the clinical diagnosis. A DBNull
                    ' column converts to an empty string through ToString, so the value after the
                    ' colon is simply blank.
                    strResult = strResult & "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(newline("CYC_SPECIMEN").ToString) & "</td>"
                    strResult = strResult & "</tr>"
                    ' These lines close the left label table and its 70% cell before the 30%
                    ' column opens.
                    strResult = strResult & "</table> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "<td style='width:30%;'> "
                    ' The right 30% column holds the adequacy and smear-type lines. The left 70%
                    ' holds clinical diagnosis and specimen.
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' If both adequacy flags are "Y", Satisfactory wins. When neither is set, a
                    ' blank spacer row keeps the right-hand column the same height.
                    If newline("CYC_SPC_ADEQUACY_SAT").ToString.Trim().ToUpper() = "Y" Then
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        ' The rows in the right-hand column use four cells: a narrow indent, the
                        ' underlined text, and two empty fillers. This matches the four-cell
                        ' spacer rows, so all rows line up.
                        strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Satisfactory</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                    ElseIf newline("CYC_SPC_ADEQUACY_UNSAT").ToString.Trim().ToUpper() = "Y" Then
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        ' This branch is reached only when the Satisfactory flag is not "Y", so
                        ' the two adequacy lines never both appear.
                        strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Unsatisfactory</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                    Else
                        strResult = strResult & "<tr> "
                        ' These are four blank 10px cells. They keep the column count and add only
                        ' half the height of a text row.
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                    End If

                    ' Conventional smear wins over liquid based if both are set. Otherwise a
                    ' spacer row is written, as with adequacy above.
                    If newline("CYC_SPC_ADEQUACY_CSMEAR").ToString.Trim().ToUpper() = "Y" Then
                        ' The smear-type line is chosen separately from adequacy, so any
                        ' combination of the two can print, and each has its own spacer fallback.
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Conventional Smear</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                    ElseIf newline("CYC_SPC_ADEQUACY_LBSMEAR").ToString.Trim().ToUpper() = "Y" Then
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        ' This is reached only when the conventional smear flag is not set, so at
                        ' most one smear line prints per row.
                        strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Liquid Based Smear</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                    Else
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                    End If
                    ' This closes the right-hand column, then the top band's row and nested table,
                    ' then the outer cell and the first outer row, in the reverse order they were
                    ' opened.
                    strResult = strResult & "</table> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "</tr> "
                    strResult = strResult & "</table> "
                    strResult = strResult & "</td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "<tr> "
                    ' The second outer row again spans both columns. Its nested table holds the
                    ' side-by-side findings sections.
                    strResult = strResult & "<td nowrap colspan='2'>"
                    ' The second band splits into a 49% column for section I, a 2% gap and a 49%
                    ' column for section II.
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    strResult = strResult & "<tr> "
                    strResult = strResult & "<td style='width:49%;'> "
                    ' The "Microscopic Findings" heading sits in its own small table with blank
                    ' rows above and below, separate from the item table that follows.
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    strResult = strResult & "<tr> "
                    strResult = strResult & "       <td style='height:10px;'></td>"
                    strResult = strResult & "       <td style='height:10px;'></td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "<tr> "
                    ' The heading is always written for every result row, even when no finding
                    ' flag is set and both sections below come out empty.
                    strResult = strResult & "       <td style='height:20px;font-weight:bold;Vertical-align:middle;width:1px;text-align:left;'>Microscopic Findings</td>"
                    strResult = strResult & "       <td style='height:10px;'></td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "<tr> "
                    strResult = strResult & "       <td style='height:10px;'></td>"
                    strResult = strResult & "       <td style='height:10px;'></td>"
                    strResult = strResult & "</tr>"
                    strResult = strResult & "</table>"
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"

                    ' The squamous header depends on the parent flags CYC_ASC, CYC_LSIL, CYC_HSIL
                    ' and CYC_CARCINOMA. The numbered items below test their own sub-flags, so a
                    ' parent flag with no sub-flag prints the header with no items.
                    If newline("CYC_ASC").ToString.Trim().ToUpper() = "Y" Or newline("CYC_LSIL").ToString.Trim().ToUpper() = "Y" Or newline("CYC_HSIL").ToString.Trim().ToUpper() = "Y" Or newline("CYC_CARCINOMA").ToString.Trim().ToUpper() = "Y" Then
                        ' The "I." heading and its sub-heading print once for the block, however
                        ' many items follow.
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='5px'>I.</td>"
                        strResult = strResult & "       <td   style='font-size: 12px;'>Ephithelial cell abnormally</td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        ' The underlined "Squamous Cells" sub-heading follows a spacer row, and a
                        ' second spacer separates it from the first item.
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        strResult = strResult & "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Squamous Cells</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        ' j numbers only the items that are set, so numbering always starts at 1.
                        ' Example: with only ASC-H and HSIL-invasion set, they print as 1 and 2.
                        j = 0
                        ' Flags are compared after Trim and ToUpper, so "y" and " Y" both count. A
                        ' DBNull value converts to an empty string and counts as not set.
                        If newline("CYC_ASC_US").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            ' Unlike every later squamous item, this one has no spacer row before
                            ' it, because the spacer after the sub-heading already gives the gap.
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;A typical Squamous cells of undetermined significance (ASC-US)</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' From here on, each squamous item writes a 10px spacer row and then its
                        ' numbered row, and j is incremented before the number is printed.
                        If newline("CYC_ASC_H").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;A typical Squamous cells cannot exclude HSIL (ASC-H)</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' The low-grade item is keyed on CYC_LSIL_CINI, not on the parent CYC_LSIL
                        ' flag that opened the block.
                        If newline("CYC_LSIL_CINI").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;Low grade Squamous intraephithelial lesion encompassing HPV/mild dy splasia</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' The two high-grade items come from separate sub-flags, so both can print
                        ' with consecutive numbers under one HSIL parent.
                        If newline("CYC_HSIL_ENCOMPASS").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;High grade Squamous intraephithelial lesion encompassing CIS / CIN2 and CIN3</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_HSIL_INVASION").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;High grade Squamous intraephithelial lesion with features suspicious for invasion</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' CYC_CARCINOMA is both a parent flag and its own item. Example: with only
                        ' CYC_CARCINOMA set, the block prints its heading and "1. Squamous cell
                        ' Carcinoma".
                        If newline("CYC_CARCINOMA").ToString.Trim().ToUpper() = "Y" Then
                            j = j + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & j.ToString & ".&nbsp;Squamous cell Carcinoma</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If

                    End If

                    ' The glandular header tests CYC_NOS, CYC_NEOPLAST, CYC_AIS, CYC_ADENO_CARCI
                    ' and CYC_NEOPLASM. Its items test separate sub-flags, except CYC_AIS and
                    ' CYC_NEOPLASM, which drive both the header and their item.
                    If newline("CYC_NOS").ToString.Trim().ToUpper() = "Y" Or newline("CYC_NEOPLAST").ToString.Trim().ToUpper() = "Y" Or newline("CYC_AIS").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ADENO_CARCI").ToString.Trim().ToUpper() = "Y" Or newline("CYC_NEOPLASM").ToString.Trim().ToUpper() = "Y" Then
                        ' This spacer separates the glandular block from the squamous block. When
                        ' the squamous block is absent, it is the first row of the table.
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        strResult = strResult & "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Glandular Cells</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        ' k restarts at 1 for each result row, independent of the squamous
                        ' numbering.
                        k = 0
                        ' As with ASC-US, the first glandular item has no spacer of its own.
                        ' Example: with only CYC_NOS_GLANDULAR and CYC_AIS set, they print as 1
                        ' and 2.
                        If newline("CYC_NOS_ENDOCERVICAL").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;A typical NOS - Endocervical</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_NOS_ENDOMETRIAL").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;A typical NOS - Endometrial</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_NOS_GLANDULAR").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;A typical NOS - Glandular</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' The neoplastic items are keyed on their _CERVICAL and _GLANDULAR
                        ' sub-flags, not on the CYC_NEOPLAST parent.
                        If newline("CYC_NEOPLAST_CERVICAL").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;A typical Fav or Neoplastic - Endocervical</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_NEOPLAST_GLANDULAR").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;A typical Fav or Neoplastic - Glandular</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' Because CYC_AIS both opens the block and prints this item, setting it
                        ' alone yields the heading and one item numbered 1.
                        If newline("CYC_AIS").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;Endocervical Adenocarcinoma in Silu (AIS)</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' The adenocarcinoma items read three sub-flags of CYC_ADENO_CARCI, so the
                        ' parent flag alone prints only the heading.
                        If newline("CYC_ADENO_CARCI_CERVICAL").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;Adenocarcinoma - Endocervical</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ADENO_CARCI_METRIAL").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;Adenocarcinoma - Endometrial</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ADENO_CARCI_OTHER").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;Adenocarcinoma - Other</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' This is the last glandular item. With every glandular sub-flag set, k
                        ' reaches 10 here.
                        If newline("CYC_NEOPLASM").ToString.Trim().ToUpper() = "Y" Then
                            k = k + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & k.ToString & ".&nbsp;Other Malignant Neoplasm</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If

                    End If

                    strResult = strResult & "</table> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "<td style='width:2%;'> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "<td style='width:49%;'> "
                    ' Section II and the Categorical Diagnosis share this right-hand table, so
                    ' both stack in the same 49% column.
                    strResult = strResult & "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    ' These three flags are worked out before any markup is written, so each
                    ' subsection header is printed only when at least one of its items will
                    ' follow.
                    Dim ifgotnegativetopmostresult, ifgotnegativeinflammateresult, ifgotnegativetodiagnosis As Boolean
                    ' In Visual Basic, a variable declared in a loop body without an initializer
                    ' keeps its value from the previous pass. These explicit False assignments are
                    ' what stop one row's flags carrying into the next row.
                    ifgotnegativetopmostresult = False
                    ifgotnegativeinflammateresult = False
                    ifgotnegativetodiagnosis = False
                    Dim cntl As Integer
                    ' cntl numbers the organism items. It is reset before the reactive-change and
                    ' diagnosis lists, so each list starts at 1.
                    cntl = 0
                    ' Any of the five organism flags marks the organism subsection as having
                    ' content.
                    If newline("CYC_ORG_TRICHOMONAS").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ORG_CANDIDA").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ORG_ACTINOMYCES").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ORG_FLORA").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ORG_HERPES").ToString.Trim().ToUpper() = "Y" Then
                        ifgotnegativetopmostresult = True
                    End If
                    ' Any of the five reactive-change flags marks the "Other non-neoplastic
                    ' findings" subsection as having content.
                    If newline("CYC_INFLAMATION").ToString.Trim().ToUpper() = "Y" Or newline("CYC_RADIATION").ToString.Trim().ToUpper() = "Y" Or newline("CYC_IUCD").ToString.Trim().ToUpper() = "Y" Or newline("CYC_ATROPHY").ToString.Trim().ToUpper() = "Y" Or newline("CYC_HYSTERECTOMY").ToString.Trim().ToUpper() = "Y" Then
                        ifgotnegativeinflammateresult = True
                    End If
                    ' Any of the three diagnosis flags makes the Categorical Diagnosis block
                    ' print.
                    If newline("CYC_CAT_DIAGNOSIS").ToString.Trim().ToUpper() = "Y" Or newline("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim().ToUpper() = "Y" Or newline("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim().ToUpper() = "Y" Then
                        ifgotnegativetodiagnosis = True
                    End If
                    ' Section II appears when any organism or reactive-change flag is set. The
                    ' Organisms heading is added only when an organism flag is set, but the
                    ' organism items are always checked inside this block.
                    If ifgotnegativetopmostresult = True Or ifgotnegativeinflammateresult = True Then
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        ' The "II." heading spans two cells and is written once, whichever of the
                        ' two subsections triggered it.
                        strResult = strResult & "       <td  colspan='2' style='font-size: 12px;'>II.&nbsp;Negative for intraephithelial lesion or malignancy</td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        If ifgotnegativetopmostresult = True Then
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Organisms</span></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' Organism items are numbered with cntl in flag order. Example: with only
                        ' Candida and Herpes set, they print as 1 and 2.
                        If newline("CYC_ORG_TRICHOMONAS").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & cntl.ToString & ".&nbsp;Organisms consistent with Trichomonas Vaginals</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ORG_CANDIDA").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & cntl.ToString & ".&nbsp;Fungal organism morphologically consistent with Candida</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ORG_ACTINOMYCES").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & cntl.ToString & ".&nbsp;Bacteria morphologically consistent with Actinomyces</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ORG_FLORA").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & cntl.ToString & ".&nbsp;Shift in flora suggestive bacterial vaginosis</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_ORG_HERPES").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td colspan='2' style=''>" & cntl.ToString & ".&nbsp;Cell changes consistent with Herpes Simplex Virus</td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        ' This block writes the underlined subsection heading and an indented
                        ' "Reactive cellular associated with" lead-in line, then the numbered
                        ' reasons.
                        If ifgotnegativeinflammateresult = True Then
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Other non-neoplastic findings</span></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>&nbsp;&nbsp;&nbsp;Reactive cellular associated with, </span></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                            ' Reset so the reactive-change list starts at 1, whatever the organism
                            ' count was.
                            cntl = 0
                            ' Reactive-change items are indented with non-breaking spaces inside a
                            ' single cell, rather than spanning two cells like the organism items.
                            ' This sets them visually under the lead-in line.
                            If newline("CYC_INFLAMATION").ToString.Trim().ToUpper() = "Y" Then
                                cntl = cntl + 1
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "</tr>"
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td nowrap width='2px'></td>"
                                strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Inflammation</td>"
                                strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                strResult = strResult & "       <td style=''></td>"
                                strResult = strResult & "</tr>"
                            End If
                            If newline("CYC_RADIATION").ToString.Trim().ToUpper() = "Y" Then
                                cntl = cntl + 1
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "</tr>"
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td nowrap width='2px'></td>"
                                strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Radiation</td>"
                                strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                strResult = strResult & "       <td style=''></td>"
                                strResult = strResult & "</tr>"
                            End If
                            If newline("CYC_IUCD").ToString.Trim().ToUpper() = "Y" Then
                                cntl = cntl + 1
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "</tr>"
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td nowrap width='2px'></td>"
                                strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;IUCD</td>"
                                strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                strResult = strResult & "       <td style=''></td>"
                                strResult = strResult & "</tr>"
                            End If
                            If newline("CYC_ATROPHY").ToString.Trim().ToUpper() = "Y" Then
                                cntl = cntl + 1
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "</tr>"
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td nowrap width='2px'></td>"
                                strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Atrophy</td>"
                                strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                strResult = strResult & "       <td style=''></td>"
                                strResult = strResult & "</tr>"
                            End If
                            ' This is the last reactive-change item. With all five flags set, it
                            ' prints as number 5.
                            If newline("CYC_HYSTERECTOMY").ToString.Trim().ToUpper() = "Y" Then
                                cntl = cntl + 1
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "       <td style='height:10px;'></td>"
                                strResult = strResult & "</tr>"
                                strResult = strResult & "<tr> "
                                strResult = strResult & "       <td nowrap width='2px'></td>"
                                strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Glandular Cells Status Post - Hysterectomy</td>"
                                strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                strResult = strResult & "       <td style=''></td>"
                                strResult = strResult & "</tr>"
                            End If
                        End If
                    End If
                    ' Categorical Diagnosis stands apart from section II, so a row whose only
                    ' findings are the CYC_CAT_DIAGNOSIS flags still prints its diagnosis.
                    If ifgotnegativetodiagnosis = True Then
                        ' The Categorical Diagnosis heading follows the same
                        ' spacer-then-underlined-heading pattern as the other subsections.
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "       <td style='height:10px;'></td>"
                        strResult = strResult & "</tr>"
                        strResult = strResult & "<tr> "
                        strResult = strResult & "       <td nowrap width='2px'></td>"
                        strResult = strResult & "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Categorical Diagnosis</span></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "       <td style=''></td>"
                        strResult = strResult & "</tr>"
                        ' Reset so the diagnosis list starts at 1.
                        cntl = 0
                        ' Diagnosis items carry a smaller indent than the reactive-change items.
                        ' Example: with only the ECA and OTHER flags set, they print as 1 and 2.
                        If newline("CYC_CAT_DIAGNOSIS").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Negative for intraepithelial Lesion or Malignancy</td>"
                            strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Epithelial Cell Abnormality</td>"
                            strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                        If newline("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim().ToUpper() = "Y" Then
                            cntl = cntl + 1
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "       <td style='height:10px;'></td>"
                            strResult = strResult & "</tr>"
                            strResult = strResult & "<tr> "
                            strResult = strResult & "       <td nowrap width='2px'></td>"
                            strResult = strResult & "       <td style=''>&nbsp;&nbsp;&nbsp;" & cntl.ToString & ".&nbsp;Other</td>"
                            strResult = strResult & "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                            strResult = strResult & "       <td style=''></td>"
                            strResult = strResult & "</tr>"
                        End If
                    End If
                    ' This closes the section II table and its cell, the findings row and band
                    ' table, and then the outer cell and the second outer row.
                    strResult = strResult & "</table> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "</tr>"
                    strResult = strResult & "</table> "
                    strResult = strResult & "</td> "
                    strResult = strResult & "</tr> "

                    strResult = strResult & "<tr> "
                    ' This is the spacer row between the findings band and the recommendation
                    ' line.
                    strResult = strResult & "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    strResult = strResult & "</tr>"

                    strResult = strResult & "<tr> "
                    ' The recommendation spans both columns and is printed for every row, even
                    ' when it is empty.
                    strResult = strResult & "       <td  colspan='2'  style='font-size: 12px;'>Interpretation / Recommendation&nbsp;:&nbsp;&nbsp;&nbsp;" & System.Web.HttpUtility.HtmlEncode(newline("CYC_RECOMMEND").ToString) & "</td>"
                    ' Closing the outer table here ends this result row's block. The next row
                    ' opens a fresh table inside the same div.
                    strResult = strResult & "</tr>"
                    strResult = strResult & "</table>"
                Next

                ' The div is closed once, after all result rows, because it was opened once before
                ' the loop.
                strResult = strResult & "</div>"
                ' TechnicianSigndtData holds the signature rows that are searched by code for each
                ' technician below.
                Dim TechnicianSigndtData As DataTable
                ' The signature and technician tables are loaded once and filtered per technician
                ' in memory, rather than queried per code.
                TechnicianSigndtData = New LabResultBLL().GetLabTechnicianSignatures("L"c)
                ' dtTechnician supplies the description, qualification and designation for each
                ' LT_CODE found in the results.
                dtTechnician = New LabResultBLL().GetLabTechnician("", "")
                ' All five strings start empty. When no technician matches, the three technician
                ' placeholders are therefore replaced with empty text rather than left in the
                ' template.
                strLabTechnician = ""
                strLab = ""
                strLabs = ""
                strQualification = ""
                strDesig = ""
                ' Both arrays receive DataTable.Select results. Only their first element is read.
                Dim filteredTechnicians As DataRow()
                Dim filteredSignatures As DataRow()

                ' One pass per distinct LT_CODE found in the result rows. strQualification and
                ' strDesig are overwritten on each match, so the template receives the values of
                ' the last matched technician only. A code with no row in dtTechnician adds
                ' nothing.
                For i = 0 To dtLabTechnician.Rows.Count - 1
                    ' If the technician table is Nothing, every pass is skipped. All technician
                    ' strings stay empty, and so do their placeholders.
                    If Not IsNothing(dtTechnician) Then
                        ' Single quotes are doubled so a code containing an apostrophe does not
                        ' break the DataTable.Select filter expression. Only the first matching
                        ' row is used.
                        filteredTechnicians = dtTechnician.Select("[LT_CODE]='" & dtLabTechnician.Rows(i)("LT_CODE").ToString.Replace("'", "''") & "'")
                        ' DataTable.Select returns an empty array when nothing matches, so the
                        ' Count check below is what decides whether this code adds anything.
                        If Not IsNothing(filteredTechnicians) Then
                            If filteredTechnicians.Count > 0 Then
                                ' strLab is overwritten on each match and holds only the current
                                ' technician's description, which is appended to both accumulators
                                ' below.
                                strLab = filteredTechnicians(0)("LTC_DESC")
                                ' DBNull qualification or designation becomes an empty string so
                                ' the placeholder is cleared rather than left in the template.
                                strQualification = If(IsDBNull(filteredTechnicians(0)("LTC_QUALIFICATION")), "", filteredTechnicians(0)("LTC_QUALIFICATION").ToString)
                                strDesig = If(IsDBNull(filteredTechnicians(0)("LTC_DESG")), "", filteredTechnicians(0)("LTC_DESG").ToString)
                                ' strLabs is non-empty only after an earlier technician was
                                ' appended. The break is therefore added between entries, never
                                ' before the first one. Example: descriptions A then B give
                                ' strLabs "A <br/>B".
                                If strLabs <> "" Then
                                    strLabTechnician = strLabTechnician & " <br/>"
                                    strLabs = strLabs & " <br/>"
                                End If
                                ' The signature lookup runs only when signature data exists. When
                                ' it does not, the technician still gets the description appended
                                ' below.
                                If Not IsNothing(TechnicianSigndtData) Then
                                    If TechnicianSigndtData.Rows.Count > 0 Then
                                        ' The signature table is keyed by DO_CODE, but it is
                                        ' matched here against the lab technician's LT_CODE. A
                                        ' technician with no signature row still gets the
                                        ' description appended below.
                                        filteredSignatures = TechnicianSigndtData.Select("[DO_CODE]='" & dtLabTechnician.Rows(i)("LT_CODE").ToString.Replace("'", "''") & "'")
                                        If Not IsNothing(filteredSignatures) Then
                                            If filteredSignatures.Count > 0 Then
                                                ' Only the first signature row found for the code is
                                                ' used. Its SIG bytes are turned into base64 text
                                                ' for the image source.
                                                newbyte = filteredSignatures(0)("SIG")
                                                ms = New MemoryStream(newbyte)
                                                ' The signature bytes are embedded inline as a
                                                ' base64 data URI, so the printed page needs no
                                                ' separate image request. Height is fixed at 50 and
                                                ' the width scales with it.
                                                imageSrc = "data:image/png;" & "base64," & Convert.ToBase64String(ms.ToArray, 0, ms.ToArray.Length)
                                                ' The break after the image puts this technician's
                                                ' description on the line below the signature.
                                                strLabTechnician = strLabTechnician & "<img src='" & imageSrc & "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                ' Each matched technician adds its signature image, if any, and
                                ' then its description, with a line break between technicians.
                                ' With two technicians who both have signatures, the text runs:
                                ' image, first description, line break, image, second description.
                                ' strLabs gathers the descriptions alone.
                                strLabTechnician = "" & strLabTechnician & "" & strLab & ""
                                ' strLabs receives the same description and the same separators,
                                ' so it matches strLabTechnician with the images removed.
                                strLabs = strLabs & strLab

                            End If
                        End If
                    End If
                Next

                ' Signature images stay in the technician text only when the user's menu data for
                ' "LR"/"S" holds an entry with CMENU_UNIQUEID 'SIGNATURE'. If the table is
                ' Nothing, has no rows, or has rows but no such entry, the images are dropped.
                dtAuthenticationInMenuSecurity = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                ' Each of the three failure cases, the menu table being Nothing, having no rows,
                ' or lacking the SIGNATURE entry, replaces the technician text with strLabs.
                If Not IsNothing(dtAuthenticationInMenuSecurity) Then
                    If dtAuthenticationInMenuSecurity.Rows.Count > 0 Then
                        Dim validSignature As Integer
                        ' Only the presence of the SIGNATURE entry matters. How many matching rows
                        ' there are is not used.
                        validSignature = dtAuthenticationInMenuSecurity.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        ' This branch is left empty on purpose: with the right present,
                        ' strLabTechnician keeps the signature images built in the loop.
                        If validSignature > 0 Then
                        Else
                            ' This replaces the whole accumulated text with strLabs. strLabs holds
                            ' the description of every technician matched in the loop, so every
                            ' name is printed and none of the signatures.
                            strLabTechnician = strLabs
                        End If
                    Else
                        ' When the menu data has no rows, signature images are dropped just as
                        ' when the entry is missing.
                        strLabTechnician = strLabs
                    End If
                Else
                    ' Same outcome as the branches above when the menu lookup returns Nothing.
                    strLabTechnician = strLabs
                End If
                ' The technician placeholders are replaced only when result rows exist. See the
                ' empty-result branch below.
                _FileData = _FileData.Replace("[LabTechnician]", strLabTechnician)
                ' strQualification and strDesig come from the last technician matched in the loop,
                ' even when several technicians are listed in [LabTechnician].
                _FileData = _FileData.Replace("[LabTechQualification]", strQualification)
                _FileData = _FileData.Replace("[LabTechDesig]", strDesig)
            Else
                ' With no rows, only [TestGroup] and [LabresultData] are replaced. [TestName] and
                ' the technician placeholders stay in the template as they are.
                _FileData = _FileData.Replace("[TestGroup]", "")
                ' The message is wrapped in a table, so it fills the [LabresultData] slot the same
                ' way the findings markup would.
                strResult = "<table><tr><td>No Result Found</td></tr></table>"
            End If
            ' [LabresultData] is always replaced, either with the findings or with the "No Result
            ' Found" table. String.Replace changes every occurrence of the placeholder in the
            ' template.
            _FileData = _FileData.Replace("[LabresultData]", strResult)

        Catch ex As Exception
            ' Replacements made before the failure stay in _FileData, because it is updated in
            ' place. The caller can receive a partly filled template.
            objGen.AddToLogFile("ResultPrintPreview.aspx > DrawCytologyTest()", ex, "", "")
            ' JavaScriptStringEncode keeps quotes and line breaks in the message from ending the
            ' script string literal early.
            objGen.RunScript(Me, "ShowError('Error','Error ! " + System.Web.HttpUtility.JavaScriptStringEncode(ex.Message.ToString) + "');", True)
        End Try

    End Sub
#End Region

End Class
