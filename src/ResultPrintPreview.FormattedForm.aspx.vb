' Fills placeholder tokens in an HTML report template with one scan-style lab result for the print
' preview page, working on a template string passed by reference. DrawFormattedFormTest reads the
' result rows and replaces tokens such as [TestGroup], [Result], [Impression], signatures,
' technician details and the footer note in a fixed order. Result text that is not flagged as HTML
' is converted from RTF to HTML and cut down to its style block plus body content. When the result
' row has a null SRC_RADDOCODE, the same string goes to DrawApprovedDoctorBasedOnUser, which fills
' the approver, authorizer and first-checker tokens from the approved-doctor lookup. Any token
' that neither method replaces stays in the string, and an exception stops filling partway,
' keeping the replacements already made.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports IconLibrary
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports iTextSharp.text.html
Imports System.IO.File
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports iTextSharp.tool.xml
Imports System.Drawing.Imaging
Imports System
Imports System.Data
Imports SautinSoft
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Cylaza.ComLib
Partial Class LabResult_ResultPrintPreview

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Rewrites the template held in FileData in place; the other parameters identify the result to
    ''' load. The query also uses the session values HoCode and LbCode, so the method needs a live
    ''' session.
    ''' </summary>
    Private Sub DrawFormattedFormTest(ByVal BmcSlno As String, ByVal bmccnt As String, ByVal mastpdcode As String, ByVal pdcode As String, ByRef FileData As String)

        Dim objResult As New LabResultBLL
        Dim dtmain As DataTable
        Dim dtTestList As DataTable
        Dim dtLabSignList As DataTable
        Dim dtinterpretation As DataTable

        Dim dtUserPerm As DataTable

        Dim strTestGroup As String
        Dim strTestName As String
        Dim strImpression As String
        Dim strStamp As String = ""


        Try

            ' All header fields come from the first row only; the other rows matter just for the
            ' distinct LT_CODE list built next.
            dtmain = objResult.GetScanResultResultEntry(BmcSlno, bmccnt, mastpdcode, pdcode.Trim, Session("HoCode"), Session("LbCode"), "P")

            Dim dtGroup As DataView = New DataView(dtmain)
            ' ToTable(True, ...) keeps distinct LT_CODE values, so a technician on several rows is
            ' looked up once; rows with codes A, A, B give a two-row list.
            dtTestList = dtGroup.ToTable(True, New String() {"LT_CODE"})


            If dtmain.Rows.Count > 0 Then
                Dim chekAddm As String
                ' A null addendum flag counts as "N", so no addendum is drawn.
                If (IsDBNull(dtmain.Rows(0)("Tsc_Addendumentered"))) Then
                    chekAddm = "N"
                Else
                    chekAddm = dtmain.Rows(0)("Tsc_Addendumentered")
                End If

                strTestGroup = ""
                ' TSC_CHECKED is tested before TSC_PRINTED, so a provisional ("P") or unverified
                ' ("N") result gets that label even if it was already printed.
                If dtmain.Rows(0)("TSC_CHECKED") = "P" Then
                    strTestGroup = dtmain.Rows(0)("TESTGROUPNAME") & "(PROVISIONAL RESULT)"
                ElseIf dtmain.Rows(0)("TSC_CHECKED") = "N" Then
                    strTestGroup = dtmain.Rows(0)("TESTGROUPNAME") & "(UNVERIFIED RESULT)"
                ElseIf (dtmain.Rows(0)("TSC_PRINTED") = "Y") Then

                    ' A "(DUPLICATE)" suffix is possible only for a printed result when PrintStat
                    ' is "D", and then only if the ShowDuplicate setting is 1.
                    If (PrintStat = "D") Then
                        Dim ShowDuplicate As Integer = 0


                        ' The app setting is a string converted to Integer; a missing key converts
                        ' to 0, so the suffix stays off unless the setting is present and equal to
                        ' 1.
                        ShowDuplicate = ConfigurationManager.AppSettings("ShowDuplicate")
                        If IsNothing(ShowDuplicate) Then
                            ShowDuplicate = 0
                        End If

                        If (ShowDuplicate = 1) Then
                            strTestGroup = dtmain.Rows(0)("TESTGROUPNAME") & "(DUPLICATE)"
                        Else
                            strTestGroup = dtmain.Rows(0)("TESTGROUPNAME")
                        End If
                    Else

                        strTestGroup = dtmain.Rows(0)("TESTGROUPNAME")
                    End If
                Else
                    strTestGroup = dtmain.Rows(0)("TESTGROUPNAME")
                End If
                FileData = FileData.Replace("[TestGroup]", strTestGroup)

                ' The [nabl] token is replaced by one of two fixed words, not by markup, so the
                ' template can switch the logo element between two names.
                If (dtmain.Rows(0)("NABL") = "Y") Then
                    FileData = FileData.Replace("[nabl]", "NablLogo")
                Else
                    FileData = FileData.Replace("[nabl]", "NablLogoHide")
                End If

                strTestName = ""

                If (IsDBNull(dtmain.Rows(0)("pdc_desc"))) Then
                    strTestName = ""
                Else
                    strTestName = dtmain.Rows(0)("pdc_desc")
                End If
                FileData = FileData.Replace("[TestName]", strTestName)
                ' With SRC_HTMLDATA "Y", SCANDATA and IMPRESSION are inserted verbatim; any other
                ' value sends them through ConvertRtfToHtml and the tag trimming below.
                If (dtmain.Rows(0)("SRC_HTMLDATA") = "Y") Then
                    Dim strTemplate As String = ""

                    strTemplate = ""
                    If (IsDBNull(dtmain.Rows(0)("SCANDATA"))) Then
                        strTemplate = ""
                    Else
                        strTemplate = dtmain.Rows(0)("SCANDATA")
                    End If
                    FileData = FileData.Replace("[Result]", strTemplate)


                    strImpression = ""
                    If (IsDBNull(dtmain.Rows(0)("IMPRESSION"))) Then
                        strImpression = ""
                        ' Both impression tokens are cleared here, so the later Replace of
                        ' [Impression] finds nothing left to replace.
                        FileData = FileData.Replace("[Impressiontxt]", "")
                        FileData = FileData.Replace("[Impression]", "")
                    Else
                        strImpression = dtmain.Rows(0)("IMPRESSION")
                        Dim ImpressionInCaps As Integer = 0

                        ' Uses the same conversion as ShowDuplicate: a missing ImpressionInCaps
                        ' setting gives 0 and the mixed-case label.
                        ImpressionInCaps = ConfigurationManager.AppSettings("ImpressionInCaps")
                        If IsNothing(ImpressionInCaps) Then
                            ImpressionInCaps = 0
                        End If

                        If ImpressionInCaps = 1 Then
                            FileData = FileData.Replace("[Impressiontxt]", "IMPRESSION : ")
                        Else
                            FileData = FileData.Replace("[Impressiontxt]", "Impression : ")
                        End If
                    End If

                    FileData = FileData.Replace("[Impression]", strImpression)

                Else

                    Dim strTemplate As String = ""

                    strTemplate = ""
                    If (IsDBNull(dtmain.Rows(0)("SCANDATA"))) Then
                        strTemplate = ""
                    Else
                        ' ConvertRtfToHtml returns a full HTML document. Removing the comment
                        ' markers keeps any text inside them, such as style rules, in the pieces
                        ' extracted below.
                        strTemplate = ConvertRtfToHtml(dtmain.Rows(0)("SCANDATA"), False, False)
                        strTemplate = strTemplate.Replace("<!--", "")
                        strTemplate = strTemplate.Replace("-->", "")
                        Dim indxStart As Integer
                        Dim indLength As Integer
                        Dim indLast As Integer
                        Dim strResult1 As String
                        Dim strResult2 As String
                        Dim SearchStrng As String

                        ' Keeps the body content without its closing tag and turns the opening tag
                        ' into a space. With "<body>" at index 40 and "</body>" at 52, the length
                        ' is 12 and the cut is chars 40–51: "<body>" plus six characters of
                        ' content, which becomes a space and those six characters.
                        SearchStrng = "<body>"
                        indxStart = strTemplate.IndexOf(SearchStrng)
                        indLast = strTemplate.LastIndexOf("</body>")
                        indLength = indLast - indxStart
                        strResult1 = strTemplate.Substring(indxStart, indLength)
                        strResult1 = strResult1.Replace(SearchStrng, " ")

                        ' The style block is cut from "<style type" up to, but not including,
                        ' "</style>", and the closing tag is added back, giving one style element
                        ' followed by the body content. Both tag pairs must be present; if IndexOf
                        ' returns -1, Substring throws and the Catch ends the filling.
                        SearchStrng = "<style type"
                        indxStart = strTemplate.IndexOf(SearchStrng)
                        indLast = strTemplate.LastIndexOf("</style>")
                        indLength = indLast - indxStart
                        strResult2 = strTemplate.Substring(indxStart, indLength)

                        strTemplate = strResult2 & "</style>" & strResult1

                    End If
                    FileData = FileData.Replace("[Result]", strTemplate)


                    strImpression = ""
                    If (IsDBNull(dtmain.Rows(0)("IMPRESSION"))) Then
                        strImpression = ""
                        FileData = FileData.Replace("[Impressiontxt]", "")
                    Else
                        ' The impression goes through the same conversion and trimming as the
                        ' result text. Here the label is the plain word "Impression", with no
                        ' colon, and the capitals setting is not read.
                        strImpression = ConvertRtfToHtml(dtmain.Rows(0)("IMPRESSION"), False, False)
                        strImpression = strImpression.Replace("<!--", "")
                        strImpression = strImpression.Replace("-->", "")

                        Dim indxStart As Integer
                        Dim indLength As Integer
                        Dim indLast As Integer
                        Dim strResult3 As String
                        Dim strResult4 As String

                        Dim SearchStrng1 As String

                        SearchStrng1 = "<body>"
                        indxStart = strImpression.IndexOf(SearchStrng1)
                        indLast = strImpression.LastIndexOf("</body>")
                        indLength = indLast - indxStart
                        strResult3 = strImpression.Substring(indxStart, indLength)
                        strResult3 = strResult3.Replace(SearchStrng1, " ")
                        SearchStrng1 = "<style type"
                        indxStart = strImpression.IndexOf(SearchStrng1)
                        indLast = strImpression.LastIndexOf("</style>")
                        indLength = indLast - indxStart
                        strResult4 = strImpression.Substring(indxStart, indLength)
                        strImpression = strResult4 & "</style>" & strResult3

                        FileData = FileData.Replace("[Impressiontxt]", "Impression")
                    End If


                    FileData = FileData.Replace("[Impression]", strImpression)

                End If


                ' Any flag other than "N" calls DrawAddendumData. Single quotes are stripped from
                ' three of the codes before the call, while BmcSlno is passed as is.
                If chekAddm <> "N" Then
                    Call DrawAddendumData(FileData, BmcSlno, bmccnt.Replace("'", ""), mastpdcode.Replace("'", ""), pdcode.Replace("'", ""))
                Else
                    FileData = FileData.Replace("[AddendumEntry]", "")
                End If

                strStamp = ""
                ' A non-null SRC_RADDOCODE fills the approver tokens from the result row itself. A
                ' null one defers to DrawApprovedDoctorBasedOnUser, which also fills the Auth and
                ' First tokens that this branch leaves untouched.
                If Not IsDBNull(dtmain.Rows(0)("SRC_RADDOCODE")) Then
                    Dim dtSig As DataTable = New LabResultBLL().GetLabTechnicianSignatures("D")

                    Dim result As DataRow() = dtSig.Select("[DO_CODE]='" & dtmain.Rows(0)("SRC_RADDOCODE") & "'")

                    If Not IsNothing(result) Then
                        If result.Count > 0 Then
                            ' The bytes are always labelled PNG in the data URI, whatever format
                            ' they hold. The stamp is embedded inline at a height of 50.
                            Dim btsig() As Byte = result(0)("SIG")
                            Dim ms2 As New IO.MemoryStream(btsig)
                            Dim ImageData As String = "data:image/png;base64," & Convert.ToBase64String(ms2.ToArray, 0, ms2.ToArray.Length)

                            strStamp = "<img src='" & ImageData & "'  height='50' /> <br/>"

                        End If
                    End If
                    FileData = FileData.Replace("[Signature]", strStamp)
                    ' ApproveDoctor is inserted without a null check, while a null DTC_DESC falls
                    ' back to an empty string.
                    FileData = FileData.Replace("[ApprovedBY]", dtmain.Rows(0)("ApproveDoctor"))
                    FileData = FileData.Replace("[ApprovDocDesignation]", (IIf(IsDBNull(dtmain.Rows(0)("DTC_DESC")), "", dtmain.Rows(0)("DTC_DESC"))))
                    FileData = FileData.Replace("[ApprovedBYTag]", "Approved By")

                Else
                    Call DrawApprovedDoctorBasedOnUser(FileData, BmcSlno, pdcode)
                End If

                ' Technician signatures come from the "L" table, whose DO_CODE column is matched
                ' against LT_CODE values below.
                dtLabSignList = New LabResultBLL().GetLabTechnicianSignatures("L")

                Dim dtlab As DataTable
                dtlab = New LabResultBLL().GetLabTechnician("", "")

                Dim strSignLab As String = ""
                Dim qual As String = ""
                Dim ltcDesc As String = ""
                Dim ltCDesg As String = ""
                ' Each distinct technician adds a signature image (if one exists) and then a name,
                ' with no separator before the next image. Codes A and B with only A signed give
                ' imgA, nameA, nameB. qual and ltCDesg are overwritten on each match, so the last
                ' matched technician supplies those tokens.
                For Ctr = 0 To dtTestList.Rows.Count - 1
                    If Not IsNothing(dtlab) Then
                        ' A code with no technician row adds neither an image nor a name.
                        Dim dtRes As DataRow() = dtlab.Select("[LT_CODE]='" & dtTestList.Rows(Ctr)("LT_CODE").ToString & "'")

                        If Not IsNothing(dtRes) Then
                            If dtRes.Count > 0 Then
                                ltcDesc = dtRes(0)("LTC_DESC")
                                qual = If(IsDBNull(dtRes(0)("LTC_QUALIFICATION")), "", dtRes(0)("LTC_QUALIFICATION").ToString())
                                ltCDesg = If(IsDBNull(dtRes(0)("LTC_DESG")), "", dtRes(0)("LTC_DESG").ToString())

                                If Not IsNothing(dtLabSignList) Then
                                    If dtLabSignList.Rows.Count > 0 Then

                                        Dim result1 As DataRow() = dtLabSignList.Select("[DO_CODE]='" & dtTestList.Rows(Ctr)("LT_CODE").ToString & "'")

                                        If Not IsNothing(result1) Then
                                            If result1.Count > 0 Then
                                                Dim btsig() As Byte = result1(0)("SIG")
                                                Dim ms2 As New IO.MemoryStream(btsig)
                                                Dim ImageData As String = "data:image/png;base64," & Convert.ToBase64String(ms2.ToArray, 0, ms2.ToArray.Length)

                                                strSignLab = strSignLab & "<img src='" & ImageData & "'  height='50' /> <br/>"
                                            End If
                                        End If
                                    End If
                                End If
                                strSignLab = strSignLab & "" & ltcDesc & ""
                            End If
                        End If
                    End If

                Next

                ' Signature images are kept only when the user's menu data has a SIGNATURE entry.
                ' If the data is missing, has no rows at all, or lacks that entry, only the last
                ' matched technician's name is printed.
                dtUserPerm = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "LR", "S", "")
                If Not IsNothing(dtUserPerm) Then
                    If dtUserPerm.Rows.Count > 0 Then
                        Dim dtFormQ As DataRow()
                        dtFormQ = dtUserPerm.Select("[CMENU_UNIQUEID]='SIGNATURE'")
                        If dtFormQ.Count > 0 Then
                        Else
                            strSignLab = ltcDesc
                        End If
                    Else
                        strSignLab = ltcDesc
                    End If
                Else
                    strSignLab = ltcDesc
                End If

                ' strSignLab now holds either the accumulated image-and-name markup or a single
                ' name, depending on the permission check above.
                FileData = FileData.Replace("[LabTechnician]", strSignLab.ToString)

                FileData = FileData.Replace("[LabTechQualification]", qual.ToString)
                FileData = FileData.Replace("[LabTechDesig]", ltCDesg.ToString)

                ' Only the first interpretation row is used. A missing table, no rows or a null
                ' value all clear [FooterNote].
                dtinterpretation = New LabResultBLL().GetInterPretation(BmcSlno, bmccnt, mastpdcode, pdcode, "N", "Y", "P")

                If Not dtinterpretation Is Nothing Then
                    If dtinterpretation.Rows.Count > 0 Then
                        If Not IsDBNull(dtinterpretation.Rows(0)("interepretation")) Then
                            FileData = FileData.Replace("[FooterNote]", dtinterpretation.Rows(0)("interepretation"))
                        Else
                            FileData = FileData.Replace("[FooterNote]", "")
                        End If
                    Else
                        FileData = FileData.Replace("[FooterNote]", "")
                    End If
                Else
                    FileData = FileData.Replace("[FooterNote]", "")
                End If

            Else
                ' With no result rows, only these tokens are cleared; others such as [TestGroup],
                ' [Signature] and [FooterNote] stay in the template as written.
                FileData = FileData.Replace("[TestName]", "")
                FileData = FileData.Replace("[TestName]", "")
                FileData = FileData.Replace("[Result]", "")
                FileData = FileData.Replace("[Impression]", "")

            End If

        Catch ex As Exception
            ' Logs the method name, the message and the request URL, then returns normally. The
            ' caller gets no error and sees FileData with every replacement made before the
            ' failure.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Fills the approver, authorizer and first-checker tokens from the first row of
    ''' getApprovedDocuser, rewriting FileData in place. It is called only when the result row's
    ''' SRC_RADDOCODE is null.
    ''' </summary>
    Private Sub DrawApprovedDoctorBasedOnUser(ByRef FileData As String, ByVal BmcSlno As String, ByVal pdcode As String)

        Dim dtAppdocuser As DataTable
        Dim dtsig As DataTable
        Dim strStamp As String = ""

        dtAppdocuser = New LabResultBLL().getApprovedDocuser(BmcSlno, pdcode)
        ' The doctor signature table is loaded once and reused for both the approver and
        ' first-checker lookups.
        dtsig = New LabResultBLL().GetLabTechnicianSignatures("D")

        ' With no approved-doctor row, only the four Approved tokens are cleared; the Auth and
        ' First tokens are left as they are.
        If dtAppdocuser.Rows.Count > 0 Then

            ' A null do_code skips all Approved and Auth tokens but still lets the first-checker
            ' section below run.
            If Not IsDBNull(dtAppdocuser.Rows(0)("do_code")) Then
                Dim dtdocdtls As DataTable
                Dim results As DataRow() = dtsig.Select("[DO_CODE]='" & dtAppdocuser.Rows(0)("do_code") & "'")

                If Not IsNothing(results) Then
                    If results.Count > 0 Then

                        Dim btsig() As Byte = results(0)("SIG")
                        ' Only bytes that IsValidImage accepts are embedded; otherwise strStamp
                        ' stays empty and the signature tokens become empty strings. This stamp
                        ' carries the id imgSignature and no fixed height, unlike the 50-pixel
                        ' stamps in DrawFormattedFormTest.
                        If (IsValidImage(btsig)) Then
                            Dim ms2 As New IO.MemoryStream(btsig)
                            Dim ImageData As String = "data:image/png;base64," & Convert.ToBase64String(ms2.ToArray, 0, ms2.ToArray.Length)

                            strStamp = "<img src='" & ImageData & "'  id='imgSignature' />"
                        End If
                    End If
                End If
                Dim strDocdesg As String = ""
                ' The designation is the DocSpeciality of the first doctor matched on DoCode in
                ' the full doctor list; no match leaves it empty. The same Select runs twice, once
                ' to test and once to read.
                dtdocdtls = New DoctorBLL().RetrieveAsDt()
                If dtdocdtls.Rows.Count > 0 Then
                    If dtdocdtls.Select("DoCode='" & dtAppdocuser.Rows(0)("do_code") & "'", "").Count > 0 Then
                        strDocdesg = dtdocdtls.Select("DoCode='" & dtAppdocuser.Rows(0)("do_code") & "'", "")(0)("DocSpeciality")
                    End If
                End If

                FileData = FileData.Replace("[Signature]", strStamp)
                FileData = FileData.Replace("[ApprovedBY]", If(Not IsDBNull(dtAppdocuser.Rows(0)("doc_name")), dtAppdocuser.Rows(0)("doc_name"), ""))
                FileData = FileData.Replace("[ApprovDocDesignation]", strDocdesg.Trim)
                FileData = FileData.Replace("[ApprovedBYTag]", "Approved By")

                ' The Auth tokens reuse the stamp and name of the Approved tokens, so a template
                ' can place either set. Qualification and designation escape & as &amp; so the
                ' values stay valid HTML text.
                FileData = FileData.Replace("[AuthSignature]", strStamp)
                FileData = FileData.Replace("[AuthorizedBy]", If(Not IsDBNull(dtAppdocuser.Rows(0)("doc_name")), dtAppdocuser.Rows(0)("doc_name"), ""))
                FileData = FileData.Replace("[AuthorizeQualification]", If(IsDBNull(dtAppdocuser.Rows(0)("docqul")), "", dtAppdocuser.Rows(0)("docqul").ToString.Replace("&", "&amp;")))
                FileData = FileData.Replace("[AuthorizeDesignation]", If(IsDBNull(dtAppdocuser.Rows(0)("spc_desc")), "", dtAppdocuser.Rows(0)("spc_desc").ToString.Replace("&", "&amp;")))

            End If

            If Not IsDBNull(dtAppdocuser.Rows(0)("FCHKDOC")) Then
                ' Resetting strStamp stops the approver's signature from appearing as the first
                ' checker's when FCHKDOC has no matching valid signature.
                strStamp = ""
                Dim results As DataRow() = dtsig.Select("[DO_CODE]='" & dtAppdocuser.Rows(0)("FCHKDOC") & "'")

                If Not IsNothing(results) Then
                    If results.Count > 0 Then

                        Dim btsig() As Byte = results(0)("SIG")
                        If (IsValidImage(btsig)) Then
                            Dim ms2 As New IO.MemoryStream(btsig)
                            Dim ImageData As String = "data:image/png;base64," & Convert.ToBase64String(ms2.ToArray, 0, ms2.ToArray.Length)

                            strStamp = "<img src='" & ImageData & "'  id='imgSignature' />"
                        End If
                    End If
                End If

                FileData = FileData.Replace("[FirstSignature]", strStamp)
                ' FCHKNAME is inserted without a null check, while the qualification and specialty
                ' fall back to empty strings and escape &.
                FileData = FileData.Replace("[FirstApprovedBY]", dtAppdocuser.Rows(0)("FCHKNAME"))
                FileData = FileData.Replace("[FirstApproveDocQualification]", If(IsDBNull(dtAppdocuser.Rows(0)("FCHKQUAL")), "", dtAppdocuser.Rows(0)("FCHKQUAL").ToString.Replace("&", "&amp;")))
                FileData = FileData.Replace("[FirstApprovDocDesignation]", If(IsDBNull(dtAppdocuser.Rows(0)("FCHKSPEC")), "", dtAppdocuser.Rows(0)("FCHKSPEC").ToString.Replace("&", "&amp;")))

            Else
                ' A null FCHKDOC clears all four First tokens.
                FileData = FileData.Replace("[FirstSignature]", "")
                FileData = FileData.Replace("[FirstApprovedBY]", "")
                FileData = FileData.Replace("[FirstApproveDocQualification]", "")
                FileData = FileData.Replace("[FirstApprovDocDesignation]", "")
            End If

        Else
            FileData = FileData.Replace("[Signature]", "")
            FileData = FileData.Replace("[ApprovedBY]", "")
            FileData = FileData.Replace("[ApprovDocDesignation]", "")
            FileData = FileData.Replace("[ApprovedBYTag]", "")
        End If

    End Sub

End Class
