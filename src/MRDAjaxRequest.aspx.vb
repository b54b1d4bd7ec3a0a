Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain


''' <summary>
''' Answers AJAX calls from the medical records screens. Page_Load reads ReqType from the request
''' and hands off to one handler. Each handler asks a business-layer object for a DataTable and
''' writes a fragment straight to the response: a list, a table or a patient card as HTML, or
''' DataSet XML for a patient lookup. Most lists are `&lt;Ul&gt;` anchors whose click calls a client
''' Insert... function, with search hits marked by HighlightWord. The session is shared state:
''' UserCode gates every call, HoCode scopes visit and admission queries, and MRD_SetOutLet stores
''' the chosen outlet. Errors are logged through GenFunction, not returned, so a failing handler
''' leaves the response empty.
''' </summary>
Public Class MRDAjaxRequest
    Inherits System.Web.UI.Page

#Region "Page Events"

    ''' <summary>
    ''' Dispatches on an exact, case-sensitive match of ReqType. Some keys use hyphens and two use
    ''' underscores, so the client must send the exact spelling. A missing or unknown ReqType
    ''' matches no branch and returns an empty body.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Len of a missing session value is 0, the same as an empty string, so either case returns
        ' the plain text "Session Expired." and stops. This check sits outside the Try, so it runs
        ' before any handler.
        If Len(Session("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If
        Try
            ' Request.Item looks through the query string, form, cookies and server variables, and
            ' gives Nothing when the key is absent. Handlers receive that Nothing as is.
            Dim ReqType As String = Request.Item("ReqType")

            If ReqType = "LoadPatient" Then
                ' GetPatient has no Try of its own, so its exceptions land in the Catch below.
                GetPatient(Request.Item("PatientNo"))
            ElseIf ReqType = "OPConsultDateList" Then
                GetPatientOPConsultDateList(Request.Item("pt_no"))
            ElseIf ReqType = "IPAdmitDateList" Then
                GetPatientIPAdmitDateList(Request.Item("pt_no"))
            ElseIf ReqType = "MRD-LoadPatientInfo" Then
                MRD_LoadPatientInfo(Request.Item("pt_no"))
            ElseIf ReqType = "MRD-GetDoctors" Then
                MRD_GetDoctors(Request.Item("Filter"))
            ElseIf ReqType = "MRD-GetOulets" Then
                ' CallFrom decides which flag MRD_GetOulets passes to GetOutlet; only the value
                ' "MRD" sets it to True.
                MRD_GetOulets(Request.Item("Filter"), Request.Item("CallFrom"))
            ElseIf ReqType = "MRD-ChartLinePrint" Then
                MRD_ChartLinePrint()
            ElseIf ReqType = "MRD-GetSpeciality" Then
                MRD_GetSpeciality(Request.Item("sWord"))
            ElseIf ReqType = "MRD-GetRegion" Then
                MRD_GetRegion(Request.Item("sWord"))
            ElseIf ReqType = "MRD-GetICDCodeList" Then
                ' Favourite arrives as a string and is implicitly converted to the Boolean
                ' parameter. A value that cannot be read as a Boolean throws an
                ' InvalidCastException, which this method's Catch logs.
                MRD_GetICDCodeList(Request.Item("DoCode"), Request.Item("Favourite"), Request.Item("Filter"))
            ElseIf ReqType = "MRD-GetDoctorList" Then
                MRD_GetDoctor(Request.Item("sWord"))
            ElseIf ReqType = "MRD-GetICD" Then
                MRD_GetICD(Request.Item("DoCode"), Request.Item("Favourite"), Request.Item("Filter"))
            ElseIf ReqType = "MRD_ChartOutlet" Then
                MRD_ChartOutlet(Request.Item("MhCode"), Request.Item("searchval"))
            ElseIf ReqType = "MRD-GetDiscAnalysisTypeList" Then
                MRD_GetDiscAnalysisTypeList(Request.Item("DiscTypeCode"), Request.Item("sWord"))
            ElseIf ReqType = "MRD-SetOutLet" Then
                ' The outlet code is only stored in session and nothing is written back, so the
                ' client gets an empty body for this request.
                MRD_SetOutLet(Request.Item("Out_Code"))
            ElseIf ReqType = "MRD-OutLetDoctors" Then
                MRD_OutLetDoctors(Request.Item("OutLet"), Request.Item("Filter"))
            ElseIf ReqType = "MRD_GetStaffList" Then
                MRD_GetStaffList(Request.Item("searchval"))
            End If

        Catch ex As Exception

            ' GetCurrentMethod here names Page_Load, not the handler. Log lines from this Catch
            ' therefore show Page_Load for errors that escape handlers without their own Try, such
            ' as GetPatient.
            Dim oGeneral As New GenFunction
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Session.Add replaces any earlier MRDOutletCode value, so the last outlet sent wins for the
    ''' rest of the session. The return value is ignored by Page_Load.
    ''' </summary>
    Private Function MRD_SetOutLet(ByVal OutCode As String) As String
        Session.Add("MRDOutletCode", OutCode)
        Return OutCode
    End Function

    ''' <summary>
    ''' Builds a SQL filter fragment that GetOutlet uses for outlets of the given hospital code
    ''' whose description contains the search text. The MRD settings choose which description column
    ''' is used for both filtering and display. Single quotes are doubled in both values, so
    ''' "o'neil" becomes O''NEIL after upper-casing. A missing searchval (Nothing) throws at
    ''' ToUpper, is logged, and nothing is written.
    ''' </summary>
    Public Sub MRD_ChartOutlet(ByVal mhcode As String, ByVal searchval As String)
        Dim objChartDesk As New MRDChartIssueBLL
        Dim dtOutlet As New DataTable
        Dim sb As New System.Text.StringBuilder
        Dim objSettingsBll As New MRDSettingsBLL
        Dim MRDSettings As New MRDSettingsDto
        Dim sSql As String

        Try
            MRDSettings = objSettingsBll.GetMRDSettngs

            Dim DirectChartIssueOnly As Boolean = MRDSettings.DirectChartIssueOnly

            ' The same flag is passed to GetOutlet, so the filter's column names and the columns
            ' the rows carry stay in step.
            If DirectChartIssueOnly = True Then
                sSql = " OUTLET.OUC_MHCODE ='" & Replace(mhcode, "'", "''") & "' and  OUTLET.OUC_DIRECTCHARTISSUEDesc like '%" & searchval.ToUpper.Replace("'", "''") & "%' order by OUTLET.OUC_DIRECTCHARTISSUEDesc "
                dtOutlet = objChartDesk.GetOutlet(sSql, DirectChartIssueOnly)
            Else
                sSql = " OUTLET.OUC_MHCODE ='" & Replace(mhcode, "'", "''") & "' and  OUTLET.OUC_DESC like '%" & searchval.ToUpper.Replace("'", "''") & "%' order by OUC_DESC "
                dtOutlet = objChartDesk.GetOutlet(sSql, DirectChartIssueOnly)
            End If
            ' The list tags are written only when rows exist, so no match yields an empty response
            ' rather than an empty list.
            If dtOutlet.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            If DirectChartIssueOnly = True Then

                For Each drOC As DataRow In dtOutlet.Rows
                    ' InsertChartOutlet takes the description first and the code second, with
                    ' apostrophes backslash-escaped for the JavaScript string. The visible text
                    ' goes through HighlightWord with searchval as the shown text, so matched
                    ' parts appear as the user typed them.
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertChartOutlet('" + drOC("OUC_DIRECTCHARTISSUEDesc").ToString.Replace("'", "\'") + "','" & drOC("OU_CODE") & "');"">" & HighlightWord(drOC("OUC_DIRECTCHARTISSUEDesc").ToString, searchval, searchval) & "</a></li>")
                Next
            Else
                For Each drOC As DataRow In dtOutlet.Rows
                    sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertChartOutlet('" + drOC("OUC_DESC").ToString.Replace("'", "\'") + "','" & drOC("OU_CODE") & "');"">" & HighlightWord(drOC("OUC_DESC").ToString, searchval, searchval) & "</a></li>")
                Next
            End If
            If dtOutlet.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If


            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up one patient and writes a single-row DataSet as XML. The raw number is first
    ''' normalised by PatientNumberConvert, and that converted value is used for both the lookup and
    ''' the PatientNo element. When the lookup returns Nothing or no rows, nothing is written at
    ''' all. Only the first returned row is read.
    ''' </summary>
    Private Sub GetPatient(ByVal PatientNo As String)
        Dim objPatientLink As New MRDPatientLinkingBLL
        Dim dt As New DataTable
        Dim dtMessage As DataTable
        Dim objPatient As New PatientBLL
        PatientNo = objPatient.PatientNumberConvert(PatientNo)
        dt = objPatientLink.GetPatientDetails(PatientNo)
        Dim dr As DataRow
        Dim ds As New DataSet
        Dim dts As New DataTable
        ' The columns are untyped, so they default to String, and every assigned value is stored
        ' as text in the XML.
        dts.Columns.Add("PatientNo")
        dts.Columns.Add("PatName")
        dts.Columns.Add("Gender")
        dts.Columns.Add("age")
        dts.Columns.Add("Add1")
        dts.Columns.Add("Add2")
        dts.Columns.Add("Add3")
        dts.Columns.Add("Add4")
        dts.Columns.Add("Mobile")
        dts.Columns.Add("DayAge")
        dts.Columns.Add("MonthAge")
        dts.Columns.Add("YearAge")
        dts.Columns.Add("Blocked")
        dts.Columns.Add("BlockedMsg")
        dr = dts.NewRow

        ' Each field is copied only when the source is not DBNull. An unset column holds DBNull,
        ' and GetXml leaves such elements out, so the client must handle missing tags.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Dim drow As DataRow = dt.Rows.Item(0)

                dr("PatientNo") = PatientNo
                If Not IsDBNull(drow.Item("ptc_ptname")) Then
                    ' The alias is put before the name with two spaces between them. When the name
                    ' itself is null, PatName stays empty even if an alias exists.
                    If Not IsDBNull(drow.Item("sac_alias")) Then
                        dr("PatName") = drow.Item("sac_alias") & "  " & drow.Item("ptc_ptname")
                    Else
                        dr("PatName") = drow.Item("ptc_ptname")
                    End If
                End If
                If Not IsDBNull(drow.Item("Gender")) Then
                    dr("Gender") = drow.Item("Gender")
                End If

                If Not IsDBNull(drow.Item("age")) Then
                    dr("age") = drow.Item("age")
                End If

                If Not IsDBNull(drow.Item("PTC_LOADD1")) Then
                    dr("Add1") = drow.Item("PTC_LOADD1")
                End If

                If Not IsDBNull(drow.Item("PTC_LOADD2")) Then
                    dr("Add2") = drow.Item("PTC_LOADD2")
                End If

                If Not IsDBNull(drow.Item("PTC_LOADD3")) Then
                    dr("Add3") = drow.Item("PTC_LOADD3")
                End If

                If Not IsDBNull(drow.Item("PTC_LOADD4")) Then
                    dr("Add4") = drow.Item("PTC_LOADD4")
                End If

                If Not IsDBNull(drow.Item("PTC_MOBILE")) Then
                    dr("Mobile") = drow.Item("PTC_MOBILE")
                End If

                If Not IsDBNull(drow.Item("DayAge")) Then
                    dr("DayAge") = drow.Item("DayAge")
                End If
                If Not IsDBNull(drow.Item("MonthAge")) Then
                    dr("MonthAge") = drow.Item("MonthAge")
                End If
                If Not IsDBNull(drow.Item("YearAge")) Then
                    dr("YearAge") = drow.Item("YearAge")
                End If

                ' Any message row marks the patient Blocked = "Y" and takes the first row's descr,
                ' or an empty string if it is null. With no rows, both Blocked and BlockedMsg stay
                ' unset.
                dtMessage = objPatientLink.CheckPatientMessage(PatientNo)
                If dtMessage.Rows.Count > 0 Then
                    dr("Blocked") = "Y"
                    dr("BlockedMsg") = IIf(IsDBNull(dtMessage.Rows(0).Item("descr")), "", dtMessage.Rows(0).Item("descr"))
                End If
                dts.Rows.Add(dr)
                ' The DataSet and table are unnamed, so GetXml produces the default NewDataSet
                ' root with one Table1 element holding the fields.
                ds.Tables.Add(dts)
                Response.Write(ds.GetXml())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the patient's outpatient visits as an HTML table, one row per visit. A DM badge is
    ''' added where a diagnosis exists for that visit serial and doctor. The row's data- attributes
    ''' carry patient number, visit date, visit serial and doctor code for client script.
    ''' </summary>
    Private Sub GetPatientOPConsultDateList(ByVal PatientNo As String)
        Dim oGen As New GenFunction
        Dim Block As Integer
        Dim ObjMRDBLL As New MRDBLL()
        Dim dt As New DataTable
        Dim dtDiag As New DataTable
        Dim HoCode As String = CType(Session("HoCode"), String)
        Dim sb = New StringBuilder
        Dim oSettings As New MRDSettingsBLL
        Dim oSettingsDto As New MRDSettingsDto
        Dim IncludeDM As Boolean

        Try
            oSettingsDto = oSettings.GetMRDSettngs()
            Block = oSettingsDto.MRDBlock()

            ' The settings block value caps how many visits are fetched. Zero or a negative value
            ' falls back to 100: for example, Block = 0 passes 100 to GetPatientOPVisitDetails.
            If Block > 0 Then
                dt = ObjMRDBLL.GetPatientOPVisitDetails(PatientNo, HoCode, Block)
            Else
                dt = ObjMRDBLL.GetPatientOPVisitDetails(PatientNo, HoCode, 100)
            End If

            sb.AppendLine("<table id='tblPatientConsultAdmit' cellspacing='0' cellpadding='4' class='CommonTable' style='padding: 0px;margin-top: 0px;width: 100%;'>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<th style='width:10%'>Sl#</th>")
            sb.AppendLine("<th style='width:25%'>Visit Date</th>")
            sb.AppendLine("<th style='width:75%'>Doctor</th>")
            sb.AppendLine("<th style='width:5%'></th>")
            sb.AppendLine("</tr>")
            If dt.Rows.Count > 0 Then

                ' Diagnoses are fetched once for the whole patient, and only when visits exist.
                ' Each visit is then matched in memory instead of sending one query per row.
                dtDiag = ObjMRDBLL.GetOPDiagnosis(PatientNo, "", "", HoCode)


                For i As Integer = 0 To dt.Rows.Count - 1
                    IncludeDM = False
                    ' The Select filter compares VSC_SLNO and DO_CODE as quoted literals, taken
                    ' from the current visit row. At least one matching diagnosis turns the badge
                    ' on.
                    Dim DiagCount As Integer = dtDiag.Select("VSC_SLNO='" & dt.Rows(i).Item("VSC_SLNO") & "' and DO_CODE='" & dt.Rows(i).Item("DO_CODE") & "'").Count
                    If DiagCount > 0 Then
                        ' The row markup is the same in both branches. Only IncludeDM, set here,
                        ' changes the final cell.
                        sb.AppendLine("<tr data-ptno='" & dt.Rows(i).Item("PT_NO") & "' data-visitdate='" & CDate(dt.Rows(i).Item("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture()) & "' data-vscslno='" & dt.Rows(i).Item("VSC_SLNO") & "' data-docode='" & dt.Rows(i).Item("DO_CODE") & "'>")
                        IncludeDM = True
                    Else
                        sb.AppendLine("<tr data-ptno='" & dt.Rows(i).Item("PT_NO") & "' data-visitdate='" & CDate(dt.Rows(i).Item("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture()) & "' data-vscslno='" & dt.Rows(i).Item("VSC_SLNO") & "' data-docode='" & dt.Rows(i).Item("DO_CODE") & "'>")
                    End If
                    ' In VB, & binds more loosely than +, so i + 1 is added before concatenation
                    ' and the serial starts at 1 when i = 0.
                    sb.AppendLine("<td>" & i + 1 & "</td>")
                    ' The invariant culture keeps the slashes in dd/MM/yyyy whatever the server
                    ' culture is. A DBNull date makes CDate throw, and the whole table is lost to
                    ' the Catch.
                    sb.AppendLine("<td>" & CDate(dt.Rows(i).Item("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture()) & "</td>")
                    ' ProperCase recapitalises each word, so "ABC DEF" shows as "Dr. Abc Def".
                    sb.AppendLine("<td><span Style='white-space: pre-wrap; word-break: break-word;'>Dr. " & StrConv(dt.Rows(i).Item("DOC_NAME"), VbStrConv.ProperCase) & "</span></td>")
                    If IncludeDM Then
                        sb.AppendLine("<td><div class='DM'>DM</div></td>")
                    Else
                        sb.AppendLine("<td><div></div></td>")
                    End If
                    sb.AppendLine("</tr>")
                Next
            Else
                ' The colspan of 4 spans the four header columns above.
                sb.AppendLine("<tr><td colspan='4'><span style='color:red'>No data found</span></td></tr>")
            End If

            sb.AppendLine("</table>")


            Response.Write(sb.ToString)


        Catch ex As Exception

            oGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the outpatient list, but for inpatient admissions. Block is passed through
    ''' without the fallback to 100. Discharge diagnoses are queried once per admission row, so a
    ''' long history means one database call per row.
    ''' </summary>
    Private Sub GetPatientIPAdmitDateList(ByVal PatientNo As String)
        Dim oGen As New GenFunction
        Dim Block As Integer
        Dim ObjMRDBLL As New MRDBLL()
        Dim dt As New DataTable
        Dim HoCode As String = CType(Session("HoCode"), String)
        Dim sb = New StringBuilder
        Dim dtIpDiag As New DataTable
        Dim oSettings As New MRDSettingsBLL
        Dim oSettingsDto As New MRDSettingsDto
        Dim IncludeDM As Boolean

        Try
            oSettingsDto = oSettings.GetMRDSettngs()
            Block = oSettingsDto.MRDBlock()

            dt = ObjMRDBLL.GetPatientIpAdmissDetails(PatientNo, HoCode, Block)
            sb.AppendLine("<table id='tblPatientConsultAdmit'  cellspacing='0' cellpadding='4' class='CommonTable' style='padding: 0px;margin-top: 0px;width: 100%;'>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<th style='width:8%'>Sl#</th>")
            sb.AppendLine("<th style='width:38%'>Admit Date</th>")
            sb.AppendLine("<th style='width:50%'>Doctor</th>")
            sb.AppendLine("<th style='width:5%'></th>")
            sb.AppendLine("</tr>")
            If dt.Rows.Count > 0 Then

                For i As Integer = 0 To dt.Rows.Count - 1
                    IncludeDM = False
                    dtIpDiag = ObjMRDBLL.GetPatientIpDischargeDiagnosis(dt.Rows(i).Item("IP_NO"), dt.Rows(i).Item("PT_NO"), dt.Rows(i).Item("DO_CODE"), HoCode)
                    If dtIpDiag.Rows.Count > 0 Then
                        ' data-AdmitDate carries the time on a 12-hour clock with AM/PM, so
                        ' 14:05:09 becomes 02:05:09 PM. The visible cell below shows only the
                        ' date.
                        sb.AppendLine("<tr  data-ptno='" & dt.Rows(i).Item("PT_NO") & "' data-AdmitDate='" & CDate(dt.Rows(i).Item("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture()) & "' data-ipno='" & dt.Rows(i).Item("IP_NO") & "' data-docode='" & dt.Rows(i).Item("DO_CODE") & "'>")
                        IncludeDM = True
                    Else
                        sb.AppendLine("<tr data-ptno='" & dt.Rows(i).Item("PT_NO") & "' data-AdmitDate='" & CDate(dt.Rows(i).Item("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture()) & "' data-ipno='" & dt.Rows(i).Item("IP_NO") & "' data-docode='" & dt.Rows(i).Item("DO_CODE") & "'>")
                    End If
                    sb.AppendLine("<td>" & i + 1 & "</td>")
                    sb.AppendLine("<td>" & CDate(dt.Rows(i).Item("IPD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture()) & "</td>")
                    sb.AppendLine("<td><span Style='white-space: pre-wrap; word-break: break-word;'>Dr. " & StrConv(dt.Rows(i).Item("DOC_NAME"), VbStrConv.ProperCase) & "</span></td>")
                    If IncludeDM Then
                        sb.AppendLine("<td><div class='DM'>DM</div></td>")
                    Else
                        sb.AppendLine("<td><div></div></td>")
                    End If
                    sb.AppendLine("</tr>")
                Next
            Else
                sb.AppendLine("<tr><td colspan='4'><span style='color:red'>No data found</span></td></tr>")
            End If

            sb.AppendLine("</table>")


            Response.Write(sb.ToString)


        Catch ex As Exception

            oGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' Builds the patient header card: photo, number, name, sex with date of birth, sex with age,
    ''' and mobile. It also adds a toolbar holding hidden inputs. If GetPatientById returns no rows,
    ''' the method exits before writing anything.
    ''' </summary>
    Private Sub MRD_LoadPatientInfo(ByVal sPatientNo As String, Optional ByVal type As String = "")
        Dim objPatient As New PatientBLL
        Dim oGen As New GenFunction
        Dim oSettings As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim oSettingsDto As New HospitalSettingsDto
        Dim dt As DataTable = New DataTable
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim sPatAge As String
        Try
            oSettingsDto = oSettings.GetHospitalSettings()
            dt = objPatient.GetPatientById(sPatientNo, "", "", "", "")
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If
            ' The age text joins only the non-zero parts with ", ", so 2 years, 0 months and 5
            ' days gives "2 Years, 5 Days". When all parts are zero, sPatAge stays Nothing. VB
            ' treats Nothing as equal to "", so no stray comma appears and the age text is empty.
            If dt.Rows(0).Item("PTN_YEARAGE") > 0 Then sPatAge = dt.Rows(0).Item("PTN_YEARAGE") & " Years"
            If dt.Rows(0).Item("PTN_MONTHAGE") > 0 Then
                If sPatAge <> "" Then
                    sPatAge = sPatAge & ", "
                End If
                sPatAge = sPatAge & dt.Rows(0).Item("PTN_MONTHAGE") & " Months"
            End If
            If dt.Rows(0).Item("PTN_DAYAGE") > 0 Then
                If sPatAge <> "" Then
                    sPatAge = sPatAge & ", "
                End If
                sPatAge = sPatAge & dt.Rows(0).Item("PTN_DAYAGE") & " Days"
            End If
            sb.AppendLine("<div id='divPatDG' style='width:100%;margin-bottom: 20px;'>")
            ' The img tag is opened here, gets its src on the next lines and is closed by the
            ' style line. These appends must stay in this order.
            sb.AppendLine(" <img  id='PatimgPhoto' class='LGShadow LGBorder' ")
            ' A stored photo name is served from the hospital's WebImagePath under PatientPhoto.
            ' Without one, the bundled nophoto.png is used.
            If Not IsDBNull(dt.Rows(0).Item("PatientPhoto")) Then
                sb.AppendLine("src='" & oSettingsDto.WebImagePath & "\PatientPhoto\" & dt.Rows(0).Item("PatientPhoto") & "'")
            Else
                sb.AppendLine("src='../Img/nophoto.png'")
            End If
            sb.AppendLine("style='padding: 4px;border-color: rgb(168, 168, 168);margin-bottom: 5px;height:88px;float:left; margin-right:10px' align='middle'>")
            sb.AppendLine("<div id='lblPatId' " & "style='color: rgb(255, 0, 41);'" & ">" & System.Web.HttpUtility.HtmlEncode(dt.Rows(0).Item("PT_NO")) & "</div>")
            sb.AppendLine("  <div id='lblPatName' style='font-weight: bold;color: rgb(11, 172, 248);'><span class='ClsPatName'>" & System.Web.HttpUtility.HtmlEncode(StrConv(dt.Rows(0).Item("PTC_PTNAME"), VbStrConv.ProperCase)) & " </span></div>")
            If Not IsDBNull(dt.Rows(0).Item("PTD_DOB")) Then

                ' The sex codes F, M, T and O map to words, and any other code gives an empty
                ' word. The same mapping is repeated in the age line, so sex appears twice on the
                ' card.
                sb.AppendLine(" <div id='lblPatDOB'>" & IIf(dt.Rows(0).Item("PTC_SEX") = "F", "Female", IIf(dt.Rows(0).Item("PTC_SEX") = "M", "Male", IIf(dt.Rows(0).Item("PTC_SEX") = "T", "Transgender", IIf(dt.Rows(0).Item("PTC_SEX") = "O", "Other", "")))) & ", " & oGen.GetDateString(dt.Rows(0).Item("PTD_DOB"), "dd/MM/yyyy") & "</div>")
            Else
                sb.AppendLine(" <div id='lblPatDOB'>" & IIf(dt.Rows(0).Item("PTC_SEX") = "F", "Female", IIf(dt.Rows(0).Item("PTC_SEX") = "M", "Male", IIf(dt.Rows(0).Item("PTC_SEX") = "T", "Transgender", IIf(dt.Rows(0).Item("PTC_SEX") = "O", "Other", "")))) & "</div>")
            End If

            sb.AppendLine(" <div id='lblPatAge'>" & IIf(dt.Rows(0).Item("PTC_SEX") = "F", "Female", IIf(dt.Rows(0).Item("PTC_SEX") = "M", "Male", IIf(dt.Rows(0).Item("PTC_SEX") = "T", "Transgender", IIf(dt.Rows(0).Item("PTC_SEX") = "O", "Other", "")))) & ", " & sPatAge & "</div>")
            sb.AppendLine("<div id='lblPatContact' style=''>" & dt.Rows(0).Item("PTC_MOBILE").ToString & "</div>   ")
            sb.AppendLine(" </div>")
            sb.AppendLine("<div id='divPatientToolBar'>")
            sb.AppendLine(" <div style='float:right;'>")
            sb.AppendLine("  <img src='../img/Info.png' id='btnToolInfo' class='NewButton PToolClick' title='Patient Information' />")
            sb.AppendLine(" <img src='../img/Attach.png' id='btnToolAttach' class='NewButton PToolClick' title='Attach Documents' />")
            ' VisitSlno and VisitDate are read from this same request and echoed, HTML-encoded,
            ' into hidden inputs for client script to read.
            sb.AppendLine("<input type='hidden' id='hdnVisitNo' value='" & System.Web.HttpUtility.HtmlEncode(Request.Item("VisitSlno")) & "'/>")
            sb.AppendLine("<input type='hidden' id='hdnVisitDate' value='" & System.Web.HttpUtility.HtmlEncode(Request.Item("VisitDate")) & "'/>")
            sb.AppendLine(" </div>")
            sb.AppendLine("</div>")
            Response.Write(sb.ToString)
        Catch ex As Exception
            oGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Doctor search through MRDRequestChartBLL. In the href call the code is trimmed and
    ''' apostrophes are removed from the name entirely, whereas other lists backslash-escape them.
    ''' The visible name is HTML-encoded but not highlighted.
    ''' </summary>
    Private Sub MRD_GetDoctors(ByVal Word As String)
        Dim oGeneral As New GenFunction
        Dim objChartDesk As New MRDRequestChartBLL
        Dim dtDoc As New DataTable
        Dim sb As New StringBuilder
        Dim DoctorText As String = ""

        Try
            dtDoc = objChartDesk.GetDoctors(Word, "")

            If dtDoc.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each drDoc As DataRow In dtDoc.Rows
                DoctorText = drDoc("DOC_NAME").ToString()
                sb.AppendLine("<li><a href=""javascript:InsertDoctors('" & drDoc("DO_CODE").ToString().Trim() & "','" & drDoc("DOC_NAME").ToString().Trim().Replace("'", "") & "');"">" & System.Web.HttpUtility.HtmlEncode(DoctorText) & "</a></li>")
            Next
            If dtDoc.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())

        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            ' Finally runs on both success and failure, so the DataTable is disposed even after a
            ' logged exception.
            dtDoc.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Outlet search. The trailing flag given to GetOutlet is True only when CallFrom is "MRD".
    ''' InsertOutlet takes the code first and the description second, the reverse of
    ''' InsertChartOutlet.
    ''' </summary>
    Private Sub MRD_GetOulets(ByVal Word As String, Optional ByVal CallFrom As String = "")
        Dim oGeneral As New GenFunction
        Dim objChartDesk As New MRDRequestChartBLL
        Dim dtOutlet As New DataTable
        Dim sb As New StringBuilder

        Try
            If CallFrom = "MRD" Then

                dtOutlet = objChartDesk.GetOutlet(Word, "", True)
            Else
                dtOutlet = objChartDesk.GetOutlet(Word, "", False)
            End If


            If dtOutlet.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each drOutlet As DataRow In dtOutlet.Rows
                sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertOutlet('" + drOutlet("OU_CODE").ToString.Replace("'", "\'") + "','" & drOutlet("OUC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(drOutlet("OUC_DESC").ToString, Word, Word) & "</a></li>")
            Next
            If dtOutlet.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dtOutlet.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the chart line-print list from MRDChartLinePrint as a table. It takes no request
    ''' parameters. Patient, requester, session and rack values are HTML-encoded, while REQDATE is
    ''' written as it comes, inside quotes.
    ''' </summary>
    Private Sub MRD_ChartLinePrint()
        Dim oGeneral As New GenFunction
        Dim objChartDesk As New MRDRequestChartBLL
        Dim dt As New DataTable
        Dim sb = New StringBuilder
        Dim i As Integer = 0
        Try
            dt = objChartDesk.MRDChartLinePrint
            sb.AppendLine("<table id='tblPatientConsultAdmit' class='CommonTable' style='padding: 0px;margin-top: 0px;width: 100%;'>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<th style='width:5%'>Sl#</th>")
            sb.AppendLine("<th style='width:15%'      >Visit Date</th>")
            sb.AppendLine("<th >Patient ID</th>")
            sb.AppendLine("<th >Patient Name</th>")
            sb.AppendLine("<th >Requested By</th>")
            sb.AppendLine("<th >Session</th>")
            sb.AppendLine("<th >Rack</th>")
            sb.AppendLine("<th ></th>")
            sb.AppendLine("</tr>")
            If dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    ' The counter is incremented before the row is written, so the first row shows
                    ' 1.
                    i += 1

                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>" & i & " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>'" & dr("REQDATE") & "'")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>" + System.Web.HttpUtility.HtmlEncode(dr("PTNO").ToString()) + " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>" + System.Web.HttpUtility.HtmlEncode(dr("PTNAME").ToString) + " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>" + System.Web.HttpUtility.HtmlEncode(dr("REQBY").ToString) + " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>" + System.Web.HttpUtility.HtmlEncode(dr("SESION").ToString()) + " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td>" + System.Web.HttpUtility.HtmlEncode(dr("RACK").ToString) + " ")
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                Next
            Else
                sb.AppendLine("<tr><td colspan='4'><span style='color:red'>No data found</span></td></tr>")
            End If

            sb.AppendLine("</table>")

            Response.Write(sb.ToString)
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Speciality search. The code and description go to InsertSpeciality, and the description is
    ''' highlighted against sWord.
    ''' </summary>
    Private Sub MRD_GetSpeciality(ByVal sWord As String)
        Dim oGeneral As New GenFunction
        Dim objMRDBLL As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        Try
            dt = objMRDBLL.GetSpeciality(sWord)

            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertSpeciality('" & dr("SP_CODE") & "','" & dr("SPC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("SPC_DESC").ToString, sWord, sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Region search, with the same list shape as specialities but using RG_CODE and RGC_DESC and
    ''' calling InsertRegion.
    ''' </summary>
    Private Sub MRD_GetRegion(ByVal sWord As String)
        Dim oGeneral As New GenFunction
        Dim objMRDBLL As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        Try
            dt = objMRDBLL.GetRegion(sWord)
            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertRegion('" & dr("RG_CODE") & "','" & dr("RGC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("RGC_DESC").ToString, sWord, sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Doctor search through MRDBLL.GetDoctor, unlike MRD_GetDoctors. Apostrophes in the name are
    ''' escaped, and the name is highlighted.
    ''' </summary>
    Private Sub MRD_GetDoctor(ByVal sWord As String)
        Dim oGeneral As New GenFunction
        Dim objMRDBLL As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        Try
            dt = objMRDBLL.GetDoctor(sWord)
            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertDoctor('" & dr("DO_CODE") & "','" & dr("DOC_NAME").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("DOC_NAME").ToString, sWord, sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The list is fetched by the analysis type code alone; sWord only drives highlighting.
    ''' </summary>
    Private Sub MRD_GetDiscAnalysisTypeList(ByVal DSCODE As String, ByVal sWord As String)
        Dim oGeneral As New GenFunction
        Dim obj As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        ' Comparing Nothing with "" is True in VB, so this replaces a missing sWord with "".
        ' HighlightWord then gets a real string, because Regex.Escape throws on Nothing.
        If sWord = Nothing Then sWord = ""
        Try
            dt = obj.GetDiscAnalysisTypeList(DSCODE)
            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertDsicAnalysis('" & dr("DT_CODE") & "','" & dr("DTC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("DTC_DESC").ToString, sWord, sWord) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())

        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' ICD search. The list shows the highlighted code, while InsertICDCode receives both the code
    ''' and the description.
    ''' </summary>
    Private Sub MRD_GetICDCodeList(ByVal DoCode As String, ByVal bFavourite As Boolean, ByVal sFilter As String)
        Dim oGeneral As New GenFunction
        Dim obj As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        Try
            dt = obj.GetICDCodes(DoCode, bFavourite, "", sFilter, 50, "")

            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertICDCode('" & dr("IC_CODE") & "','" & dr("ICC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("IC_CODE").ToString, sFilter, sFilter) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dt.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Same query as MRD_GetICDCodeList, but the list shows the highlighted description and calls
    ''' InsertICD.
    ''' </summary>
    Private Sub MRD_GetICD(ByVal DoCode As String, ByVal bFavourite As Boolean, ByVal sFilter As String)
        Dim oGeneral As New GenFunction
        Dim obj As New MRDBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder

        Try
            dt = obj.GetICDCodes(DoCode, bFavourite, "", sFilter, 50, "")

            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                sb.AppendLine("<li><a href=""javascript:InsertICD('" & dr("IC_CODE") & "','" & dr("ICC_DESC").ToString.Replace("'", "\'") & "');"">" & HighlightWord(dr("ICC_DESC").ToString, sFilter, sFilter) & "</a></li>")
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())
        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Lists the doctors marked for an outlet, optionally filtered by Word. Page_Load passes
    ''' Request.Item directly, so Word can be Nothing. Nothing &lt;&gt; "" is False in VB, so that
    ''' case takes the plain, unhighlighted branch.
    ''' </summary>
    Private Sub MRD_OutLetDoctors(ByVal OutLet As String, Optional ByVal Word As String = "")
        Dim oGeneral As New GenFunction
        Dim objsett As New MRDSettingsBLL
        Dim dt As New DataTable
        Dim sb As New StringBuilder
        Dim DoctorText As String = ""

        Try
            dt = objsett.GetOutletMarkedDoctors(OutLet, Word)

            If dt.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If
            For Each drDoc As DataRow In dt.Rows
                DoctorText = drDoc("DOC_NAME").ToString()
                If Word <> "" Then
                    ' Here the shown text is Word.ToUpper, so every match displays in upper case
                    ' whatever its stored case.
                    sb.AppendLine("<li><a href=""javascript:InsertDoctors('" & drDoc("DO_CODE") & "','" & drDoc("DOC_NAME").ToString.Replace("'", "\'") & "');"">" & HighlightWord(drDoc("DOC_NAME").ToString, Word, Word.ToUpper) & "</a></li>")
                Else
                    sb.AppendLine("<li><a href=""javascript:InsertDoctors('" & drDoc("DO_CODE") & "','" & drDoc("DOC_NAME").ToString.Replace("'", "\'") & "');"">" & System.Web.HttpUtility.HtmlEncode(DoctorText) & "</a></li>")
                End If
            Next
            If dt.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If
            Response.Write(sb.ToString())

        Catch ex As Exception
            oGeneral.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            dt.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Staff search. Both the real name and the login name are upper-cased on each side of LIKE, so
    ''' the match ignores case. Only the real name is shown and passed to InsertMRDStaff, so a row
    ''' matched by login name may show no highlight.
    ''' </summary>
    Public Sub MRD_GetStaffList(ByVal searchval As String)
        Dim objChartDesk As New MRDChartIssueBLL
        Dim dtStaff As New DataTable
        Dim sb As New System.Text.StringBuilder
        Dim sSql As String

        Try

            ' Quotes are doubled before the text is placed in the filter, so "o'brien" becomes
            ' O''BRIEN.
            sSql = "(UPPER(USERS.USC_REALNAME) LIKE '%" & searchval.ToUpper.Replace("'", "''") & "%' OR UPPER(USERS.USC_NAME) LIKE '%" & searchval.ToUpper.Replace("'", "''") & "%')"

            dtStaff = objChartDesk.GetMRDStaff(sSql)

            If dtStaff.Rows.Count > 0 Then
                sb.AppendLine("<Ul>")
            End If

            For Each drStaff As DataRow In dtStaff.Rows
                sb.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertMRDStaff('" + drStaff("USC_REALNAME").ToString.Replace("'", "\'") + "');"">" + HighlightWord(drStaff("USC_REALNAME").ToString, searchval, searchval) + "</a></li>")
            Next
            If dtStaff.Rows.Count > 0 Then
                sb.AppendLine("</Ul>")
            End If

            Response.Write(sb.ToString())
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

    ''' <summary>
    ''' Returns text HTML-encoded with each case-insensitive occurrence of word swapped for shown
    ''' inside a red span. Regex.Escape makes the word match literally. The text between matches is
    ''' encoded piece by piece, using pos as the end of the previous match. For example,
    ''' "CARDIOLOGY" with word and shown "card" gives a red "card" followed by IOLOGY. An empty word
    ''' matches at every position and adds empty spans, but the visible text does not change. A
    ''' Nothing text or word throws, and the caller's Catch logs it.
    ''' </summary>
    Private Function HighlightWord(ByVal text As String, ByVal word As String, ByVal shown As String) As String
        Dim sb As New StringBuilder
        Dim pos As Integer = 0
        For Each m As Match In Regex.Matches(text, Regex.Escape(word), RegexOptions.IgnoreCase)
            sb.Append(System.Web.HttpUtility.HtmlEncode(text.Substring(pos, m.Index - pos)))
            sb.Append("<span style='color:red'>").Append(System.Web.HttpUtility.HtmlEncode(shown)).Append("</span>")
            pos = m.Index + m.Length
        Next
        ' Appends whatever follows the last match, or the whole text when nothing matched.
        sb.Append(System.Web.HttpUtility.HtmlEncode(text.Substring(pos)))
        Return sb.ToString()
    End Function

#End Region

End Class
