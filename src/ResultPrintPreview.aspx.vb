Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    Protected WithEvents LBLerror As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Starts the job that Request("Page") names, on the bills the request names, or else on the data
    ''' the calling result page left in the session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun = New GenFunction
        Dim Job As String = Request("Page") & ""
        ' For a QR link, a signature mismatch ends the response before any session value is set. A
        ' match overwrites HoCode and UserCode from the request, where the user code is read from
        ' "uscode" rather than "usercode".
        If Job = "APIQRview" Then
            ' The link is signed over Pdcode followed by BmcSlno, as every QR code of the page signs it.
            If Request("Session") & "" <> _genFun.GetHMACSHA256(Request("Pdcode") & Request("BmcSlno"), ConfigurationManager.AppSettings("QRHmacKey"), True) Then
                Response.Clear()
                Response.Write("Invalid link")
                Response.End()
            End If
            Session("HoCode") = Request("HoCode")
            Session("UserCode") = Request("uscode")
        End If
        ' Stand-in for the sign-in of the larger application: the hospital and user come with the request.
        If Session("HoCode") Is Nothing Then Session("HoCode") = Request("HoCode")
        ' Each value is filled only when the session lacks it, so earlier session values win over
        ' the request. UserName and LbCode are looked up from the codes set just above, so this
        ' order matters.
        If Session("UserCode") Is Nothing Then Session("UserCode") = Request("usercode")
        If Session("UserName") Is Nothing Then Session("UserName") = New LabResultBLL().GetResultVerifiedUsername(Session("UserCode") & "")
        If Session("LbCode") Is Nothing Then Session("LbCode") = New LabResultBLL().GetLabOutLet(Session("HoCode") & "")
        PrintStat = Request("PrintStat") & ""

        Select Case Job
            Case "Sample", "SampleNew", "SampleDos"
                Dim Billno As String = Request("BillNo") & ""
                ' An empty BillNo reuses the SampleData an earlier request left in the session. A
                ' non-empty one replaces it.
                If Billno <> "" Then Session("SampleData") = New LabResultBLL().GetSampleData(Billno)
                Dim DtData As DataTable = Session("SampleData")
                If Job = "Sample" Then
                    PrintSample(DtData, Billno, PrintStat)
                ElseIf Job = "SampleNew" Then
                    PrintSampleNew(DtData, Billno, PrintStat)
                Else
                    SampleDosPrint(DtData, Billno, PrintStat)
                End If
            Case "Index"
                PrintIndex(New LabResultBLL().GetResultIndex(CDate(Request("FromDate")), CDate(Request("ToDate"))))
            Case Else
                If Not IsNothing(Request("BmcSlno")) Then
                    Dim Dt As DataTable = New LabResultBLL().GetPrintData(Request("BmcSlno") & "")
                    If Job = "APIQRview" Then
                        ' Pdcode may list several codes separated by commas, and only rows whose
                        ' PDCODE matches one are kept. For example, "A1,B2" keeps the A1 and B2
                        ' rows. When nothing matches, Clone yields an empty table with the same
                        ' columns, because CopyToDataTable throws on an empty sequence.
                        Dim Codes As String() = (Request("Pdcode") & "").Split(","c)
                        Dim Rows = Dt.AsEnumerable.Where(Function(r) Codes.Contains(r("PDCODE").ToString))
                        Dt = If(Rows.Any, Rows.CopyToDataTable, Dt.Clone)
                    End If
                    Session("PrintData") = Dt
                End If
                ' Without BmcSlno, the table already in the session is printed.
                ViewState("PrintData") = Session("PrintData")
                Dim PrintData As DataTable = Session("PrintData")
                If Job = "Combined" Then
                    PrintMethodforCombined(PrintData, PrintStat)
                ElseIf Job = "Mail" Then
                    PrintMail(PrintData, PrintStat)
                    ' Ends the response once the mail output is written.
                    Response.End()
                Else
                    PrintMethod(PrintData, PrintStat)
                End If
        End Select
    End Sub

End Class
