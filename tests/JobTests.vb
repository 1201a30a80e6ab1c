''' <summary>One test a job, through the page as its host serves it, on the sample data.</summary>
Public Class JobTests

    ''' <summary>Each department layout: a bill of the sample data and results that its report prints.</summary>
    Public Shared ReadOnly Departments As New TheoryData(Of String, String, String()) From {
        {"normal values N, X and I with interpretations", "1001", {"Blood Sugar (Fasting) 92", "Serum Creatinine 0.94", "TSH 5.60", "A fasting value of 70-110 mg/dL is normal.", "TSH is mildly raised; correlate clinically.", "Fasting blood sugar is within the normal range."}},
        {"blood group A", "2001", {"ABO Group and Rh Type", "Forward and reverse grouping concordant."}},
        {"blood group B", "2002", {"Blood Group (Forward and Reverse)", "Weak D test negative."}},
        {"serology C", "2003", {"S. Typhi O 1:160, S. Typhi H 1:320", "Significant titres against S. Typhi."}},
        {"differential count D", "2004", {"62 30 3 0 5", "No abnormal cells seen."}},
        {"free form F", "2005", {"Normal peripheral smear."}},
        {"glucose tolerance G", "2006", {"After 1 hour 165 mg/dL"}},
        {"histopathology H with its addendum", "2007", {"HP-24-0107", "Giemsa stain confirms Helicobacter pylori.", "Addendum entered on 10/06/2024 12:15 PM"}},
        {"histopathology J", "2008", {"HP-24-0108", "Gall bladder, cholecystectomy"}},
        {"histopathology K", "2009", {"FS-24-0009", "Frozen section: benign biphasic lesion."}},
        {"culture and sensitivity L", "2010", {"Escherichia coli", "Significant bacteriuria; treat according to sensitivity."}},
        {"microbiology M", "2011", {"MB-24-0211", "Klebsiella pneumoniae"}},
        {"microscopy P", "2012", {"AFB positive (1+): 10-99 AFB in 100 fields."}},
        {"formatted form R", "2013", {"Cellularity: normocellular marrow particles.", "Normal bone marrow, no evidence of malignancy."}},
        {"stool S", "2015", {"2-4 /hpf", "Occasional yeast"}},
        {"urine microscopy U", "2016", {"Calcium oxalate (+)", "Mild pyuria."}},
        {"Type/RH Y", "2017", {"Rh (D) positive by tube method."}},
        {"semen analysis E", "2018", {"Greyish white", "Normozoospermia."}},
        {"cytology T", "2019", {"Routine screening,", "Conventional cervical", "Satisfactory", "II. Negative for intraephithelial lesion or malignancy", "1. Fungal organism morphologically consistent with Candida", "Treat the candida infection; repeat screening in three years."}}
    }

    <Theory>
    <MemberData(NameOf(Departments))>
    Public Sub LabReportPrintsTheDepartmentsResults(department As String, bill As String, results As String())
        Dim report = PdfText("BmcSlno=" & bill)
        For Each result In results
            Assert.Contains(result, report)
        Next
    End Sub

    <Fact>
    Public Sub CultureReportsPrintTheirOwnFieldsAndNoHiddenAntibiotic()
        Dim culture = PdfText("BmcSlno=2010")
        Assert.Contains("Smear/Deposit : Pus cells 10-15 /hpf", culture)
        Assert.DoesNotContain("Colistin", culture)
        ' Hospital H7 prints microbiology in layout 7, with its extended fields and the Gram stain under its caption.
        Dim layout7 = PdfText("HoCode=H7&usercode=U1&BmcSlno=2011")
        Assert.Contains("Anatomical Site : Left antecubital vein", layout7)
        Assert.Contains("Gram Stain : Gram negative bacilli", layout7)
    End Sub

    <Fact>
    Public Sub ReportPrintsStoredTextAsTypedAndNoPlaceholderOfALineWithoutEntry()
        ' Lines of seven departments whose entries are not made yet.
        Assert.DoesNotMatch("\[[A-Za-z]+\]", PdfText("BmcSlno=23001"))
        Assert.DoesNotMatch("\[[A-Za-z]+\]", PdfText("Page=Combined&BmcSlno=23001"))
        ' The histopathology additional comment (in the report and in its page header) and a plain-text addendum.
        Dim histopathology = PdfText("BmcSlno=23002")
        ' The first page holds the comment in its header and in the report.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(PdfPages("BmcSlno=23002")(0), "<s\.mehta@example\.test>").Count)
        Assert.Contains("Additional Comments : Slides were sent to Dr. Sara Mehta <s.mehta@example.test> for review.", histopathology)
        Assert.Contains("j.carter@example.test", histopathology)
        ' The microscopy clinical details and diagnosis.
        Dim microscopy = PdfText("BmcSlno=22101")
        Assert.Contains("<s.mehta@example.test>.", microscopy)
        Assert.Contains("Pulmonary tuberculosis <to be excluded>", microscopy)
    End Sub

    <Fact>
    Public Sub FormattedFormReportCarriesItsOwnQrCode()
        ' One QR code is the page header's, the other the formatted form's.
        Assert.Equal(2, QrLinks(Fetch("BmcSlno=2013")).Where(Function(link) link.Contains("Page=APIQRview") AndAlso link.Contains("BmcSlno=2013")).Count)
    End Sub

    <Fact>
    Public Sub CombinedReportPrintsEachTypeOfAPatientsBillsTogether()
        Dim pages = PdfPages("Page=Combined&BmcSlno=2100,2101," & String.Join(",", Departments.Select(Function(row) row(1))))
        Assert.Contains(pages, Function(page) page.Contains("Rh (D) positive by gel card.") AndAlso page.Contains("Repeat Rh typing agrees with B2100."))
        For Each result In Departments.SelectMany(Function(row) CType(row(2), String()))
            Assert.Contains(result, String.Join(" ", pages))
        Next
        ' A Pap smear with only the categorical diagnosis set prints that diagnosis (its narrow cells break words).
        Dim papSmear = PdfText("Page=Combined&BmcSlno=26001").Replace(" ", "")
        Assert.Contains("CategoricalDiagnosis1.Negati", papSmear)
        Assert.Contains("intraepithelialLesionorMalignancy", papSmear)
    End Sub

    <Fact>
    Public Sub MailedReportIsAnEncryptedPdfInThePickupFolder()
        Dim pdf = MailedPdf("Page=Mail&BmcSlno=1001&ptno=PT0001", "patient1@example.test")
        Assert.Throws(Of UglyToad.PdfPig.Exceptions.PdfDocumentEncryptedException)(Sub() PageTexts(pdf))
        ' The password is the last five characters of the patient number.
        Dim mailed = String.Join(" ", PageTexts(pdf, "T0001"))
        ' Each sample's section prints once, though the lines of samples A and B interleave.
        For Each result In {"Blood Sugar (Fasting) 92", "Haemoglobin 14.2"}
            AssertOnce(mailed, result)
        Next
        ' Histopathology J and K are mailed as H is.
        Assert.Contains("HP-24-0108", String.Join(" ", PageTexts(MailedPdf("Page=Mail&BmcSlno=2008&ptno=PT0001", "patient1@example.test"), "T0001")))
        Assert.Contains("FS-24-0009", String.Join(" ", PageTexts(MailedPdf("Page=Mail&BmcSlno=2009&ptno=PT0001", "patient1@example.test"), "T0001")))
    End Sub

    <Fact>
    Public Sub ResultIndexListsTheBillsOfTheDates()
        Dim index = PdfText("Page=Index&FromDate=2024-05-01&ToDate=2024-05-31")
        Assert.Contains("B1006 06/05/2024 PT0001 Peter Miller", index)
        Assert.DoesNotContain("B2001", index)
    End Sub

    <Fact>
    Public Sub SampleSlipListsEverySampleOrOnlyTheLatestByPageGroup()
        WithAppSetting("sampleprintwithsubprocedures", "1",
            Sub()
                Dim latest = PdfText("Page=Sample&BillNo=1001")
                Assert.Contains("S1001B Haemoglobin", latest)
                Assert.DoesNotContain("S1001A", latest)
                ' A test that is no group lists each of its sub-tests once.
                Dim subTests = PdfText("Page=Sample&BillNo=24001")
                For Each subTest In {"S24001A Serum Sodium", "S24001A Serum Potassium"}
                    AssertOnce(subTests, subTest)
                Next
            End Sub)
        Eventually(
            Sub()
                Dim slip = PdfText("Page=Sample&BillNo=1001")
                Assert.Contains("S1001A Blood Sugar (Fasting)", slip)
                Assert.Contains("S1001B Haemoglobin", slip)
                ' An inpatient without a bed leaves no placeholder of the bed or nursing station.
                Assert.DoesNotContain("[", PdfText("Page=Sample&BillNo=24002"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SlipsOfSeveralBillsPrintAPageForEachBill()
        Dim pages = PdfPages("Page=SampleNew&BillNo=1001,1002")
        Assert.Equal(2, pages.Count)
        Assert.Contains("S1001B Haemoglobin", pages(0))
        Assert.Contains("B1002", pages(1))
        Assert.Contains("S1002A Blood Sugar (Fasting)", pages(1))
        Assert.Contains("Page 2 of 2", pages(1))
    End Sub

    <Fact>
    Public Sub HtmlSampleSlipIsWrittenIntoThePage()
        Dim page = AsText(Fetch("Page=SampleDos&BillNo=1001"))
        Assert.StartsWith("<!DOCTYPE html>", page.TrimStart())
        Assert.Matches("S1001B\s*</td>\s*<td[^>]*>\s*Haemoglobin", page)
    End Sub

    <Fact>
    Public Sub QrLinkOfAPrintedReportReprintsItAndATamperedLinkIsRefused()
        Dim link = QrLinks(Fetch("BmcSlno=1001")).Single()
        ' The link's host is the hospital's MultiStaticIP; ask the server under test.
        link = BaseUrl & New Uri(link).PathAndQuery
        Assert.Contains("Blood Sugar (Fasting) 92", String.Join(" ", PageTexts(FetchUrl(link))))
        Assert.Equal("Invalid link", AsText(FetchUrl(link.Replace("BmcSlno=1001", "BmcSlno=1002"))))
    End Sub

End Class
