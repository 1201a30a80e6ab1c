Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.IO
Imports iTextSharp.text.html.simpleparser
Imports iTextSharp.text.xml
Imports System.Configuration
Imports QRCoder
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Math
Imports System.Web.SessionState
Imports System.Data.SqlClient


Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Fills the microbiology tokens of _FileData, an HTML template passed ByRef and changed in
    ''' place by successive Replace calls. Each Replace fills every occurrence of its token, and a
    ''' token once replaced cannot be filled again. The order of the steps therefore decides which
    ''' value appears. bmcslno, bmccnt and pdcode, together with the site layout code, select the
    ''' master rows.
    ''' </summary>
    Private Sub DrawMicrobiologyTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        ' Created empty rather than left as Nothing, so the technician loop near the end can read
        ' its row count without a check. It only gets rows when dtMaster has at least one row.
        ' Otherwise the loop over it does nothing, and the technician tokens are filled with empty
        ' strings.
        Dim dtInvData As New DataTable
        ' Holds every master row for this result. Row 0 supplies the header fields, the test group
        ' status and the MRC_SLNO key for the organism and antibiotic queries. All rows feed the
        ' checking-doctor lookups near the end.
        Dim dtMaster As DataTable
        ' This call, the master query and the setting reads below run before the Try. A failure in
        ' any of them reaches the caller instead of the log.
        Dim sMictype As String = New LabResultBLL().GetMicTypeFormat(Session("HoCode"))
        ' sMictype goes into this query and also drives the layout Select Case further down. A
        ' different layout code can therefore change both which master rows come back and how the
        ' sensitivity section is drawn.
        dtMaster = New LabResultBLL().GetMasterDataForMicrobiologyPrint(bmcslno, bmccnt, pdcode, sMictype)
        ' A value of 1 selects the organism list variant that also handles a lone NGRO result. Any
        ' other value uses the classed lists.
        Dim GrowthDetailsFlag As Integer = ConfigurationManager.AppSettings("HideGrowthDetailsInMicrobiologyPrint")
        If IsNothing(GrowthDetailsFlag) Then
            GrowthDetailsFlag = 0
        End If
        ' From here on, every failure is caught below, logged and not passed on. That includes the
        ' exception layout 7 raises when the user has no menu rows. The caller still receives
        ' whatever replacements were made before the failure, through the ByRef parameter.
        Try
            ' When the query returns Nothing, the whole body is skipped and nothing is logged. The
            ' caller gets the template back with every token as it was written.
            If Not IsNothing(dtMaster) Then
                ' These columns are encoded in place once, right after loading, and are then
                ' inserted unchanged. Encoding them again would turn &amp; into &amp;amp;. Columns
                ' not in this list are escaped where they are used.
                HtmlEncodeTextColumns(dtMaster, "TESTNAME", "MIC_DESC", "SMC_DESC", "MRC_REMARKS", "MRC_CULTUREREPORT", "STYPE", "TESTGROUPNAME", "DOC_NAME", "DOC_QUAL", "DTC_DESC")
                ' ToTable(True, ...) copies the distinct values into a separate table, so later
                ' changes to dtMaster do not reach dtchek. MRC_CHECKDOCODE is not among the
                ' encoded columns, so its values stay as stored for the filter strings built from
                ' them near the end.
                Dim view As New DataView(dtMaster)
                ' One row per distinct checking-doctor code, a null code included. These rows
                ' drive the verified-by block.
                Dim dtchek As DataTable = view.ToTable(True, "MRC_CHECKDOCODE")
                ' Only the header, caption, layout-7 field and test group tokens depend on this
                ' check. The organism and antibiotic section below runs whatever the row count is.
                If dtMaster.Rows.Count > 0 Then
                    ' A second view is used only to get the distinct group and technician pairs.
                    ' For example, master rows (Culture, T1), (Culture, T1) and (Culture, T2) give
                    ' two rows, so technician T1 is visited once and T2 once.
                    Dim view1 As New DataView(dtMaster)
                    ' One row per distinct (TESTGROUPNAME, LT_CODE) pair. These rows drive the
                    ' technician block.
                    dtInvData = view1.ToTable(True, "TESTGROUPNAME", "LT_CODE")
                    ' Header fields come from the first master row only; all master rows are
                    ' treated as one result.
                    _FileData = _FileData.Replace("[TestName]", dtMaster.Rows(0)("TESTNAME"))
                    ' MIC_DESC and SMC_DESC, like TESTNAME above, are converted to String
                    ' implicitly. A DBNull in any of the three cannot be converted, so the Catch
                    ' takes over and every later token stays raw. MRC_LABNO goes through ToString,
                    ' which turns a null into an empty string.
                    _FileData = _FileData.Replace("[InvestigationName]", dtMaster.Rows(0)("MIC_DESC"))
                    _FileData = _FileData.Replace("[SpecimenName]", dtMaster.Rows(0)("SMC_DESC"))
                    _FileData = _FileData.Replace("[LabNo]", dtMaster.Rows(0)("MRC_LABNO").ToString)
                    ' A value of 1 renames two captions: the smear row becomes Site of collection
                    ' and the remarks row becomes Note.
                    Dim ReamrksCaptnChangeFlag As Integer = ConfigurationManager.AppSettings("ReamrksCaptnChange")
                    If IsNothing(ReamrksCaptnChangeFlag) Then
                        ReamrksCaptnChangeFlag = 0
                    End If
                    ' Each optional field fills three tokens together, its value, caption and
                    ' colon, or blanks all three. A field without data then leaves an empty row
                    ' instead of a caption with a stray colon.
                    If Not IsDBNull(dtMaster.Rows(0)("MRC_SMEAR")) Then

                        ' The smear text goes through FormatLesserGreaterSymbols, not the plain
                        ' angle-bracket escaping used by the layout-7 fields. MRC_SMEAR is not
                        ' among the columns encoded at load.
                        _FileData = _FileData.Replace("[datasmear]", FormatLesserGreaterSymbols(dtMaster.Rows(0)("MRC_SMEAR")))
                        ' The flag changes only the caption. The value and colon tokens are filled
                        ' the same way in both branches.
                        If ReamrksCaptnChangeFlag = 1 Then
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
                    ' MRC_FLUIDTYPE is captioned Specimen Type, the same caption layout 7 gives
                    ' STYPE. In layout 7, a result with both values can therefore show two rows
                    ' captioned Specimen Type.
                    If Not IsDBNull(dtMaster.Rows(0)("MRC_FLUIDTYPE")) Then
                        _FileData = _FileData.Replace("[datafluidtype]", FormatLesserGreaterSymbols(dtMaster.Rows(0)("MRC_FLUIDTYPE")))
                        _FileData = _FileData.Replace("[tdfluidtype]", "Specimen Type")
                        _FileData = _FileData.Replace("[tdcolfluidtype]", ":")
                    Else
                        _FileData = _FileData.Replace("[datafluidtype]", "")
                        _FileData = _FileData.Replace("[tdfluidtype]", "")
                        _FileData = _FileData.Replace("[tdcolfluidtype]", "")
                    End If
                    If Not IsDBNull(dtMaster.Rows(0)("MRC_REMARKS")) Then
                        ' MRC_REMARKS was encoded with the master columns and goes in unchanged;
                        ' escaping it here as well would encode it twice.
                        _FileData = _FileData.Replace("[Remarks]", dtMaster.Rows(0)("MRC_REMARKS"))
                        If ReamrksCaptnChangeFlag = 1 Then
                            _FileData = _FileData.Replace("[tdrmrks]", "Note")
                        Else
                            _FileData = _FileData.Replace("[tdrmrks]", "Remarks")
                        End If

                        _FileData = _FileData.Replace("[tdcolrmrks]", ":")
                    Else
                        ' A null MRC_REMARKS blanks only these three tokens. A literal "Remarks :"
                        ' caption elsewhere in the template is handled by the growth remarks test
                        ' further down, not here.
                        _FileData = _FileData.Replace("[Remarks]", "")
                        _FileData = _FileData.Replace("[tdrmrks]", "")
                        _FileData = _FileData.Replace("[tdcolrmrks]", "")
                    End If
                    ' MRC_CULTUREREPORT is one of the encoded columns and goes in unchanged. Its
                    ' caption is fixed and does not follow ReamrksCaptnChangeFlag.
                    If Not IsDBNull(dtMaster.Rows(0)("MRC_CULTUREREPORT")) Then
                        _FileData = _FileData.Replace("[CultureReport]", dtMaster.Rows(0)("MRC_CULTUREREPORT"))


                        _FileData = _FileData.Replace("[tdCulturereport]", "Culture Report")
                        _FileData = _FileData.Replace("[tdcolCultureReport]", ":")
                    Else
                        _FileData = _FileData.Replace("[CultureReport]", "")
                        _FileData = _FileData.Replace("[tdCulturereport]", "")
                        _FileData = _FileData.Replace("[tdcolCultureReport]", "")
                    End If
                    ' Layout 7 shows the extended specimen and resistance fields. Every other
                    ' layout blanks the same tokens so that none of them prints raw.
                    If sMictype = "7" Then

                        ' MRD_RECEIPT is tested for DBNull before formatting, so a null receipt
                        ' time blanks the whole row and GetDateString is never called with it.
                        If Not IsDBNull(dtMaster.Rows(0)("MRD_RECEIPT")) Then
                            ' Receipt date in day, month, year order with a 12-hour clock and an
                            ' AM/PM marker.
                            _FileData = _FileData.Replace("[ReceiptDate]", _genFun.GetDateString(dtMaster.Rows(0)("MRD_RECEIPT"), "dd/MM/yyyy hh:mm:ss tt"))
                            _FileData = _FileData.Replace("[RecpDate]", "Receipt Date")
                            _FileData = _FileData.Replace("[RecpDtcol]", ":")

                        Else
                            _FileData = _FileData.Replace("[ReceiptDate]", "")
                            _FileData = _FileData.Replace("[RecpDate]", "")
                            _FileData = _FileData.Replace("[RecpDtcol]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("STYPE")) Then
                            ' STYPE was encoded with the master columns and goes in unchanged.
                            _FileData = _FileData.Replace("[dataSpecimenType]", dtMaster.Rows(0)("STYPE"))
                            _FileData = _FileData.Replace("[tdcolSpecimenType]", ":")
                            _FileData = _FileData.Replace("[SpecimenType]", "Specimen Type")
                        Else
                            _FileData = _FileData.Replace("[dataSpecimenType]", "")
                            _FileData = _FileData.Replace("[tdcolSpecimenType]", "")
                            _FileData = _FileData.Replace("[SpecimenType]", "")
                        End If

                        ' The row is hidden when the value is null or exactly "0". Val reads the
                        ' leading number, so "2.5" prints 2.5 ml and "5ml" prints 5 ml. "0.0"
                        ' passes the test and prints 0 ml.
                        If Not IsDBNull(dtMaster.Rows(0)("MRN_SAMPLEVOL")) AndAlso dtMaster.Rows(0)("MRN_SAMPLEVOL") <> "0" Then
                            _FileData = _FileData.Replace("[dataSampleVolume]", Val(dtMaster.Rows(0)("MRN_SAMPLEVOL")) & " ml")
                            _FileData = _FileData.Replace("[tdcolSampleVolume]", ":")
                            _FileData = _FileData.Replace("[SampleVolume]", "Sample Volume")
                        Else
                            _FileData = _FileData.Replace("[dataSampleVolume]", "")
                            _FileData = _FileData.Replace("[tdcolSampleVolume]", "")
                            _FileData = _FileData.Replace("[SampleVolume]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("ANOTOMICALSITE")) Then
                            ' ANOTOMICALSITE is not among the encoded columns, so its angle
                            ' brackets are escaped here.
                            _FileData = _FileData.Replace("[dataAnatomicalSite]", dtMaster.Rows(0)("ANOTOMICALSITE").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolAnatomicalSite]", ":")
                            _FileData = _FileData.Replace("[AnatomicalSite]", "Anatomical Site")
                        Else
                            _FileData = _FileData.Replace("[dataAnatomicalSite]", "")
                            _FileData = _FileData.Replace("[tdcolAnatomicalSite]", "")
                            _FileData = _FileData.Replace("[AnatomicalSite]", "")
                        End If

                        ' STATUSSTR is not among the encoded columns. Replace is called on the
                        ' column value itself, so this field and the similar ones below depend on
                        ' the column holding text. GramStain alone converts with ToString first.
                        If Not IsDBNull(dtMaster.Rows(0)("STATUSSTR")) Then
                            _FileData = _FileData.Replace("[dataStatus]", dtMaster.Rows(0)("STATUSSTR").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolStatus]", ":")
                            _FileData = _FileData.Replace("[Status]", "Status")
                        Else
                            _FileData = _FileData.Replace("[dataStatus]", "")
                            _FileData = _FileData.Replace("[tdcolStatus]", "")
                            _FileData = _FileData.Replace("[Status]", "")
                        End If

                        ' MRD_RESULTTIME is neither escaped nor passed through GetDateString. It
                        ' prints in whatever form the implicit string conversion of the column
                        ' value gives, which can differ from the receipt date's dd/MM/yyyy
                        ' hh:mm:ss tt form.
                        If Not IsDBNull(dtMaster.Rows(0)("MRD_RESULTTIME")) Then
                            _FileData = _FileData.Replace("[dataDtPositivity]", dtMaster.Rows(0)("MRD_RESULTTIME"))
                            _FileData = _FileData.Replace("[tdcolDtPositivity]", ":")
                            _FileData = _FileData.Replace("[DtPositivity]", "Date and time of positivity")
                        Else
                            _FileData = _FileData.Replace("[dataDtPositivity]", "")
                            _FileData = _FileData.Replace("[tdcolDtPositivity]", "")
                            _FileData = _FileData.Replace("[DtPositivity]", "")
                        End If

                        ' This and the fields below come from master row 0. The stain and
                        ' resistance blocks that layout 7 builds later read separate values from
                        ' the stored result object, so the same kind of finding can appear in both
                        ' places.
                        If Not IsDBNull(dtMaster.Rows(0)("MICROSCOPY")) Then
                            _FileData = _FileData.Replace("[dataMicroscopy]", dtMaster.Rows(0)("MICROSCOPY").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolMicroscopy]", ":")
                            _FileData = _FileData.Replace("[Microscopy]", "Microscopy")
                        Else
                            _FileData = _FileData.Replace("[dataMicroscopy]", "")
                            _FileData = _FileData.Replace("[tdcolMicroscopy]", "")
                            _FileData = _FileData.Replace("[Microscopy]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("PusCells")) Then
                            _FileData = _FileData.Replace("[dataPusCells]", dtMaster.Rows(0)("PusCells").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolPusCells]", ":")
                            _FileData = _FileData.Replace("[PusCells]", "Pus Cells")
                        Else
                            _FileData = _FileData.Replace("[dataPusCells]", "")
                            _FileData = _FileData.Replace("[tdcolPusCells]", "")
                            _FileData = _FileData.Replace("[PusCells]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("EpithelialCells")) Then
                            _FileData = _FileData.Replace("[dataEpithelialCells]", dtMaster.Rows(0)("EpithelialCells").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolEpithelialCells]", ":")
                            _FileData = _FileData.Replace("[EpithelialCells]", "Epithelial Cells")
                        Else
                            _FileData = _FileData.Replace("[dataEpithelialCells]", "")
                            _FileData = _FileData.Replace("[tdcolEpithelialCells]", "")
                            _FileData = _FileData.Replace("[EpithelialCells]", "")
                        End If

                        ' GramStain is converted with ToString before the Replace calls, so a
                        ' column value that is not text is handled here as well.
                        If Not IsDBNull(dtMaster.Rows(0)("GramStain")) Then
                            _FileData = _FileData.Replace("[dataGramStain]", dtMaster.Rows(0)("GramStain").ToString.Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolGramStain]", ":")
                            _FileData = _FileData.Replace("[GramStain]", "Gram Stain")
                        Else
                            _FileData = _FileData.Replace("[dataGramStain]", "")
                            _FileData = _FileData.Replace("[tdcolGramStain]", "")
                            _FileData = _FileData.Replace("[GramStain]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("ZiehlNeelsen")) Then
                            _FileData = _FileData.Replace("[dataZiehlNeelsen]", dtMaster.Rows(0)("ZiehlNeelsen").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolZiehlNeelsen]", ":")
                            _FileData = _FileData.Replace("[ZiehlNeelsen]", "Ziehl Neelsen")
                        Else
                            _FileData = _FileData.Replace("[dataZiehlNeelsen]", "")
                            _FileData = _FileData.Replace("[tdcolZiehlNeelsen]", "")
                            _FileData = _FileData.Replace("[ZiehlNeelsen]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("Grading")) Then
                            _FileData = _FileData.Replace("[dataGrading]", dtMaster.Rows(0)("Grading").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolGrading]", ":")
                            _FileData = _FileData.Replace("[Grading]", "Grading")
                        Else
                            _FileData = _FileData.Replace("[dataGrading]", "")
                            _FileData = _FileData.Replace("[tdcolGrading]", "")
                            _FileData = _FileData.Replace("[Grading]", "")
                        End If

                        ' From ESBL onward, every field keeps the same pattern: escaped value,
                        ' colon, then a fixed caption. Each caption is plain text typed here and
                        ' does not depend on any setting.
                        If Not IsDBNull(dtMaster.Rows(0)("ESBL")) Then
                            _FileData = _FileData.Replace("[dataESBL]", dtMaster.Rows(0)("ESBL").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolESBL]", ":")
                            _FileData = _FileData.Replace("[ESBL]", "ESBL")
                        Else
                            _FileData = _FileData.Replace("[dataESBL]", "")
                            _FileData = _FileData.Replace("[tdcolESBL]", "")
                            _FileData = _FileData.Replace("[ESBL]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("BetaLactamase")) Then
                            _FileData = _FileData.Replace("[dataBetaLactamase]", dtMaster.Rows(0)("BetaLactamase").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolBetaLactamase]", ":")
                            _FileData = _FileData.Replace("[BetaLactamase]", "Beta-lactamase")
                        Else
                            _FileData = _FileData.Replace("[dataBetaLactamase]", "")
                            _FileData = _FileData.Replace("[tdcolBetaLactamase]", "")
                            _FileData = _FileData.Replace("[BetaLactamase]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("ProbableContaminant")) Then
                            _FileData = _FileData.Replace("[dataProbableContaminant]", dtMaster.Rows(0)("ProbableContaminant").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolProbableContaminant]", ":")
                            _FileData = _FileData.Replace("[ProbableContaminant]", "Probable Contaminant")
                        Else
                            _FileData = _FileData.Replace("[dataProbableContaminant]", "")
                            _FileData = _FileData.Replace("[tdcolProbableContaminant]", "")
                            _FileData = _FileData.Replace("[ProbableContaminant]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("VRE")) Then
                            _FileData = _FileData.Replace("[dataVRE]", dtMaster.Rows(0)("VRE").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolVRE]", ":")
                            _FileData = _FileData.Replace("[VRE]", "VRE")
                        Else
                            _FileData = _FileData.Replace("[dataVRE]", "")
                            _FileData = _FileData.Replace("[tdcolVRE]", "")
                            _FileData = _FileData.Replace("[VRE]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("Carbapenemase")) Then
                            _FileData = _FileData.Replace("[dataCarbapenemase]", dtMaster.Rows(0)("Carbapenemase").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolCarbapenemase]", ":")
                            _FileData = _FileData.Replace("[Carbapenemase]", "Carbapenemase")
                        Else
                            _FileData = _FileData.Replace("[dataCarbapenemase]", "")
                            _FileData = _FileData.Replace("[tdcolCarbapenemase]", "")
                            _FileData = _FileData.Replace("[Carbapenemase]", "")
                        End If

                        ' The AMPC caption is written with a space, AMP C. It matches the label
                        ' the layout-7 per-organism block uses for the same finding.
                        If Not IsDBNull(dtMaster.Rows(0)("AMPC")) Then
                            _FileData = _FileData.Replace("[dataAMPC]", dtMaster.Rows(0)("AMPC").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolAMPC]", ":")
                            _FileData = _FileData.Replace("[AMPC]", "AMP C")
                        Else
                            _FileData = _FileData.Replace("[dataAMPC]", "")
                            _FileData = _FileData.Replace("[tdcolAMPC]", "")
                            _FileData = _FileData.Replace("[AMPC]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("MethicillinResistance")) Then
                            _FileData = _FileData.Replace("[dataMethicillinResistance]", dtMaster.Rows(0)("MethicillinResistance").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolMethicillinResistance]", ":")
                            _FileData = _FileData.Replace("[MethicillinResistance]", "Methicillin Resistance")
                        Else
                            _FileData = _FileData.Replace("[dataMethicillinResistance]", "")
                            _FileData = _FileData.Replace("[tdcolMethicillinResistance]", "")
                            _FileData = _FileData.Replace("[MethicillinResistance]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("Metallobetalactamase")) Then
                            _FileData = _FileData.Replace("[dataMetallobetalactamase]", dtMaster.Rows(0)("Metallobetalactamase").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolMetallobetalactamase]", ":")
                            _FileData = _FileData.Replace("[Metallobetalactamase]", "Metallobetalactamase")
                        Else
                            _FileData = _FileData.Replace("[dataMetallobetalactamase]", "")
                            _FileData = _FileData.Replace("[tdcolMetallobetalactamase]", "")
                            _FileData = _FileData.Replace("[Metallobetalactamase]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("InducibleClindamycinResistance")) Then
                            _FileData = _FileData.Replace("[dataInducibleClindamycinResistance]", dtMaster.Rows(0)("InducibleClindamycinResistance").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolInducibleClindamycinResistance]", ":")
                            _FileData = _FileData.Replace("[InducibleClindamycinResistance]", "Inducible Clindamycin Resistance")
                        Else
                            _FileData = _FileData.Replace("[dataInducibleClindamycinResistance]", "")
                            _FileData = _FileData.Replace("[tdcolInducibleClindamycinResistance]", "")
                            _FileData = _FileData.Replace("[InducibleClindamycinResistance]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("FluorescentStain")) Then
                            _FileData = _FileData.Replace("[dataFluorescentStain]", dtMaster.Rows(0)("FluorescentStain").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolFluorescentStain]", ":")
                            _FileData = _FileData.Replace("[FluorescentStain]", "Fluorescent Stain")
                        Else
                            _FileData = _FileData.Replace("[dataFluorescentStain]", "")
                            _FileData = _FileData.Replace("[tdcolFluorescentStain]", "")
                            _FileData = _FileData.Replace("[FluorescentStain]", "")
                        End If

                        If Not IsDBNull(dtMaster.Rows(0)("SpecialStain")) Then
                            _FileData = _FileData.Replace("[dataSpecialStain]", dtMaster.Rows(0)("SpecialStain").Replace("<", "&lt;").Replace(">", "&gt;"))
                            _FileData = _FileData.Replace("[tdcolSpecialStain]", ":")
                            _FileData = _FileData.Replace("[SpecialStain]", "Special Stain")
                        Else
                            _FileData = _FileData.Replace("[dataSpecialStain]", "")
                            _FileData = _FileData.Replace("[tdcolSpecialStain]", "")
                            _FileData = _FileData.Replace("[SpecialStain]", "")
                        End If
                    Else
                        ' Outside layout 7, the extended tokens are blanked here. Any token added
                        ' to the template must also be added to this list, or it prints raw in the
                        ' other layouts.
                        _FileData = _FileData.Replace("[ReceiptDate]", "")
                        _FileData = _FileData.Replace("[RecpDate]", "")
                        _FileData = _FileData.Replace("[RecpDtcol]", "")
                        ' [Lab] and [LabCol] are cleared only on this branch. In layout 7 this
                        ' method leaves them untouched.
                        _FileData = _FileData.Replace("[Lab]", "")
                        _FileData = _FileData.Replace("[LabCol]", "")
                        ' [LabNo] and the three fluid type tokens were already replaced above,
                        ' whatever the layout. These four calls find nothing, so the lab number
                        ' and the fluid type row still print outside layout 7.
                        _FileData = _FileData.Replace("[LabNo]", "")
                        _FileData = _FileData.Replace("[datafluidtype]", "")
                        _FileData = _FileData.Replace("[tdfluidtype]", "")
                        _FileData = _FileData.Replace("[tdcolfluidtype]", "")
                        _FileData = _FileData.Replace("[dataSpecimenType]", "")
                        _FileData = _FileData.Replace("[tdcolSpecimenType]", "")
                        _FileData = _FileData.Replace("[SpecimenType]", "")
                        _FileData = _FileData.Replace("[dataSampleVolume]", "")
                        _FileData = _FileData.Replace("[tdcolSampleVolume]", "")
                        _FileData = _FileData.Replace("[SampleVolume]", "")
                        _FileData = _FileData.Replace("[dataAnatomicalSite]", "")
                        _FileData = _FileData.Replace("[tdcolAnatomicalSite]", "")
                        _FileData = _FileData.Replace("[AnatomicalSite]", "")
                        _FileData = _FileData.Replace("[dataStatus]", "")
                        _FileData = _FileData.Replace("[tdcolStatus]", "")
                        _FileData = _FileData.Replace("[Status]", "")
                        _FileData = _FileData.Replace("[dataDtPositivity]", "")
                        _FileData = _FileData.Replace("[tdcolDtPositivity]", "")
                        _FileData = _FileData.Replace("[DtPositivity]", "")

                        _FileData = _FileData.Replace("[dataMicroscopy]", "")
                        _FileData = _FileData.Replace("[tdcolMicroscopy]", "")
                        _FileData = _FileData.Replace("[Microscopy]", "")

                        _FileData = _FileData.Replace("[dataPusCells]", "")
                        _FileData = _FileData.Replace("[tdcolPusCells]", "")
                        _FileData = _FileData.Replace("[PusCells]", "")

                        _FileData = _FileData.Replace("[dataEpithelialCells]", "")
                        _FileData = _FileData.Replace("[tdcolEpithelialCells]", "")
                        _FileData = _FileData.Replace("[EpithelialCells]", "")

                        _FileData = _FileData.Replace("[dataGramStain]", "")
                        _FileData = _FileData.Replace("[tdcolGramStain]", "")
                        _FileData = _FileData.Replace("[GramStain]", "")

                        _FileData = _FileData.Replace("[dataZiehlNeelsen]", "")
                        _FileData = _FileData.Replace("[tdcolZiehlNeelsen]", "")
                        _FileData = _FileData.Replace("[ZiehlNeelsen]", "")

                        _FileData = _FileData.Replace("[dataGrading]", "")
                        _FileData = _FileData.Replace("[tdcolGrading]", "")
                        _FileData = _FileData.Replace("[Grading]", "")

                        _FileData = _FileData.Replace("[dataESBL]", "")
                        _FileData = _FileData.Replace("[tdcolESBL]", "")
                        _FileData = _FileData.Replace("[ESBL]", "")

                        _FileData = _FileData.Replace("[dataBetaLactamase]", "")
                        _FileData = _FileData.Replace("[tdcolBetaLactamase]", "")
                        _FileData = _FileData.Replace("[BetaLactamase]", "")

                        _FileData = _FileData.Replace("[dataProbableContaminant]", "")
                        _FileData = _FileData.Replace("[tdcolProbableContaminant]", "")
                        _FileData = _FileData.Replace("[ProbableContaminant]", "")

                        _FileData = _FileData.Replace("[dataVRE]", "")
                        _FileData = _FileData.Replace("[tdcolVRE]", "")
                        _FileData = _FileData.Replace("[VRE]", "")

                        _FileData = _FileData.Replace("[dataCarbapenemase]", "")
                        _FileData = _FileData.Replace("[tdcolCarbapenemase]", "")
                        _FileData = _FileData.Replace("[Carbapenemase]", "")

                        _FileData = _FileData.Replace("[dataAMPC]", "")
                        _FileData = _FileData.Replace("[tdcolAMPC]", "")
                        _FileData = _FileData.Replace("[AMPC]", "")

                        _FileData = _FileData.Replace("[dataMethicillinResistance]", "")
                        _FileData = _FileData.Replace("[tdcolMethicillinResistance]", "")
                        _FileData = _FileData.Replace("[MethicillinResistance]", "")

                        _FileData = _FileData.Replace("[dataMetallobetalactamase]", "")
                        _FileData = _FileData.Replace("[tdcolMetallobetalactamase]", "")
                        _FileData = _FileData.Replace("[Metallobetalactamase]", "")

                        _FileData = _FileData.Replace("[dataInducibleClindamycinResistance]", "")
                        _FileData = _FileData.Replace("[tdcolInducibleClindamycinResistance]", "")
                        _FileData = _FileData.Replace("[InducibleClindamycinResistance]", "")

                        _FileData = _FileData.Replace("[dataFluorescentStain]", "")
                        _FileData = _FileData.Replace("[tdcolFluorescentStain]", "")
                        _FileData = _FileData.Replace("[FluorescentStain]", "")

                        _FileData = _FileData.Replace("[dataSpecialStain]", "")
                        _FileData = _FileData.Replace("[tdcolSpecialStain]", "")
                        _FileData = _FileData.Replace("[SpecialStain]", "")
                    End If
                    ' TSC_CHECKED takes precedence: P marks the group provisional and N unverified
                    ' before the printed flag is looked at. Only a printed group with PrintStat
                    ' "D" and ShowDuplicate set to 1 gets the duplicate mark. Each mark is
                    ' appended with no space, e.g. "Culture(DUPLICATE)".
                    If dtMaster.Rows(0)("TSC_CHECKED") = "P" Then
                        ' TESTGROUPNAME was encoded at load, and the suffix is literal text. For
                        ' example, group Urine Culture with TSC_CHECKED P prints Urine
                        ' Culture(PROVISIONAL RESULT).
                        _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)")
                    ElseIf dtMaster.Rows(0)("TSC_CHECKED") = "N" Then
                        _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)")
                    ElseIf dtMaster.Rows(0)("TSC_PRINTED") = "Y" Then

                        If PrintStat = "D" Then
                            ' ShowDuplicate is read only on this path. A non-numeric value
                            ' therefore fails only for a printed group with PrintStat D, and then
                            ' the Catch logs it with [TestGroup] still raw.
                            Dim DuplicateFlag As Integer = ConfigurationManager.AppSettings("ShowDuplicate")
                            If IsNothing(DuplicateFlag) Then
                                DuplicateFlag = 0
                            End If
                            If DuplicateFlag = 1 Then
                                _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)")
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME"))
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME"))
                        End If

                    Else
                        ' Any other combination of TSC_CHECKED and TSC_PRINTED prints the plain
                        ' group name without a suffix.
                        _FileData = _FileData.Replace("[TestGroup]", dtMaster.Rows(0)("TESTGROUPNAME"))
                    End If
                End If
                'Formatting of microbiology printing
                Dim OrderedOrgCntName As String = ""
                Dim OrderedGrowthDesc As String = ""
                Dim OrderedGrowthRemrksDesc As String = ""

                ' This and everything after it run even when dtMaster has no rows. Rows(0) then
                ' throws, the Catch logs it, and the tokens not yet replaced stay in the template.
                Dim dtOrgData As DataTable = New LabResultBLL().GetOrganismDataForPrint(dtMaster.Rows(0)("MRC_SLNO"))
                ' Called before the Nothing check, because HtmlEncodeTextColumns returns at once
                ' on Nothing.
                HtmlEncodeTextColumns(dtOrgData, "ORC_DESC")
                ' When dtOrgData is Nothing or empty, the three list strings stay empty. The list
                ' tokens are then filled with nothing, and the Remarks caption test below sees an
                ' empty remarks string.
                If Not IsNothing(dtOrgData) Then
                    If dtOrgData.Rows.Count > 0 Then
                        ' With flag 1, the distinct organism and growth pairs decide between the
                        ' single-line NGRO report and the plain lists.
                        If GrowthDetailsFlag = 1 Then
                            ' Distinct pairs are taken over ORGCODE and GROWTH only. Rows that
                            ' differ just in description or remarks collapse into one pair for the
                            ' single-line test.
                            Dim orgView As New DataView(dtOrgData)
                            Dim orgDistinct As DataTable = orgView.ToTable(True, "ORGCODE", "GROWTH")
                            Dim dt As DataTable
                            ' The empty sort string keeps the default row order. Only the count
                            ' and the code of the first pair are read below.
                            Dim orgRows As DataRow() = orgDistinct.Select("[ORGCODE] IS NOT NULL", "")
                            ' Rows that all lack an organism code leave no row here, and take the
                            ' list form below.
                            dt = If(orgRows.Any, System.Data.DataTableExtensions.CopyToDataTable(orgRows), New DataTable)


                            ' The single-line report form is used only when there is exactly one
                            ' distinct non-null (ORGCODE, GROWTH) pair and its code is NGRO. Two
                            ' NGRO rows with different GROWTH text count as two pairs and take the
                            ' list form.
                            If dt.Rows.Count = 1 Then
                                ' For example, two rows both (NGRO, No growth) plus one row with
                                ' no organism code leave a single pair and reach the single-line
                                ' form. NGRO beside any other organism code leaves two pairs and
                                ' never gets here.
                                If dt.Rows(0)("ORGCODE") = "NGRO" Then
                                    ' The list tokens are blanked because the single Report row
                                    ' inserted below stands in for the whole organism list.
                                    _FileData = _FileData.Replace("[Organisms]", "")
                                    _FileData = _FileData.Replace("[Growth]", "")
                                    _FileData = _FileData.Replace("[GrowthRemarks]", "")
                                    ' These four literals must match the legend text in the
                                    ' template character for character. A template with any other
                                    ' wording keeps its legend. Each call removes every occurrence
                                    ' of its text.
                                    _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I</b>-Intermediate Sensitive.", "")
                                    _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>MS</b>-Moderate Sensitive.", "")
                                    _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I/MS</b>-Moderate Sensitive.", "")
                                    _FileData = _FileData.Replace("<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I/MS</b>-Intermediate Sensitive.", "")
                                    ' These captions are removed as plain text anywhere in the
                                    ' template, not only next to the organism list. Any other
                                    ' "Growth :" or "Remarks :" label elsewhere in the template
                                    ' goes as well.
                                    _FileData = _FileData.Replace("Organisms Isolated :", "")
                                    _FileData = _FileData.Replace("Growth :", "")
                                    _FileData = _FileData.Replace("Remarks :", "")
                                    ' GROWTH goes through HttpUtility.HtmlEncode here, so the ^^
                                    ' and /^ markers stay literal text, unlike in the list forms.
                                    ' For example, GROWTH "No growth after 48 hrs" fills the
                                    ' Report cell as written, and a null GROWTH shows the dash
                                    ' placeholder.
                                    _FileData = _FileData.Replace("[GrowthReport]", "<tr><td style='text-align: left; vertical-align: top;'>Report</td><td style='width: 20px; text-align: center; vertical-align: top;'>:</td><td style='vertical-align: top;'>" & If(IsDBNull(dt.Rows(0)("GROWTH")), "<span class='nodata'>---</span>", HttpUtility.HtmlEncode(dt.Rows(0)("GROWTH").ToString)) & "</td></tr>")
                                    ' The jump passes over the organism list tokens and over the
                                    ' assignment of iExistingRowCount. On this path that count
                                    ' keeps its default of 0 for every layout that reads it.
                                    GoTo skiporg
                                Else
                                    ' Only these plain <ol> openers can produce the
                                    ' four-blank-item string tested for the Remarks caption.
                                    OrderedOrgCntName = "<ol>"
                                    ' The growth list always carries the olGrowth class. Only the
                                    ' organism and remarks lists open as a plain <ol> on this
                                    ' path.
                                    OrderedGrowthDesc = "<ol class='olGrowth'>"
                                    OrderedGrowthRemrksDesc = "<ol>"
                                    ' The loop walks every row of dtOrgData, not the distinct
                                    ' pairs in dt. Repeated organism rows therefore print as
                                    ' repeated items.
                                    For i = 0 To dtOrgData.Rows.Count - 1
                                        ' ORC_DESC was encoded right after loading and goes in
                                        ' unchanged.
                                        OrderedOrgCntName = OrderedOrgCntName & "<li>" & dtOrgData.Rows(i)("ORC_DESC") & "</li>"
                                        ' Angle brackets are escaped before the ^^ and /^ markers
                                        ' become sup tags. In the other order the tags just added
                                        ' would be escaped too and print as text. For example,
                                        ' GROWTH "10^^5/^ CFU" prints as 10<sup>5</sup> CFU, and
                                        ' "<10^^3/^" prints as &lt;10<sup>3</sup>. An NGRO row or
                                        ' a null GROWTH prints the dash placeholder instead.
                                        OrderedGrowthDesc = OrderedGrowthDesc & "<li>" & If(If(IsDBNull(dtOrgData.Rows(i)("ORGCODE")), " ", dtOrgData.Rows(i)("ORGCODE")) = "NGRO", "<span class='nodata'>---</span>", If(IsDBNull(dtOrgData.Rows(i)("GROWTH")), "<span class='nodata'>---</span>", dtOrgData.Rows(i)("GROWTH").ToString.Replace("<", "&lt;").Replace(">", "&gt;").Replace("^^", "<sup>").Replace("/^", "</sup>"))) & "</li>"
                                        ' A null remark becomes a single space, so each list gets
                                        ' one item per organism row. Item n of each list refers to
                                        ' organism row n.
                                        OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "<li>" & If(IsDBNull(dtOrgData.Rows(i)("GROWTH_REMARKS")), " ", dtOrgData.Rows(i)("GROWTH_REMARKS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                                    Next
                                    ' The closing tags make each list string non-empty even when
                                    ' every item is blank. That is why the Remarks test below
                                    ' compares against a whole four-item string rather than
                                    ' checking for emptiness.
                                    OrderedOrgCntName = OrderedOrgCntName & "</ol>"
                                    OrderedGrowthDesc = OrderedGrowthDesc & "</ol>"
                                    OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "</ol>"
                                End If
                            Else
                                ' Two or more distinct pairs, including an NGRO row beside real
                                ' growth, take the ordinary list form.
                                OrderedOrgCntName = "<ol>"
                                OrderedGrowthDesc = "<ol class='olGrowth'>"
                                OrderedGrowthRemrksDesc = "<ol>"
                                ' Same item rules as the single-pair branch. An NGRO row gets the
                                ' dash in the growth list and its own remark in the remarks list,
                                ' so item n of every list still belongs to row n.
                                For i = 0 To dtOrgData.Rows.Count - 1
                                    OrderedOrgCntName = OrderedOrgCntName & "<li>" & dtOrgData.Rows(i)("ORC_DESC") & "</li>"
                                    OrderedGrowthDesc = OrderedGrowthDesc & "<li>" & If(If(IsDBNull(dtOrgData.Rows(i)("ORGCODE")), " ", dtOrgData.Rows(i)("ORGCODE")) = "NGRO", "<span class='nodata'>---</span>", If(IsDBNull(dtOrgData.Rows(i)("GROWTH")), "<span class='nodata'>---</span>", dtOrgData.Rows(i)("GROWTH").ToString.Replace("<", "&lt;").Replace(">", "&gt;").Replace("^^", "<sup>").Replace("/^", "</sup>"))) & "</li>"
                                    OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "<li>" & If(IsDBNull(dtOrgData.Rows(i)("GROWTH_REMARKS")), " ", dtOrgData.Rows(i)("GROWTH_REMARKS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                                Next
                                OrderedOrgCntName = OrderedOrgCntName & "</ol>"
                                OrderedGrowthDesc = OrderedGrowthDesc & "</ol>"
                                OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "</ol>"
                            End If
                        Else

                            ' Used whenever GrowthDetailsFlag is not 1, which includes a missing
                            ' setting. There is no single-line form here: a lone NGRO row still
                            ' produces three one-item lists, with an empty growth item.
                            OrderedOrgCntName = "<ol class='olOrganism'>"
                            OrderedGrowthDesc = "<ol class='olGrowth'>"
                            OrderedGrowthRemrksDesc = "<ol class='olRemarks' >"
                            For i = 0 To dtOrgData.Rows.Count - 1
                                OrderedOrgCntName = OrderedOrgCntName & "<li>" & dtOrgData.Rows(i)("ORC_DESC") & "</li>"
                                ' Here a null ORGCODE and NGRO both give an empty item rather than
                                ' the dash. The item is still written so the three lists stay
                                ' aligned.
                                OrderedGrowthDesc = OrderedGrowthDesc & "<li>" & If(IsDBNull(dtOrgData.Rows(i)("ORGCODE")), "", If(dtOrgData.Rows(i)("ORGCODE") = "NGRO", "", If(IsDBNull(dtOrgData.Rows(i)("GROWTH")), "<span class='nodata'>---</span>", dtOrgData.Rows(i)("GROWTH").ToString.Replace("<", "&lt;").Replace(">", "&gt;").Replace("^^", "<sup>").Replace("/^", "</sup>")))) & "</li>"
                                ' As in the other branches, a null remark still yields an item, so
                                ' the remarks list has exactly as many items as the organism list.
                                OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "<li>" & If(IsDBNull(dtOrgData.Rows(i)("GROWTH_REMARKS")), " ", dtOrgData.Rows(i)("GROWTH_REMARKS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")) & "</li>"
                            Next
                            OrderedOrgCntName = OrderedOrgCntName & "</ol>"
                            OrderedGrowthDesc = OrderedGrowthDesc & "</ol>"
                            OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & "</ol>"
                        End If

                    End If
                End If
                ' Reached only on the list paths; the single-line path blanked these tokens itself
                ' and jumps past. With no organism rows, both tokens become empty strings.
                _FileData = _FileData.Replace("[Organisms]", OrderedOrgCntName)
                _FileData = _FileData.Replace("[Growth]", OrderedGrowthDesc)
                ' Only two shapes of the remarks list hide the Remarks caption. One is an empty
                ' string, which means no organism rows were listed. The other is exactly four
                ' blank items from a builder that opens a plain <ol>. Two blank items, "<ol><li>
                ' </li><li> </li></ol>", keep the caption, and so does any list opened with the
                ' olRemarks class.
                If OrderedGrowthRemrksDesc.Trim.Length = 0 OrElse OrderedGrowthRemrksDesc.Trim = "<ol><li> </li><li> </li><li> </li><li> </li></ol>" Then
                    ' This is a plain text Replace on the whole template. It removes every
                    ' occurrence of "Remarks :" anywhere in it, not only the one beside the growth
                    ' list.
                    _FileData = _FileData.Replace("Remarks :", "")
                End If
                ' Inserted only after the caption removal above. A growth remark that itself
                ' contains the text "Remarks :" is therefore not cut by that plain-text Replace.
                _FileData = _FileData.Replace("[GrowthRemarks]", OrderedGrowthRemrksDesc)
                ' Counts the organism rows that have a description; layout 4 uses it as the number
                ' of organism columns.
                Dim iExistingRowCount As Integer = dtOrgData.Select("[ORC_DESC] IS NOT NULL").Count
skiporg:
                ' The buffer holds the sensitivity markup from here on.
                OrderedOrgCntName = ""
                ' Layouts 5 and 7 replace this table with their own query, but the empty check
                ' below is made on this one.
                Dim dtSensitivity As DataTable = New LabResultBLL().GetAntibioticsPrint(dtMaster.Rows(0)("MRC_SLNO"))
                ' Encoded once here for every layout that draws from this table. Layouts 5 and 7
                ' replace it with a freshly loaded table and encode that one, so no table has
                ' ANC_DESC encoded twice.
                HtmlEncodeTextColumns(dtSensitivity, "ANC_DESC")
                Dim existingResult As MicrobiologyResultMaster
                ' Only layout 7 reads the stored result details; the other layouts get Nothing.
                If sMictype = "7" Then
                    ' The count and code passed here are BMC_CNT and PD_CODE from master row 0,
                    ' not the bmccnt and pdcode parameters. Only bmcslno is passed straight
                    ' through.
                    existingResult = New LabResultBLL().GetExistingMicrobiologyResult(bmcslno, dtMaster.Rows(0)("BMC_CNT"), dtMaster.Rows(0)("PD_CODE"))
                Else
                    existingResult = Nothing
                End If
                ' A Nothing result skips both branches, so the sensitivity tokens stay in the
                ' template; only an empty table blanks them. For layouts 5 and 7, this test and
                ' the row count refer to this first query, not to the table those layouts load in
                ' its place.
                If Not IsNothing(dtSensitivity) Then
                    ' Each layout case writes its own wrapper and body rows. After the Select, one
                    ' shared step fills the legend tokens whatever the case was.
                    If dtSensitivity.Rows.Count > 0 Then
                        ' sMictype picks the layout. Each case first puts a wrapper holding the
                        ' [MicrobiologyResult] token in place of [AntibioticSensitivity]. It then
                        ' rebuilds OrderedOrgCntName as the body rows, which replace that token
                        ' after the Select ends. Any value without a case inserts nothing, and
                        ' [AntibioticSensitivity] stays as it is.
                        Select Case sMictype
                            ' Layout 0 is a twelve-column grid with two antibiotics per row. Each
                            ' half has the antibiotic, four organism result codes and Min. Zone,
                            ' with the values printed as stored.
                            Case "0"
                                OrderedOrgCntName = "<div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                ' The first header row has Antibiotic, a four-wide Organism cell
                                ' and Min. Zone for each half. Every cell except Organism spans
                                ' both header rows.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                ' The second header row numbers the four organism columns 1 to 4
                                ' under each Organism heading. Column n is filled from MRC_SENn in
                                ' the body.
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                ' The [MicrobiologyResult] token sits inside tbody, so the body
                                ' rows built next land inside this table once the shared Replace
                                ' after the Select runs.
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                ' The wrapper must be inserted and the buffer cleared before the
                                ' rows are built. The same variable carries the rows into
                                ' [MicrobiologyResult] once the Select has finished.
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                ' Two antibiotics share each table row: row i goes on the left and
                                ' row i + 1 on the right. Five antibiotics give three rows,
                                ' pairing 0 with 1, 2 with 3, and 4 with six blank cells. Every
                                ' row therefore keeps the twelve cells the header defines.
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    ' ANC_DESC comes from the column encoded at load. The four
                                    ' codes and ANC_MINIMUM go in as stored in this layout.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN2") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN3") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN4") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_MINIMUM") & "</td>"
                                    ' The right half reads row i + 1 when it exists. With an odd
                                    ' number of antibiotics, the last row falls to the padding
                                    ' branch.
                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN2") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN3") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN4") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_MINIMUM") & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            ' Layout 1 uses the same header as layout 0. It differs only in the
                            ' result cells, which pad each code to two characters and may add a
                            ' MIC line.
                            Case "1"
                                OrderedOrgCntName = "<div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"
                                    ' Right(" " & code, 2) pads a one-letter code to two
                                    ' characters and keeps the last two of a longer one. "S" gives
                                    ' " S", "MS" stays "MS", and "ABC" gives "BC". A MIC value,
                                    ' when present, goes on a second line in small grey italics
                                    ' with its angle brackets escaped.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i)("MRC_SEN1"), 2) & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC1")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i)("MRC_MIC1").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i)("MRC_SEN2"), 2) & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC2")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i)("MRC_MIC2").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i)("MRC_SEN3"), 2) & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC3")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i)("MRC_MIC3").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i)("MRC_SEN4"), 2) & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC4")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i)("MRC_MIC4").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                    ' Min. Zone is printed as stored, with no MIC line under it.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_MINIMUM") & "</td>"
                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i + 1)("MRC_SEN1"), 2) & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC1")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i + 1)("MRC_MIC1").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i + 1)("MRC_SEN2"), 2) & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC2")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i + 1)("MRC_MIC2").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i + 1)("MRC_SEN3"), 2) & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC3")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i + 1)("MRC_MIC3").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & Right(" " & dtSensitivity.Rows(i + 1)("MRC_SEN4"), 2) & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC4")), "", "<br /><span style='color: #ccc !important; font-style: italic;font-size:10px;'>" & dtSensitivity.Rows(i + 1)("MRC_MIC4").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</span>") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_MINIMUM") & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            ' Layout 2 has three header rows and eighteen columns. Under each
                            ' organism number there is a Result and a MIC column, and there is no
                            ' Min. Zone.
                            Case "2"
                                OrderedOrgCntName = "<div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                ' The Antibiotic cells span all three header rows. Each Organism
                                ' cell spans eight columns, two for each of the four organisms.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;width:13%;' rowspan='3'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='8'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;width:13%;' rowspan='3'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;text-align:center;' colspan='8' ><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                ' The third header row names each column pair Result, then MIC.
                                ' The body writes the two values in that same order.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;width:7%;'>MIC</td>"

                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:8%;'>Result</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;width:7%;'>MIC</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                ' Each half of a row is an antibiotic cell plus a Result and a MIC
                                ' cell for each of four organisms, nine cells in all. A missing
                                ' right-hand antibiotic is padded with nine blank cells, so the
                                ' row matches the eighteen header columns.
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"

                                    ' Every "MS" in the code prints as "I", so "MS" becomes "I"
                                    ' and "S" stays "S".
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN1")), "", dtSensitivity.Rows(i)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                    ' Brackets become numeric entities before each asterisk is
                                    ' raised to a superscript. In the reverse order the sup tags
                                    ' would be escaped as well. MIC "<=0.5*" prints as
                                    ' &#60;=0.5<sup>*</sup>.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC1")), "", dtSensitivity.Rows(i)("MRC_MIC1").ToString.Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN2")), "", dtSensitivity.Rows(i)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                    ' MRC_MIC2 to MRC_MIC4 call Replace on the value without
                                    ' ToString, so they depend on the column holding text.
                                    ' MRC_MIC1 converts with ToString first.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC2")), "", dtSensitivity.Rows(i)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN3")), "", dtSensitivity.Rows(i)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC3")), "", dtSensitivity.Rows(i)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"


                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN4")), "", dtSensitivity.Rows(i)("MRC_SEN4").Replace("MS", "I")) & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC4")), "", dtSensitivity.Rows(i)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN1")), "", dtSensitivity.Rows(i + 1)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC1")), "", dtSensitivity.Rows(i + 1)("MRC_MIC1").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN2")), "", dtSensitivity.Rows(i + 1)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC2")), "", dtSensitivity.Rows(i + 1)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN3")), "", dtSensitivity.Rows(i + 1)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC3")), "", dtSensitivity.Rows(i + 1)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN4")), "", dtSensitivity.Rows(i + 1)("MRC_SEN4").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC4")), "", dtSensitivity.Rows(i + 1)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            ' Layout 3 has ten columns: per half, the antibiotic and four organism
                            ' codes, with no Min. Zone and no MIC. The heading sits in a
                            ' fixed-height div instead of being followed by a line break.
                            Case "3"
                                OrderedOrgCntName = "<div align='center' style='height:30px;'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div>"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='3' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                ' This layout has no Min. Zone column, so each half is five cells
                                ' and the padding is five.
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN2") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN3") & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN4") & "</td>"
                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN2") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN3") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN4") & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            ' Layout 4 is like layout 0, except that the organism column count
                            ' follows iExistingRowCount. On the single-line NGRO path that count
                            ' is 0, so the Organism cells get colspan 0 and no result cells are
                            ' written.
                            Case "4"

                                OrderedOrgCntName = "<div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                ' The organism columns follow the count of organism rows with a
                                ' description, instead of a fixed four.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='" & iExistingRowCount & "' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='" & iExistingRowCount & "' align='center'><b>Organism</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;' rowspan='2'><b>Min. Zone</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                ' For example, a count of 3 puts 1, 2, 3 under the left Organism
                                ' heading and 1, 2, 3 under the right one. A count of 0 writes no
                                ' cell in either loop.
                                For cnt = 0 To iExistingRowCount - 1
                                    If cnt <> iExistingRowCount Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>" & (cnt + 1) & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>" & (cnt + 1) & "</td>"
                                    End If
                                Next
                                For cnt = 0 To iExistingRowCount - 1
                                    If cnt <> iExistingRowCount Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>" & (cnt + 1) & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;'>" & (cnt + 1) & "</td>"
                                    End If
                                Next
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                ' Each half holds one antibiotic cell, as many result cells as the
                                ' count selects, and one Min. Zone cell. With a count of 2 and
                                ' five antibiotics, three rows are written, and the last has a
                                ' blank right half of four cells.
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"
                                    ' Only counts from 1 to 4 write result cells; any other count
                                    ' writes none, and the Min. Zone cell follows directly.
                                    Select Case iExistingRowCount
                                        Case 1
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                        Case 2
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN2") & "</td>"
                                        Case 3
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN2") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN3") & "</td>"
                                        Case 4
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN1") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN2") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN3") & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("MRC_SEN4") & "</td>"
                                    End Select
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i)("ANC_MINIMUM") & "</td>"

                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"
                                        Select Case iExistingRowCount
                                            Case 1
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                            Case 2
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN2") & "</td>"
                                            Case 3
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN2") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN3") & "</td>"
                                            Case 4
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN1") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN2") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN3") & "</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("MRC_SEN4") & "</td>"
                                        End Select
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & dtSensitivity.Rows(i + 1)("ANC_MINIMUM") & "</td>"
                                    Else
                                        ' The blank half mirrors a filled half: one antibiotic
                                        ' cell, as many result cells as the count selects, and one
                                        ' Min. Zone cell.
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        Select Case iExistingRowCount
                                            Case 1
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                            Case 2
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                            Case 3
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                            Case 4
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        End Select
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            Case "5"
                                ' This layout loads its own rows, which carry OR_CODE and ORC_DESC
                                ' so they can be grouped by organism. ORC_DESC is encoded as well
                                ' because the organism names are printed from this table. The
                                ' table is new, so ANC_DESC is encoded only once.
                                dtSensitivity = New LabResultBLL().GetAntiBioticsPrintModified(dtMaster.Rows(0)("MRC_SLNO"), "N")
                                HtmlEncodeTextColumns(dtSensitivity, "ANC_DESC", "ORC_DESC")
                                ' Layout 5 lists one antibiotic per row, grouped under organism
                                ' headings, with the result, zone and three reference ranges. The
                                ' heading and the table sit in p elements with their own ids.
                                OrderedOrgCntName = "<p id='pAntibioticHead'><div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div></p>"
                                OrderedOrgCntName = OrderedOrgCntName & "<p id='pAntibioticData'><div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0' style='repeat-header:yes;'>"
                                ' Unlike the other grid layouts, the header rows are in a thead,
                                ' separate from the tbody that receives the rows.
                                OrderedOrgCntName = OrderedOrgCntName & "<thead>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' rowspan='2' ><b>Result</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;text-align:center;' rowspan='2' ><b>Zone of <br/> Inhibition</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;text-align:center;' rowspan='2' ><b>Min. Zone</b></td>"
                                ' Reference Range spans three columns, split into Sensitive,
                                ' Intermediate and Resistant in the second header row, for seven
                                ' columns in all.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;' colspan='3' align='center'><b>Reference Range</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;text-align:center;' rowspan='1'><b>Sensitive</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;text-align:center;' rowspan='1'><b>Intermediate</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;border-right:1px solid #000;text-align:center;' rowspan='1'><b>Resistant</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "</thead>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div></p>"

                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                Dim dv As DataView = New DataView(dtSensitivity)
                                ' The distinct set covers both columns, so an OR_CODE seen with
                                ' two different descriptions gives two headings, and each of them
                                ' lists every row of that code. Rows of one organism gather under
                                ' its heading whatever their order in the table.
                                Dim dtFinalData As DataTable = dv.ToTable(True, "ORC_DESC", "OR_CODE")
                                Dim dtOrgRows As DataRow() = dtFinalData.Select()
                                Dim drOrg, drData As DataRow

                                ' One heading row per distinct organism, followed by one row per
                                ' antibiotic of that organism.
                                For Each drOrg In dtOrgRows
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    ' The organism heading spans all seven columns of the header.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;' colspan='7'><b>" & drOrg("ORC_DESC") & "</b></td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                    Dim drAnt As DataRow()
                                    ' OR_CODE must not contain a single quote, because it is
                                    ' placed inside quotes in the filter expression.
                                    drAnt = dtSensitivity.Select("[OR_CODE] = '" & drOrg("OR_CODE") & "'")

                                    For Each drData In drAnt
                                        OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & drData("ANC_DESC") & "</td>"
                                        ' The Result cell is opened here with a bold tag, filled
                                        ' by the case below and closed after it. An unmatched code
                                        ' therefore leaves an empty bold cell.
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;white-space: nowrap;'><b>"
                                        ' Only MRC_SEN1 is read here. S, MS and R map to words
                                        ' regardless of case and surrounding spaces. Any other
                                        ' code, including an empty one, leaves the Result cell
                                        ' blank. A MIC value, when present, follows in brackets
                                        ' with its angle brackets escaped, e.g. "SENSITIVE(0.25)".
                                        Select Case drData("MRC_SEN1").ToString.Trim.ToUpper

                                            Case "S"
                                                OrderedOrgCntName = OrderedOrgCntName & "SENSITIVE" & If(Not IsDBNull(drData("MRC_MIC1")), "(" & drData("MRC_MIC1").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & ")", "")
                                            Case "MS"
                                                OrderedOrgCntName = OrderedOrgCntName & "INTERMEDIATE" & If(Not IsDBNull(drData("MRC_MIC1")), "(" & drData("MRC_MIC1").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & ")", "")
                                            Case "R"
                                                OrderedOrgCntName = OrderedOrgCntName & "RESISTANT" & If(Not IsDBNull(drData("MRC_MIC1")), "(" & drData("MRC_MIC1").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & ")", "")
                                        End Select

                                        OrderedOrgCntName = OrderedOrgCntName & "</b></td>"
                                        ' Zone and range values have their brackets turned into
                                        ' numeric entities; a null value leaves the cell empty.
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;white-space: nowrap;text-align:center;'>" & If(Not IsDBNull(drData("MRN_ZONE1")), drData("MRN_ZONE1").ToString.Replace("<", "&#60;").Replace(">", "&#62;"), "") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;white-space: nowrap;text-align:center;'>" & If(Not IsDBNull(drData("ANC_MINIMUM")), drData("ANC_MINIMUM").ToString.Replace("<", "&#60;").Replace(">", "&#62;"), "") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;white-space: nowrap;text-align:center;'>" & If(Not IsDBNull(drData("AOC_SENSRANGE")), drData("AOC_SENSRANGE").ToString.Replace("<", "&#60;").Replace(">", "&#62;"), "") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;white-space: nowrap;text-align:center;'>" & If(Not IsDBNull(drData("AOC_MODERANGE")), drData("AOC_MODERANGE").ToString.Replace("<", "&#60;").Replace(">", "&#62;"), "") & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000; white-space: nowrap;text-align:center;'>" & If(Not IsDBNull(drData("AOC_RESIRANGE")), drData("AOC_RESIRANGE").ToString.Replace("<", "&#60;").Replace(">", "&#62;"), "") & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                    Next
                                Next

                            ' Layout 6 uses the same eighteen-column grid as layout 2, headed MIC
                            ' and Result. Its columns run MIC first, then result, and its third
                            ' header row only sets the widths.
                            Case "6"
                                OrderedOrgCntName = "<div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0' id='tblMicroAntibiotic'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;width:35%;white-space:nowap;' rowspan='3'  class='clsAnti'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='8'><b>MIC and Result</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border:1px solid #000;width:35%;white-space:nowap;' rowspan='3'  class='clsAnti'><b>Antibiotic</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;text-align:center;' colspan='8' ><b>MIC and Result</b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>1</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>2</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>3</td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;text-align:center;' colspan='2'>4</td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & " <tr>"
                                ' The third header row has no text. Its cells set the widths, 10%
                                ' for each MIC column and 4% for each result, and they complete
                                ' the three rows spanned by the Antibiotic cells.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;' class='tdmic' ></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;width:10%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;white-space:nowrap;width:4%;'></td>"
                                OrderedOrgCntName = OrderedOrgCntName & " </tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""
                                ' Each half is the antibiotic cell followed by MIC, then result,
                                ' for organisms 1 to 4.
                                For i = 0 To dtSensitivity.Rows.Count - 1 Step 2
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'  class='clsAntiDesc'>" & dtSensitivity.Rows(i)("ANC_DESC") & "</td>"

                                    ' In this layout MIC comes before the result for each
                                    ' organism, the reverse of layout 2. The escaping and the
                                    ' MS-to-I rules are the same.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC1")), "", dtSensitivity.Rows(i)("MRC_MIC1").ToString.Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN1")), "", dtSensitivity.Rows(i)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC2")), "", dtSensitivity.Rows(i)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN2")), "", dtSensitivity.Rows(i)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC3")), "", dtSensitivity.Rows(i)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"


                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN3")), "", dtSensitivity.Rows(i)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_MIC4")), "", dtSensitivity.Rows(i)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"


                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i)("MRC_SEN4")), "", dtSensitivity.Rows(i)("MRC_SEN4").Replace("MS", "I")) & "</td>"

                                    ' A missing right-hand antibiotic is padded with nine blank
                                    ' cells, matching one antibiotic cell plus eight MIC and
                                    ' result cells.
                                    If i + 1 < dtSensitivity.Rows.Count Then
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;' class='clsAntiDesc'>" & dtSensitivity.Rows(i + 1)("ANC_DESC") & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC1")), "", dtSensitivity.Rows(i + 1)("MRC_MIC1").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN1")), "", dtSensitivity.Rows(i + 1)("MRC_SEN1").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC2")), "", dtSensitivity.Rows(i + 1)("MRC_MIC2").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN2")), "", dtSensitivity.Rows(i + 1)("MRC_SEN2").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC3")), "", dtSensitivity.Rows(i + 1)("MRC_MIC3").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN3")), "", dtSensitivity.Rows(i + 1)("MRC_SEN3").Replace("MS", "I")) & "</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_MIC4")), "", dtSensitivity.Rows(i + 1)("MRC_MIC4").Replace(">", "&#62;").Replace("<", "&#60;").Replace("*", "<sup>*</sup>")) & "</td>"

                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;    white-space: nowrap;'>" & If(IsDBNull(dtSensitivity.Rows(i + 1)("MRC_SEN4")), "", dtSensitivity.Rows(i + 1)("MRC_SEN4").Replace("MS", "I")) & "</td>"
                                    Else
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                        OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>&nbsp;</td>"
                                    End If
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next

                            ' Layout 7 draws nested tables instead of a grid. It writes an
                            ' optional stain block, then one block per organism with its growth,
                            ' remarks, antibiotics and resistance findings.
                            Case "7"
                                Dim dtUserMenus As DataTable
                                Dim objMenuBLL As New MenuBLL
                                ' The rights are read with the session values through
                                ' HttpContext.Current. The same user's rights are read again
                                ' through the page's Session near the end, for the signature
                                ' check.
                                dtUserMenus = objMenuBLL.GetUserMenuData(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("UserCode"), HttpContext.Current.Session("UserName"), "LR", "S", "")
                                ' If the user has no menu rows at all, this raises an exception
                                ' that the outer Catch logs. Every token not yet replaced then
                                ' stays in the template, including both signature blocks.
                                If dtUserMenus.Rows.Count <= 0 Then
                                    Throw New System.Exception("Unable to access rights")
                                End If
                                ' Only a user holding the ALLOW_TO_VIEW_HIDDEN_ANTIBIOTICS menu
                                ' entry gets the query with "Y". Everyone else gets "N", the same
                                ' call layout 5 makes.
                                If (dtUserMenus.Select("CMENU_UNIQUEID='ALLOW_TO_VIEW_HIDDEN_ANTIBIOTICS'").Count > 0) Then
                                    ' The Y variant is used only for users holding that menu
                                    ' entry. Either way, the returned rows are matched to
                                    ' organisms by OR_CODE further down, as in layout 5.
                                    dtSensitivity = New LabResultBLL().GetAntiBioticsPrintModified(dtMaster.Rows(0)("MRC_SLNO"), "Y")
                                Else
                                    dtSensitivity = New LabResultBLL().GetAntiBioticsPrintModified(dtMaster.Rows(0)("MRC_SLNO"), "N")
                                End If
                                ' The table loaded here is a new one, so encoding ANC_DESC again
                                ' does not double-encode it.
                                HtmlEncodeTextColumns(dtSensitivity, "ANC_DESC")
                                ' This wrapper has no heading and no column header. Each block
                                ' below is one full-width row holding nested tables.
                                OrderedOrgCntName = OrderedOrgCntName & "<br /><br /><div align='center'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%' align='center'  cellpadding='2' cellspacing='0'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""


                                ' existingResult was loaded earlier only when sMictype is 7, which
                                ' always holds inside this case. This check still guards against a
                                ' Nothing returned by that query.
                                If Not existingResult Is Nothing Then
                                    With existingResult
                                        ' VB string comparison treats Nothing as equal to "". A
                                        ' description that is Nothing therefore counts as empty in
                                        ' these tests and is never reached by the Replace calls
                                        ' below.
                                        If .FlouresantStainDesc <> "" Or .SpecialStainDesc <> "" Or .MicroscopyDesc <> "" Or .PusCellsDesc <> "" Or .EpithelialCellsDesc <> "" Or .GramStainDesc <> "" Or .ZiehlNeelsenDesc <> "" Or .GradingDesc <> "" Then
                                            ' The whole stain block is one body row holding one
                                            ' cell, which contains its own bordered table.
                                            OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<table width='100%' style='border:1px solid #000;margin-top:5px;'>"
                                            ' Each info row holds two label and value pairs, four
                                            ' cells. A missing second field adds two blank cells
                                            ' after the first pair; a missing first field adds
                                            ' them after the second. With only Special Stain set,
                                            ' the row is its label, its value and two blanks.
                                            If .FlouresantStainDesc <> "" Or .SpecialStainDesc <> "" Then
                                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                ' When only Flouresant Stain is set, the row is its
                                                ' label and value followed by two blank cells from
                                                ' the else branch just below. When both are set, the
                                                ' row is four filled cells.
                                                If .FlouresantStainDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >Flouresant Stain:</td>"
                                                    ' These descriptions come from the stored result
                                                    ' object, not from any table, so they are escaped
                                                    ' here; only angle brackets are replaced.
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .FlouresantStainDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                End If
                                                If .SpecialStainDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Special Stain:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .SpecialStainDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                Else
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                ' Checked after the second pair so that the two
                                                ' blank cells land after Special Stain when
                                                ' Flouresant Stain is empty.
                                                If .FlouresantStainDesc = "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            End If
                                            ' Microscopy and Pus Cells follow the same pairing
                                            ' rule as the stain row above.
                                            If .MicroscopyDesc <> "" Or .PusCellsDesc <> "" Then
                                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                If .MicroscopyDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Microscopy:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .MicroscopyDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                End If
                                                If .PusCellsDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Pus Cells:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .PusCellsDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                Else
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                If .MicroscopyDesc = "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            End If
                                            ' Epithelial Cells pairs with Gram Stain here, and
                                            ' Ziehl Neelsen pairs with Grading below, under the
                                            ' same rule.
                                            If .EpithelialCellsDesc <> "" Or .GramStainDesc <> "" Then
                                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                If .EpithelialCellsDesc <> "" Then

                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Epithelial Cells:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>" & .EpithelialCellsDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                End If
                                                If .GramStainDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Gram Stain:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>" & .GramStainDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                Else
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                If .EpithelialCellsDesc = "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            End If
                                            If .ZiehlNeelsenDesc <> "" Or .GradingDesc <> "" Then
                                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                If .ZiehlNeelsenDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Ziehl Neelsen:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .ZiehlNeelsenDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                End If
                                                If .GradingDesc <> "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Grading:</td>"
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td >" & .GradingDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                Else
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                If .ZiehlNeelsenDesc = "" Then
                                                    OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                End If
                                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            End If
                                            OrderedOrgCntName = OrderedOrgCntName & "</table>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                        End If
                                    End With
                                End If

                                ' The distinct set covers all four columns. The same organism with
                                ' two different growth or remarks texts is therefore printed as
                                ' two blocks.
                                Dim dvGrowth As DataView = New DataView(dtOrgData)
                                ' dtGrowth is copied from dtOrgData, whose ORC_DESC was encoded at
                                ' load, so the organism names need no further escaping here.
                                Dim dtGrowth As DataTable = dvGrowth.ToTable(True, "ORC_DESC", "ORGCODE", "GROWTH", "GROWTH_REMARKS")
                                ' Skipped when there are no organism rows, leaving only the stain
                                ' block, if it was written.
                                If dtGrowth.Rows.Count > 0 Then
                                    ' All organism blocks share a single row and cell of the outer
                                    ' table. Each block is a separate table inside that cell.
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td>"
                                    ' Numbers the printed organism blocks, starting at 1.
                                    Dim iLoopRows As Integer = 1
                                    For j As Integer = 0 To dtGrowth.Rows.Count - 1
                                        ' Rows without ORGCODE are skipped and do not advance
                                        ' iLoopRows, so the printed numbers run 1, 2, 3 without
                                        ' gaps.
                                        If Not IsDBNull(dtGrowth.Rows(j)("ORGCODE")) Then
                                            OrderedOrgCntName = OrderedOrgCntName & "<table width='100%' style='border:1px solid #000;margin-top:5px;'>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                            ' For example, the second printed block, for an
                                            ' organism described as Klebsiella, prints
                                            ' 2.Organism:Klebsiella, with no space after the
                                            ' number or the colon.
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='width:40%;white-space:nowrap;'  ><b>" & iLoopRows & ".Organism:" & dtGrowth.Rows(j)("ORC_DESC") & "</b></td>"
                                            ' NGRO prints the dash placeholder and a null GROWTH
                                            ' prints a single space. GROWTH is only
                                            ' bracket-escaped here; the ^^ and /^ superscript
                                            ' markers are not converted in this layout.
                                            OrderedGrowthDesc = If(If(IsDBNull(dtGrowth.Rows(j)("ORGCODE")), " ", dtGrowth.Rows(j)("ORGCODE")) = "NGRO", "<span class='nodata'>---</span>", If(IsDBNull(dtGrowth.Rows(j)("GROWTH")), " ", dtGrowth.Rows(j)("GROWTH").ToString.Replace("<", "&lt;").Replace(">", "&gt;")))
                                            ' The growth text follows the Growth: label directly,
                                            ' inside bold. A null growth leaves the label followed
                                            ' by a single space.
                                            OrderedOrgCntName = OrderedOrgCntName & "<td nowrap style='width:20%'><b>Growth:" & OrderedGrowthDesc & "</b></td>"
                                            Dim remarksText As String
                                            ' Reset for each organism, so one block's remarks
                                            ' never carry over into the next.
                                            OrderedGrowthRemrksDesc = ""
                                            If IsDBNull(dtGrowth.Rows(j)("GROWTH_REMARKS")) Then
                                                OrderedGrowthRemrksDesc = ""
                                            Else
                                                ' Angle brackets are escaped before line breaks
                                                ' become <br/>, so the break tags added next are not
                                                ' escaped in turn.
                                                remarksText = dtGrowth.Rows(j)("GROWTH_REMARKS").ToString.Replace("<", "&lt;").Replace(">", "&gt;")
                                                ' CRLF pairs are turned into breaks before lone LF
                                                ' characters. In the reverse order "a\r\nb" would
                                                ' become "a\r<br/>b", and the CRLF replacement would
                                                ' never match. In this order both "a\r\nb" and
                                                ' "a\nb" print as a<br/>b. A lone CR is left as it
                                                ' is.
                                                Dim remarksHtml As String = Replace(remarksText, vbCrLf, "<br/>")
                                                remarksHtml = Replace(remarksHtml, vbLf, "<br/>")
                                                OrderedGrowthRemrksDesc = OrderedGrowthRemrksDesc & remarksHtml
                                            End If
                                            ' An organism without remarks still gets the Remarks:
                                            ' label, with nothing after it.
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='width:40%' ><b>Remarks:" & OrderedGrowthRemrksDesc & "</b></td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</tr>"

                                            ' An empty row whose bottom border draws a rule under
                                            ' the organism line, across its three cells.
                                            OrderedOrgCntName = OrderedOrgCntName & "<tr><td style='border-bottom:1px solid #000' colspan='3'><b></b></td></tr>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td colspan='3' >"
                                            ' The antibiotic list and the resistance rows share
                                            ' this inner four-column table.
                                            OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                            ' Four columns: the antibiotic spans two, then
                                            ' Interpretation and MIC. The resistance rows below
                                            ' use the same four.
                                            OrderedOrgCntName = OrderedOrgCntName & "<td  colspan='2' style='width:50%;white-space:nowrap;' ><b>Antibiotic</b></td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='width:30%'><b>Interpretation</b></td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='width:20%' ><b>MIC</b></td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            Dim drData As DataRow()

                                            ' ORGCODE goes inside quotes in the filter, so it must
                                            ' not contain a single quote.
                                            drData = dtSensitivity.Select("[OR_CODE] = '" & dtGrowth.Rows(j)("ORGCODE") & "'")


                                            ' An organism with no matching rows in dtSensitivity
                                            ' shows only the header row of this inner table.
                                            For Each dr In drData
                                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                ' ANC_DESC was encoded when this table was loaded
                                                ' inside this case.
                                                OrderedOrgCntName = OrderedOrgCntName & "<td nowrap colspan='2' >" & dr("ANC_DESC") & "</td>"

                                                OrderedOrgCntName = OrderedOrgCntName & "<td >"
                                                ' Same mapping as layout 5, plus DD. Any other code
                                                ' leaves the Interpretation cell empty.
                                                Select Case dr("MRC_SEN1").ToString.Trim.ToUpper
                                                    Case "S"
                                                        OrderedOrgCntName = OrderedOrgCntName & "SENSITIVE"
                                                    Case "MS"
                                                        OrderedOrgCntName = OrderedOrgCntName & "INTERMEDIATE"
                                                    Case "R"
                                                        OrderedOrgCntName = OrderedOrgCntName & "RESISTANT"
                                                    Case "DD"
                                                        OrderedOrgCntName = OrderedOrgCntName & "SUSCEPTIBLE DOSE DEPENDENT"
                                                End Select
                                                OrderedOrgCntName = OrderedOrgCntName & "</td>"
                                                ' The µg/ml unit is written even when MRC_MIC1 is
                                                ' null, so such a row shows the unit alone.
                                                OrderedOrgCntName = OrderedOrgCntName & "<td > " & If(Not IsDBNull(dr("MRC_MIC1")), dr("MRC_MIC1").ToString.Replace(">", "&gt;").Replace("<", "&lt;"), "") & " &nbsp;µg/ml</td>"
                                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"

                                            Next

                                            ' The resistance rows come from the stored result, not
                                            ' from dtSensitivity. They follow the antibiotic rows
                                            ' in the same inner table.
                                            If Not existingResult Is Nothing Then
                                                If existingResult.MicroAgentList.Count > 0 Then

                                                    For Each data As Cylaza.Mediware.CAS.Core.MicroAgentDetails In existingResult.MicroAgentList
                                                        ' Every MicroAgentDetails entry whose Organism
                                                        ' equals this ORGCODE adds its own separator and
                                                        ' rows. Two entries for one code print two blocks.
                                                        ' An entry for an organism without a printed block
                                                        ' is never shown.
                                                        If data.Organism = dtGrowth.Rows(j)("ORGCODE") Then
                                                            With data
                                                                ' A rule row spanning all four columns separates the
                                                                ' antibiotic rows from the resistance rows of each
                                                                ' matching entry.
                                                                OrderedOrgCntName = OrderedOrgCntName & "<tr><td style='border-bottom:1px solid #000' colspan='4'><b></b></td></tr>"
                                                                ' Same pairing rule as the stain rows: two label and
                                                                ' value pairs per row, with two blank cells standing
                                                                ' in for whichever one is empty.
                                                                If .BetaLactamaseDesc <> "" Or .ESBLDesc <> "" Then
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                                    If .BetaLactamaseDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>Beta-Lactamase:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .BetaLactamaseDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    End If
                                                                    If .ESBLDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>ESBL:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .ESBLDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    Else
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    If .BetaLactamaseDesc = "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                                                End If
                                                                ' Probable Contaminant pairs with VRE here.
                                                                ' Carbapenemase pairs with AMP C, and Methicillin
                                                                ' Resistance with Metallobetalactamase, all under
                                                                ' the same two-pairs-per-row rule.
                                                                If .ProbableContaminantDesc <> "" Or .VREDesc <> "" Then
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                                    If .ProbableContaminantDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>Probable Contaminant:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .ProbableContaminantDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    End If
                                                                    If .VREDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>VRE:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .VREDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    Else
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    If .ProbableContaminantDesc = "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                                                End If
                                                                If .CarbapenemaseDesc <> "" Or .AMPCDesc <> "" Then
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                                    If .CarbapenemaseDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>carbapenemase:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .CarbapenemaseDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    End If
                                                                    If .AMPCDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>AMP C:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .AMPCDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    Else
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    If .CarbapenemaseDesc = "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                                                End If
                                                                If .MethicillinResistanceDesc <> "" Or .MetallobetalactamaseDesc <> "" Then
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                                    If .MethicillinResistanceDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>Methicillin Resistance:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .MethicillinResistanceDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    End If
                                                                    If .MetallobetalactamaseDesc <> "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td>Metallobetalactamase:</td>"
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td >" & .MetallobetalactamaseDesc.ToString.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    Else
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    If .MethicillinResistanceDesc = "" Then
                                                                        OrderedOrgCntName = OrderedOrgCntName & "<td></td><td></td>"
                                                                    End If
                                                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                                                End If
                                                                ' Inducible Clindamycin Resistance has no partner
                                                                ' field, so it always takes a row of its own.
                                                                If .InducibleClindamycinResistanceDesc <> "" Then
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<td>Inducible Clindamycin Resistance:</td>"
                                                                    ' The value spans the three remaining columns, so
                                                                    ' the row still fills the four columns set by the
                                                                    ' antibiotic header.
                                                                    OrderedOrgCntName = OrderedOrgCntName & "<td colspan='3'>" & .InducibleClindamycinResistanceDesc.Replace(">", "&gt;").Replace("<", "&lt;") & "</td>"
                                                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                                                End If

                                                            End With
                                                        End If
                                                    Next
                                                End If
                                            End If

                                            ' Closes, in order, the inner table, its cell and its
                                            ' row, and then the organism's bordered table.
                                            OrderedOrgCntName = OrderedOrgCntName & "</table>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</td>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                            OrderedOrgCntName = OrderedOrgCntName & "</table>"
                                            iLoopRows = iLoopRows + 1
                                        End If
                                    Next
                                    ' Closes the single outer cell and row that hold every
                                    ' organism block.
                                    OrderedOrgCntName = OrderedOrgCntName & "</td></tr>"
                                End If

                            Case "8"
                                ' Numbers the organism headings from 1; it always equals the loop
                                ' index plus one.
                                Dim iCNT As Integer = 0
                                ' MIC and interpretation values such as "<0.25" are stored text and
                                ' are escaped once here, as the other layouts escape their MIC cells.
                                HtmlEncodeTextColumns(dtSensitivity, "MRC_MIC1", "MRC_MIC2", "MRC_MIC3", "MRC_MIC4", "MRC_SEN1", "MRC_SEN2", "MRC_SEN3", "MRC_SEN4")
                                ' Layouts 8 and 9 have no heading line, and each table row holds
                                ' one antibiotic instead of two.
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0' >"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid'  align='center'><b>Antibiotic</b></td>"
                                ' Counted afresh instead of reading iExistingRowCount. The
                                ' single-line NGRO path, which jumps past that assignment,
                                ' therefore still gets the real number of organisms here.
                                Dim iOrgCount As Integer = dtOrgData.Select("[ORC_DESC] IS NOT NULL").Count

                                ' One header group of three columns per organism row with a
                                ' description, numbered from 1.
                                For o As Integer = 0 To iOrgCount - 1
                                    iCNT = iCNT + 1
                                    OrderedOrgCntName = OrderedOrgCntName & "<td colspan='3' style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b> Organism " & iCNT & "</b></td>"
                                Next
                                ' A single Min. Zone column closes the header, whatever the
                                ' organism count.
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'> <b>Min.Zone </b></td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                ' The second header row leaves the antibiotic and Min. Zone cells
                                ' blank and names MIC, Inpt. and Zone under each organism.
                                OrderedOrgCntName = OrderedOrgCntName & "<tr> <td style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='center'> </td> "
                                For P As Integer = 0 To iOrgCount - 1
                                    ' Three sub-columns per organism, matching the colspan of
                                    ' three in the first header row.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>MIC </b> </td> "
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Inpt. </b> </td>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Zone </b> </td>"
                                Next
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> </td>"
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""

                                ' With two organisms a row holds the antibiotic cell, then MIC,
                                ' interpretation and zone for each organism, then Min. Zone: 1 + 6
                                ' + 1 = 8 cells, matching the header. Values go through ToString,
                                ' so a DBNull prints as an empty cell.
                                For k As Integer = 0 To dtSensitivity.Rows.Count - 1
                                    ' One antibiotic per row, so unlike the paired layouts there
                                    ' is no padding half.
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    ' ANC_DESC and the MIC and sensitivity columns were encoded.
                                    ' Zone values and ANC_MINIMUM go in through ToString as
                                    ' stored.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='left'>" & dtSensitivity.Rows(k)("ANC_DESC").ToString & "</td>"
                                    ' Counts outside 1 to 4 write only the antibiotic cell,
                                    ' because Min. Zone is written inside each case.
                                    Select Case iOrgCount
                                        ' Organism n reads MRC_MICn, MRC_SENn and MRN_ZONEn. For
                                        ' example, with a count of 3 a row holds 1 + 9 + 1 = 11
                                        ' cells.
                                        Case 1
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("ANC_MINIMUM").ToString & "</b></td> "
                                        Case 2
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("ANC_MINIMUM").ToString & "</b></td> "
                                        Case 3
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("ANC_MINIMUM").ToString & "</b></td> "
                                        Case 4
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC4").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN4").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRN_ZONE4").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("ANC_MINIMUM").ToString & "</b></td> "
                                    End Select
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                            ' Layout 9 is layout 8 without the zone and Min. Zone columns. It
                            ' encodes the same columns of the shared table.
                            Case "9"
                                Dim iCNT As Integer = 0
                                ' Runs on the table loaded after skiporg, which no other case has
                                ' changed, so these columns are encoded only once.
                                HtmlEncodeTextColumns(dtSensitivity, "MRC_MIC1", "MRC_MIC2", "MRC_MIC3", "MRC_MIC4", "MRC_SEN1", "MRC_SEN2", "MRC_SEN3", "MRC_SEN4")
                                OrderedOrgCntName = OrderedOrgCntName & "<div align='left'>"
                                OrderedOrgCntName = OrderedOrgCntName & "<table width='100%'  cellpadding='2' cellspacing='0' >"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid'  align='center'><b>Antibiotic</b></td>"
                                ' Counted here for the same reason as in layout 8:
                                ' iExistingRowCount is 0 on the single-line NGRO path.
                                Dim iOrgCount As Integer = dtOrgData.Select("[ORC_DESC] IS NOT NULL").Count

                                For o As Integer = 0 To iOrgCount - 1
                                    iCNT = iCNT + 1
                                    ' Two sub-columns per organism, matching MIC and Intp. in the
                                    ' second header row.
                                    OrderedOrgCntName = OrderedOrgCntName & "<td colspan='2' style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b> Organism " & iCNT & "</b></td>"
                                Next
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tr> <td style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='center'> </td> "
                                For P As Integer = 0 To iOrgCount - 1
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>MIC </b> </td> "
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-bottom:1px solid #000;border-right:1px solid' align='center'> <b>Intp. </b> </td>"
                                Next
                                OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                OrderedOrgCntName = OrderedOrgCntName & "<tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & "[MicrobiologyResult]"
                                OrderedOrgCntName = OrderedOrgCntName & "</tbody>"
                                OrderedOrgCntName = OrderedOrgCntName & " </table>"
                                OrderedOrgCntName = OrderedOrgCntName & "</div>"
                                _FileData = _FileData.Replace("[AntibioticSensitivity]", OrderedOrgCntName)
                                OrderedOrgCntName = ""

                                ' As in layout 8, but without zone columns: each row holds 1 + 2 ×
                                ' the organism count cells. Counts outside 1 to 4 print only the
                                ' antibiotic name.
                                For k As Integer = 0 To dtSensitivity.Rows.Count - 1
                                    OrderedOrgCntName = OrderedOrgCntName & "<tr>"
                                    OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid' align='left'>" & dtSensitivity.Rows(k)("ANC_DESC").ToString & "</td>"
                                    ' For example, with two organisms a row holds the antibiotic
                                    ' cell, then MIC and interpretation for each organism: 1 + 4 =
                                    ' 5 cells.
                                    Select Case iOrgCount
                                        Case 1
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                        Case 2
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                        Case 3
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN3").ToString & "</b></td> "
                                        Case 4
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN1").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN2").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN3").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_MIC4").ToString & "</b></td> "
                                            OrderedOrgCntName = OrderedOrgCntName & "<td style='border-top:1px solid #000;border-right:1px solid #000;border-bottom:1px solid #000;' align='center'><b>" & dtSensitivity.Rows(k)("MRC_SEN4").ToString & "</b></td> "
                                    End Select
                                    OrderedOrgCntName = OrderedOrgCntName & "</tr>"
                                Next
                        End Select
                        ' Layouts 8 and 9 fill the [Sensitivity] token with a legend that also
                        ' gives the Min. Zone unit. All other layouts fill
                        ' [SensitivityDetail]. Each blanks the other token.
                        If sMictype = "8" Or sMictype = "9" Then
                            ' The chained Replace blanks [SensitivityDetail] right after
                            ' [Sensitivity] is filled, so a template holding both tokens shows
                            ' only one legend.
                            _FileData = _FileData.Replace("[Sensitivity]", "<br /><br /><sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistive,<b>S</b>-Sensitive,<b>I/MS</b>-IntermediateSensitive, Min.Zone in <b>mm</b>").Replace("[SensitivityDetail]", "")
                        Else
                            ' The legend removals on the single-line NGRO path ran earlier,
                            ' against template text only, so this legend is never removed by them.
                            ' On that path, this legend still goes in whenever antibiotic rows
                            ' exist.
                            _FileData = _FileData.Replace("[SensitivityDetail]", "<sup>*</sup><i><b>Sensitivity Code :- </b></i><b>R</b>-Resistant,<b>S</b>-Sensitive,<b>MS</b>-Moderately Sensitive.").Replace("[Sensitivity]", "")
                        End If
                    Else
                        ' With an empty antibiotic table, no layout runs and all three sensitivity
                        ' tokens are blanked. The result token below then receives an empty
                        ' string.
                        _FileData = _FileData.Replace("[AntibioticSensitivity]", "")
                        _FileData = _FileData.Replace("[SensitivityDetail]", "")
                        _FileData = _FileData.Replace("[Sensitivity]", "")
                    End If
                End If
                'End of formatting of microbiology printing
                _FileData = _FileData.Replace("[MicrobiologyResult]", OrderedOrgCntName)
                ' Signature rows fetched with the argument L. Each technician's LT_CODE is matched
                ' against their DO_CODE below.
                Dim LTSign As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L")
                Dim LTDetails As DataTable = New LabResultBLL().GetLabTechnician("", "")
                ' Encoded once here, so the names, qualifications and designations below go into
                ' the template unchanged.
                HtmlEncodeTextColumns(LTDetails, "LTC_DESC", "LTC_QUALIFICATION", "LTC_DESG")
                Dim LTBlock As String = ""
                Dim LTQual As String = ""
                Dim LTName As String = ""
                Dim LTDesig As String = ""
                ' LTNames gathers only the names. It becomes the printed block when the user lacks
                ' the SIGNATURE right.
                Dim LTNames As String = ""
                ' dtInvData has one row per distinct (TESTGROUPNAME, LT_CODE) pair, so a
                ' technician listed under two group names is visited twice. LTQual and LTDesig
                ' keep only the last match. LTBlock collects every signature and name in turn,
                ' with a line break between one technician and the next, and LTNames every name.
                For cnt As Integer = 0 To dtInvData.Rows.Count - 1
                    ' A Nothing technician table adds nothing for any row. LTBlock, LTNames,
                    ' LTQual and LTDesig then all stay empty.
                    If Not IsNothing(LTDetails) Then
                        ' ToString makes a null LT_CODE search for an empty code. Only the first
                        ' matching technician row is read.
                        Dim DR() As DataRow = LTDetails.Select("[LT_CODE]='" & dtInvData.Rows(cnt)("LT_CODE").ToString & "'")
                        If Not IsNothing(DR) Then
                            If DR.Count > 0 Then
                                ' LTName is overwritten for each matched row. LTNames and LTBlock
                                ' keep every name in turn.
                                LTName = DR(0)("LTC_DESC")
                                LTQual = If(IsDBNull(DR(0)("LTC_QUALIFICATION")), "", DR(0)("LTC_QUALIFICATION").ToString)
                                LTDesig = If(IsDBNull(DR(0)("LTC_DESG")), "", DR(0)("LTC_DESG").ToString)
                                ' For example, technician A with a signature and technician B
                                ' without one give LTNames "A <br/>B" and LTBlock "<img …/> <br/>A
                                ' <br/>B".
                                If LTNames <> "" Then
                                    LTBlock = LTBlock & " <br/>"
                                    LTNames = LTNames & " <br/>"
                                End If
                                If Not IsNothing(LTSign) Then
                                    If LTSign.Rows.Count > 0 Then
                                        ' Signatures are looked up by DO_CODE using the
                                        ' technician's LT_CODE, which must not contain a single
                                        ' quote.
                                        Dim Sign() As DataRow = LTSign.Select("[DO_CODE]='" & dtInvData.Rows(cnt)("LT_CODE").ToString & "'")
                                        If Not IsNothing(Sign) Then
                                            If Sign.Count > 0 Then
                                                ' SIG must hold a byte array; a DBNull there fails
                                                ' the cast and ends in the outer Catch.
                                                Dim cb As Byte() = DirectCast(Sign(0)("SIG"), Byte())
                                                ' The bytes are wrapped in a MemoryStream and read
                                                ' back with ToArray, which returns the same bytes
                                                ' for the base64 conversion.
                                                Dim ms As New MemoryStream(cb)
                                                Dim imgsrc As String
                                                ' The bytes are embedded as a base64 data URI, so
                                                ' the signature travels inside the HTML and needs no
                                                ' separate image file.
                                                imgsrc = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), 0, (ms.ToArray()).Length)
                                                ' The height is fixed at 50 and a break follows, so
                                                ' the technician's name prints under the image.
                                                LTBlock = LTBlock & "<img src='" & imgsrc & "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                ' The name is appended whether or not a signature image was found.
                                LTBlock = LTBlock & "" & LTName & ""
                                ' LTNames and LTBlock grow together. With the SIGNATURE right, the
                                ' block differs from LTNames only by the images and their breaks.
                                LTNames = LTNames & LTName
                            End If
                        End If
                    End If
                Next
                Dim DocSignName As String = ""
                Dim DRDoc() As DataRow
                ' docqal and docdesig stay empty unless at least one non-null doctor code is
                ' found.
                Dim docqal As String = ""
                Dim docdesig As String = ""
                ' dtchek holds the distinct MRC_CHECKDOCODE values of the master rows; a null code
                ' is among them and is skipped.
                If Not dtchek Is Nothing AndAlso dtchek.Rows.Count > 0 Then
                    For cntchk As Integer = 0 To dtchek.Rows.Count - 1
                        ' dtchek contains a null code when some master rows have none. That row
                        ' adds nothing, not even a separator, to DocSignName.
                        If Not IsDBNull(dtchek.Rows(cntchk)("MRC_CHECKDOCODE")) Then
                            ' Signatures of type D are fetched again for each doctor code.
                            Dim dtDocSign As DataTable = New LabResultBLL().GetLabTechnicianSignatures("D")
                            ' The type D signature rows are matched on DO_CODE against the
                            ' checking-doctor code, which must not contain a single quote.
                            DRDoc = dtDocSign.Select("[DO_CODE]='" & dtchek.Rows(cntchk)("MRC_CHECKDOCODE").ToString() & "'")
                            Dim docname As String
                            ' Name, qualification and designation come from a master row of
                            ' the doctor code being processed; the qualification and
                            ' designation printed are the last doctor's.
                            Dim docRow As DataRow = dtMaster.Select("[MRC_CHECKDOCODE]='" & dtchek.Rows(cntchk)("MRC_CHECKDOCODE").ToString() & "'")(0)
                            ' The (0) index finds a row for any code without a single quote,
                            ' because every non-null code in dtchek was taken from a dtMaster row.
                            ' DOC_NAME, DOC_QUAL and DTC_DESC were encoded at load.
                            docname = docRow("DOC_NAME").ToString()
                            docqal = docRow("DOC_QUAL").ToString()
                            docdesig = docRow("DTC_DESC").ToString()
                            ' Each doctor after the first starts on a new line, as in the
                            ' technician block.
                            If DocSignName.Length > 0 Then DocSignName &= " <br/>"
                            If Not IsNothing(DRDoc) Then
                                If DRDoc.Count > 0 Then
                                    Dim cb As Byte() = DirectCast(DRDoc(0)("SIG"), Byte())
                                    Dim ms As New MemoryStream(cb)
                                    Dim imgsrc As String
                                    imgsrc = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray(), 0, (ms.ToArray()).Length)
                                    ' A break follows the image so the doctor's name prints under
                                    ' it. A doctor without a signature row gets the name alone.
                                    DocSignName = DocSignName & "<img src='" & imgsrc & "'  height='50' /> <br/>"
                                    DocSignName = DocSignName & "" & docname & ""
                                Else
                                    DocSignName = DocSignName & "" & docname & ""
                                End If

                            End If
                        End If
                    Next
                    ' Every checking doctor's signature and name, on a line of their own. DocSignName
                    ' is still empty here only when every doctor code was null. The tokens are then
                    ' blanked instead of printed raw.
                    If DocSignName.Length = 0 Then
                        _FileData = _FileData.Replace("[VerifiedDoctor]", "")
                        _FileData = _FileData.Replace("[VerifiedDocQual]", "")
                        _FileData = _FileData.Replace("[VerifiedDocDesig]", "")
                    Else
                        ' For example, two checking doctors, only the first with a signature, give
                        ' "<img …/> <br/>first name <br/>second name".
                        _FileData = _FileData.Replace("[VerifiedDoctor]", DocSignName)
                        _FileData = _FileData.Replace("[VerifiedDocQual]", docqal)
                        _FileData = _FileData.Replace("[VerifiedDocDesig]", docdesig)
                    End If
                Else
                    _FileData = _FileData.Replace("[VerifiedDoctor]", "")
                    _FileData = _FileData.Replace("[VerifiedDocQual]", "")
                    _FileData = _FileData.Replace("[VerifiedDocDesig]", "")
                End If
                ' The SIGNATURE right controls only the technician block. The verifying doctor's
                ' image above is added without this check.
                Dim dtmenurights As DataTable = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtmenurights) Then
                    If dtmenurights.Rows.Count > 0 Then
                        ' Counts menu rows with the SIGNATURE identifier. Any count above zero
                        ' keeps the signature images in LTBlock.
                        Dim iCheck As Integer = dtmenurights.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        ' Without the SIGNATURE right, or when the rights table is Nothing or
                        ' empty, LTBlock becomes the technicians' plain names. All signature
                        ' images are dropped.
                        If iCheck <= 0 Then
                            ' LTBlock is replaced as a whole, so the images collected in the loop
                            ' are dropped together with their trailing breaks.
                            LTBlock = LTNames
                        End If
                    Else
                        LTBlock = LTNames
                    End If
                Else
                    LTBlock = LTNames
                End If
                ' The same block fills both the technician token and the Approved By token, so
                ' both show the same signatures or the same names.
                _FileData = _FileData.Replace("[LabTechnician]", LTBlock)
                ' LTQual holds the qualification of the last technician matched in the loop, or an
                ' empty string if none matched.
                _FileData = _FileData.Replace("[LabTechQualification]", LTQual)
                'Lab technician name and qualification in the Approved By block
                _FileData = _FileData.Replace("[ApprovedBY]", LTBlock)
                ' [ApprovDocDesignation] receives the technician's qualification; LTDesig goes
                ' only to [LabTechDesig].
                _FileData = _FileData.Replace("[ApprovDocDesignation]", LTQual)
                _FileData = _FileData.Replace("[LabTechDesig]", LTDesig)
                ' [Signature] is always cleared; signature images appear only inside the
                ' technician and doctor blocks.
                _FileData = _FileData.Replace("[Signature]", "")

            End If
        Catch ex As Exception
            ' The exception is logged with the method name and the request URL and is not
            ' rethrown. The caller receives _FileData with whatever replacements were made before
            ' the failure.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each non-null value in the named string columns with its HttpUtility.HtmlEncode
    ''' form, in place. Missing, non-string and read-only columns, DBNull values and a Nothing table
    ''' are left alone. For example, "a&lt;b &amp; c" becomes "a&amp;lt;b &amp;amp; c". The table
    ''' itself is changed, so each table must pass through once; a second call encodes the
    ''' ampersands again.
    ''' </summary>
    Private Shared Sub HtmlEncodeTextColumns(ByVal table As DataTable, ByVal ParamArray columnNames As String())
        ' Returning on Nothing lets callers pass a query result straight in without checking it
        ' first.
        If table Is Nothing Then Return
        ' Columns are handled one after another, so a name given twice in one call is encoded
        ' twice.
        For Each columnName As String In columnNames
            ' Assigning to a read-only DataColumn throws, so such columns are passed over rather
            ' than ending the loop.
            If table.Columns.Contains(columnName) AndAlso table.Columns(columnName).DataType Is GetType(String) AndAlso Not table.Columns(columnName).ReadOnly Then
                ' Every row is visited, including rows that no layout later prints.
                For Each row As DataRow In table.Rows
                    If Not IsDBNull(row(columnName)) Then
                        ' For example, "A & B <2>" becomes "A &amp; B &lt;2&gt;". Stored text that
                        ' already holds entities gets its ampersands encoded again.
                        row(columnName) = HttpUtility.HtmlEncode(row(columnName).ToString())
                    End If
                Next
            End If
        Next
    End Sub
End Class
