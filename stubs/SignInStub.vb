' STAND-IN for the larger program's sign-in, which is not part of this project.
' SignIn.axd?UserCode=...&ReturnUrl=... looks the user up through UserProfileBLL, puts UserCode, UserName and the
' hospital's code (HoCode) into the session and redirects to ReturnUrl; an empty or unknown code is refused (403)
' and nothing is put into the session. Without a code it shows a small form asking for one.
Imports System.Web
Imports System.Web.SessionState
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Public Class SignInStub
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim UserCode As String = If(context.Request("UserCode"), "").Trim
        Dim ReturnUrl As String = If(context.Request("ReturnUrl"), "")
        If Not ReturnUrl.StartsWith("/") OrElse ReturnUrl.StartsWith("//") Then ReturnUrl = "~/InsPrintPreview.aspx"
        Dim _UserDt As DataTable = New UserProfileBLL().GetDatatable(UserCode)
        If UserCode <> "" AndAlso _UserDt.Rows.Count = 1 Then
            context.Session("UserCode") = _UserDt.Rows(0)("UserCode").ToString
            context.Session("UserName") = _UserDt.Rows(0)("UserName").ToString
            context.Session("HoCode") = New HospitalBLL().Retrieve(New Criteria)(0).HospitalCode
            context.Response.Redirect(ReturnUrl, False)
            Return
        End If
        If context.Request("UserCode") IsNot Nothing Then context.Response.StatusCode = 403
        context.Response.ContentType = "text/html"
        context.Response.Write("<html><body><form method='get'>" & If(context.Response.StatusCode = 403, "<p>Unknown user.</p>", "") &
            "User code: <input name='UserCode' /><input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(ReturnUrl) & "' /> <input type='submit' value='Sign in' /></form></body></html>")
    End Sub

End Class
