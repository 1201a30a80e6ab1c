' Fills an HTML report template, passed by reference as _FileData, with the results of one of
' three lab tests: stool, GTT or blood group. Each method fetches result rows through LabResultBLL
' and rewrites the [TestGroup] heading with a status label. It then builds table markup from the
' rows and swaps that markup into its own result placeholder. Next, it looks up the technicians
' named by the rows' LT_CODE values in the technician and signature tables and fills
' [LabTechnician], [LabTechQualification] and [LabTechDesig]. Signature images are kept only when
' the user's menu data from MenuBLL, keyed by session values, has a SIGNATURE entry, and the
' member PrintStat decides whether a printed result is labelled DUPLICATE.
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports ERad.BL.PDF
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.pdf
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Partial Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


#Region "Result Class"


#Region "Stool"

    ''' <summary>
    ''' Fills the stool section of _FileData. The heading status comes from the distinct result
    ''' rows, the result table from every row, and the technician block from the distinct LT_CODE
    ''' values.
    ''' </summary>
    Private Sub DrawStoolTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim medschedhist As DataTable
        Dim medschedhistSel As DataTable
        Dim returntable As String = ""
        ' The last argument is passed as an empty string. The returned rows supply the seven SRC_
        ' columns written below, plus the grouping columns read in the first loop.
        medschedhist = New LabResultBLL().GetStoolResultForPrint(bmcslno, bmccnt, pdcode, "")
        medschedhistSel = New DataTable()
        Try
            If Not IsNothing(medschedhist) Then
                If medschedhist.Rows.Count > 0 Then
                    ' ToTable with True keeps only distinct combinations of the four columns, so
                    ' ten result rows from one group and one technician collapse to one row here.
                    ' This table drives both the heading loop and the technician loop.
                    medschedhistSel = New DataView(medschedhist).ToTable(True, "TESTGROUPNAME", "TSC_CHECKED", "TSC_PRINTED", "LT_CODE")
                    For i As Integer = 0 To medschedhistSel.Rows.Count - 1
                        If medschedhistSel.Rows(i)("TSC_CHECKED") = "P" Then
                            ' String.Replace swaps every [TestGroup] at once, so only the first
                            ' row of medschedhistSel sets the heading, and later iterations find
                            ' no placeholder left. For example, a first row with TSC_CHECKED "P"
                            ' and group ROUTINE gives "ROUTINE(PROVISIONAL RESULT)".
                            _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString() & "(PROVISIONAL RESULT)")
                        ElseIf medschedhistSel.Rows(0)("TSC_CHECKED") = "N" Then
                            _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString() & "( UNVERIFIED RESULT )")
                        ElseIf medschedhistSel.Rows(i)("TSC_PRINTED") = "Y" Then
                            ' A printed row gets the DUPLICATE suffix only when PrintStat is "D"
                            ' and the ShowDuplicate app setting equals 1. Every other combination
                            ' prints the bare group name.
                            If PrintStat = "D" Then
                                Dim condtn As Integer = 0
                                ' The app setting string is converted to Integer on assignment, so
                                ' a setting of "1" becomes 1.
                                condtn = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                                If IsNothing(condtn) Then
                                    condtn = 0
                                End If
                                If condtn = 1 Then
                                    _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString() & "(DUPLICATE)")
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString())
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString())
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", medschedhistSel.Rows(i)("TESTGROUPNAME").ToString())
                        End If

                    Next
                    ' Each result row becomes one table row with seven cells, in the fixed order
                    ' written here, so the template's column headers have to follow the same
                    ' order.
                    For i As Integer = 0 To medschedhist.Rows.Count - 1
                        returntable += "<tr style='background:#fcfcfc;'>"
                        ' Convert.ToString turns DBNull into an empty string, and HtmlEncode
                        ' escapes characters such as < and &. A value like "<5" therefore prints
                        ' as text and does not open a tag.
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_PUS"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_RBC"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_OVA"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_CYST"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_TRUPO"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_OTHERS"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("SRC_OCCULT"))) & "</td>"
                        returntable += "</tr>"
                    Next


                End If
            End If
            ' This runs even when no rows came back, so the placeholders become empty text instead
            ' of appearing literally on the report.
            _FileData = _FileData.Replace("[StoolResult]", returntable.ToString())
            _FileData = _FileData.Replace("[TestGroup]", "")

            ' Both lookup tables are fetched once per call and then searched per technician below.
            ' GetLabTechnicianSignatures is called with "L", and GetLabTechnician is called with
            ' empty filters.
            Dim dtAllTechSigns As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L")
            Dim dtAllTech As DataTable = New LabResultBLL().GetLabTechnician("", "")

            Dim strImg As String = ""
            Dim LTechQualification As String = ""
            Dim LTechnician As String = ""
            Dim LTechnicians As String = ""
            Dim LTechDesig As String = ""
            ' Qualification and designation are overwritten on every match, so the last matched
            ' technician supplies them. Names and signatures, by contrast, accumulate in strImg,
            ' and the names alone in LTechnicians.
            For i As Integer = 0 To medschedhistSel.Rows.Count - 1
                If Not IsNothing(dtAllTech) Then
                    Dim dr As DataRow()
                    ' Rows are matched on the LT_CODE text. A code with no technician row is
                    ' skipped entirely and contributes neither a name nor a signature.
                    dr = dtAllTech.Select("[LT_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                    If Not IsNothing(dr) AndAlso dr.Count > 0 Then
                        LTechnician = dr(0)("LTC_DESC")
                        ' A DBNull qualification or designation becomes an empty string before it
                        ' reaches the template.
                        LTechQualification = If(IsDBNull(dr(0)("LTC_QUALIFICATION")), "", dr(0)("LTC_QUALIFICATION").ToString())
                        LTechDesig = If(IsDBNull(dr(0)("LTC_DESG")), "", dr(0)("LTC_DESG").ToString())
                        If Not IsNothing(dtAllTechSigns) Then
                            If dtAllTechSigns.Rows.Count > 0 Then
                                Dim drs As DataRow()
                                ' Signatures are keyed by DO_CODE, matched against the same
                                ' LT_CODE value, and only the first matching signature row is
                                ' used.
                                drs = dtAllTechSigns.Select("[DO_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                                If Not IsNothing(drs) AndAlso drs.Count > 0 Then
                                    Dim data As Byte() = drs(0)("SIG")
                                    Dim imageStream As New MemoryStream(data)
                                    ' The bytes are Base64-encoded into a data URL, so the image
                                    ' travels inside the HTML string with no separate file, and
                                    ' the URL declares the image/png type.
                                    Dim dataUrl As String = "data:image/png;base64," & System.Convert.ToBase64String(imageStream.ToArray(), 0, imageStream.ToArray().Length)
                                    strImg += "<img src='" & dataUrl & "' height='50' /> <br/>"
                                End If
                            End If
                        End If
                        ' Each name ends with a line break, so technicians do not run together.
                        strImg = strImg + "" + LTechnician + " <br/>"
                        ' Suppose technician A has a signature and B has none. strImg ends as
                        ' "<img .../> <br/>A <br/>B <br/>", and LTechnicians as "A <br/>B".
                        LTechnicians &= If(LTechnicians.Length > 0, " <br/>", "") & LTechnician
                    End If
                End If


            Next
            Dim dtMenu As DataTable
            ' Menu rights are read for the user held in the session values HoCode, UserCode and
            ' UserName, with the fixed arguments "LR" and "S".
            dtMenu = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
            If Not IsNothing(dtMenu) Then
                If dtMenu.Rows.Count > 0 Then
                    ' Any row whose CMENU_UNIQUEID is SIGNATURE keeps strImg as built, with both
                    ' images and names, which is why the matching branch is empty.
                    Dim intcnt = dtMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    If intcnt > 0 Then

                    Else
                        ' Without that entry, every matched technician's name is kept and all
                        ' images are dropped. A menu table with zero rows does the same.
                        strImg = LTechnicians
                    End If
                Else
                    strImg = LTechnicians
                End If
            Else
                strImg = LTechnicians
            End If
            ' All three technician placeholders are replaced on this path, with empty strings when
            ' no technician matched.
            _FileData = _FileData.Replace("[LabTechnician]", strImg.ToString())
            _FileData = _FileData.Replace("[LabTechQualification]", LTechQualification.ToString())
            _FileData = _FileData.Replace("[LabTechDesig]", LTechDesig.ToString())
        Catch ex As Exception
            ' Any exception is logged with the method name and the request URL, then swallowed.
            ' _FileData keeps whatever replacements were made before the failure, and the later
            ' placeholders stay in it.
            _genFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub
#End Region

#Region "GTT"

    ''' <summary>
    ''' Fills the GTT section of _FileData much as the stool section is filled. Here, though, the
    ''' heading and the table rows are built in one pass over the result rows, and the technician
    ''' list is just the distinct LT_CODE values.
    ''' </summary>
    Private Sub DrawGTTTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef _FileData As String)
        Dim medschedhist As DataTable
        Dim medschedhistSel As DataTable
        Dim returntable As String = ""
        ' The GTT fetch takes the same arguments as the stool fetch, again with an empty last
        ' argument.
        medschedhist = New LabResultBLL().GetGttResultForPrint(bmcslno, bmccnt, pdcode, "")

        ' Keeps distinct LT_CODE values, so a technician who entered several rows is listed once.
        medschedhistSel = New DataView(medschedhist).ToTable(True, "LT_CODE")

        Try

            If Not IsNothing(medschedhist) Then

                Dim sumVerify = medschedhist.Compute("SUM(VerifyStat)", "")

                If medschedhist.Rows.Count > 0 Then
                    For i As Integer = 0 To medschedhist.Rows.Count - 1
                        ' Replace clears every [TestGroup] on the first pass, so the first result
                        ' row fixes the heading. Later rows still add table rows but leave the
                        ' heading alone.
                        If medschedhist.Rows(i)("TSC_CHECKED") = "P" Then
                            _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString() & "( PROVISIONAL RESULT )")
                        ElseIf medschedhist.Rows(0)("TSC_CHECKED") = "N" Then
                            _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString() & "( UNVERIFIED RESULT )")
                        ElseIf medschedhist.Rows(i)("TSC_PRINTED") = "Y" Then
                            If PrintStat = "D" Then
                                Dim condtn As Integer = 0
                                condtn = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                                If IsNothing(condtn) Then
                                    condtn = 0
                                End If
                                If condtn = 1 Then
                                    _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString() & "(DUPLICATE)")
                                Else
                                    _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString())
                                End If
                            Else
                                _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString())
                            End If
                        Else
                            _FileData = _FileData.Replace("[TestGroup]", medschedhist.Rows(i)("TESTGROUPNAME").ToString())
                        End If

                        ' Each row gets six cells, from GTC_DESC through GTC_URUNIT, in the order
                        ' written here, and each value is HTML-encoded as in the stool table.
                        returntable += "<tr>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_DESC"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_FAST"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_UNIT"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_NORMAL"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_URINE"))) & "</td>"
                        returntable += "<td>" & HttpUtility.HtmlEncode(Convert.ToString(medschedhist.Rows(i)("GTC_URUNIT"))) & "</td>"
                        returntable += "</tr>"
                    Next


                End If
            End If
            ' As with the stool table, this runs even when the result is empty, so the placeholders
            ' never reach the printed page.
            _FileData = _FileData.Replace("[GttResult]", returntable.ToString())
            _FileData = _FileData.Replace("[TestGroup]", "")

            ' The technician and signature lookup repeats the stool method's logic, so a change to
            ' one copy needs the same change in the other.
            Dim dtAllTechSigns As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L")
            Dim dtAllTech As DataTable = New LabResultBLL().GetLabTechnician("", "")

            Dim strImg As String = ""
            Dim LTechQualification As String = ""
            Dim LTechnician As String = ""
            Dim LTechnicians As String = ""
            Dim LTechDesig As String = ""
            ' The last matched technician supplies qualification and designation, while names and
            ' signatures accumulate, and the names alone in LTechnicians.
            For i As Integer = 0 To medschedhistSel.Rows.Count - 1
                If Not IsNothing(dtAllTech) Then
                    Dim dr As DataRow()
                    ' As in the stool method, a code with no technician row is skipped and adds no
                    ' name or signature.
                    dr = dtAllTech.Select("[LT_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                    If Not IsNothing(dr) AndAlso dr.Count > 0 Then
                        LTechnician = dr(0)("LTC_DESC")
                        LTechQualification = If(IsDBNull(dr(0)("LTC_QUALIFICATION")), "", dr(0)("LTC_QUALIFICATION").ToString())
                        LTechDesig = If(IsDBNull(dr(0)("LTC_DESG")), "", dr(0)("LTC_DESG").ToString())
                        If Not IsNothing(dtAllTechSigns) Then
                            If dtAllTechSigns.Rows.Count > 0 Then
                                Dim drs As DataRow()
                                drs = dtAllTechSigns.Select("[DO_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                                If Not IsNothing(drs) AndAlso drs.Count > 0 Then
                                    Dim data As Byte() = drs(0)("SIG")
                                    Dim imageStream As New MemoryStream(data)
                                    Dim dataUrl As String = "data:image/png;base64," & System.Convert.ToBase64String(imageStream.ToArray(), 0, imageStream.ToArray().Length)
                                    strImg += "<img src='" & dataUrl & "'  height='50' /> <br/>"
                                End If
                            End If
                        End If
                        strImg = strImg + "" + LTechnician + " <br/>"
                        ' The " <br/>" goes only between entries, so a single technician gives
                        ' just the name, with no trailing break.
                        LTechnicians &= If(LTechnicians.Length > 0, " <br/>", "") & LTechnician
                    End If
                End If

            Next
            Dim dtMenu As DataTable
            ' This is the SIGNATURE permission check. Without it, the output falls back to the
            ' technicians' names only.
            dtMenu = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
            If Not IsNothing(dtMenu) Then
                If dtMenu.Rows.Count > 0 Then
                    Dim intcnt = dtMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                    If intcnt > 0 Then

                    Else
                        strImg = LTechnicians
                    End If
                Else
                    strImg = LTechnicians
                End If
            Else
                strImg = LTechnicians
            End If
            ' The placeholders are replaced even with empty strings, so no bracketed token is
            ' printed.
            _FileData = _FileData.Replace("[LabTechnician]", strImg.ToString())
            _FileData = _FileData.Replace("[LabTechQualification]", LTechQualification.ToString())
            _FileData = _FileData.Replace("[LabTechDesig]", LTechDesig.ToString())
        Catch ex As Exception
            ' Failures are logged and swallowed, which leaves _FileData partly filled.
            _genFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try


    End Sub

#End Region

#Region "Blood Group Tests"

    ''' <summary>
    ''' Unlike the other two methods, this one both returns the generated markup and writes it into
    ''' [LabresultData]. On any exception it returns "Error !", and _FileData keeps the replacements
    ''' made up to that point.
    ''' </summary>
    Private Function DrawBloodGroupTest(ByVal bmcslno As String, _
                                    ByVal bmccnt As String, _
                                    ByVal mastpdcode As String, _
                                    ByVal pdcode As String, _
                                    ByVal BloodGrpType As Char, _
                                    ByRef _FileData As String) As String

        Dim genBldGrp As New GenFunction
        Try


            ' The argument order differs from the other fetches: pdcode comes before bmccnt, and
            ' the last argument is "P".
            Dim dt As DataTable = New LabResultBLL().GetBloodGrpDetermEntry(bmcslno, pdcode, bmccnt, "P")
            Dim allData As String = ""
            If dt.Rows.Count > 0 Then

                ' The distinct LT_CODE values drive the technician lookup below.
                Dim medschedhistSel As DataTable = New DataView(dt).ToTable(True, "LT_CODE")
                Dim TestGrp As String = ""
                ' Only the first row's status fields decide the heading. The checks run in the
                ' same order as in the other methods: provisional, unverified, then printed with
                ' the DUPLICATE rule.
                If dt.Rows(0)("TSC_CHECKED") = "P" Then
                    TestGrp = dt.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf dt.Rows(0)("TSC_CHECKED") = "N" Then
                    TestGrp = dt.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf dt.Rows(0)("TSC_PRINTED") = "Y" Then
                    If PrintStat = "D" Then
                        Dim condtn As Integer = 0
                        condtn = System.Configuration.ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(condtn) Then
                            condtn = 0
                        End If
                        If condtn = 1 Then
                            TestGrp = dt.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            TestGrp = dt.Rows(0)("TESTGROUPNAME")
                        End If
                    Else
                        TestGrp = dt.Rows(0)("TESTGROUPNAME")
                    End If
                Else
                    TestGrp = dt.Rows(0)("TESTGROUPNAME")
                End If

                ' Trim strips leading and trailing spaces from the combined heading before it
                ' replaces every [TestGroup].
                _FileData = _FileData.Replace("[TestGroup]", TestGrp.Trim)
                Dim TestType As String = ""
                Select Case BloodGrpType
                    Case "A"
                        TestType = "Abo Grouping"
                    Case "B"
                        TestType = "Blood Group Determination"
                End Select
                ' One outer div wraps a block per result row. Each block holds the procedure name
                ' and a three-row table of group, Rh type and remarks.
                allData &= "<div >"
                For Each dr As DataRow In dt.Rows


                    allData &= "<div style='margin-top: 50px;'>Procedure:&nbsp;<span style='margin-left:50px;'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("PDC_DESC"))) & "</span></div>"
                    allData &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    allData &= "<tr>"
                    allData &= "       <td width='20%' >Blood Group:</td>"
                    ' The sign characters are stripped because Rh is shown on its own line, so a
                    ' grpname of "AB+" prints as "AB".
                    allData &= "       <td  width='40%' style='font-size: 12px;'>" & HttpUtility.HtmlEncode(dr("grpname").ToString.Replace("-", "").Replace("+", "")) & "</td>"
                    allData &= "</tr><tr >"
                    allData &= "       <td  width='20%'>Type RH:</td>"
                    ' A BGC_RHTYPE of "P" prints Positive, and any other value prints Negative.
                    ' Both texts are fixed, so they need no encoding.
                    allData &= "       <td width='20%' style='font-size: 12px;'> " & IIf(dr("BGC_RHTYPE") = "P", "Positive", "Negative") & "</td>"


                    allData &= "</tr><tr >"
                    allData &= "       <td  width='20%'>Remarks:</td>"
                    allData &= "       <td  width='40%'  style='font-size: 12px;'>" & HttpUtility.HtmlEncode(Convert.ToString(dr("bgc_remarks"))) & "</td>"
                    allData &= "</tr>"
                    allData &= "</table>"

                Next
                allData &= "</div>"

                ' Signatures and technicians are fetched only when result rows exist. The empty
                ' branch below clears these placeholders without any lookup.
                Dim dtAllTechSigns As DataTable = New LabResultBLL().GetLabTechnicianSignatures("L")
                Dim dtAllTech As DataTable = New LabResultBLL().GetLabTechnician("", "")

                Dim strImg As String = ""
                Dim LTechQualification As String = ""
                Dim LTechnician As String = ""
                Dim LTechDesig As String = ""
                ' No separate names-only list is kept here, so the menu check below either keeps
                ' images with names or blanks the technician field.
                For i As Integer = 0 To medschedhistSel.Rows.Count - 1
                    If Not IsNothing(dtAllTech) Then
                        Dim dr As DataRow()
                        dr = dtAllTech.Select("[LT_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                        If Not IsNothing(dr) AndAlso dr.Count > 0 Then

                            LTechQualification = If(IsDBNull(dr(0)("LTC_QUALIFICATION")), "", dr(0)("LTC_QUALIFICATION").ToString())
                            LTechDesig = If(IsDBNull(dr(0)("LTC_DESG")), "", dr(0)("LTC_DESG").ToString())
                            LTechnician = dr(0)("LTC_DESC")
                            If Not IsNothing(dtAllTechSigns) Then
                                If dtAllTechSigns.Rows.Count > 0 Then
                                    Dim drs As DataRow()
                                    drs = dtAllTechSigns.Select("[DO_CODE]='" & medschedhistSel.Rows(i)("LT_CODE").ToString() & "'")
                                    If Not IsNothing(drs) AndAlso drs.Count > 0 Then
                                        Dim data As Byte() = drs(0)("SIG")
                                        Dim imageStream As New MemoryStream(data)
                                        Dim dataUrl As String = "data:image/png;base64," & System.Convert.ToBase64String(imageStream.ToArray(), 0, imageStream.ToArray().Length)
                                        strImg += "<img src='" & dataUrl & "' height='50' /> <br/>"
                                    End If
                                End If
                            End If
                            ' Each matched technician adds an optional signature image, followed
                            ' by the name and a line break.
                            strImg = strImg + "" + LTechnician + " <br/>"
                        End If
                    End If

                Next
                Dim dtMenu As DataTable
                ' This is the same menu lookup as in the other methods. Here, though, a missing
                ' SIGNATURE entry empties strImg instead of falling back to names, so no
                ' technician is printed at all.
                dtMenu = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtMenu) Then
                    If dtMenu.Rows.Count > 0 Then
                        Dim intcnt = dtMenu.Select("[CMENU_UNIQUEID]='SIGNATURE'").Count
                        If intcnt > 0 Then

                        Else
                            strImg = ""
                        End If
                    Else
                        strImg = ""
                    End If
                Else
                    strImg = ""
                End If
                _FileData = _FileData.Replace("[LabTechnician]", strImg.ToString())
                _FileData = _FileData.Replace("[LabTechQualification]", LTechQualification.ToString())
                _FileData = _FileData.Replace("[LabTechDesig]", LTechDesig.ToString())
            Else
                ' With no rows, the heading and technician placeholders are blanked and a "No
                ' Result Found" table is inserted.
                _FileData = _FileData.Replace("[TestGroup]", "")
                _FileData = _FileData.Replace("[LabTechnician]", "")
                _FileData = _FileData.Replace("[LabTechQualification]", "")
                _FileData = _FileData.Replace("[LabTechDesig]", "")
                ' This assignment replaces allData, so both the return value and [LabresultData]
                ' carry this message.
                allData = "<table><tr><td>No Result Found</td></tr></table>"
            End If

            ' [LabresultData] gets the trimmed markup, while the return value is the untrimmed
            ' string.
            _FileData = _FileData.Replace("[LabresultData]", allData.ToString().Trim)
            Return allData
        Catch ex As Exception
            ' Failures here are not written to the log file, unlike in the other two methods. The
            ' caller receives "Error !" in place of markup.
            Return "Error !"
        End Try

    End Function


#End Region

#End Region

End Class
