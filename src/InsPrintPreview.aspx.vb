Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Globalization
Imports System
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Text

Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Server controls bound from the page markup. The report methods write mainly to PrintAreaDiv
    ''' (the rendered HTML) and spTitle (heading text). loadCoverLetter hides divTools in Min mode,
    ''' and Page_Load sets hdn_radiovalue.
    ''' </summary>
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divTools As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents grdList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hidden_button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdn_banner As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_value As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_header As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_footer As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_radiovalue As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents litData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_header As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_footer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Only loadReminderLetter writes to this Literal, copying the finished letter HTML into its
    ''' Text after it has been placed in PrintAreaDiv and ViewState.
    ''' </summary>
    Private literaldata As New Literal
    ''' <summary>
    ''' Page-wide GenFunction instance. Several methods also create a local GenFunction and use the
    ''' two interchangeably for HospitalInformation, GetDateString and AddToLogFile.
    ''' </summary>
    Private _genFun As New GenFunction
    ''' <summary>
    ''' Passed unchanged to HospitalBLL.Retrieve in Page_Load. loadReminderLetter and
    ''' loadCoverLetter declare a local _Criteria that shadows this field.
    ''' </summary>
    Private _Criteria As New Criteria
    ''' <summary>
    ''' The hospital's decimal-place setting, copied from HospitalDto in Page_Load. INS_PrevBill
    ''' uses it as the digit count for every amount. Page fields start fresh on each request, so it
    ''' is set only by Page_Load's first-request branch, which is also the only caller of
    ''' INS_PrevBill.
    ''' </summary>
    Dim decimalCount As Integer
    Dim _HospitalDto As New HospitalDto
    Dim _HospitalBll As New HospitalBLL
    ''' <summary>
    ''' These four strings are filled in Page_Load from the first HospitalDto. They feed the
    ''' signature text and the [Officer], [Mobile] and [Email] placeholders of the cover and
    ''' reminder letters, so they must be loaded before either letter is built.
    ''' </summary>
    Dim _HosAddress As String = ""
    Dim _HosPhoneNum As String = ""
    Dim _HosEmail As String = ""
    Dim _HosName As String = ""

    Private Function HospitalInformationIncReport(ByRef _FileData As String) As Boolean

        Dim _OpConsultDto As New OpConsultDto
        Dim _OpConsultBll As New OpConsultBLL
        Dim _HospitalDt As New DataTable
        Dim _Hospital As New HospitalBLL
        _HospitalDt = _Hospital.RetrieveAsDt()
        Dim _PatientBll As New PatientBLL
        Dim _PatientDt As New DataTable
        ' vAdd accumulates the block. Each later part checks whether non-blank text already
        ' exists, so the first present part never starts with a separator.
        Dim vAdd As String = ""
        Dim vContact As String = ""
        _FileData = _FileData.Replace("[HospitalName]", _HospitalDt.Rows(0)("HospitalName"))
        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalAddress1")) Then vAdd = _HospitalDt.Rows(0)("HospitalAddress1")
        ' Worked example: Address1 "Main St", Address2 DBNull, Address3 "Block 4" and phone "555"
        ' give "Main St<br/> Block 4<br/>Phone : 555". A whitespace-only earlier part counts as
        ' empty (Trim), so the next present part replaces it instead of being appended to it.
        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalAddress2")) Then
            If vAdd.Trim.Length > 0 Then
                vAdd = vAdd & "<br/> " & _HospitalDt.Rows(0)("HospitalAddress2")

            Else
                vAdd = _HospitalDt.Rows(0)("HospitalAddress2")

            End If
        End If
        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalAddress3")) Then
            If vAdd.Trim.Length > 0 Then
                vAdd = vAdd & "<br/> " & _HospitalDt.Rows(0)("HospitalAddress3")

            Else
                vAdd = _HospitalDt.Rows(0)("HospitalAddress3")

            End If
        End If
        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalAddress4")) Then
            If vAdd.Trim.Length > 0 Then
                vAdd = vAdd & "<br/> " & _HospitalDt.Rows(0)("HospitalAddress4")

            Else
                vAdd = _HospitalDt.Rows(0)("HospitalAddress4")

            End If
        End If
        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalPhone")) Then
            If vAdd.Trim.Length > 0 Then
                vAdd = vAdd & "<br/>Phone : " & _HospitalDt.Rows(0)("HospitalPhone")

            Else
                ' When no address line exists, the phone starts the block as "<br/>Phone: " plus
                ' the number, keeping a leading break and a different spacing from the appended
                ' "Phone : " form.
                vAdd = "<br/>Phone: " & _HospitalDt.Rows(0)("HospitalPhone")

            End If
        End If

        If Not IsDBNull(_HospitalDt.Rows(0)("HospitalEmail")) Then
            If vAdd.Trim.Length > 0 Then
                vAdd = vAdd & "<br/> Email : " & _HospitalDt.Rows(0)("HospitalEmail")

            Else
                ' Email starts the block only when neither an address line nor a phone was
                ' present, giving "Email : " followed by the value with no leading break.
                vAdd = "Email : " & _HospitalDt.Rows(0)("HospitalEmail")

            End If
        End If
        ' String.Replace substitutes every [Address] occurrence, so a template that uses the tag
        ' twice receives the block twice.
        _FileData = _FileData.Replace("[Address]", vAdd)
        Return True
    End Function

    ''' <summary>
    ''' On the first request only, this loads hospital details into the page fields, calls
    ''' GenFunction.CheckSession, then runs exactly one report builder chosen from the request
    ''' values. Postbacks skip all of this work.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            Dim _Dt As New DataTable
            ' Retrieve(...)(0) takes the first HospitalDto returned. An empty result throws here;
            ' this code sits outside any Try block, so the exception is not caught in this method.
            _HospitalDto = _HospitalBll.Retrieve(_Criteria)(0)
            _HosName = _HospitalDto.HospitalName : _HosAddress = _HospitalDto.HospitalAddress
            _HosPhoneNum = _HospitalDto.HospitalPhone : _HosEmail = _HospitalDto.HospitalEmail
            decimalCount = _HospitalDto.HospitalDecimal
            _genFun.CheckSession()
            ' hdn_radiovalue carries the Page query-string value to the client, and the reminder
            ' branch overwrites it with "R". This line reads QueryString only, while the branch
            ' tests use Request(...), which also searches form values, cookies and server
            ' variables.
            hdn_radiovalue.Value = Request.QueryString("Page")
            Dim Mode As String = Request("Mode")
            ' Branches are tested in this order and the first match wins. Page P and PA come
            ' before Mode R and Q, and Mode Q comes before Page ReI. For example, Page=ReI with
            ' Mode=Q prints the query log. A request matching none of the tests falls through to
            ' the cover letter.
            If Request("Page") = "P" Then
                INS_PSRequestPRO(Request("FDate"), Request("TDate"), Request("Status"), Request("TPA"), Request("Insurance"), Request("Page"), Request("ptno"))
            ElseIf Request("Page") = "PA" Then
                ' INS_PREAPPROVAL takes the to-date first, matching its own parameter order
                ' (tdate, fdate).
                INS_PREAPPROVAL(Request("Tdate"), Request("Fdate"), Request("Status"), Request("InsCmpny"), Request("tpa"))
            ElseIf Request("Mode") = "R" Then
                hdn_radiovalue.Value = "R"
                loadReminderLetter()
            ElseIf Request("Mode") = "Q" Then
                ' The Ex request value becomes the query flag, where "I" or "E" chooses the
                ' heading label. Page is forwarded so that "Prereq" selects the pre-request source
                ' for the header fields.
                Me.QueryLog(Request("Inc_slno"), Request("Visitslno"), Request("DoCode"), Request("Ex"), Request("Page"))
            ElseIf Request("Page") = "ReI" Then
                LoadRequesition(Request("ptno"), Request("billno"), Request("billtype"), Request("dis"), Request("dismode"), Request("frmdate"), Request("todte"), Request("recdte"), Request("duedte"))
            ElseIf Request("Mode") = "CLPrint" Then

                GenerateChecklist()
            ElseIf Request("Page") = "PrevBill" Then
                INS_PrevBill(Request("FDate"), Request("TDate"), Request("PtNo"), Request("Type"))
            ElseIf Request("Page") = "PROC" Then
                loadEauthorizationPrintout(Request("Inc_slno"), Request("Visitslno"), Request("DoCode"))
            Else
                loadCoverLetter()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills EAuthorisationPrintout.htm for one authorization. Header fields come from
    ''' GetEauthDetails, insurer and TPA from GetInsuranceDetailsByProcedureId, then a diagnosis
    ''' table and a procedure table with per-item approval status are added, and the result goes
    ''' into PrintAreaDiv. Any exception is logged with the method name and raw URL, and the print
    ''' area is left as it was.
    ''' </summary>
    Private Sub loadEauthorizationPrintout(ByVal Inc_slno As String, ByVal Visitslno As String, ByVal DoCode As String)
        Dim _InsuranceBLL As New InsuranceBLL
        Dim _Eauth As New InsEauthDetails
        Dim _Dt As New DataTable
        Dim PrintDoc As String = ""
        Dim Sb As New StringBuilder

        Try
            spTitle.InnerText = "EAuthorization"
            Dim strPath As String = ""
            ' Insurance report templates live in the Insurance\html folder under the application
            ' root. MapPath("~") yields the physical root, and the folder name is appended to it.
            strPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "EAuthorisationPrintout.htm")
            htmlFRead = htmlfile.OpenText()
            ' HtmlDecode turns entity-encoded text in the template back into characters before any
            ' placeholder is replaced, so "&lt;b&gt;" stored in the file becomes a real <b> tag.
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()
            ' The template is handed to GenFunction.HospitalInformation before any report-specific
            ' placeholder is filled.
            _genFun.HospitalInformation(PrintDoc, "")


            _Eauth = _InsuranceBLL.GetEauthDetails(Visitslno, Inc_slno, DoCode)
            ' Each IIf yields the field unchanged unless it compares equal to "", in which case ""
            ' is used. In VB a Nothing string also compares equal to "", so a missing value is
            ' written as an empty string rather than passed on as Nothing.
            PrintDoc = PrintDoc.Replace("[PatientID]", IIf(_Eauth.Ptno = "", "", _Eauth.Ptno))
            PrintDoc = PrintDoc.Replace("[PatientName]", IIf(_Eauth.PatientName = "", "", _Eauth.PatientName))
            PrintDoc = PrintDoc.Replace("[MemberID]", IIf(_Eauth.MemberID = "", "", _Eauth.MemberID))
            PrintDoc = PrintDoc.Replace("[EmiratesID]", IIf(_Eauth.EmiratesID = "", "", _Eauth.EmiratesID))
            PrintDoc = PrintDoc.Replace("[AuthRefNo]", IIf(_Eauth.IDPayer = "", "", _Eauth.IDPayer))
            PrintDoc = PrintDoc.Replace("[RequestedDate]", IIf(_Eauth.ReqDate = "", "", _Eauth.ReqDate))
            PrintDoc = PrintDoc.Replace("[Comments]", IIf(_Eauth.Comments = "", "", _Eauth.Comments))
            ' [User] is the session UserName of whoever is printing, not a value stored with the
            ' authorization.
            PrintDoc = PrintDoc.Replace("[User]", Session("UserName"))
            PrintDoc = PrintDoc.Replace("[EncounterType]", IIf(_Eauth.EncounterType = "", "", _Eauth.EncounterType))
            _Dt = _InsuranceBLL.GetInsuranceDetailsByProcedureId(Inc_slno, "", "")
            If _Dt IsNot Nothing AndAlso _Dt.Rows.Count > 0 Then
                ' Only the first insurance row is used, and names are proper-cased by StrConv, so
                ' "ABC HEALTH CARE" becomes "Abc Health Care". When no row comes back, this method
                ' does not replace [Insurance] or [TPA].
                PrintDoc = PrintDoc.Replace("[Insurance]", IIf(IsDBNull(_Dt.Rows(0)("INC_DESC")), "", StrConv(_Dt.Rows(0)("INC_DESC"), vbProperCase)))
                PrintDoc = PrintDoc.Replace("[TPA]", IIf(IsDBNull(_Dt.Rows(0)("TPA_NAME")), "", StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbProperCase)))
            End If
            ' The diagnosis table is built only when rows exist. Otherwise Sb is still empty and
            ' [Diagnosis] is replaced with nothing.
            If _Eauth.dtDiagnosis IsNot Nothing AndAlso _Eauth.dtDiagnosis.Rows.Count > 0 Then


                Sb.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                Sb.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                Sb.AppendLine("<th height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Sl#</strong></th>")

                Sb.AppendLine("<th height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Type</strong></th>")


                Sb.AppendLine("<th height='25'  style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Diagnosis</strong></th>")

                Sb.AppendLine("</tr>")

                ' Each diagnosis gets one row: a 1-based serial, the proper-cased level type, and
                ' the ICD code and description joined by " - ". For example, code "A01" with
                ' description "Fever" renders "A01 - Fever".
                For j = 0 To _Eauth.dtDiagnosis.Rows.Count - 1
                    Sb.AppendLine("<tr>")
                    Sb.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & (j + 1) & "</td>")
                    Sb.AppendLine("<td class='TableData'style='white-space:normal;' >" & StrConv(_Eauth.dtDiagnosis.Rows(j)("LevelType").ToString, vbProperCase) & "</td>")
                    Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _Eauth.dtDiagnosis.Rows(j)("ICD_CODE").ToString & " - " & _Eauth.dtDiagnosis.Rows(j)("icc_desc").ToString & "</td>")
                    Sb.AppendLine("</tr>")
                Next
                Sb.AppendLine("</table>")
            End If
            PrintDoc = PrintDoc.Replace("[Diagnosis]", Sb.ToString)
            ' Sb is cleared so the procedure table starts empty. Without this, the diagnosis HTML
            ' would be repeated inside [Details].
            Sb.Clear()

            ' Procedure lines for this request are fetched with the mark list "Y,N,R". With no
            ' rows, Sb stays empty and [Details] is blanked.
            _Dt = _InsuranceBLL.GetProcedureDetails(Inc_slno, "Y,N,R", "Y")
            If _Dt IsNot Nothing AndAlso _Dt.Rows.Count > 0 Then
                Sb.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                Sb.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                Sb.AppendLine("<th height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Sl#</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Cpt<br/>Code</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:7%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Proc.Code</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:20%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Procedure</strong></th>")
                Sb.AppendLine("<th height='30'  style='text-align:right;width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:right'>Qty</strong></th>")
                Sb.AppendLine("<th height='30'  style='text-align:right;width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:right'>Rate</strong></th>")
                Sb.AppendLine("<th height='30'  style='text-align:right;width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:right'>Dis%</strong></th>")
                Sb.AppendLine("<th height='30'  style='text-align:right;width:7%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:right'>Net Amt</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='margin-left: 12%;;float:left'>Status</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Approval Code</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Appr/Rej.<br/> Date</strong></th>")
                Sb.AppendLine("<th height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>Remarks</strong></th>")
                Sb.AppendLine("</tr>")

                For j = 0 To _Dt.Rows.Count - 1
                    Sb.AppendLine("<tr>")
                    Sb.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & (j + 1) & "</td>")
                    Sb.AppendLine("<td class='TableData'style='width:5%;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("CPT_CODE")), "", _Dt.Rows(j)("CPT_CODE")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='width:5%;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("PDC_ALIAS")), "", _Dt.Rows(j)("PDC_ALIAS")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("PDC_DESC")), "", StrConv(_Dt.Rows(j)("PDC_DESC"), vbProperCase)))
                    Sb.AppendLine("</td>")

                    Sb.AppendLine("<td class='TableData'style='text-align:right;white-space:normal;' >")
                    ' Quantity falls back to 0 when null, while the money columns fall back to
                    ' blank. Format(Val(x), "#0.00") always shows two decimals, so 7.5 prints
                    ' "7.50", and text that Val cannot read as a number prints "0.00".
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("PRN_QTY")), 0, _Dt.Rows(j)("PRN_QTY")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='text-align:right;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("SCN_OPRATE")), "", Format(Val(_Dt.Rows(j)("SCN_OPRATE")), "#0.00")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='text-align:right;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("SCN_DISCOUNTPER")), "", Format(Val(_Dt.Rows(j)("SCN_DISCOUNTPER")), "#0.00")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='text-align:right;white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("NetAmnt")), "", Format(Val(_Dt.Rows(j)("NetAmnt")), "#0.00")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='padding-left: 1.5% !important;white-space:normal;' >")
                    ' INS_MARK "R" prints Rejected and "Y" prints Approved. DBNull is read as "N"
                    ' and, like every other value, prints Pending.
                    If IIf(IsDBNull(_Dt.Rows(j)("INS_MARK")), "N", _Dt.Rows(j)("INS_MARK")) = "R" Then
                        Sb.AppendLine("Rejected")
                    ElseIf IIf(IsDBNull(_Dt.Rows(j)("INS_MARK")), "N", _Dt.Rows(j)("INS_MARK")) = "Y" Then
                        Sb.AppendLine("Approved")
                    Else
                        Sb.AppendLine("Pending")
                    End If

                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("INS_APPROVALCODE")), "", _Dt.Rows(j)("INS_APPROVALCODE")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("<td class='TableData'style='white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("ins_APPDATE")), "", _Dt.Rows(j)("ins_APPDATE")))
                    Sb.AppendLine("</td>")
                    ' String.Replace swaps every [ResponseDate] on the first loop pass, so later
                    ' passes find no tag. The printed response date is therefore the first
                    ' procedure row's ins_APPDATE.
                    PrintDoc = PrintDoc.Replace("[ResponseDate]", IIf(IsDBNull(_Dt.Rows(j)("ins_APPDATE")), "", _Dt.Rows(j)("ins_APPDATE")))
                    Sb.AppendLine("<td class='TableData'style='white-space:normal;' >")
                    Sb.AppendLine(IIf(IsDBNull(_Dt.Rows(j)("remarks")), "", _Dt.Rows(j)("remarks")))
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("</tr>")
                Next j
                Sb.AppendLine("</table>")
            End If
            PrintDoc = PrintDoc.Replace("[Details]", Sb.ToString)
            ' The print date is today's date formatted dd/MM/yyyy through
            ' GenFunction.GetDateString.
            PrintDoc = PrintDoc.Replace("[PrintDate]", _genFun.GetDateString(Date.Today, "dd/MM/yyyy"))
            PrintAreaDiv.InnerHtml = PrintDoc
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub
    ''' <summary>
    ''' Prints the reimbursement requisition for one patient bill. It parses the from/to dates, then
    ''' fills ReimbursementPrint.htm with hospital data, header values from the first row of
    ''' GetBillDetailsIndmodePrint, and one row per requisition item. When the query returns
    ''' nothing, the whole template is discarded and only a no-content notice is shown. Exceptions
    ''' are logged and leave the print area untouched.
    ''' </summary>
    Private Sub LoadRequesition(ByVal PTNO As String, ByVal billno As String, ByVal billtype As String, ByVal dis As String, ByVal dismode As String, ByVal frmdate As String, ByVal todte As String, ByVal recdte As String, ByVal duedte As String)
        Dim _Dt As New DataTable
        Dim PrintDoc As String = ""
        Dim SlNo As New Integer

        Dim RIDDATE As String
        Dim _StoreNewRequisitiondto As New StoreNewRequisitionDto
        Dim _IndentBLL As New IndentBLL
        Dim _GenFunction As New GenFunction
        Dim _InsuranceBLL As New InsuranceBLL
        Dim rid_no As String = ""

        Dim HospitalDecimal As Integer

        Dim sb As New StringBuilder
        Dim RIOrderDate As Date
        Dim RIEndDate As Date

        sb.Append("")
        Dim strRIDNO As String
        Dim intI As New Integer
        Dim dtCurrentDate As Date = Date.Today
        Dim intCount As Integer = 0
        Try
            ' Both dates are parsed as dd/MM/yyyy into RIOrderDate and RIEndDate. The Boolean
            ' result of ConvertToDate is not checked, so whatever it leaves in each variable is
            ' used as the query range.
            _GenFunction.ConvertToDate(frmdate, RIOrderDate, "dd/MM/yyyy")
            _GenFunction.ConvertToDate(todte, RIEndDate, "dd/MM/yyyy")
            spTitle.InnerText = "Reimbursement "
            Dim strPath As String = ""
            strPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "ReimbursementPrint.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()
            _genFun.HospitalInformation(PrintDoc, "")
            ' After HospitalInformation, HospitalInformationIncReport replaces [HospitalName] and
            ' [Address] wherever they still occur in the template.
            HospitalInformationIncReport(PrintDoc)
            PrintDoc = PrintDoc.Replace("[ReportHead]", "Reimbursement Requisition")

            _Dt = _InsuranceBLL.GetBillDetailsIndmodePrint(RIOrderDate, RIEndDate, PTNO, "", billno, billtype, dismode, dis, "REQ", "All")

            ' With no rows, PrintDoc is overwritten wholesale by the notice, so neither the
            ' hospital header nor any patient field appears.
            If _Dt.Rows.Count = 0 Then
                PrintDoc = "<div style='margin-top:10px' class='cssNoContent'>Item Details Not Found.</div>"

                PrintAreaDiv.InnerHtml = PrintDoc
            Else
                intI = 0
                strRIDNO = ""

                ' Header fields come from row 0 only, so every row of the result is expected to
                ' share them. A null pt_no or ptc_ptname leaves that tag unreplaced, while the
                ' other header tags fall back to an empty string.
                If Not IsDBNull(_Dt.Rows(0)("pt_no")) Then
                    PrintDoc = PrintDoc.Replace("[PtNo]", _Dt.Rows(0)("pt_no"))

                End If
                If Not IsDBNull(_Dt.Rows(0)("ptc_ptname")) Then
                    PrintDoc = PrintDoc.Replace("[PtName]", _Dt.Rows(0)("ptc_ptname"))

                End If
                If Not IsDBNull(_Dt.Rows(0)("billdate")) Then
                    PrintDoc = PrintDoc.Replace("[BillDate]", _GenFunction.GetDateString(CType(_Dt.Rows(0)("billdate"), Date), "dd/MM/yyyy"))
                Else
                    PrintDoc = PrintDoc.Replace("[BillDate]", "")
                End If

                If Not IsDBNull(_Dt.Rows(0)("billno")) Then
                    ' vbProperCase is also applied to identifiers and dates here, so a bill number
                    ' such as "abc123" prints as "Abc123".
                    PrintDoc = PrintDoc.Replace("[BillNo]", StrConv(_Dt.Rows(0)("billno"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[BillNo]", "")
                End If
                If Not IsDBNull(_Dt.Rows(0)("doc_name")) Then
                    PrintDoc = PrintDoc.Replace("[DoctName]", StrConv(_Dt.Rows(0)("doc_name"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[DoctName]", "")


                End If
                If Not IsDBNull(_Dt.Rows(0)("cuc_name")) Then
                    PrintDoc = PrintDoc.Replace("[CusName]", StrConv(_Dt.Rows(0)("cuc_name"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[CusName]", "")


                End If

                If Not IsDBNull(_Dt.Rows(0)("ri_no")) Then
                    PrintDoc = PrintDoc.Replace("[ri_no]", StrConv(_Dt.Rows(0)("ri_no"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[ri_no]", "")


                End If
                If Not IsDBNull(_Dt.Rows(0)("ri_no")) Then
                    PrintDoc = PrintDoc.Replace("[ri_no]", StrConv(_Dt.Rows(0)("ri_no"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[ri_no]", "")


                End If
                If Not IsDBNull(_Dt.Rows(0)("rid_date")) Then
                    PrintDoc = PrintDoc.Replace("[rid_date]", StrConv(_Dt.Rows(0)("rid_date"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[rid_date]", "")


                End If
                ' Received and due dates prefer the stored values and otherwise use the recdte and
                ' duedte request arguments. Those are HTML-encoded, so characters like < from the
                ' query string print as text.
                If Not IsDBNull(_Dt.Rows(0)("RID_RECVDDATE")) Then
                    PrintDoc = PrintDoc.Replace("[RecDate]", StrConv(_Dt.Rows(0)("RID_RECVDDATE"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[RecDate]", Server.HtmlEncode(recdte))



                End If
                If Not IsDBNull(_Dt.Rows(0)("RID_DUEDATE")) Then
                    PrintDoc = PrintDoc.Replace("[RetDate]", StrConv(_Dt.Rows(0)("RID_DUEDATE"), vbProperCase))
                Else
                    PrintDoc = PrintDoc.Replace("[RetDate]", Server.HtmlEncode(duedte))


                End If
                ' [date] gets today's Date converted implicitly to a string, so its format follows
                ' the server's current culture rather than the explicit dd/MM/yyyy used elsewhere.
                PrintDoc = PrintDoc.Replace("[date]", dtCurrentDate)
                ' USC_NAME is read without a DBNull check, so the first row is expected to carry
                ' the user name.
                PrintDoc = PrintDoc.Replace("[user]", StrConv(_Dt.Rows(0)("USC_NAME"), vbProperCase))

                HospitalDecimal = _IndentBLL.GetHospitalSettings.HospitalDecimal
                ' intCount numbers item rows from 1, so three rows give serials 1, 2 and 3. A null
                ' item name keeps its row with an empty cell. Only <tr> rows are produced, so
                ' [SubReport] must sit inside a table in the template.
                For i = 0 To _Dt.Rows.Count - 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='text-align:left;padding-left: 1%;width:1%' >" & intCount + 1 & "</td>")

                    If IsDBNull(_Dt.Rows(i)("INSCL_ITEMNAME")) = False Then
                        sb.AppendLine("<td style='text-align:left' class='vsbRow1'>" & StrConv(_Dt.Rows(i)("INSCL_ITEMNAME"), vbProperCase) & "</td>")
                    Else
                        sb.AppendLine("<td style='text-align:left' class='vsbRow1'></td>")
                    End If
                    intCount = intCount + 1
                    sb.AppendLine("</tr>")
                Next
                PrintDoc = PrintDoc.Replace("[SubReport]", sb.ToString)

                PrintAreaDiv.InnerHtml = PrintDoc
            End If
        Catch ex As Exception

            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the reminder letter for one claim batch from InsuranceCoverLetter.html. It adds
    ''' hospital data, the batch number, the addressee from GetBatchDetails, an optional
    ''' pending-claims table when Showtable is Y, and body text read from a per-session file in
    ''' ReportFolder. The finished HTML goes to PrintAreaDiv, ViewState("FileData") and literaldata.
    ''' Any exception, including a missing or out-of-folder text file, is logged, and the print area
    ''' keeps what was set before the failure.
    ''' </summary>
    Private Sub loadReminderLetter()
        Dim _Criteria As Criteria
        Dim _CoverLetterDt As New DataTable
        Dim _Dt As New DataTable
        Dim PrintDoc As String = ""
        Dim _InsuranceBLL As InsuranceBLL
        Dim FeeBAckFormDetl As List(Of FeedBackFormDetlDto)
        Dim _FeedBAckFormDto As FeedBackFormDto
        Dim Sb As New StringBuilder
        Dim CurDate As DateTime
        Dim strMode As String
        Dim _GenFunction As New GenFunction
        _InsuranceBLL = New InsuranceBLL
        _FeedBAckFormDto = New FeedBackFormDto
        _Criteria = New Criteria
        FeeBAckFormDetl = New List(Of FeedBackFormDetlDto)
        CurDate = Date.Now
        Dim strAmount As String = ""

        strMode = Request("Mode")
        Sb.Append("")

        Try
            Dim strPath As String = ""
            ' This template lives in the root html folder rather than Insurance\html, and
            ' loadCoverLetter reads the same file.
            strPath = Server.MapPath("~") & "\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "InsuranceCoverLetter.html")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()

            _genFun.HospitalInformation(PrintDoc, "")

            Dim strClaimNo As String = ""
            Dim strTranNo As String = ""

            ' BatchNo fills both [ClaimNo] and [TranNo]. A missing parameter gives Nothing, which
            ' String.Replace treats as an empty replacement, removing both tags.
            strClaimNo = Request("BatchNo")
            PrintDoc = PrintDoc.Replace("[ClaimNo]", strClaimNo)
            PrintDoc = PrintDoc.Replace("[TranNo]", strClaimNo)
            PrintDoc = PrintDoc.Replace("[Date]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

            ' The batch number is placed in the extra filter clause with each single quote
            ' doubled, so O'NEIL becomes O''NEIL and the value stays inside one quoted literal.
            ' Both dates are the current time. The first returned row must exist, because Rows(0)
            ' is read next without a count check.
            _Dt = _InsuranceBLL.GetBatchDetails(CurDate, CurDate, "", "", "", "NoFilter", " AND INS_ECLAIMSUB.INN_SUBNO='" & Replace(strClaimNo, "'", "''") & "' ", "")
            Dim strAddress = ""
            ' When a TPA name is present, TPA_ADD1 and TPA_ADD3 form the address; otherwise
            ' INC_ADD1 and INC_ADD2 do. Blank parts are skipped and the rest are joined by a comma
            ' without a space, so "PO Box 5" and "Main Road" give "PO Box 5,Main Road".
            If _Dt.Rows(0)("TPA_NAME").ToString.Trim.Length > 0 Then
                If _Dt.Rows(0)("TPA_ADD1").ToString.Trim.Length > 0 Then
                    strAddress = strAddress + _Dt.Rows(0)("TPA_ADD1").ToString
                End If
                If _Dt.Rows(0)("TPA_ADD3").ToString.Trim.Length > 0 Then
                    If strAddress = "" Then
                        strAddress = strAddress + _Dt.Rows(0)("TPA_ADD3").ToString
                    Else
                        strAddress = strAddress + "," + _Dt.Rows(0)("TPA_ADD3").ToString
                    End If
                End If
            Else

                If _Dt.Rows(0)("INC_ADD1").ToString.Trim.Length > 0 Then
                    strAddress = strAddress + _Dt.Rows(0)("INC_ADD1").ToString
                End If
                If _Dt.Rows(0)("INC_ADD2").ToString.Trim.Length > 0 Then
                    If strAddress = "" Then
                        strAddress = strAddress + _Dt.Rows(0)("INC_ADD2").ToString
                    Else
                        strAddress = strAddress + "," + _Dt.Rows(0)("INC_ADD2").ToString
                    End If
                End If
            End If
            ' This method is reached from Page_Load only when Mode is "R", so this first branch is
            ' the one that runs there. The reminder leaves [Content1] empty, signs [Content2] with
            ' the hospital fields loaded in Page_Load, and uppercases the addressee with
            ' vbUpperCase.
            If strMode <> "DetailsMax" Then
                PrintDoc = PrintDoc.Replace("[Content1]", "")
                PrintDoc = PrintDoc.Replace("[Officer]", _HosName)
                PrintDoc = PrintDoc.Replace("[Mobile]", _HosPhoneNum)
                PrintDoc = PrintDoc.Replace("[Fax]", " ")
                PrintDoc = PrintDoc.Replace("[Email]", _HosEmail)

                PrintDoc = PrintDoc.Replace("[Content2]", "If you need any information/clarification concerning enclosed bill ,please do not hesitate to ring or write to the undersigned Assuring you of our best and prompt services and co-operation at all times.Thanking you in anticipation of an early payment.<br><br>Yours Sincerely,<br><br>" + _HosName + "<br>" + _HosAddress + "<br>Phone : " + _HosPhoneNum + "<br>Email : " + _HosEmail + "")
                ' A TPA name takes priority over the insurer. The TPA branch fills [TPA] and the
                ' other fills [Insurance]; whichever of the two tags its branch does not handle is
                ' left unreplaced.
                If _Dt.Rows(0)("TPA_NAME").ToString.Trim.Length > 0 Then
                    PrintDoc = PrintDoc.Replace("[Head]", "I.P.D Claim For Credit Bills : " + StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[TPA]", StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Address]", " TO <br>CLAIM DEPARTMENT <br>" + StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase) + "<br>" + StrConv(strAddress, vbUpperCase) + "")
                Else
                    PrintDoc = PrintDoc.Replace("[Head]", "I.P.D Claim For Credit Bills : " + StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Insurance]", StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Address]", " TO <br>CLAIM DEPARTMENT <br>" + StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase) + "<br>" + StrConv(strAddress, vbUpperCase) + "")
                End If
            Else

                PrintDoc = PrintDoc.Replace("[Address]", "")
                PrintDoc = PrintDoc.Replace("[Content1]", "")
                PrintDoc = PrintDoc.Replace("[Content2]", "")

                PrintDoc = PrintDoc.Replace("[Head]", "Bill Details")

            End If
            spTitle.InnerText = "Reminder Letter"

            PrintDoc = PrintDoc.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' The header cells form a complete table of their own, and the data rows follow in a
            ' second table, so [Summary] holds two consecutive tables.
            If Request("Showtable") = "Y" Then
                Sb.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                Sb.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                Sb.AppendLine("<td height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Sl#</strong></td>")

                Sb.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("I.P.No/<br>Hospital No</strong></td>")


                Sb.AppendLine("<td height='25'  style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Patient Name </strong></td>")


                Sb.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("UHID/CCN of<br>Insurance Co</strong></td>")


                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill #</strong></td>")
                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Date</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Amount</strong></td>")

                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Patient Paid</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Net Amount</strong></td>")

                Sb.AppendLine("</tr>")
                Sb.AppendLine("</table>")

                ' [Amount] is the raw DataTable.Compute sum of NETAMOUNT, unformatted, while the
                ' rows use two decimals. With no rows Compute returns DBNull, whose string form is
                ' empty, so [Amount] is blanked.
                _CoverLetterDt = _InsuranceBLL.GetPendingClaims(Session("HoCode"), "", "", Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "", "")
                strAmount = _CoverLetterDt.Compute("Sum(NETAMOUNT)", "").ToString
                PrintDoc = PrintDoc.Replace("[Amount]", strAmount)

                If _CoverLetterDt.Rows.Count > 0 And Not IsNothing(_CoverLetterDt) Then

                    Dim intI As New Integer
                    Dim intK As New Integer
                    Dim intCount As New Integer

                    Dim TempDt As New DataTable
                    Dim RIDNo As String = ""
                    Dim tot As Double = 0
                    Dim TotDue As Double = 0


                    Sb.AppendLine("<table class='TableData' style='width:100%;'>")
                    For i = 0 To _CoverLetterDt.Rows.Count - 1
                        Sb.AppendLine("<tr>")
                        Sb.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & (i + 1) & "</td>")
                        ' When IPNO is present, the cell shows IPNO, a slash, a line break, then
                        ' PTNO. Otherwise it shows PTNO alone.
                        If _CoverLetterDt.Rows(i)("IPNO").ToString.Trim.Length > 0 Then
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("IPNO").ToString & "/<br>" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        Else
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        End If
                        Sb.AppendLine("<td class='TableData'style='white-space:normal;' >" & StrConv(_CoverLetterDt.Rows(i)("PATIENTNAME").ToString, vbProperCase) & "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("POCODE").ToString & "</td>")

                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPNO").ToString + "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPDATE").ToString + "</td>")
                        ' Amounts pass through Val and #0.00, so "1200" prints "1200.00". The
                        ' three cells take NETAMOUNT, RPN_PTPAYABLE and DUEAMOUNT, in the order of
                        ' the Bill Amount, Patient Paid and Net Amount headers.
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("NETAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("RPN_PTPAYABLE").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("DUEAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("</tr>")
                    Next
                    Sb.AppendLine("</tr>")
                    Sb.AppendLine("</table>")
                    ' [Summary] and PrintAreaDiv are set here only when claims exist. Sb is
                    ' cleared so its later reuse does not repeat the table.
                    PrintDoc = PrintDoc.Replace("[Summary]", Sb.ToString)
                    Sb.Clear()
                    PrintAreaDiv.InnerHtml = PrintDoc
                End If

            End If
            ' Blanks [Summary] in the cases above that did not fill it: Showtable not Y, or no
            ' pending claims.
            PrintDoc = PrintDoc.Replace("[Summary]", "")

            ' Body text comes from ReportFolder under the current request's directory. The file
            ' name is SSessionid + "ReminderLetter" + Sno + ".txt", so SSessionid "abc" and Sno
            ' "7" give abcReminderLetter7.txt.
            Dim SSno As String = Request.QueryString("Sno")
            Dim SSSessionid As String = Request.QueryString("SSessionid")
            Dim sFolder As String = Server.MapPath(".") & "\ReportFolder\"
            ' GetFullPath resolves segments such as ..\ before the prefix test, ignoring case. A
            ' name that would leave ReportFolder fails the StartsWith check and raises
            ' FileNotFoundException, which the catch below logs.
            Dim strFilePath As String = Path.GetFullPath(sFolder & SSSessionid & "ReminderLetter" & SSno & ".txt")
            If Not strFilePath.StartsWith(Path.GetFullPath(sFolder), StringComparison.OrdinalIgnoreCase) Then
                Throw New FileNotFoundException("Reminder letter file not found.")
            End If

            ' Lines are joined with no separator, so the file's line breaks are dropped and any
            ' visible breaks must be written as HTML inside the file.
            Dim linesRead As String() = IO.File.ReadAllLines(strFilePath)
            PrintDoc = PrintDoc.Replace("[Content3]", String.Join("", linesRead))

            Sb.Clear()
            PrintAreaDiv.InnerHtml = PrintDoc
            ' The final letter HTML is kept in ViewState under FileData and copied into
            ' literaldata, after PrintAreaDiv receives it.
            ViewState("FileData") = PrintDoc
            literaldata.Text = PrintDoc

        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the claim cover letter for the batch in BatchNo from InsuranceCoverLetter.html,
    ''' sharing the header and address logic of loadReminderLetter. It adds a salutation and a
    ''' [Customer] tag and picks the addressee from TPA, insurer or customer in that order. It
    ''' always builds a pending-claims table, per customer when custcode is given. PrintAreaDiv is
    ''' assigned only when at least one claim row exists; exceptions are logged.
    ''' </summary>
    Private Sub loadCoverLetter()

        Dim _Criteria As Criteria
        Dim _CoverLetterDt As New DataTable
        Dim _Dt As New DataTable
        Dim PrintDoc As String = ""
        Dim _InsuranceBLL As InsuranceBLL
        Dim FeeBAckFormDetl As List(Of FeedBackFormDetlDto)
        Dim _FeedBAckFormDto As FeedBackFormDto
        Dim Sb As New StringBuilder
        Dim CurDate As DateTime
        Dim strMode As String
        Dim _GenFunction As New GenFunction
        _InsuranceBLL = New InsuranceBLL
        _FeedBAckFormDto = New FeedBackFormDto
        _Criteria = New Criteria
        FeeBAckFormDetl = New List(Of FeedBackFormDetlDto)
        CurDate = Date.Now
        Dim strAmount As String = ""

        strMode = Request("Mode")
        Sb.Append("")

        Try
            ' Mode Min hides the toolbar div and sets a 1% top margin on the print area.
            If strMode = "Min" Then
                divTools.Visible = False
                PrintAreaDiv.Attributes.Add("style", "margin-top:1%")
            End If

            Dim strPath As String = ""
            strPath = Server.MapPath("~") & "\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "InsuranceCoverLetter.html")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()

            _genFun.HospitalInformation(PrintDoc, "")

            Dim strClaimNo As String = ""
            Dim strTranNo As String = ""

            strClaimNo = Request("BatchNo")
            PrintDoc = PrintDoc.Replace("[ClaimNo]", strClaimNo)
            PrintDoc = PrintDoc.Replace("[TranNo]", strClaimNo)
            PrintDoc = PrintDoc.Replace("[Date]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

            ' The batch lookup uses the same quote doubling and Rows(0) precondition as the
            ' reminder letter. Address parts follow the same comma-joined rules.
            _Dt = _InsuranceBLL.GetBatchDetails(CurDate, CurDate, "", "", "", "NoFilter", " AND INS_ECLAIMSUB.INN_SUBNO='" & Replace(strClaimNo, "'", "''") & "' ", "")
            Dim strAddress = ""
            If _Dt.Rows(0)("TPA_NAME").ToString.Trim.Length > 0 Then
                If _Dt.Rows(0)("TPA_ADD1").ToString.Trim.Length > 0 Then
                    strAddress = strAddress + _Dt.Rows(0)("TPA_ADD1").ToString
                End If
                If _Dt.Rows(0)("TPA_ADD3").ToString.Trim.Length > 0 Then
                    If strAddress = "" Then
                        strAddress = strAddress + _Dt.Rows(0)("TPA_ADD3").ToString
                    Else
                        strAddress = strAddress + "," + _Dt.Rows(0)("TPA_ADD3").ToString
                    End If
                End If
            Else

                If _Dt.Rows(0)("INC_ADD1").ToString.Trim.Length > 0 Then
                    strAddress = strAddress + _Dt.Rows(0)("INC_ADD1").ToString
                End If
                If _Dt.Rows(0)("INC_ADD2").ToString.Trim.Length > 0 Then
                    If strAddress = "" Then
                        strAddress = strAddress + _Dt.Rows(0)("INC_ADD2").ToString
                    Else
                        strAddress = strAddress + "," + _Dt.Rows(0)("INC_ADD2").ToString
                    End If
                End If
            End If
            ' Mode DetailsMax strips the address and letter text and uses the plain heading "Bill
            ' Details". Any other mode, including Min, produces the full letter.
            If strMode <> "DetailsMax" Then
                PrintDoc = PrintDoc.Replace("[Content1]", "Dear Sir <br>Kindly find enclosed here with our listed bill for payment.")
                PrintDoc = PrintDoc.Replace("[Officer]", _HosName)
                PrintDoc = PrintDoc.Replace("[Mobile]", _HosPhoneNum)
                PrintDoc = PrintDoc.Replace("[Fax]", " ")
                PrintDoc = PrintDoc.Replace("[Email]", _HosEmail)

                PrintDoc = PrintDoc.Replace("[Content2]", "If you need any information/clarification concerning enclosed bill ,please do not hesitate to ring or write to the undersigned Assuring you of our best and prompt services and co-operation at all times.Thanking you in anticipation of an early payment.<br><br>Yours Sincerely,<br><br>" + _HosName + "<br>" + _HosAddress + "<br>Phone : " + _HosPhoneNum + "<br>Email : " + _HosEmail + "")
                If _Dt.Rows(0)("TPA_NAME").ToString.Trim.Length > 0 Then
                    PrintDoc = PrintDoc.Replace("[Head]", "I.P.D Claim For Credit Bills : " + StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[TPA]", StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Address]", " TO <br>CLAIM DEPARTMENT <br>" + StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbUpperCase) + "<br>" + StrConv(strAddress, vbUpperCase) + "")
                    PrintDoc = PrintDoc.Replace("[Customer]", " " + StrConv(_Dt.Rows(0)("CUC_CUST").ToString, vbUpperCase) + "")
                ElseIf _Dt.Rows(0)("INC_DESC").ToString.Trim.Length > 0 Then
                    PrintDoc = PrintDoc.Replace("[Head]", "I.P.D Claim For Credit Bills : " + StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Insurance]", StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Address]", " TO <br>CLAIM DEPARTMENT <br>" + StrConv(_Dt.Rows(0)("INC_DESC").ToString, vbUpperCase) + "<br>" + StrConv(strAddress, vbUpperCase) + "")
                    PrintDoc = PrintDoc.Replace("[Customer]", " " + StrConv(_Dt.Rows(0)("CUC_CUST").ToString, vbUpperCase) + "")
                ElseIf _Dt.Rows(0)("CUC_CUST").ToString.Trim.Length > 0 Then
                    PrintDoc = PrintDoc.Replace("[Head]", "I.P.D Claim For Credit Bills : " + StrConv(_Dt.Rows(0)("CUC_CUST").ToString, vbUpperCase))
                    PrintDoc = PrintDoc.Replace("[Insurance]", "")
                    PrintDoc = PrintDoc.Replace("[Address]", " TO <br>CLAIM DEPARTMENT <br>" + StrConv(_Dt.Rows(0)("CUC_CUST").ToString, vbUpperCase) + "<br>" + StrConv(strAddress, vbUpperCase) + "")
                    PrintDoc = PrintDoc.Replace("[Customer]", " " + StrConv(_Dt.Rows(0)("CUC_CUST").ToString, vbUpperCase) + "")
                End If
            Else

                PrintDoc = PrintDoc.Replace("[Address]", "")
                PrintDoc = PrintDoc.Replace("[Content1]", "")
                PrintDoc = PrintDoc.Replace("[Content2]", "")

                PrintDoc = PrintDoc.Replace("[Head]", "Bill Details")

            End If
            spTitle.InnerText = "Cover Letter"
            ' A missing custcode gives Nothing, and Nothing <> "" is False in VB, so an absent
            ' parameter takes the general branch just like an empty one.
            Dim CustCode As String = Request("custcode")
            If CustCode <> "" Then


                PrintDoc = PrintDoc.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                Sb.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                Sb.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                Sb.AppendLine("<td height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Sl#</strong></td>")

                Sb.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("I.P.No/<br>Hospital No</strong></td>")


                Sb.AppendLine("<td height='25'  style='width:8%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Patient Name </strong></td>")


                Sb.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("UHID/CCN of<br>Insurance Co</strong></td>")
                Sb.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Customer</strong></td>")

                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill #</strong></td>")
                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Date</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Amount</strong></td>")

                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Patient Paid</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Net Amount</strong></td>")

                Sb.AppendLine("</tr>")
                Sb.AppendLine("</table>")

                PrintDoc = PrintDoc.Replace("[Content3]", "")
                ' Per-customer claims come from GetCust_PendingClaims and include a Customer
                ' column, which is why this header has one more cell than the general branch.
                _CoverLetterDt = _InsuranceBLL.GetCust_PendingClaims(Session("HoCode"), CustCode, Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "")
                strAmount = _CoverLetterDt.Compute("Sum(NETAMOUNT)", "").ToString
                PrintDoc = PrintDoc.Replace("[Amount]", strAmount)

                If _CoverLetterDt.Rows.Count > 0 And Not IsNothing(_CoverLetterDt) Then

                    Dim intI As New Integer
                    Dim intK As New Integer
                    Dim intCount As New Integer

                    Dim TempDt As New DataTable
                    Dim RIDNo As String = ""
                    Dim tot As Double = 0
                    Dim TotDue As Double = 0


                    Sb.AppendLine("<table class='TableData' style='width:100%;'>")
                    For i = 0 To _CoverLetterDt.Rows.Count - 1
                        Sb.AppendLine("<tr>")
                        Sb.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & (i + 1) & "</td>")
                        If _CoverLetterDt.Rows(i)("IPNO").ToString.Trim.Length > 0 Then
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("IPNO").ToString & "/<br>" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        Else
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        End If
                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" & StrConv(_CoverLetterDt.Rows(i)("PATIENTNAME").ToString, vbProperCase) & "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("POCODE").ToString & "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("Customer").ToString & "</td>")

                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPNO").ToString + "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPDATE").ToString + "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("NETAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("RPN_PTPAYABLE").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("DUEAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("</tr>")
                    Next
                    Sb.AppendLine("</tr>")
                    Sb.AppendLine("</table>")
                    PrintDoc = PrintDoc.Replace("[Summary]", Sb.ToString)
                    Sb.Clear()
                    PrintAreaDiv.InnerHtml = PrintDoc
                End If

            Else
                ' The general branch uses the same layout without the Customer column, fetching
                ' claims through GetPendingClaims with the session HoCode and the batch number.
                PrintDoc = PrintDoc.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                Sb.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
                Sb.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
                Sb.AppendLine("<td height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Sl#</strong></td>")

                Sb.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("I.P.No/<br>Hospital No</strong></td>")


                Sb.AppendLine("<td height='25'  style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("Patient Name </strong></td>")


                Sb.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
                Sb.AppendLine("<strong style='float:left'>")
                Sb.AppendLine("UHID/CCN of<br>Insurance Co</strong></td>")


                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill #</strong></td>")
                Sb.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Date</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Bill Amount</strong></td>")

                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Patient Paid</strong></td>")


                Sb.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
                Sb.AppendLine("Net Amount</strong></td>")

                Sb.AppendLine("</tr>")
                Sb.AppendLine("</table>")

                PrintDoc = PrintDoc.Replace("[Content3]", "")
                _CoverLetterDt = _InsuranceBLL.GetPendingClaims(Session("HoCode"), "", "", Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "", "")
                strAmount = _CoverLetterDt.Compute("Sum(NETAMOUNT)", "").ToString
                PrintDoc = PrintDoc.Replace("[Amount]", strAmount)

                If _CoverLetterDt.Rows.Count > 0 And Not IsNothing(_CoverLetterDt) Then

                    Dim intI As New Integer
                    Dim intK As New Integer
                    Dim intCount As New Integer

                    Dim TempDt As New DataTable
                    Dim RIDNo As String = ""
                    Dim tot As Double = 0
                    Dim TotDue As Double = 0


                    Sb.AppendLine("<table class='TableData' style='width:100%;'>")
                    For i = 0 To _CoverLetterDt.Rows.Count - 1
                        Sb.AppendLine("<tr>")
                        Sb.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & (i + 1) & "</td>")
                        If _CoverLetterDt.Rows(i)("IPNO").ToString.Trim.Length > 0 Then
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("IPNO").ToString & "/<br>" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        Else
                            Sb.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("PTNO").ToString & "</td>")
                        End If
                        Sb.AppendLine("<td class='TableData'style='white-space:normal;' >" & StrConv(_CoverLetterDt.Rows(i)("PATIENTNAME").ToString, vbProperCase) & "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _CoverLetterDt.Rows(i)("POCODE").ToString & "</td>")

                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPNO").ToString + "</td>")
                        Sb.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" + _CoverLetterDt.Rows(i)("OPDATE").ToString + "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("NETAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("RPN_PTPAYABLE").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & Format(Val(_CoverLetterDt.Rows(i)("DUEAMOUNT").ToString), "#0.00") & "</td>")
                        Sb.AppendLine("</tr>")
                    Next
                    Sb.AppendLine("</tr>")
                    Sb.AppendLine("</table>")
                    PrintDoc = PrintDoc.Replace("[Summary]", Sb.ToString)
                    Sb.Clear()
                    PrintAreaDiv.InnerHtml = PrintDoc
                End If

            End If


        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Registers Script to run on the client through the page's ScriptManager; with addScriptTag it
    ''' is first wrapped in $(document).ready so it waits for the DOM. The key is the current time
    ''' to the second plus Rnd(1500), a fraction between 0 and 1, so two calls in the same second
    ''' still get distinct keys. The final True makes ScriptManager add the script tags itself.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " + Script + "});"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") + CType(Rnd(1500), String), Script, True)
    End Sub
    ''' <summary>
    ''' Fills the patient placeholders of a form template from GetPatientById, using the PT_NO
    ''' request value. It then stamps [PrintDate] and sets [FormName] to "Patient Feed Back Form". A
    ''' Nothing result skips every patient tag, and an empty result writes blanks plus Male/Female
    ''' checkboxes for [Sex]. Returns True in every path.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean
        Dim _PatientBll As New PatientBLL
        Dim _PatientDt As New DataTable
        Dim _Criteria As New Criteria


        _PatientDt = _PatientBll.GetPatientById(Request("PT_NO"), "", "", "", "")

        Dim strDateOfBirth As String
        If Not IsNothing(_PatientDt) Then
            If _PatientDt.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[CurDate]", Today.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                _FileData = _FileData.Replace("[PatientID]", _PatientDt.Rows(0)("PT_NO"))
                ' Dots are stripped from the title before ". " is appended, and the whole string
                ' is proper-cased, so title "MR." with name "X Y" becomes "Mr. X Y".
                _FileData = _FileData.Replace("[PatientName]", StrConv(_PatientDt.Rows(0)("PTC_TITLE").ToString.Replace(".", "") & ". " & _PatientDt.Rows(0)("PTC_PTNAME"), vbProperCase))


                ' The two address parts are joined with a comma only when both are non-null.
                ' Otherwise they are concatenated, and a DBNull part's ToString is empty, so "Road
                ' 1" plus null gives "Road 1".
                If Not IsDBNull(_PatientDt.Rows(0)("PTC_LOADD1")) And Not IsDBNull(_PatientDt.Rows(0)("PTC_LOADD2")) Then
                    _FileData = _FileData.Replace("[Address1]", _PatientDt.Rows(0)("PTC_LOADD1").ToString + "," + _PatientDt.Rows(0)("PTC_LOADD2").ToString)

                Else
                    _FileData = _FileData.Replace("[Address1]", _PatientDt.Rows(0)("PTC_LOADD1").ToString + _PatientDt.Rows(0)("PTC_LOADD2").ToString)

                End If
                If Not IsDBNull(_PatientDt.Rows(0)("PTC_LOADD3")) And Not IsDBNull(_PatientDt.Rows(0)("PTC_LOADD4")) Then
                    _FileData = _FileData.Replace("[Address2]", _PatientDt.Rows(0)("PTC_LOADD3").ToString + "," + _PatientDt.Rows(0)("PTC_LOADD4").ToString)

                Else
                    _FileData = _FileData.Replace("[Address2]", _PatientDt.Rows(0)("PTC_LOADD3").ToString + _PatientDt.Rows(0)("PTC_LOADD4").ToString)

                End If
                ' PTC_SEX goes through GetGender, so any code other than M, F or T prints "Other".
                _FileData = _FileData.Replace("[Sex]", GetGender(_PatientDt.Rows(0)("PTC_SEX")))

                _FileData = _FileData.Replace("[Age]", _PatientDt.Rows(0)("PtAge").ToString)

                If IsDBNull(_PatientDt.Rows(0)("PTD_DOB")) Then
                    strDateOfBirth = ""
                Else
                    ' DOB is cast to Date and formatted dd/MM/yyyy with the invariant culture, so
                    ' the output does not depend on the server's regional settings.
                    strDateOfBirth = CType(_PatientDt.Rows(0)("PTD_DOB"), Date).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
                _FileData = _FileData.Replace("[DOB]", strDateOfBirth)

                _FileData = _FileData.Replace("[Email]", _PatientDt.Rows(0)("PTC_EMAIL").ToString)
                _FileData = _FileData.Replace("[Mobile]", _PatientDt.Rows(0)("PTC_MOBILE").ToString)


            Else
                _FileData = _FileData.Replace("[PatientID]", "")
                _FileData = _FileData.Replace("[PatientName]", "")
                _FileData = _FileData.Replace("[Address1]", "")
                _FileData = _FileData.Replace("[Address2]", "")
                ' With no patient row the form offers blank Male/Female checkboxes to tick by
                ' hand. [CurDate] is replaced only in the branch that found a patient.
                _FileData = _FileData.Replace("[Sex]", "Male <input  type='checkbox' />  Female <input  type='checkbox' />   ")
                _FileData = _FileData.Replace("[Age]", "")
                _FileData = _FileData.Replace("[DOB]", "")
                _FileData = _FileData.Replace("[Email]", "")
                _FileData = _FileData.Replace("[Mobile]", "")

            End If
        End If

        _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))

        _FileData = _FileData.Replace("[FormName]", "Patient Feed Back Form")

        Return True

    End Function
    ''' <summary>
    ''' Left empty so that the base Page check is skipped. That check throws when a server control
    ''' is rendered outside a runat=server form, as happens when RenderControl writes a grid into a
    ''' string.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub
    ''' <summary>
    ''' Creates a GridView column bound to strData with the given header, format string and
    ''' visibility. Header and cells share the same horizontal alignment. strFormat is a composite
    ''' format such as "{0:N2}" applied to the bound value.
    ''' </summary>
    Private Function CreateBoundField(ByVal strData As String, ByVal strHeader As String, ByVal strFormat As String, ByVal Align As HorizontalAlign, ByVal boolVisible As Boolean) As BoundField

        Dim boundField As New BoundField
        boundField.DataField = strData
        boundField.HeaderText = strHeader
        boundField.DataFormatString = strFormat

        boundField.ItemStyle.HorizontalAlign = Align
        boundField.HeaderStyle.HorizontalAlign = Align
        boundField.Visible = boolVisible

        Return boundField
    End Function
    ''' <summary>
    ''' Prints pre-approval requests between fdate and tdate for the given status, insurer and TPA
    ''' into InsurancePrint.htm. The output has a heading with the range, the print date, the
    ''' printing user's name and a ten-column table. Unlike the other builders, its catch also runs
    ''' a client ShowError script after logging.
    ''' </summary>
    Private Sub INS_PREAPPROVAL(ByVal tdate As String, ByVal fdate As String, ByVal status As String, ByVal insurance As String, ByVal tpa As String)
        Dim fdte As Date
        Dim tdte As Date
        Dim _Dt As New DataTable
        Dim _InsuranceBll As New InsuranceBLL
        Dim _GenFunction As New GenFunction
        Dim strSetPath As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim PrintDoc As String = ""
        Dim k As Integer
        Try

            strSetPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strSetPath + "InsurancePrint.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()

            _genFun.HospitalInformation(PrintDoc, "")
            ' Both dates are parsed as dd/MM/yyyy, and the heading reprints them as dd/MMM/yyyy
            ' with the month abbreviated by name.
            _GenFunction.ConvertToDate(fdate, fdte, "dd/MM/yyyy")
            _GenFunction.ConvertToDate(tdate, tdte, "dd/MM/yyyy")

            PrintDoc = PrintDoc.Replace("[Heading]", "Pre Approval Request Lists from  " + Format(fdte, "dd/MMM/yyyy") + " To " + Format(tdte, "dd/MMM/yyyy"))
            PrintDoc = PrintDoc.Replace("[CurDate]", System.DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim _userprofilebll As New UserProfileBLL
            Dim _userdt As DataTable
            _userdt = _userprofilebll.GetDatatable("")

            ' The display name is found by filtering all users on the session UserCode. (0)
            ' requires a match, so an unknown or missing code raises IndexOutOfRangeException,
            ' which lands in the catch.
            Dim EnterBy As Object = _userdt.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            PrintDoc = PrintDoc.Replace("[EnterBy]", EnterBy)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            _Dt = _InsuranceBll.GetPreapprovalRequestList(fdte, tdte, status, insurance, tpa, "")
            sb.AppendLine("<div id='DivDashBoardOP' class='' style='margin-top: 4%;width: 98%;height: auto;'' >")
            sb.AppendLine("   	<div id='DivOutPatListPending'  style='overflow: hidden;height: auto;'  >")
            sb.AppendLine(" <table  id='TblPreApprovalList' width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable'  >")
            sb.AppendLine("    <thead>")
            sb.AppendLine("       <tr>")
            sb.AppendLine("           <th>Sl#</th>")
            sb.AppendLine("           <th>Patient No.</th>")
            sb.AppendLine("           <th>Patient Name</th>")
            sb.AppendLine("           <th>TPA</th>")
            sb.AppendLine("           <th>Insurance</th>")
            sb.AppendLine("           <th>Policy</th>")
            sb.AppendLine("           <th>Policy/Card No.</th>")
            sb.AppendLine("           <th>Requested Date</th>")
            sb.AppendLine("           <th>Requested Amount</th>")
            sb.AppendLine("           <th>Status</th>")
            sb.AppendLine("       </tr>")
            sb.AppendLine("    </thead>")
            sb.AppendLine("    <tbody>")
            If _Dt.Rows.Count > 0 Then
                For k = 0 To _Dt.Rows.Count - 1
                    ' Rows whose exstatus is exactly "Extended" get a light-yellow background;
                    ' every other row uses the default style.
                    If _Dt.Rows(k)("exstatus").ToString = "Extended" Then
                        sb.AppendLine("       <tr style='background-color:lightyellow;'>")
                    Else
                        sb.AppendLine("       <tr>")
                    End If

                    sb.AppendLine("           <td>" + CType(k + 1, String) + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("patientno").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("patientname").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("tpa").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("insurance").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("PolicyName").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("PolicyNo").ToString + "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("ReqDate").ToString + " </td>")
                    ' The requested amount is shown right-aligned with two decimals through Val
                    ' and #0.00, so unreadable text prints "0.00".
                    sb.AppendLine("           <td style='text-align:right;padding-right: 6%;' >" & Format(Val(_Dt.Rows(k)("PreReqAmt").ToString), "#0.00") & "</td>")
                    sb.AppendLine("           <td>" + _Dt.Rows(k)("status").ToString + "</td>")
                    sb.AppendLine("       </tr>")
                Next
            Else
                ' The empty-state cell spans all ten header columns.
                sb.AppendLine("       <tr>")
                sb.AppendLine("           <td colspan='10' style='text-align:center' > No Pre Approval Request To Display.</td>")
                sb.AppendLine("       </tr>")
            End If
            sb.AppendLine("    </tbody>")
            sb.AppendLine(" </table>")
            sb.AppendLine("</div>")
            sb.AppendLine("</div>")
            PrintDoc = PrintDoc.Replace("[Report]", sb.ToString)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            PrintAreaDiv.InnerHtml = PrintDoc
            PrintAreaDiv.Visible = True
        Catch ex As Exception

            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
              " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' This is the only builder that reports a failure to the user, through a client
            ' ShowError call registered by GenFunction.RunScript.
            _GenFunction.RunScript(Me, "ShowError('Error','Something Wrong Happens ')", True)


        End Try

    End Sub
    ''' <summary>
    ''' Prints procedure requests for a date range into InsurancePrint.htm. For each request from
    ''' GetProcedureRequests it fetches the procedure lines filtered by Status. A request with lines
    ''' gets one block: the first row carries the request columns and a status derived from
    ''' INC_CLOSE, and further rows list the remaining procedures under blank request cells.
    ''' Exceptions are logged only.
    ''' </summary>
    Private Sub INS_PSRequestPRO(ByVal fromDate As String, ByVal todate As String, Optional ByVal Status As String = "All", Optional ByVal TPA As String = "", Optional ByVal Insurance As String = "", Optional ByVal ppage As String = "", Optional ByVal ptno As String = "")
        Dim _GenFunction As New GenFunction
        Dim _HospitalSettingsDto As HospitalSettingsDto
        Dim _InsuranceBLL As New InsuranceBLL
        Dim _OutPatientBLL As New OutPatientBLL
        Dim _AppointmentBLL As New AppointmentBLL
        Dim _Dt As New DataTable
        Dim fromdte As Date
        Dim Todte As Date
        Dim _ReferenceBll As ReferenceBLL
        Dim sb As New StringBuilder
        Dim _SettingsBLL As SettingsBLL
        Dim _DoctorBLL As DoctorBLL
        Dim _InvestigationBLL As InvestigationBLL
        Dim strSetPath As String = ""

        Dim CurrentDate As Date = Date.Today
        Dim PrintDoc As String = ""
        Dim SetBanner As String = ""
        Dim Temp As String = ""
        Dim i As New Integer
        _SettingsBLL = New SettingsBLL
        _HospitalSettingsDto = New HospitalSettingsDto
        _ReferenceBll = New ReferenceBLL
        _InvestigationBLL = New InvestigationBLL
        _DoctorBLL = New DoctorBLL
        Dim FilePath As String = ""
        Try
            Dim _Dt01 As New DataTable
            Dim _Dt02 As New DataTable
            Dim _Dt03 As New DataTable
            Dim strStatus As String = ""
            Dim strValue As String = ""
            ' An empty or unparsable fromDate becomes today. An empty or unparsable todate copies
            ' fromdte, giving a one-day range, so fromDate "" with todate "x" resolves both to
            ' today.
            If fromDate = "" Then
                fromdte = Date.Today
            ElseIf Not _GenFunction.ConvertToDate(fromDate, fromdte, "dd/MM/yyyy") Then
                fromdte = Date.Today
            End If
            If todate = "" Then
                Todte = fromdte
            ElseIf Not _GenFunction.ConvertToDate(todate, Todte, "dd/MM/yyyy") Then
                Todte = fromdte
            End If
            ' Insurance may arrive as Nothing from Request("Insurance") and is normalised to ""
            ' before being passed on.
            If Insurance Is Nothing Then
                Insurance = ""
            End If
            strSetPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strSetPath + "InsurancePrint.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()

            _GenFunction.HospitalInformation(PrintDoc, "")
            PrintDoc = PrintDoc.Replace("[Heading]", "Procedure Request Lists from  " + Format(fromdte, "dd/MMM/yyyy") + " To " + Format(Todte, "dd/MMM/yyyy"))
            PrintDoc = PrintDoc.Replace("[CurDate]", System.DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim _userprofilebll As New UserProfileBLL
            Dim _userdt As DataTable
            _userdt = _userprofilebll.GetDatatable("")

            Dim EnterBy As Object = _userdt.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            PrintDoc = PrintDoc.Replace("[EnterBy]", EnterBy)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            Dim j As New Integer
            j = 0
            ' All requests in the range come from this one call. The Status argument is applied
            ' below, per request, when its procedure lines are fetched.
            _Dt01 = _InsuranceBLL.GetProcedureRequests(fromdte, Todte, "ALL", "Insprereq", TPA, Insurance, ptno, "", "ALL")


            sb.AppendLine("<div id='DivDashBoardOP' class='LGShadow' style='margin-top: 4%;width: 100%;height:auto;' >")

            sb.AppendLine("   	<div id='DivOutPatListPending' style='height:auto;'>")
            sb.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable' id='tblOpWaiting'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("      <tr>")
            sb.AppendLine("        <th style='width:5%;text-align:center'>#</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Policy No.</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Patient ID</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Patient Name</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>TPA</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Insurance</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Requested Date</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Status</th>")
            sb.AppendLine("        <th style='width:10%;padding-right: 2%;'>Procedure</th>")
            sb.AppendLine("        <th style='width:5%;'>Qty</th>")
            sb.AppendLine("        <th style='width:5%;'>Rate</th>")
            sb.AppendLine("        <th style='width:10%;  padding-right: 2%;'>Discount</th>")
            sb.AppendLine("        <th style='width:10%;  padding-right: 2%;'>NetAmount</th>")
            sb.AppendLine("        <th style='width:10%;'>Proc.Status</th>")
            sb.AppendLine("        <th style='width:10%;'>Appr/Rej Date</th>")
            sb.AppendLine("        <th style='width:10%;'>Appr Code</th>")
            sb.AppendLine("      </tr>")
            sb.AppendLine("    </thead>")

            sb.AppendLine("    <tbody>")


            If _Dt01.Rows.Count > 0 Then

                For i = 0 To _Dt01.Rows.Count - 1
                    ' A request whose procedure lookup returns no rows is skipped entirely. j
                    ' increments only for printed requests, so serials stay contiguous: printing
                    ' requests one and three shows serials 1 and 2.
                    _Dt = _InsuranceBLL.GetProcedureDetails_pro(_Dt01.Rows(i)("INC_SLNO").ToString, Status, "N")
                    If _Dt.Rows.Count > 0 Then
                        j = j + 1
                        sb.AppendLine("      <tr>")
                        sb.AppendLine("      <td style='width:5%;text-align:left'>" + CType(j, String) + "</td>")
                        sb.AppendLine("      <td style='width:10%;'>" + _Dt01.Rows(i)("INS_POLICYNO").ToString + "</td>")
                        sb.AppendLine("      <td style='width:10%;'>" + _Dt01.Rows(i)("PatientNo").ToString + "</td>")
                        sb.AppendLine("      <td style='width:10%;'>" + _Dt01.Rows(i)("PTC_PTNAME").ToString + "</td>")
                        sb.AppendLine("      <td style='width:5%;'>" + _Dt01.Rows(i)("TPA_NAME").ToString + "</td>")
                        sb.AppendLine("      <td style='width:10%;'>" + _Dt01.Rows(i)("INC_DESC").ToString + "</td>")
                        sb.AppendLine("      <td style='width:10%;'> " + _Dt01.Rows(i)("INS_DATE").ToString + "</td>")
                        ' The three flags are redeclared with = 0 on every pass, so each request
                        ' starts at zero. INS_MARK "Y" sets Apprv, "N" sets Rejct and "R" sets
                        ' Pnd; any other mark sets nothing.
                        Dim Apprv As Integer = 0
                        Dim Rejct As Integer = 0
                        Dim Pnd As Integer = 0
                        ' INC_CLOSE chooses the status cell. N prints Not Sent; S and Y derive the
                        ' status from procedure marks; R prints Rejected; Q/D are external and I/E
                        ' internal query asked/replied; W is external query submitted. Null reads
                        ' as "" and, like any unlisted code, appends no status cell.
                        If IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "N" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Not Sent </td>")

                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "S" Then

                            _Dt02 = _InsuranceBLL.GetProcedureDetails(IIf(IsDBNull(_Dt01.Rows(i)("INC_SLNO")), "", _Dt01.Rows(i)("INC_SLNO")), "Y,N,R", "N")
                            For l = 0 To _Dt02.Rows.Count - 1
                                strValue = IIf(IsDBNull(_Dt02.Rows(l)("INS_MARK")), "", _Dt02.Rows(l)("INS_MARK").ToString)
                                If strValue = "Y" Then
                                    Apprv = 1
                                ElseIf strValue = "N" Then
                                    Rejct = 1
                                ElseIf strValue = "R" Then
                                    Pnd = 1

                                End If

                            Next
                            ' And binds tighter than Or, so this reads (A and Rj and P) or (A and
                            ' Rj and not P): any approval together with a rejection flag gives
                            ' Partialy Approved. Traces: marks Y,R give Completed(R); R only gives
                            ' Completed(R); Y only gives Completed(F); N,R give Partialy Rejected;
                            ' N only or no marks give Sent.
                            If Apprv = 1 And Rejct = 1 And Pnd = 1 Or Apprv = 1 And Rejct = 1 And Pnd = 0 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partialy Approved/Pending/Rejected'> Partialy Approved </td>")
                            ElseIf Apprv = 1 And Rejct = 0 And Pnd = 1 Or Apprv = 0 And Rejct = 0 And Pnd = 1 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partially Approved&PartiallyRejected or fully Rejected'> Completed(R) </td>")
                            ElseIf Apprv = 1 And Rejct = 0 And Pnd = 0 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Fully Approved'> Completed(F) </td>")
                            ElseIf Apprv = 0 And Rejct = 1 And Pnd = 1 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partialy Pending/Rejected'> Partialy Rejected </td>")
                            Else
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Sent'> Sent </td>")

                            End If
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "Y" Then
                            ' Same derivation as the S branch. The previous _Dt02 rows are cleared
                            ' before the new lookup result is assigned.
                            _Dt02.Clear()
                            _Dt02 = _InsuranceBLL.GetProcedureDetails(IIf(IsDBNull(_Dt01.Rows(i)("INC_SLNO")), "", _Dt01.Rows(i)("INC_SLNO")), "Y,N,R", "N")
                            For l = 0 To _Dt02.Rows.Count - 1
                                strValue = IIf(IsDBNull(_Dt02.Rows(l)("INS_MARK")), "", _Dt02.Rows(l)("INS_MARK").ToString)
                                If strValue = "Y" Then
                                    Apprv = 1
                                ElseIf strValue = "N" Then
                                    Rejct = 1
                                ElseIf strValue = "R" Then
                                    Pnd = 1

                                End If

                            Next
                            If Apprv = 1 And Rejct = 1 And Pnd = 1 Or Apprv = 1 And Rejct = 1 And Pnd = 0 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partialy Approved/Pending/Rejected'> Partialy Approved </td>")
                            ElseIf Apprv = 1 And Rejct = 0 And Pnd = 1 Or Apprv = 0 And Rejct = 0 And Pnd = 1 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partially Approved&PartiallyRejected or fully Rejected'> Completed(R) </td>")
                            ElseIf Apprv = 1 And Rejct = 0 And Pnd = 0 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Fully Approved'> Completed(F) </td>")
                            ElseIf Apprv = 0 And Rejct = 1 And Pnd = 1 Then
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Partialy Pending/Rejected'> Partialy Rejected </td>")
                            Else
                                sb.AppendLine("<td style='width:10%;text-align:left;' title='Sent'> Sent </td>")

                            End If

                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "R" Then
                            sb.AppendLine("<td style='width:10%;text-align:left;'> Rejected </td>")
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "Q" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Ext. Query Asked </td>")
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "D" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Ext. Query Replied </td>")
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "I" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Int. Query Asked </td>")
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "E" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Int. Query Replied </td>")
                        ElseIf IIf(IsDBNull(_Dt01.Rows(i)("INC_CLOSE")), "", _Dt01.Rows(i)("INC_CLOSE")) = "W" Then

                            sb.AppendLine("<td style='width:10%;text-align:left;'> Ext. Query Submitted </td>")


                        End If

                        ' The first procedure continues the request row. Each later one closes
                        ' that row and opens a new one with eight blank cells for serial, policy,
                        ' patient ID, name, TPA, insurance, date and status, so its cells line up
                        ' under the procedure headers. Eight request cells plus eight procedure
                        ' cells match the 16 header columns and the colspan below.
                        For k = 0 To _Dt.Rows.Count - 1
                            If k = 0 Then
                            Else
                                sb.AppendLine("      </tr>")
                                sb.AppendLine("      <tr>")
                                sb.AppendLine("      <td style='width:5%;text-align:left'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                                sb.AppendLine("      <td style='width:5%;'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                                sb.AppendLine("      <td style='width:10%;'></td>")
                            End If

                            sb.AppendLine("      <td style='width:15%;white-space:initial'>" + _Dt.Rows(k)("PDC_DESC").ToString + "</td>")
                            sb.AppendLine("      <td style='width:10%;'>" + _Dt.Rows(k)("PRN_QTY").ToString + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:right; padding-right: 2%;'>" + Format(Val(_Dt.Rows(k)("SCN_OPRATE").ToString), "#0.00") + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:right; padding-right: 2%;'>" + Format(Val(_Dt.Rows(k)("SCN_DISCOUNTPER").ToString), "#0.00") + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:right; padding-right: 2%;'>" + Format(Val(_Dt.Rows(k)("NetAmnt").ToString), "#0.00") + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:right; padding-right: 2%;'>" + _Dt.Rows(k)("Status").ToString + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:left; padding-right: 2%;'>" + _Dt.Rows(k)("INS_APPDATE").ToString + "</td>")
                            sb.AppendLine("      <td style='width:10%;text-align:left; padding-right: 2%;'>" + _Dt.Rows(k)("approvalcode").ToString + "</td>")
                        Next
                        sb.AppendLine("      </tr>")
                    End If

                Next

            Else
                sb.AppendLine("      <tr>")
                ' Shown only when the range has no requests at all. If requests exist but every
                ' one is skipped, the table body is left empty.
                sb.AppendLine("      <td colspan='16' style='text-align:center;'> No procedure Requests</td>")
                sb.AppendLine("      </tr>")
            End If

            sb.AppendLine("    </tbody>")
            sb.AppendLine("</table>")
            sb.AppendLine("</div>")
            sb.AppendLine("</div>")

            PrintDoc = PrintDoc.Replace("[Report]", sb.ToString)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            PrintAreaDiv.InnerHtml = PrintDoc
            PrintAreaDiv.Visible = True
        Catch ex As Exception

            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Prints the query conversation for a request into QueryPrintout.htm. Header fields come from
    ''' GetInsurancePreRequest when Page is "Prereq" and from the e-authorization details otherwise.
    ''' Messages from GetQueryData are grouped under date headings, with asked and replied messages
    ''' aligned left and right and marked by role badges, followed by a badge legend.
    ''' </summary>
    Public Sub QueryLog(ByVal Inc_slno As String, ByVal Visitslno As String, ByVal DoCode As String, ByVal Query_flag As String, ByVal Page As String)
        Dim _GenFunction As New GenFunction
        Dim _InsuranceBLL As New InsuranceBLL
        Dim _Eauth As New InsEauthDetails
        Dim _Dt As New DataTable
        Dim _Dt1 As New DataTable
        Dim PrintDoc As String = ""
        Dim Sb As New StringBuilder
        Try
            Dim strPath As String = ""
            strPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "QueryPrintout.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()
            _GenFunction.HospitalInformation(PrintDoc, "")
            ' In the Prereq branch only the patient, insurer, TPA and user tags are filled; tags
            ' handled by the other branch, such as [MemberID], are not replaced here.
            If Page = "Prereq" Then
                _Dt1 = _InsuranceBLL.GetInsurancePreRequest(Inc_slno)
                If _Dt1 IsNot Nothing AndAlso _Dt1.Rows.Count > 0 Then
                    PrintDoc = PrintDoc.Replace("[PatientID]", IIf(IsDBNull(_Dt1.Rows(0)("PatientNo")), "", _Dt1.Rows(0)("PatientNo")))
                    PrintDoc = PrintDoc.Replace("[PatientName]", IIf(IsDBNull(_Dt1.Rows(0)("PatientName")), "", _Dt1.Rows(0)("PatientName")))
                    PrintDoc = PrintDoc.Replace("[Insurance]", IIf(IsDBNull(_Dt1.Rows(0)("INSDESC")), "", _Dt1.Rows(0)("INSDESC")))
                    PrintDoc = PrintDoc.Replace("[TPA]", IIf(IsDBNull(_Dt1.Rows(0)("TPAName")), "", _Dt1.Rows(0)("TPAName")))
                    PrintDoc = PrintDoc.Replace("[User]", Session("UserName"))
                End If
            Else
                _Eauth = _InsuranceBLL.GetEauthDetails(Visitslno, Inc_slno, DoCode)
                PrintDoc = PrintDoc.Replace("[PatientID]", IIf(_Eauth.Ptno = "", "", _Eauth.Ptno))
                PrintDoc = PrintDoc.Replace("[PatientName]", IIf(_Eauth.PatientName = "", "", _Eauth.PatientName))
                PrintDoc = PrintDoc.Replace("[MemberID]", IIf(_Eauth.MemberID = "", "", _Eauth.MemberID))
                PrintDoc = PrintDoc.Replace("[EmiratesID]", IIf(_Eauth.EmiratesID = "", "", _Eauth.EmiratesID))
                PrintDoc = PrintDoc.Replace("[AuthRefNo]", IIf(_Eauth.IDPayer = "", "", _Eauth.IDPayer))
                PrintDoc = PrintDoc.Replace("[RequestedDate]", IIf(_Eauth.ReqDate = "", "", _Eauth.ReqDate))
                PrintDoc = PrintDoc.Replace("[Comments]", IIf(_Eauth.Comments = "", "", _Eauth.Comments))
                PrintDoc = PrintDoc.Replace("[User]", Session("UserName"))

                PrintDoc = PrintDoc.Replace("[EncounterType]", IIf(_Eauth.EncounterType = "", "", _Eauth.EncounterType))
                _Dt = _InsuranceBLL.GetInsuranceDetailsByProcedureId(Inc_slno, "", "")
                If _Dt IsNot Nothing AndAlso _Dt.Rows.Count > 0 Then
                    PrintDoc = PrintDoc.Replace("[Insurance]", IIf(IsDBNull(_Dt.Rows(0)("INC_DESC")), "", StrConv(_Dt.Rows(0)("INC_DESC"), vbProperCase)))
                    PrintDoc = PrintDoc.Replace("[TPA]", IIf(IsDBNull(_Dt.Rows(0)("TPA_NAME")), "", StrConv(_Dt.Rows(0)("TPA_NAME").ToString, vbProperCase)))
                End If
            End If


            ' The data call reads Inc_slno and Type straight from the request and trims them, so
            ' both must be present. The Query_flag passed in from Ex is forwarded as the third
            ' argument.
            _Dt = _InsuranceBLL.GetQueryData(Request("Inc_slno").Trim, Request("Type").Trim, Query_flag)
            Dim strData As String
            If Not IsNothing(_Dt) AndAlso _Dt.Rows.Count > 0 Then
                strData = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable' style='width:100%;height:auto;colour:black; border:none;padding:7px;'>"
                ' QueryDate tracks the date of the last heading written, starting from the first
                ' row's QDATE.
                Dim QueryDate As Object = IIf(IsDBNull(_Dt.Rows(0)("QDATE")), "", _Dt.Rows(0)("QDATE"))
                Dim i As Integer
                For i = 0 To _Dt.Rows.Count - 1
                    Dim strType As String = ""
                    If Query_flag = "I" Then
                        strType = "Internal Query - "
                    ElseIf Query_flag = "E" Then
                        strType = "External Query - "
                    End If


                    ' The first row always gets a heading with the Internal/External label. Later
                    ' rows get an unlabelled heading only when their QDATE differs from the last
                    ' heading's date, so dates d1, d1, d2 produce headings before the first and
                    ' third messages.
                    If i = 0 Then
                        strData = strData + "<tr><td  class='HeadDt' colspan='1' align='center'><strong>" & strType
                        strData = strData & IIf(IsDBNull(_Dt.Rows(i)("QDATE")), "", _Dt.Rows(i)("QDATE"))
                        strData = strData + "</strong></td></tr>"
                    ElseIf QueryDate <> IIf(IsDBNull(_Dt.Rows(i)("QDATE")), "", _Dt.Rows(i)("QDATE")) Then
                        strData = strData + "<tr><td  class='HeadDt' colspan='1' align='center'><strong>"
                        strData = strData & IIf(IsDBNull(_Dt.Rows(i)("QDATE")), "", _Dt.Rows(i)("QDATE"))
                        strData = strData + "</strong></td></tr>"
                        QueryDate = IIf(IsDBNull(_Dt.Rows(i)("QDATE")), "", _Dt.Rows(i)("QDATE"))
                    End If


                    If _Dt.Rows(i)("TYPE") = "ASK" Then
                        strData = strData + "<tr>"
                        strData = strData + "<td align='left' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"


                        strData = strData + "<div class='UserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                        ' Any IQC_QUERYTYPE other than "I" adds the external-query icon next to
                        ' the badge.
                        If _Dt.Rows(i)("IQC_QUERYTYPE") <> "I" Then
                            strData = strData + "<img class='UserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                        End If
                        strData = strData & "<i><strong>&nbsp;&nbsp;" & IIf(IsDBNull(_Dt.Rows(i)("USC_NAME")), "", _Dt.Rows(i)("USC_NAME")) & "&nbsp;Asked ></strong></i><br>"
                        strData = strData & "<div><i><strong>" & IIf(IsDBNull(_Dt.Rows(i)("QDATETIME")), "", Format(_Dt.Rows(i)("QDATETIME"), "hh:mm:ss tt")) & "</strong></i></div>"

                        ' The query text is HTML-encoded both in the tooltip and in the body, so
                        ' markup typed into a query shows as plain text.
                        strData = strData & "<div class='Query' title='" & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("USC_NAME")), "", _Dt.Rows(i)("USC_NAME"))) & "&nbsp;Asked :&nbsp;" & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("QUERY")), "", _Dt.Rows(i)("QUERY"))) & "' >"
                        strData = strData & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("QUERY")), "", _Dt.Rows(i)("QUERY")))
                        strData = strData + "</div>"
                        strData = strData + "</td>"
                        strData = strData + "</tr>"
                    ElseIf _Dt.Rows(i)("TYPE") = "REP" Then
                        strData = strData + "<tr>"
                        strData = strData + "<td align='right' style='padding:3px;align=left;white-space:pre-line;width: 100px; max-width: 100px;word-break: break-word; overflow: hidden; text-overflow: ellipsis;' >"

                        strData = strData & "<i><strong> < " & IIf(IsDBNull(_Dt.Rows(i)("USC_NAME")), "", _Dt.Rows(i)("USC_NAME")) & "&nbsp;Replied </strong></i>"
                        If _Dt.Rows(i)("IQC_QUERYASKTO") = "D" Then
                            strData = strData + "<div class='RUserType' title='Doctor' style='background:red  !important'>D</div>"
                        ElseIf _Dt.Rows(i)("IQC_QUERYASKTO") = "N" Then
                            strData = strData + "<div class='RUserType' title='Nurse' style='background:green !important'>N</div>"
                        Else
                            strData = strData + "<div class='RUserType' title='Insurance' style='background:yellow;color:black; !important'>I</div>"
                        End If
                        If _Dt.Rows(i)("IQC_QUERYTYPE") <> "I" Then
                            strData = strData + "<img class='RUserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'>"
                        End If
                        strData = strData & "<br><div><i><strong>" & IIf(IsDBNull(_Dt.Rows(i)("QDATETIME")), "", Format(_Dt.Rows(i)("QDATETIME"), "hh:mm:ss tt")) & "</strong></i></div>"

                        strData = strData & "<div class='RQuery' title='" & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("USC_NAME")), "", _Dt.Rows(i)("USC_NAME"))) & "&nbsp;Replied :&nbsp;" & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("QUERY")), "", _Dt.Rows(i)("QUERY"))) & "' >"
                        strData = strData & Server.HtmlEncode(IIf(IsDBNull(_Dt.Rows(i)("QUERY")), "", _Dt.Rows(i)("QUERY")))
                        strData = strData + "</div>"
                        strData = strData + "</td>"
                        strData = strData + "</tr>"
                    End If


                Next

                ' The legend row after the messages explains the external-query icon and the I, D
                ' and N badges.
                strData = strData + "<tr><td  align='left'>"
                strData = strData + "<img class='UserType' title='External Query' style='width: 15px;' src='../img/Priority03.png' tooltip='External Query'><span class='UserTypeText' >Ext. Query</span>"
                strData = strData + "<span class='UserType' title='Insurance' style='background:yellow;color:black; !important'>I</span><span class='UserTypeText' >Insurance</span>"
                strData = strData + "<span class='UserType' title='Doctor' style='background:red !important'>D</span><span class='UserTypeText' >Doctor</span>"
                strData = strData + "<span class='UserType' title='Nurse' style='background:green !important'>N</span><span class='UserTypeText' >Nurse</span>"
                strData = strData + "</td></tr></table>"

            Else
                strData = "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable'  ><tr><td>No Data Found.</td></tr></table>"
            End If
            PrintDoc = PrintDoc.Replace("[Details]", strData)

            PrintDoc = PrintDoc.Replace("[PrintDate]", _GenFunction.GetDateString(DateTime.Now, "dd/MM/yyyy"))
            PrintAreaDiv.InnerHtml = PrintDoc
            PrintAreaDiv.Visible = True

        Catch ex As Exception
            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' Prints the enclosure checklist for one bill. It prepares the InsurancePrint.htm header and
    ''' reads module, serial, patient, insurer, TPA, bill details and check number from the request.
    ''' It then loads either the resubmission list or the sorted checklist and appends a patient
    ''' summary table and one row per checklist item after the template markup.
    ''' </summary>
    Public Sub GenerateChecklist()
        Dim _Dt As New DataTable
        Dim PrintDoc As String
        Dim Sb As New StringBuilder
        Sb.Append("")

        Try
            Dim _InsuranceBLL As New InsuranceBLL


            Dim strPath As String = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strPath + "InsurancePrint.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()

            _genFun.HospitalInformation(PrintDoc, "")

            PrintDoc = PrintDoc.Replace("[Heading]", "")
            PrintDoc = PrintDoc.Replace("[CurDate]", DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim _userprofilebll As New UserProfileBLL
            Dim _userdt As DataTable
            _userdt = _userprofilebll.GetDatatable("")

            Dim EnterBy As Object = _userdt.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            PrintDoc = PrintDoc.Replace("[EnterBy]", EnterBy)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            PrintDoc = PrintDoc.Replace("[Report]", "")
            ' Every request value here is trimmed directly, so each parameter must be present;
            ' otherwise a NullReferenceException ends in the catch.
            Dim type As String = Request("Module").Trim
            Dim inoutnum As String = Request("SlNo").Trim
            Dim patientNo As String = Request("Ptno").Trim
            Dim insCode As String = Request("InsCode").Trim
            Dim tpaCode As String = Request("TPCode").Trim
            Dim details As String = Request("details").Trim
            Dim checkno As String = Request("checkno").Trim
            ' details is split on "?" into bill number, amount and credit amount, so "B12?500?400"
            ' gives arr(0)="B12", arr(1)="500" and arr(2)="400". Fewer than three parts raise
            ' IndexOutOfRangeException when the patient summary is written.
            Dim arr() As String = details.Split("?"c)

            ' A checkno of exactly "True" selects the regular sorted checklist. Any other value is
            ' passed as the check number to GetCheckListResubmission.
            If checkno <> "True" Then
                _Dt = _InsuranceBLL.GetCheckListResubmission(type, inoutnum, checkno, "", "Y")
            Else
                _Dt = _InsuranceBLL.GetCheckList(type, inoutnum, "sort", "Y")
            End If

            Dim CheckListPrint As String = Nothing
            If Not IsNothing(_Dt) AndAlso _Dt.Rows.Count > 0 Then
                ' The checklist HTML is appended after the whole processed template string, so it
                ' follows the template's own markup.
                CheckListPrint = PrintDoc
                CheckListPrint = CheckListPrint & "<table  style='margin-top:-10px;line-height:24px;color:navy;text-align:left;float:Left;color: #187DDB;background-color: white;padding: 15px;width:95%;'>"
                CheckListPrint = CheckListPrint & "<tr><td colspan='3' style='text-align: center;color: black;font-size: large;'> <b>CHECKLIST FOR ENCLOSURES</b></td><tr>"
                Dim _PatientDt As DataTable = _InsuranceBLL.GetInsuranceDetailsForCheckList(patientNo.Trim, insCode.Trim, tpaCode.Trim)

                If Not IsNothing(_PatientDt) AndAlso _PatientDt.Rows.Count > 0 Then

                    If Not IsDBNull(_PatientDt.Rows(0)("pname")) Then
                        CheckListPrint = CheckListPrint & "<td style='width:20%'>Patient Name  </td><td style='width:20%'>:&nbsp;<b> " & _PatientDt.Rows(0)("pname") & "</b></td>"
                    End If
                    ' Patient ID, bill number and amounts come from the request and are
                    ' HTML-encoded. Names from the insurance lookup are inserted as stored.
                    CheckListPrint = CheckListPrint & "<td style='width:15%'>Patient ID </td><td style='width:50%'>:&nbsp;<b>" & Server.HtmlEncode(patientNo) & "</b></td></tr>"
                    CheckListPrint = CheckListPrint & "<tr><td style='width:20%'>Bill #  </td><td style='width:20%'>:&nbsp;<b> " & Server.HtmlEncode(arr(0)) & "</b></td></tr>"
                    CheckListPrint = CheckListPrint & "<tr><td style='width:20%'>Amount  </td><td style='width:20%'>:&nbsp;<b> " & Server.HtmlEncode(arr(1)) & "</b></td>"
                    CheckListPrint = CheckListPrint & "<td style='width:10%'>Credit Amount </td><td style='width:15%'>:&nbsp;<b> " & Server.HtmlEncode(arr(2)) & "</b></td></tr>"

                    If Not IsDBNull(_PatientDt.Rows(0)("iname")) Then
                        CheckListPrint = CheckListPrint & "<tr><td style='width:20%'>Company Name  </td><td style='width:&nbsp;50%'>:<b> " & _PatientDt.Rows(0)("iname") & "</b></td>"
                    End If

                    If Not IsDBNull(_PatientDt.Rows(0)("tname")) Then
                        CheckListPrint = CheckListPrint & "<tr><tdstyle='width:20%'>TPA Name </td><td style='width:35%'>:&nbsp; <b> " & _PatientDt.Rows(0)("tname") & "</b></td></tr>"
                    End If
                End If
                CheckListPrint = CheckListPrint & "</table>"
                CheckListPrint = CheckListPrint & "<table id='tblIssItem' class='mdl_rigt_cntnt_table CommonTable' style='width:100%;height:auto;colour:black; border:none;padding:7px;'>"
                CheckListPrint = CheckListPrint & "<tr><td style='width: 200px;font-weight: bold;padding-left: 12px;'>Checklist</td><td style='width: 35px;font-weight: bold;'>Enclosed</td><td style='500px'>Remarks</td></tr>"
            End If

            ' chk numbers the item labels, giving the classes label1, label2 and so on.
            Dim chk As Integer = 0

            ' When the checklist is empty, CheckListPrint is still Nothing. The print area then
            ' receives only the no-checklist row and the closing table tag, without the template
            ' header.
            If _Dt.Rows.Count > 0 Then

                For Each dr As DataRow In _Dt.Rows
                    chk = chk + 1
                    Sb.AppendLine("<tr style='background-color:white;'>")
                    Sb.AppendLine("<td >")
                    ' Doubled quotes stored in the item name become single quotes, so "Doctor''s
                    ' note" shows as "Doctor's note". The same text is also used as the label id.
                    Sb.AppendLine("<div style='width: 235px'><span style='margin-top:10px;'><label class='label" & chk & "' style='margin-left:10px;' id='" + dr("INSCL_ITEMNAME").ToString.Replace("''", "'") + "'>" + dr("INSCL_ITEMNAME").ToString.Replace("''", "'") + "</label></span></div>")
                    Sb.AppendLine("</td>")
                    ' Status is compared with the lowercase text "true"; any other value prints
                    ' No.
                    If dr("Status") = "true" Then
                        Sb.AppendLine("<td>Yes</td>")
                    Else
                        Sb.AppendLine("<td>No</td>")
                    End If
                    Sb.AppendLine("<td style='vertical-align: initial;' >")
                    If Not IsDBNull(dr("remark")) Then
                        ' A remark div is written only when the remark is non-null, so items
                        ' without remarks leave the third cell empty.
                        Sb.AppendLine("<div class='rmksDiv' style='width: auto;height:50%;'> " + dr("remark").ToString + "</div>")
                    End If
                    Sb.AppendLine("</td>")
                    Sb.AppendLine("</tr>")

                Next
            Else
                Sb.AppendLine("<tr>")
                Sb.AppendLine("<td colspan='2'>")
                Sb.AppendLine("<br /><div style='width: 68%;' class='cssNoContent'>No Checklists found .</div>")
                Sb.AppendLine("</td>")
                Sb.AppendLine("</tr>")
            End If
            Sb.AppendLine("</table>")
            CheckListPrint = CheckListPrint & Sb.ToString
            PrintAreaDiv.InnerHtml = CheckListPrint
            PrintAreaDiv.Visible = True

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
                  " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Prints a patient's previous bills for a date range and bill type into InsurancePrint.htm.
    ''' The output is a fifteen-column table with amounts formatted to the hospital decimal count
    ''' set in Page_Load. Exceptions are logged only.
    ''' </summary>
    Private Sub INS_PrevBill(ByVal fdate As String, ByVal tdate As String, ByVal PtNo As String, ByVal Type As String)
        Dim _GenFunction As New GenFunction
        Dim _InsuranceBll As New InsuranceBLL
        Dim _Dt As New DataTable
        Dim sb As New System.Text.StringBuilder
        Dim strSetPath As String = ""

        Dim PrintDoc As String = ""
        Dim ToDate As Date, FromDate As Date
        Dim k As Integer
        Try

            strSetPath = Server.MapPath("~") & "\Insurance\html\"
            Dim htmlFRead As StreamReader
            Dim htmlfile As New FileInfo(strSetPath + "InsurancePrint.htm")
            htmlFRead = htmlfile.OpenText()
            PrintDoc = Server.HtmlDecode(htmlFRead.ReadToEnd())
            htmlFRead.Close()
            _genFun.HospitalInformation(PrintDoc, "")
            _GenFunction.ConvertToDate(fdate, FromDate, "dd/MM/yyyy")
            _GenFunction.ConvertToDate(tdate, ToDate, "dd/MM/yyyy")
            ' The heading reprints both parsed dates as dd/MM/yyyy through GetDateString.
            PrintDoc = PrintDoc.Replace("[Heading]", "Previous Bill from  " & _genFun.GetDateString(FromDate, "dd/MM/yyyy") & " To " & _genFun.GetDateString(ToDate, "dd/MM/yyyy"))
            PrintDoc = PrintDoc.Replace("[CurDate]", System.DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            Dim _userprofilebll As New UserProfileBLL
            Dim _userdt As DataTable
            _userdt = _userprofilebll.GetDatatable("")

            Dim EnterBy As Object = _userdt.Select("[UserCode]='" & Session("UserCode") & "'")(0)("UserName")
            PrintDoc = PrintDoc.Replace("[EnterBy]", EnterBy)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            _Dt = _InsuranceBll.GetPreviousBill(PtNo, Type, FromDate, ToDate, "")
            If _Dt.Rows.Count > 0 Then
                sb.AppendLine("<div id='DivOutPatListPending' style='height: 523px' > ")
                sb.AppendLine("<table  id='tblPrevBill' width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable'  >")

                sb.AppendLine("   <tr>")
                sb.AppendLine("     <th>Sl#</th>")
                sb.AppendLine("     <th>Patient ID</th>")
                sb.AppendLine("     <th>Patient Name</th>")
                sb.AppendLine("     <th>Module</th>")
                sb.AppendLine("     <th>Bill #</th>")
                sb.AppendLine("     <th>Bill Date</th>")
                sb.AppendLine("     <th>Doctor</th>")
                sb.AppendLine("     <th>Customer</th>")
                sb.AppendLine("     <th>Insurance</th>")
                sb.AppendLine("     <th style='text-align:right;'>Gross</th>")
                sb.AppendLine("     <th style='text-align:right;'>Discount</th>")
                sb.AppendLine("     <th style='text-align:right;'>Credit</th>")
                sb.AppendLine("     <th style='text-align:right;'>Patient<br>Payable</th>")
                sb.AppendLine("     <th style='text-align:right;'>Due</br>Amount</th>")
                sb.AppendLine("     <th style='text-align:right;'>Recieved</br>Amount</th>")
                sb.AppendLine("    </tr>")
                sb.AppendLine("  <tbody>")
                For k = 0 To _Dt.Rows.Count - 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td>" + CType(k + 1, String) + "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("PT_NO")), "", _Dt.Rows(k)("PT_NO").ToString) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("PTC_PTNAME")), "", StrConv(_Dt.Rows(k)("PTC_PTNAME").ToString, vbProperCase)) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("MODULES")), "", StrConv(_Dt.Rows(k)("MODULES").ToString, vbProperCase)) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("OP_NO")), "", _Dt.Rows(k)("OP_NO").ToString) & "</td>")
                    ' The bill date passes through ToString and CDate, so the text is parsed with
                    ' the current culture before being reformatted as dd/MM/yyyy.
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("OPD_DATE")), "", _genFun.GetDateString(CDate(_Dt.Rows(k)("OPD_DATE").ToString), "dd/MM/yyyy")) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("DOC_NAME")), "", StrConv(_Dt.Rows(k)("DOC_NAME").ToString, vbProperCase)) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("CUC_NAME")), "", StrConv(_Dt.Rows(k)("CUC_NAME").ToString, vbProperCase)) & "</td>")
                    sb.AppendLine("<td>" & IIf(IsDBNull(_Dt.Rows(k)("INC_DESC")), "", StrConv(_Dt.Rows(k)("INC_DESC").ToString, vbProperCase)) & "</td>")
                    ' FormatNumber uses decimalCount digits, so with 3 the gross 1234.5 prints as
                    ' 1,234.500 where the culture groups thousands with commas. Null amounts print
                    ' blank, and Val turns unreadable text into 0.
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("OPN_GROSS")), "", FormatNumber(Val(_Dt.Rows(k)("OPN_GROSS").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("OPN_DISCOUNT")), "", FormatNumber(Val(_Dt.Rows(k)("OPN_DISCOUNT").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("CREDIT")), "", FormatNumber(Val(_Dt.Rows(k)("CREDIT").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("RPN_PTPAYABLE")), "", FormatNumber(Val(_Dt.Rows(k)("RPN_PTPAYABLE").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("DUEAMT")), "", FormatNumber(Val(_Dt.Rows(k)("DUEAMT").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'>" & IIf(IsDBNull(_Dt.Rows(k)("RECEIVE")), "", FormatNumber(Val(_Dt.Rows(k)("RECEIVE").ToString), decimalCount)) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("    </tbody>")
                sb.AppendLine(" </table>")
                sb.AppendLine("</div>")

            Else
                ' With no bills, the report slot holds a single No Data Found table.
                sb.AppendLine("<div><table><tr><td>No Data Found.</td></tr></table></div>")
            End If

            PrintDoc = PrintDoc.Replace("[Report]", sb.ToString)
            PrintDoc = PrintDoc.Replace("[SubHead]", "")
            PrintAreaDiv.InnerHtml = PrintDoc
            PrintAreaDiv.Visible = True


        Catch ex As Exception

            _GenFunction.AddToLogFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().Name & _
               " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try

    End Sub

    ''' <summary>
    ''' Maps a one-letter code to its label. M, F and T have their own labels, while O and every
    ''' other value, including an empty string, return "Other".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function


End Class
