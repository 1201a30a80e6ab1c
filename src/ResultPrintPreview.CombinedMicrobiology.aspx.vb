Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core.Common


Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

#Region "Sub/Function"

#Region "Microbilogy"


    ''' <summary>
    ''' Builds one microbiology section from the template in _FileData and puts it into
    ''' _FileDataCombined in place of "[Result]". The steps run in order: header and status from the
    ''' first master row, organism lists or the no-growth report, the antibiotic table chosen by the
    ''' site's layout code, the technician block, then the merge. Each antibiotic table is written
    ''' as a skeleton holding "[MicrobiologyResult]". Its rows are collected in _res1 and inserted
    ''' once after the layout Select. When the master table is Nothing, nothing is filled.
    ''' </summary>
    Private Sub DrawMicrobiologyTestCombined(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String, ByRef _FileDataCombined As String)
        Try
            ' Set from the organism rows to the number of organisms that have a description. Only
            ' layout "4" reads it, to size its organism header and choose how many result cells
            ' each row gets. It stays 0 when the no-growth jump passes over the count.
            Dim _colspn As Integer = 0
            ' Holds distinct (test group, technician code) pairs from the master rows. The
            ' technician loop near the end walks this table, so each technician code is looked up
            ' once per pair.
            Dim MasterTable As New DataTable
            Dim _MasterData As DataTable = New LabResultBLL().GetMasterDataForMicrobiologyPrint(bmcslno, bmccnt, pdcode, "")
            ' A setting of 1 turns on the grouped growth handling. There, a result whose only
            ' distinct organism code is "NGRO" prints a single report line instead of organism
            ' lists. Any other value uses the plain lists.
            Dim hideGrowthDetails As Integer = ConfigurationManager.AppSettings("HideGrowthDetailsInMicrobiologyPrint")
            If IsNothing(hideGrowthDetails) Then
                hideGrowthDetails = 0
            End If
            If Not IsNothing(_MasterData) Then
                If _MasterData.Rows.Count > 0 Then
                    MasterTable = New DataView(_MasterData).ToTable(True, "TESTGROUPNAME", "LT_CODE")
                    ' Test name, investigation, specimen and lab number come from the first master
                    ' row only and replace their tokens directly.
                    _FileData = _FileData.Replace("[TestName]", _MasterData.Rows(0)("TESTNAME"))
                    _FileData = _FileData.Replace("[InvestigationName]", _MasterData.Rows(0)("MIC_DESC"))
                    _FileData = _FileData.Replace("[SpecimenName]", _MasterData.Rows(0)("SMC_DESC"))
                    _FileData = _FileData.Replace("[LabNo]", _MasterData.Rows(0)("MRC_LABNO").ToString())
                    Dim RemarksCaptn As Integer
                    ' A ReamrksCaptnChange setting of 1 relabels two captions: the smear row reads
                    ' "Site of collection" and the remarks row reads "Note". Otherwise the
                    ' captions are "Smear/Deposit" and "Remarks".
                    RemarksCaptn = ConfigurationManager.AppSettings("ReamrksCaptnChange")
                    If IsNothing(RemarksCaptn) Then
                        RemarksCaptn = 0
                    End If
                    ' Each optional field fills three tokens: its value, its caption cell and its
                    ' colon cell. A DBNull value blanks all three, so the template never shows a
                    ' bare caption or colon. The smear value passes through
                    ' FormatLesserGreaterSymbols before insertion.
                    If Not IsDBNull(_MasterData.Rows(0)("MRC_SMEAR")) Then
                        _FileData = _FileData.Replace("[datasmear]", FormatLesserGreaterSymbols(_MasterData.Rows(0)("MRC_SMEAR")))
                        If RemarksCaptn = 1 Then
                            _FileData = _FileData.Replace("[tdsmear]", "Site of collection")
                        Else
                            _FileData = _FileData.Replace("[tdsmear]", "Smear/Deposit")
                        End If
                        _FileData = _FileData.Replace("[tdcolsmear]", ":")
                    Else
                        _FileData = _FileData.Replace("[datasmear]", "")
                        _FileData = _FileData.Replace("[tdsmear]", "")
                        _FileData = _FileData.Replace("[tdcolsmear]", "")
                    End If

                    ' The fluid type follows the same three-token rule, under the fixed caption
                    ' "Specimen Type", and also passes through FormatLesserGreaterSymbols.
                    If Not IsDBNull(_MasterData.Rows(0)("MRC_FLUIDTYPE")) Then
                        _FileData = _FileData.Replace("[datafluidtype]", FormatLesserGreaterSymbols(_MasterData.Rows(0)("MRC_FLUIDTYPE")))
                        _FileData = _FileData.Replace("[tdfluidtype]", "Specimen Type")
                        _FileData = _FileData.Replace("[tdcolfluidtype]", ":")
                    Else
                        _FileData = _FileData.Replace("[datafluidtype]", "")
                        _FileData = _FileData.Replace("[tdfluidtype]", "")
                        _FileData = _FileData.Replace("[tdcolfluidtype]", "")
                    End If
                    ' Remarks text is HTML-encoded, so symbols typed into the remark print
                    ' literally. Its caption follows the ReamrksCaptnChange setting read above.
                    If Not IsDBNull(_MasterData.Rows(0)("MRC_REMARKS")) Then
                        _FileData = _FileData.Replace("[Remarks]", HttpUtility.HtmlEncode(_MasterData.Rows(0)("MRC_REMARKS").ToString()))
                        If RemarksCaptn = 1 Then
                            _FileData = _FileData.Replace("[tdrmrks]", "Note")
                        Else
                            _FileData = _FileData.Replace("[tdrmrks]", "Remarks")
                        End If
                        _FileData = _FileData.Replace("[tdcolrmrks]", ":")
                    Else
                        _FileData = _FileData.Replace("[Remarks]", "")
                        _FileData = _FileData.Replace("[tdrmrks]", "")
                        _FileData = _FileData.Replace("[tdcolrmrks]", "")
                    End If
                    ' The culture report is encoded the same way and uses the fixed caption
                    ' "Culture Report".
                    If Not IsDBNull(_MasterData.Rows(0)("MRC_CULTUREREPORT")) Then
                        _FileData = _FileData.Replace("[CultureReport]", HttpUtility.HtmlEncode(_MasterData.Rows(0)("MRC_CULTUREREPORT").ToString()))
                        _FileData = _FileData.Replace("[tdCulturereport]", "Culture Report")
                        _FileData = _FileData.Replace("[tdcolCultureReport]", ":")
                    Else
                        _FileData = _FileData.Replace("[CultureReport]", "")
                        _FileData = _FileData.Replace("[tdCulturereport]", "")
                        _FileData = _FileData.Replace("[tdcolCultureReport]", "")
                    End If
                    ' The single report's layout 7 fields, legends and verified-by block: this print fills none of them.
                    For Each token As String In {"RecpDate", "RecpDtcol", "ReceiptDate", "SensitivityDetail", "Sensitivity", "VerifiedDoctor", "VerifiedDocQual", "VerifiedDocDesig", "SpecimenType", "SampleVolume", "AnatomicalSite", "Status", "DtPositivity", "Microscopy", "PusCells", "EpithelialCells", "GramStain", "ZiehlNeelsen", "Grading", "ESBL", "BetaLactamase", "ProbableContaminant", "VRE", "Carbapenemase", "AMPC", "MethicillinResistance", "Metallobetalactamase", "InducibleClindamycinResistance", "FluorescentStain", "SpecialStain"}
                        ' Each name removes three tokens at once; for "Status" these are
                        ' "[Status]", "[tdcolStatus]" and "[dataStatus]". Tokens the template does
                        ' not contain are left alone by Replace, so one list serves every
                        ' template.
                        _FileData = _FileData.Replace("[" & token & "]", "").Replace("[tdcol" & token & "]", "").Replace("[data" & token & "]", "")
                    Next
                    ' The status suffix has a fixed precedence. TSC_CHECKED "P" gives
                    ' "(PROVISIONAL RESULT)" and "N" gives "(UNVERIFIED RESULT)", whatever the
                    ' print flag. Only after that can TSC_PRINTED "Y" with PrintStat "D" and
                    ' ShowDuplicate 1 add "(DUPLICATE)". Example: a checked and printed result
                    ' with PrintStat "D" and setting 1 prints the group name followed by
                    ' "(DUPLICATE)".
                    If _MasterData.Rows(0)("TSC_CHECKED") = "P" Then
                        _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)")
                    ElseIf _MasterData.Rows(0)("TSC_CHECKED") = "N" Then
                        _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)")
                    ElseIf _MasterData.Rows(0)("TSC_PRINTED") = "Y" Then
                        If PrintStat = "D" Then
                            Dim ShowDuplicate As Integer
                            ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(ShowDuplicate) Then
                                ShowDuplicate = 0
                            End If
                            If ShowDuplicate = 1 Then
                                _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)")
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME"))
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME"))
                        End If

                    Else
                        _FileData = _FileData.Replace("[TestGroup]", _MasterData.Rows(0)("TESTGROUPNAME"))
                    End If
                End If ' MASTER TABLE 


                ' Three parallel ordered lists are built with one item per organism row: _Data for
                ' names, _TRemarksData for growth and _ReamrksData for growth remarks. Item n of
                ' each list therefore describes the same organism. All three stay "" when there
                ' are no organism rows, which blanks their tokens below.
                Dim _Data, _ReamrksData, _TRemarksData As String
                Dim _ggdt As DataTable
                Dim i As Integer
                _Data = ""
                _ReamrksData = ""
                _TRemarksData = ""
                ' Organism rows are fetched by the first master row's MRC_SLNO, so every list
                ' belongs to that one master record.
                _ggdt = New LabResultBLL().GetOrganismDataForPrint(_MasterData.Rows(0)("MRC_SLNO"))
                If Not IsNothing(_ggdt) AndAlso _ggdt.Rows.Count > 0 Then

                    If hideGrowthDetails = 1 Then
                        Dim NoGrowth As DataTable
                        ' Keeps distinct (ORGCODE, GROWTH) pairs with a non-null code. Repeated
                        ' rows with the same organism code and growth text collapse into one pair.
                        Dim GrowthRows As DataRow() = New DataView(_ggdt).ToTable(True, "ORGCODE", "GROWTH").Select("[ORGCODE] IS NOT NULL", "")
                        ' Rows that all lack an organism code leave no row here, and take the list form below.
                        NoGrowth = If(GrowthRows.Any, GrowthRows.CopyToDataTable(), New DataTable)
                        ' Exactly one distinct pair with code "NGRO" makes the whole result a
                        ' no-growth report. Example: two rows both coded "NGRO" with identical
                        ' growth text collapse to one pair and take this path. If their growth
                        ' texts differed there would be two pairs, and the list form would be
                        ' used.
                        If NoGrowth.Rows.Count = 1 Then

                            If NoGrowth.Rows(0)("ORGCODE") = "NGRO" Then
                                ' Besides blanking the list tokens, this removes the literal
                                ' captions and each known wording of the sensitivity legend. These
                                ' strings must match the template text character for character;
                                ' otherwise they stay on the printed page.
                                _FileData = _FileData.Replace("[Organisms]", "")
                                _FileData = _FileData.Replace("[Growth]", "")
                                _FileData = _FileData.Replace("[GrowthRemarks]", "")
                                _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I</b>-Intermediate Sensitive.", "")
                                _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>MS</b>-Moderate Sensitive.", "")
                                _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I/MS</b>-Moderate Sensitive.", "")
                                _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I/MS</b>-Intermediate Sensitive.", "")
                                _FileData = _FileData.Replace("Organisms Isolated :", "")
                                _FileData = _FileData.Replace("Growth :", "")
                                _FileData = _FileData.Replace("Remarks :", "")
                                ' The no-growth report is a single three-cell table row: the
                                ' caption "Report", a colon and the GROWTH text. A DBNull GROWTH
                                ' leaves the last cell empty.
                                _FileData = _FileData.Replace("[GrowthReport]", "<tr><td style='text-align: left; vertical-align: top;'>Report</td><td style='width: 20px; text-align: center; vertical-align: top;'>:</td><td style='vertical-align: top;'>" & If(IsDBNull(NoGrowth.Rows(0)("GROWTH")), "", NoGrowth.Rows(0)("GROWTH")) & "</td></tr>")
                                ' Jumps straight to the antibiotic section. This skips list
                                ' building, the remarks-caption check and the organism count, so
                                ' _colspn stays 0 on this path.
                                GoTo Antibiotics

                            Else

                                ' One distinct pair whose code is not "NGRO" still lists every
                                ' organism row, not just that pair. In the growth list a row coded
                                ' "NGRO" shows a "---" span. A DBNull code is compared as a single
                                ' space, so it never matches "NGRO" and shows its growth text.
                                ' Growth and remarks escape only "<" and ">", and a DBNull value
                                ' becomes one space.
                                _Data = "<ol>"
                                _TRemarksData = "<ol class='olGrowth'>"
                                _ReamrksData = "<ol>"
                                For i = 0 To _ggdt.Rows.Count - 1
                                    _Data = _Data & "<li>" & HttpUtility.HtmlEncode(_ggdt.Rows(i)("ORC_DESC").ToString()) & "</li>"
                                    _TRemarksData = _TRemarksData & "<li>" & If(If(IsDBNull(_ggdt.Rows(i)("ORGCODE")), " ", _ggdt.Rows(i)("ORGCODE")) = "NGRO", "<span class='nodata'>---</span>", If(IsDBNull(_ggdt.Rows(i)("GROWTH")), " ", _ggdt.Rows(i)("GROWTH").ToString().Replace("<", "&lt;").Replace(">", "&gt;"))) & "</li>"
                                    _ReamrksData = _ReamrksData & "<li>" & If(IsDBNull(_ggdt.Rows(i)("GROWTH_REMARKS")), " ", _ggdt.Rows(i)("GROWTH_REMARKS").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                                Next
                                _Data = _Data & "</ol>"
                                _TRemarksData = _TRemarksData & "</ol>"
                                _ReamrksData = _ReamrksData & "</ol>"
                            End If
                        Else
                            ' Two or more distinct pairs, or none at all, build the same lists as
                            ' the single-pair case, including the "olGrowth" class on the growth
                            ' list.
                            _Data = "<ol>"
                            _TRemarksData = "<ol class='olGrowth'>"
                            _ReamrksData = "<ol>"
                            For i = 0 To _ggdt.Rows.Count - 1
                                _Data = _Data & "<li>" & HttpUtility.HtmlEncode(_ggdt.Rows(i)("ORC_DESC").ToString()) & "</li>"
                                _TRemarksData = _TRemarksData & "<li>" & If(If(IsDBNull(_ggdt.Rows(i)("ORGCODE")), " ", _ggdt.Rows(i)("ORGCODE")) = "NGRO", "<span class='nodata'>---</span>", If(IsDBNull(_ggdt.Rows(i)("GROWTH")), " ", _ggdt.Rows(i)("GROWTH").ToString().Replace("<", "&lt;").Replace(">", "&gt;"))) & "</li>"
                                _ReamrksData = _ReamrksData & "<li>" & If(IsDBNull(_ggdt.Rows(i)("GROWTH_REMARKS")), " ", _ggdt.Rows(i)("GROWTH_REMARKS").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                            Next
                            _Data = _Data & "</ol>"
                            _TRemarksData = _TRemarksData & "</ol>"
                            _ReamrksData = _ReamrksData & "</ol>"
                        End If
                    Else

                        ' Without the grouped setting the growth list has no class. A row whose
                        ' code is DBNull or "NGRO" gets an empty growth item instead of the "---"
                        ' span; any other row shows its escaped growth, or one space when growth
                        ' is DBNull.
                        _Data = "<ol>"
                        _TRemarksData = "<ol>"
                        _ReamrksData = "<ol>"

                        For i = 0 To _ggdt.Rows.Count - 1
                            _Data = _Data & "<li>" & HttpUtility.HtmlEncode(_ggdt.Rows(i)("ORC_DESC").ToString()) & "</li>"
                            _TRemarksData = _TRemarksData & "<li>" & If(IsDBNull(_ggdt.Rows(i)("ORGCODE")), "", If(_ggdt.Rows(i)("ORGCODE") = "NGRO", "", If(IsDBNull(_ggdt.Rows(i)("GROWTH")), " ", _ggdt.Rows(i)("GROWTH").ToString().Replace("<", "&lt;").Replace(">", "&gt;")))) & "</li>"
                            ' Each organism without remarks contributes an item holding one space.
                            ' The blank-list check below compares against that form.
                            _ReamrksData = _ReamrksData & "<li>" & If(IsDBNull(_ggdt.Rows(i)("GROWTH_REMARKS")), " ", _ggdt.Rows(i)("GROWTH_REMARKS").ToString().Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                        Next
                        _Data = _Data & "</ol>"
                        _TRemarksData = _TRemarksData & "</ol>"
                        _ReamrksData = _ReamrksData & "</ol>"

                    End If
                End If
                ' Filled after all three branches. When no organism rows were found the strings
                ' are still "", and the tokens simply disappear.
                _FileData = _FileData.Replace("[Organisms]", _Data.ToString())
                _FileData = _FileData.Replace("[Growth]", _TRemarksData)
                ' The "Remarks :" caption is removed when there are no remarks at all, or when the
                ' list is exactly four one-space items. Example: four organisms without remarks
                ' give "<ol><li> </li><li> </li><li> </li><li> </li></ol>", and the caption is
                ' dropped.
                If _ReamrksData.Trim().Length = 0 OrElse _ReamrksData.Trim() = "<ol><li> </li><li> </li><li> </li><li> </li></ol>" Then
                    _FileData = _FileData.Replace("Remarks :", "")
                End If
                _FileData = _FileData.Replace("[GrowthRemarks]", _ReamrksData)
                ' Counts organism rows that have a description. Example: three organism rows, one
                ' with a DBNull ORC_DESC, give 2, so layout "4" shows two organism columns per
                ' side.
                _colspn = _ggdt.Select("[ORC_DESC] IS NOT NULL").Count()

' Target of the no-growth jump. From here on the code runs for every master record, whichever
' organism path was taken.
Antibiotics:
                '*****************************ANTIBIOTICS********************************
                Dim _antidata As String = ""
                Dim _res1 As String = ""
                ' Antibiotic rows come from the same MRC_SLNO as the organisms. An empty table
                ' removes the section token. When the table is Nothing, [AntibioticSensitivity] is
                ' left unreplaced.
                Dim _adt As DataTable = New LabResultBLL().GetAntibioticsPrint(_MasterData.Rows(0)("MRC_SLNO"))
                If Not IsNothing(_adt) Then
                    If _adt.Rows.Count > 0 Then

                        ' The layout code is fetched for the session's HoCode and matched as a
                        ' string. Codes "0", "1", "2", "3", "4", "6", "8" and "9" each have a
                        ' layout. Any other code matches no Case: [AntibioticSensitivity] stays in
                        ' the template and _res1 remains empty.
                        Dim MicTypeFormat As String = New LabResultBLL().GetMicTypeFormat(Session("HoCode"))

                        Select Case MicTypeFormat

                            Case "0"
                                ' Layouts "0", "1", "2", "3", "4" and "6" open with a centred,
                                ' bold, italic, underlined "ANTIBIOTIC SENSITIVITY" title above
                                ' the table.
                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                ' Layout "0" is a two-up table with two antibiotics side by side
                                ' per row. Each half has a name, four organism results and a
                                ' minimum zone, so a full row is 12 cells.
                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0'>"

                                _antidata = _antidata & "<tr>"
                                ' Antibiotic and Min. Zone span both header rows, while Organism
                                ' spans four columns. The second header row then numbers those
                                ' columns.
                                _antidata = _antidata & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & " <tr>"
                                ' The left half numbers its organism columns 1 to 4 and the right
                                ' half repeats 1 to 4, matching the SEN1 to SEN4 order of the data
                                ' cells.
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>4</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>4</td>"
                                _antidata = _antidata & " </tr>"

                                ' The row token sits inside the tbody. It is filled after the
                                ' Select with _res1, so this skeleton must already be in _FileData
                                ' by then.
                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' Inserted before the rows are built, because the rows go into the
                                ' token this skeleton carries.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Steps by two: row mr fills the left half and row mr + 1 the
                                ' right. Example: five antibiotics give table rows (0,1), (2,3)
                                ' and (4, padding).
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' The four results and the minimum zone are written as stored;
                                    ' only the antibiotic name is HTML-encoded.
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN2") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN3") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN4") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("ANC_MINIMUM") & "</td>"

                                    ' Guards the read of row mr + 1, which does not exist on the
                                    ' last step of an odd count.
                                    If mr + 1 < _adt.Rows.Count Then

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN2") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN3") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN4") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("ANC_MINIMUM") & "</td>"

                                    Else

                                        ' Six padding cells match the right half's six columns:
                                        ' name, four results and minimum zone.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If

                                    ' Each pass closes exactly one table row, whether the right
                                    ' half held data or padding.
                                    _res1 = _res1 & "</tr>"
                                Next

                            ' Layout "1" uses the same header as "0", but each result cell can
                            ' also show the MIC beneath the interpretation.
                            Case "1"

                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0'>"

                                _antidata = _antidata & "<tr>"
                                _antidata = _antidata & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & " <tr>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>4</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>4</td>"
                                _antidata = _antidata & " </tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows, as in layout "0", so the
                                ' final row-token Replace finds it.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Pairs antibiotics as in layout "0". Five antibiotics give three
                                ' table rows, the last with a padded right half.
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' Right(" " & value, 2) keeps the last two characters, so a
                                    ' one-letter result gets a leading space. For example "S"
                                    ' becomes " S", "MS" stays "MS", and "I/MS" gives "MS". A
                                    ' present MIC follows on a new line in small grey italics; a
                                    ' DBNull MIC adds nothing.
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr)("MRC_SEN1"), 2) & If(IsDBNull(_adt.Rows(mr)("MRC_MIC1")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr)("MRC_MIC1") & "</span>") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr)("MRC_SEN2"), 2) & If(IsDBNull(_adt.Rows(mr)("MRC_MIC2")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr)("MRC_MIC2") & "</span>") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr)("MRC_SEN3"), 2) & If(IsDBNull(_adt.Rows(mr)("MRC_MIC3")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr)("MRC_MIC3") & "</span>") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr)("MRC_SEN4"), 2) & If(IsDBNull(_adt.Rows(mr)("MRC_MIC4")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr)("MRC_MIC4") & "</span>") & "</td>"
                                    ' The minimum zone is written as stored, without the
                                    ' two-character trim.
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("ANC_MINIMUM") & "</td>"

                                    If mr + 1 < _adt.Rows.Count Then

                                        ' The right half applies the same trim and optional MIC
                                        ' line to row mr + 1.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr + 1)("MRC_SEN1"), 2) & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC1")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr + 1)("MRC_MIC1") & "</span>") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr + 1)("MRC_SEN2"), 2) & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC2")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr + 1)("MRC_MIC2") & "</span>") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr + 1)("MRC_SEN3"), 2) & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC3")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr + 1)("MRC_MIC3") & "</span>") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & _adt.Rows(mr + 1)("MRC_SEN4"), 2) & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC4")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & _adt.Rows(mr + 1)("MRC_MIC4") & "</span>") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("ANC_MINIMUM") & "</td>"

                                    Else

                                        ' Six padding cells: name, four results and minimum zone.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If

                                    _res1 = _res1 & "</tr>"
                                Next

                            ' Layout "2" has three header rows. Antibiotic spans all three at 13%
                            ' width, and each organism number spans a Result and a MIC column, so
                            ' each half is one name cell plus eight value cells.
                            Case "2"

                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0'>"

                                _antidata = _antidata & "<tr>"
                                _antidata = _antidata & "<td style='border:1px solid #000;width:13%;' rowspan='3'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='8'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;width:13%;' rowspan='3'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;text-align:center;' colspan='8' ><b>Organism</b></td>"
                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & " <tr>"
                                ' Each organism number spans its Result and MIC pair with colspan
                                ' 2.
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                _antidata = _antidata & " </tr>"
                                _antidata = _antidata & " <tr>"
                                ' The third header row alternates Result and MIC labels, eight per
                                ' side, in the same order as the data cells below.
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;width:7%;'>MIC</td>"
                                _antidata = _antidata & " </tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Pairs antibiotics as before. Each half writes a name and eight
                                ' alternating Result and MIC cells.
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' A result containing "MS" has every "MS" replaced with "I",
                                    ' so "MS" prints as "I". A DBNull result gives an empty cell.
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN1")), "", _adt.Rows(mr)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                    ' ">" and "<" in the MIC become numeric character references
                                    ' before "*" becomes "<sup>*</sup>", so the inserted tag is
                                    ' not escaped in turn. Example: "<=0.5*" becomes
                                    ' "&#60;=0.5<sup>*</sup>".
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC1")), "", _adt.Rows(mr)("MRC_MIC1").ToString().Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN2")), "", _adt.Rows(mr)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC2")), "", _adt.Rows(mr)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN3")), "", _adt.Rows(mr)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC3")), "", _adt.Rows(mr)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN4")), "", _adt.Rows(mr)("MRC_SEN4").Replace("MS", "I")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC4")), "", _adt.Rows(mr)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    ' An odd count pads nine cells on the right: one for the name
                                    ' and eight for the Result and MIC columns.
                                    If mr + 1 < _adt.Rows.Count Then

                                        ' The right half repeats the "MS"-to-"I" change and the
                                        ' MIC escaping for row mr + 1.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN1")), "", _adt.Rows(mr + 1)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC1")), "", _adt.Rows(mr + 1)("MRC_MIC1").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN2")), "", _adt.Rows(mr + 1)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC2")), "", _adt.Rows(mr + 1)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN3")), "", _adt.Rows(mr + 1)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC3")), "", _adt.Rows(mr + 1)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN4")), "", _adt.Rows(mr + 1)("MRC_SEN4").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC4")), "", _adt.Rows(mr + 1)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    Else

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    _res1 = _res1 & "</tr>"
                                Next
                            ' Layout "3" is two-up like "0", but it has no Min. Zone column and
                            ' uses cellpadding 3. Each half is a name plus four organism results.
                            Case "3"

                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                _antidata = _antidata & "<table width='100%'  cellpadding='3' cellspacing='0'>"

                                _antidata = _antidata & "<tr>"
                                ' Antibiotic spans both header rows, and Organism spans four
                                ' numbered columns per side.
                                _antidata = _antidata & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & " <tr>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>4</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>4</td>"
                                _antidata = _antidata & " </tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Five cells per half, results written as stored.
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN2") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN3") & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN4") & "</td>"


                                    If mr + 1 < _adt.Rows.Count Then

                                        ' The right half writes the next antibiotic's name and
                                        ' four results.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN2") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN3") & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN4") & "</td>"

                                    Else

                                        ' Five padding cells match the five right-half columns.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"

                                    End If

                                    _res1 = _res1 & "</tr>"
                                Next
                            ' Layout "4" is two-up with a variable number of organism columns,
                            ' _colspn, taken from the organism rows instead of a fixed four. When
                            ' _colspn is 0, as after the no-growth jump, the Organism header gets
                            ' colspan 0 and no numbered cells.
                            Case "4"

                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                                _antidata = _antidata & "<tr>"

                                _antidata = _antidata & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                ' The Organism header spans _colspn columns on each side. With 3
                                ' organisms a full row is 2 × (1 + 3 + 1) = 10 cells.
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='" & _colspn & "' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='" & _colspn & "' align='center'><b>Organism</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                _antidata = _antidata & "</tr>"
                                _antidata = _antidata & " <tr>"
                                ' Numbers the organism columns 1 to _colspn for the left half; the
                                ' next loop repeats the numbers for the right half. Example:
                                ' _colspn 3 writes cells 1, 2, 3 on each side.
                                For i = 0 To _colspn - 1
                                    If i <> _colspn Then
                                        _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>" & i + 1 & "</td>"
                                    Else
                                        _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>" & i + 1 & "</td>"
                                    End If
                                Next
                                For i = 0 To _colspn - 1
                                    If i <> _colspn Then
                                        _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>" & i + 1 & "</td>"
                                    Else
                                        _antidata = _antidata & "<td style='border-bottom:1px solid #000;'>" & i + 1 & "</td>"
                                    End If
                                Next
                                _antidata = _antidata & " </tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"
                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Pairs two antibiotics per row as in layout "0".
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' Writes one result cell per organism for counts 1 to 4. A
                                    ' count of 0, or above 4, matches no Case and writes only the
                                    ' name and the minimum zone. Example: _colspn 2 gives name,
                                    ' MRC_SEN1, MRC_SEN2, minimum zone.
                                    Select Case _colspn
                                        Case 1
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                        Case 2
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN2") & "</td>"
                                        Case 3
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN2") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN3") & "</td>"
                                        Case 4
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN1") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN2") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN3") & "</td>"
                                            _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("MRC_SEN4") & "</td>"
                                    End Select
                                    ' The minimum zone follows the organism cells on each side.
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr)("ANC_MINIMUM") & "</td>"

                                    If mr + 1 < _adt.Rows.Count Then

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"
                                        ' The right half follows the same count rule as the left,
                                        ' for row mr + 1.
                                        Select Case _colspn
                                            Case 1
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                            Case 2
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN2") & "</td>"
                                            Case 3
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN2") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN3") & "</td>"
                                            Case 4
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN1") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN2") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN3") & "</td>"
                                                _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("MRC_SEN4") & "</td>"
                                        End Select

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & _adt.Rows(mr + 1)("ANC_MINIMUM") & "</td>"

                                    Else

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"

                                    End If

                                    _res1 = _res1 & "</tr>"
                                Next
                            ' Layout "6" has the shape of "2" but is headed "MIC and Result", and
                            ' each organism shows its MIC before its result. The table id and the
                            ' clsAnti and clsAntiDesc classes are hooks for styling.
                            Case "6"
                                _antidata = "<div align='center'>"
                                _antidata = _antidata & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                _antidata = _antidata & "<div align='left'>"

                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0' id='tblMicroAntibiotic'>"

                                _antidata = _antidata & "<tr>"
                                ' The Antibiotic caption spans all three header rows at 35% width
                                ' on each side.
                                _antidata = _antidata & "<td style='border:1px solid #000;width:35%;white-space:nowap;' rowspan='3'  class='clsAnti'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='8'><b>MIC and Result</b></td>"
                                _antidata = _antidata & "<td style='border:1px solid #000;width:35%;white-space:nowap;' rowspan='3'  class='clsAnti'><b>Antibiotic</b></td>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;text-align:center;' colspan='8' ><b>MIC and Result</b></td>"
                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & " <tr>"


                                ' Each organism number spans its MIC and result pair with colspan
                                ' 2.
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"

                                _antidata = _antidata & " </tr>"

                                _antidata = _antidata & " <tr>"
                                ' This third header row has no text. Its 16 cells only set widths:
                                ' 10% for each MIC column and 4% for each result column.
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                _antidata = _antidata & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                _antidata = _antidata & " </tr>"
                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"
                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' Pairs two antibiotics per row; each half is a name plus eight
                                ' MIC and result cells.
                                For mr = 0 To _adt.Rows.Count - 1 Step 2
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'  class='clsAntiDesc'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' Same transformations as layout "2", in swapped order: the
                                    ' MIC is escaped with numeric references and a superscript
                                    ' star, then the result has "MS" replaced with "I".
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC1")), "", _adt.Rows(mr)("MRC_MIC1").ToString().Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN1")), "", _adt.Rows(mr)("MRC_SEN1").Replace("MS", "I")) & "</td>"

                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC2")), "", _adt.Rows(mr)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN2")), "", _adt.Rows(mr)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC3")), "", _adt.Rows(mr)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN3")), "", _adt.Rows(mr)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_MIC4")), "", _adt.Rows(mr)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                    _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr)("MRC_SEN4")), "", _adt.Rows(mr)("MRC_SEN4").Replace("MS", "I")) & "</td>"


                                    ' The right half repeats the same cell order and
                                    ' transformations for row mr + 1.
                                    If mr + 1 < _adt.Rows.Count Then

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;' class='clsAntiDesc'>" & HttpUtility.HtmlEncode(_adt.Rows(mr + 1)("ANC_DESC").ToString()) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC1")), "", _adt.Rows(mr + 1)("MRC_MIC1").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN1")), "", _adt.Rows(mr + 1)("MRC_SEN1").Replace("MS", "I")) & "</td>"

                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC2")), "", _adt.Rows(mr + 1)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN2")), "", _adt.Rows(mr + 1)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC3")), "", _adt.Rows(mr + 1)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN3")), "", _adt.Rows(mr + 1)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_MIC4")), "", _adt.Rows(mr + 1)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(_adt.Rows(mr + 1)("MRC_SEN4")), "", _adt.Rows(mr + 1)("MRC_SEN4").Replace("MS", "I")) & "</td>"

                                    Else

                                        ' An odd count pads nine cells: one name plus eight MIC
                                        ' and result cells.
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        _res1 = _res1 & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"

                                    End If

                                    _res1 = _res1 & "</tr>"

                                Next

                            ' Layout "8" puts one antibiotic per row, with no pairing. Each
                            ' organism gets MIC, interpretation and zone, and a final minimum-zone
                            ' column follows. No title block is added; _antidata starts from the
                            ' empty string set before the Select.
                            Case "8"
                                Dim _organismNo As Integer = 0
                                ' MIC and interpretation values such as "<0.25" are stored text and
                                ' are escaped once here, as the single report escapes them.
                                HtmlEncodeTextColumns(_adt, "MRC_MIC1", "MRC_MIC2", "MRC_MIC3", "MRC_MIC4", "MRC_SEN1", "MRC_SEN2", "MRC_SEN3", "MRC_SEN4")

                                _antidata = _antidata & "<div align='left'>"
                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0' >"
                                _antidata = _antidata & "<tr>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid'  align='center'><b>Antibiotic</b></td>"


                                ' The organism count comes straight from the organism rows that
                                ' have a description, independent of _colspn, so it is also set
                                ' after the no-growth jump. Example: two described organisms give
                                ' "Organism 1" and "Organism 2", each spanning three columns.
                                Dim _organismCount As Integer = _ggdt.Select("[ORC_DESC] IS NOT NULL").Count()

                                For i = 0 To _organismCount - 1
                                    _organismNo = _organismNo + 1
                                    _antidata = _antidata & "<td colspan='3' style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b> Organism " & _organismNo & "</b></td>"

                                Next

                                ' A single Min.Zone caption closes the first header row.
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'> <b>Min.Zone </b></td>"

                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & "<tr> <td style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='center'> </td> "

                                ' The second header row has a blank cell under Antibiotic, then
                                ' MIC, Inpt. and Zone for each organism, then a blank cell under
                                ' Min.Zone.
                                For j As Integer = 0 To _organismCount - 1
                                    _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>MIC </b> </td> "
                                    _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Inpt. </b> </td>"
                                    _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Zone </b> </td>"
                                Next

                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> </td>"

                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' There is no Step here: each antibiotic gets its own table row.
                                For mr = 0 To _adt.Rows.Count - 1
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='left'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' Counts 1 to 4 write MIC, interpretation and zone per
                                    ' organism, then the minimum zone. Any other count writes only
                                    ' the name cell. Example: 2 organisms give 1 + 6 + 1 = 8
                                    ' cells, matching the header. No further escaping is applied
                                    ' here to the MIC and result columns.
                                    Select Case _organismCount
                                        Case 1
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("ANC_MINIMUM").ToString() & "</b></td> "

                                        Case 2
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("ANC_MINIMUM").ToString() & "</b></td> "

                                        Case 3
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE2").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("ANC_MINIMUM").ToString() & "</b></td> "

                                        Case 4
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE2").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE3").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC4").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN4").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRN_ZONE4").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("ANC_MINIMUM").ToString() & "</b></td> "

                                    End Select

                                    _res1 = _res1 & "</tr>"

                                Next
                            ' Layout "9" works like "8", but each organism has only MIC and
                            ' interpretation, and the data rows carry no minimum zone.
                            Case "9"
                                Dim _organismNo As Integer = 0
                                HtmlEncodeTextColumns(_adt, "MRC_MIC1", "MRC_MIC2", "MRC_MIC3", "MRC_MIC4", "MRC_SEN1", "MRC_SEN2", "MRC_SEN3", "MRC_SEN4")

                                _antidata = _antidata & "<div align='left'>"
                                _antidata = _antidata & "<table width='100%'  cellpadding='2' cellspacing='0' >"
                                _antidata = _antidata & "<tr>"
                                _antidata = _antidata & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid'  align='center'><b>Antibiotic</b></td>"


                                Dim _organismCount As Integer = _ggdt.Select("[ORC_DESC] IS NOT NULL").Count()

                                For i = 0 To _organismCount - 1
                                    _organismNo = _organismNo + 1
                                    ' Each organism caption spans two columns, one for MIC and one
                                    ' for interpretation.
                                    _antidata = _antidata & "<td colspan='2' style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b> Organism " & _organismNo & "</b></td>"

                                Next

                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & "<tr> <td style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='center'> </td> "

                                ' Labels each organism's pair as MIC and Intp. under its caption.
                                For j As Integer = 0 To _organismCount - 1
                                    _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>MIC </b> </td> "
                                    _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Intp. </b> </td>"
                                Next

                                _antidata = _antidata & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> </td>"

                                _antidata = _antidata & "</tr>"

                                _antidata = _antidata & "<tbody>"
                                _antidata = _antidata & "[MicrobiologyResult]"
                                _antidata = _antidata & "</tbody>"

                                _antidata = _antidata & " </table>"
                                _antidata = _antidata & "</div>"
                                ' The skeleton goes in before the rows are built.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", _antidata.ToString())
                                _res1 = ""
                                Dim mr As Integer
                                ' One table row per antibiotic, as in layout "8".
                                For mr = 0 To _adt.Rows.Count - 1
                                    _res1 = _res1 & "<tr>"
                                    _res1 = _res1 & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='left'>" & HttpUtility.HtmlEncode(_adt.Rows(mr)("ANC_DESC").ToString()) & "</td>"
                                    ' Counts 1 to 4 write MIC and interpretation pairs, and other
                                    ' counts write only the name. Example: 3 organisms give 1 + 6
                                    ' = 7 cells per row.
                                    Select Case _organismCount
                                        Case 1
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "

                                        Case 2
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "

                                        Case 3
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN3").ToString() & "</b></td> "

                                        Case 4
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC1").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN1").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC2").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN2").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC3").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN3").ToString() & "</b></td> "

                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_MIC4").ToString() & "</b></td> "
                                            _res1 = _res1 & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & _adt.Rows(mr)("MRC_SEN4").ToString() & "</b></td> "

                                    End Select

                                    _res1 = _res1 & "</tr>"

                                Next
                        End Select

                    Else
                        ' With no antibiotic rows the whole section disappears, and _res1 stays
                        ' "".
                        _FileData = _FileData.Replace("[AntibioticSensitivity]", "")
                    End If
                End If
                '*****************************ANTIBIOTICS********************************
                _FileData = _FileData.Replace("[MicrobiologyResult]", _res1.ToString())

                ' Signature rows and the technician list are loaded once. The loop matches both
                ' against each LT_CODE; the signature table is matched through its DO_CODE column.
                Dim _adtLabTech As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L"c)
                Dim _LabTechT As DataTable = New LabResultBLL().GetLabTechnician("", "")

                ' These accumulators all start empty, so a record with no matching technician
                ' blanks the three technician tokens.
                Dim Labtech, LabTechQual, LabTechNew, LabTechDesig, LabTechNames As String
                Dim _arrLabTech, _drLabTech As DataRow()
                Labtech = ""
                LabTechNames = ""
                LabTechQual = ""
                LabTechNew = ""
                LabTechDesig = ""

                Dim i1 As Integer

                ' One pass per (test group, technician) pair in MasterTable. LabTechNames gathers
                ' names only; Labtech gathers each signature image, when found, then the name.
                ' Qualification and designation come from the last matched technician. Example: A
                ' with a signature and B without give LabTechNames "A <br/>B" and Labtech "<img
                ' .../> <br/>A <br/>B". Names here are inserted as stored.
                For i1 = 0 To MasterTable.Rows.Count - 1
                    If Not IsNothing(_LabTechT) Then
                        _drLabTech = _LabTechT.Select("[LT_CODE]='" & MasterTable.Rows(i1)("LT_CODE").ToString() & "'")
                        If Not IsNothing(_drLabTech) AndAlso _drLabTech.Count > 0 Then
                            LabTechNew = _drLabTech(0)("LTC_DESC")
                            LabTechNames &= If(LabTechNames.Length > 0, " <br/>", "") & LabTechNew
                            LabTechQual = If(IsDBNull(_drLabTech(0)("LTC_QUALIFICATION")), "", _drLabTech(0)("LTC_QUALIFICATION").ToString())
                            LabTechDesig = If(IsDBNull(_drLabTech(0)("LTC_DESG")), "", _drLabTech(0)("LTC_DESG").ToString())
                            ' The separator is added before the next technician's image or name,
                            ' so the list never starts with a break.
                            If Labtech <> "" Then Labtech &= " <br/>"
                            If Not IsNothing(_adtLabTech) AndAlso _adtLabTech.Rows.Count > 0 Then
                                _arrLabTech = _adtLabTech.Select("[DO_CODE]='" & MasterTable.Rows(i1)("LT_CODE").ToString() & "'")
                                If Not IsNothing(_arrLabTech) AndAlso _arrLabTech.Count > 0 Then
                                    Dim _GetBinaryDataLabTech As Byte() = CType(_arrLabTech(0)("SIG"), Byte())
                                    Dim _MyMemoryStreamLabTech As New IO.MemoryStream(_GetBinaryDataLabTech)
                                    ' The signature bytes become an inline PNG data URI, shown 50
                                    ' pixels high.
                                    Dim _Path As String = "data:image/png;base64," + Convert.ToBase64String(_MyMemoryStreamLabTech.ToArray(), 0, _MyMemoryStreamLabTech.ToArray().Length)
                                    Labtech += "<img src='" & _Path & "'  height='50' /> <br/>"

                                End If
                            End If

                            ' The name follows the image, or stands alone when no signature row
                            ' exists.
                            Labtech = Labtech & "" & LabTechNew & ""
                        End If
                    End If
                Next
                ' Signature images stay only when the user's "LR" menu data contains a SIGNATURE
                ' entry. A Nothing or empty table, or a table without that entry, replaces Labtech
                ' with the names-only list.
                Dim _dtPres As DataTable = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")

                If Not IsNothing(_dtPres) Then
                    If _dtPres.Rows.Count > 0 Then
                        Dim _signatureRights As Integer = _dtPres.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If _signatureRights > 0 Then
                        Else
                            Labtech = LabTechNames
                        End If
                    Else
                        Labtech = LabTechNames
                    End If
                Else
                    Labtech = LabTechNames
                End If
                _FileData = _FileData.Replace("[LabTechnician]", Labtech.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", LabTechQual.ToString())
                _FileData = _FileData.Replace("[LabTechDesig]", LabTechDesig.ToString())
                ' Replace swaps every "[Result]" in _FileDataCombined, so this runs last, after
                ' every token in _FileData is filled.
                _FileDataCombined = _FileDataCombined.Replace("[Result]", _FileData.ToString())
            End If ' Master Data
        Catch ex As Exception
            ' Logs the method name, the message and the raw request URL. Nothing is shown to the
            ' user, and _FileDataCombined keeps whatever it held when the exception was raised.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

#End Region


End Class
