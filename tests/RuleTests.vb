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
                Assert.Single(Text.RegularExpressions.Regex.Matches(report, Text.RegularExpressions.Regex.Escape(result)).Cast(Of Object))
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
    Public Sub BillWithNoResultsPrintsNothing()
        Dim answer = AsText(Fetch("BmcSlno=1006"))
        Assert.DoesNotContain("%PDF", answer)
        Assert.Contains("<div id=""PrintAreaDiv""></div>", answer)
    End Sub

End Class
