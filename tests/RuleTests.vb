''' <summary>The rules the jobs rest on.</summary>
Public Class RuleTests

    <Theory>
    <InlineData("BmcSlno=1002", "BmcSlno=1001", "PROVISIONAL RESULT")>
    <InlineData("BmcSlno=1003", "BmcSlno=1001", "UNVERIFIED RESULT")>
    <InlineData("BmcSlno=1004&PrintStat=D", "BmcSlno=1004", "DUPLICATE")>
    Public Sub ReportHeadsItsResultsByTheirState(query As String, plainQuery As String, heading As String)
        Assert.Contains("LABORATORY REPORT " & heading, PdfText(query))
        Assert.DoesNotContain(heading, PdfText(plainQuery))
    End Sub

    <Fact>
    Public Sub PageGroupOfTestsInDifferentStatesPrintsEachTestOnce()
        ' Bill 23003: Blood Sugar checked and the Lipid Profile provisional, both in BIOCHEMISTRY; H2 breaks pages by group.
        For Each hospital In {"H1", "H2"}
            Dim report = PdfText("HoCode=" & hospital & "&usercode=U1&BmcSlno=23003")
            For Each result In {"Blood Sugar (Fasting) 95", "Total Cholesterol 190"}
                AssertOnce(report, result)
            Next
        Next
    End Sub

    <Fact>
    Public Sub PanicResultNotViewedByADoctorIsHeldBack()
        Dim report = AsText(Fetch("BmcSlno=1005"))
        Assert.Contains("<span id=""LBLerror"">", report)
        Assert.DoesNotContain("LBLerror", AsText(Fetch("BmcSlno=1001")))
        ' The held section is left out of the printed and the combined report; the other bill prints.
        For Each query In {"BmcSlno=1005,2101", "Page=Combined&BmcSlno=1005,2101"}
            Dim printed = Fetch(query)
            Assert.Contains("<span id=""LBLerror"">", AsText(printed))
            Dim printedText = String.Join(" ", PageTexts(printed))
            Assert.Contains("Repeat grouping agrees with B2100.", printedText)
            Assert.DoesNotContain("Blood Sugar (Fasting)", printedText)
        Next
        Assert.Equal("PS", AsText(Fetch("Page=Mail&BmcSlno=1005&ptno=PT0002")))
    End Sub

    <Fact>
    Public Sub CombinedAndMailedReportsPrintEachProcedureOfATypeOnce()
        Dim combined = PdfText("Page=Combined&BmcSlno=2005")
        Dim mailed = String.Join(" ", PageTexts(MailedPdf("Page=Mail&BmcSlno=2005&ptno=PT0001", "patient1@example.test"), "T0001"))
        For Each report In {combined, mailed}
            For Each result In {"Normal peripheral smear.", "No malarial parasites seen."}
                AssertOnce(report, result)
            Next
        Next
    End Sub

    <Fact>
    Public Sub LandscapeModeTurnsThePages()
        Using portrait = OpenPdf(Fetch("BmcSlno=2015")), landscape = OpenPdf(Fetch("BmcSlno=2015&Mode=L"))
            Assert.Equal(0, portrait.GetPage(1).Rotation.Value)
            Assert.All(landscape.GetPages(), Sub(page) Assert.Equal(90, page.Rotation.Value))
        End Using
    End Sub

    <Fact>
    Public Sub PageBreaksByPageGroupFollowTheGroupsOrder()
        Dim pages = PdfPages("HoCode=H2&usercode=U1&BmcSlno=1001")
        Dim groups = {"BIOCHEMISTRY", "HAEMATOLOGY", "IMMUNOLOGY"}
        Assert.Equal(groups, pages.Select(Function(page) groups.Where(Function(group) page.Contains(group)).Single()))
    End Sub

    <Fact>
    Public Sub LessThanSignThatStartsNoTagPrintsAsText()
        ' A one-sided normal range and the MIC values of microbiology layout 8 (hospital H8).
        Assert.Contains("Total Cholesterol 182 Desirable <200 mg/dL", PdfText("BmcSlno=1001"))
        Assert.Contains("Meropenem < 0.25 S 28 < 0.25 S 30 23", PdfText("HoCode=H8&usercode=U1&BmcSlno=2011"))
    End Sub

    <Fact>
    Public Sub CombinedHeaderSetsEachLabelsSeparatorAndLeavesNoPlaceholderInTreeView()
        ' An outpatient: no IP, bed or ward labels, but a patient type and a department.
        Assert.Contains("Patient Type : General Dept./Unit : General Medicine", PdfText("Page=Combined&BmcSlno=2001"))
        Assert.DoesNotContain("[", PdfText("Page=Combined&BmcSlno=2001&TreeView=Y"))
        Assert.DoesNotContain("[", PdfText("BmcSlno=2001&TreeView=Y"))
    End Sub

    <Fact>
    Public Sub CombinedSectionsNameEveryTechnicianForAUserWithoutSignatures()
        ' Bill 25001 has stool, Rh typing and microbiology sections, each by LT1 and LT2; user U2 has no SIGNATURE right,
        ' U22 no menu rights at all. Bill 2001 adds blood group, the other bills serology, DC, free-form, GTT, culture, urine,
        ' semen and cytology sections. Signatures are the 8-bit images.
        For Each user In {"U2", "U22"}
            Dim pages = PdfPages("HoCode=H1&usercode=" & user & "&Page=Combined&BmcSlno=25001")
            Assert.Equal(3, pages.Count)
            Assert.All(pages, Sub(page) Assert.Contains("Anna Fischer Ben Okafor", page))
            Assert.Contains("Anna Fischer", PdfText("HoCode=H1&usercode=" & user & "&Page=Combined&BmcSlno=2001"))
            Assert.Equal(0, SignatureImages("HoCode=H1&usercode=" & user & "&Page=Combined&BmcSlno=25001,2001,2003,2004,2005,2006,2010,2016,2018,2019"))
        Next
        ' Bill 25101: the same sections by two technicians without a stored signature, for a user with the right.
        Assert.All(PdfPages("Page=Combined&BmcSlno=25101"), Sub(page) Assert.Contains("Carla Diaz Dev Patel", page))
    End Sub

    <Fact>
    Public Sub MailedSectionsNameEveryTechnicianForAUserWithoutSignatures()
        ' Bill 23101 has GTT, serology, culture, semen and histopathology procedures, each by LT1 and LT2; the mail
        ' puts both lines of a procedure into one section. User U2 has no SIGNATURE right.
        Dim mailed = String.Join(" ", PageTexts(MailedPdf("HoCode=H1&usercode=U2&Page=Mail&BmcSlno=23101&ptno=PT0001", "patient1@example.test"), "T0001"))
        For Each technician In {"Anna Fischer", "Ben Okafor"}
            Assert.Equal(5, Text.RegularExpressions.Regex.Matches(mailed, technician).Count)
        Next
    End Sub

    <Theory>
    <InlineData("U1")>
    <InlineData("U2")>
    Public Sub EveryTechnicianAndCheckingDoctorIsNamedOnALineOfTheirOwn(user As String)
        ' Bill 22101: sputum AFB, Pap smear and differential count, two lines each, by LT1 and by LT22 (no signature),
        ' print six sections; mailed bill 22102: blood culture by LT1 and LT22, checked by D1 and D2. U2 has no SIGNATURE right.
        Dim report = String.Join(" ", PdfPages("HoCode=H1&usercode=" & user & "&BmcSlno=22101"))
        Assert.Equal(6, Text.RegularExpressions.Regex.Matches(report, "\bAnna Fischer Ciara Walsh\b").Count)
        Dim mailed = String.Join(" ", PageTexts(MailedPdf("HoCode=H1&usercode=" & user & "&Page=Mail&BmcSlno=22102&ptno=PT0001", "patient1@example.test"), "T0001"))
        For Each name In {"Anna Fischer", "Ciara Walsh", "Sara Mehta"}
            Assert.Matches("\b" & name & "\b", mailed)
        Next
    End Sub

    <Fact>
    Public Sub BillWithNoResultsPrintsNothing()
        Dim answer = AsText(Fetch("BmcSlno=1006"))
        Assert.DoesNotContain("%PDF", answer)
        Assert.Contains("<div id=""PrintAreaDiv""></div>", answer)
    End Sub

    <Fact>
    Public Sub CytologyCategoricalDiagnosisPrintsWithoutOtherFindings()
        ' Bill 22001 has a categorical diagnosis alone. The narrow cells break its words across lines.
        Dim report = PdfText("BmcSlno=22001").Replace(" ", "")
        Assert.Contains("CategoricalDiagnosis", report)
        Assert.Contains("intraepithelialLesionorMalignancy", report)
    End Sub

    <Theory>
    <InlineData("2001")>
    <InlineData("2003")>
    <InlineData("2004")>
    <InlineData("2005")>
    <InlineData("2006")>
    <InlineData("2007")>
    <InlineData("2010")>
    <InlineData("2011")>
    <InlineData("2012")>
    <InlineData("2013")>
    <InlineData("2015")>
    <InlineData("2016")>
    <InlineData("2018")>
    <InlineData("2019")>
    Public Sub UserWithNoMenuRightsGetsNoTechnicianSignature(bill As String)
        ' U2 has menu rights but not SIGNATURE; U22 has no menu rights at all. Signatures are the 8-bit images.
        Assert.Equal(SignatureImages("HoCode=H1&usercode=U2&BmcSlno=" & bill), SignatureImages("HoCode=H1&usercode=U22&BmcSlno=" & bill))
    End Sub

End Class
