Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    Public Class GenFunction

        ' Sends a visitor who has not signed in to the sign-in page, and ends the response.
        Public Sub CheckSession()
            Dim _Context As HttpContext = HttpContext.Current
            If _Context.Session("UserCode") Is Nothing Then
                ' Passing True ends the response here, so code after a CheckSession call runs only
                ' for signed-in users. The raw URL is encoded so it survives as one query value
                ' for the return trip.
                _Context.Response.Redirect("~/SignIn.axd?ReturnUrl=" & HttpUtility.UrlEncode(_Context.Request.RawUrl), True)
            End If
        End Sub

        ' Fills the hospital header placeholders of a template from the hospital's row.
        Public Function HospitalInformation(ByRef FileData As String, ByVal Options As String) As Boolean
            ' Uses the first hospital row, with the address already joined by ", ". Replace swaps
            ' every occurrence of each placeholder and leaves other bracketed text as it is.
            Dim _HospitalDto As HospitalDto = New HospitalBLL().Retrieve(New Criteria)(0)
            FileData = FileData.Replace("[HospitalName]", _HospitalDto.HospitalName)
            FileData = FileData.Replace("[HospitalAddress]", _HospitalDto.HospitalAddress)
            FileData = FileData.Replace("[HospitalPhone]", _HospitalDto.HospitalPhone)
            FileData = FileData.Replace("[HospitalEmail]", _HospitalDto.HospitalEmail)
            Return True
        End Function

        Public Function ConvertToDate(ByVal DateText As String, ByRef Value As Date, ByVal DateFormat As String) As Boolean
            ' Only text that matches DateFormat exactly under the invariant culture parses. On
            ' failure it returns False and Value becomes Date.MinValue, which InsuranceBLL's
            ' DateOrNull turns into "no date range".
            Return Date.TryParseExact(DateText, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Value)
        End Function

        Public Function GetDateString(ByVal Value As Date, ByVal DateFormat As String) As String
            ' With the invariant culture, "/" in a format such as "dd/MM/yyyy" always prints as
            ' "/", whatever the server culture.
            Return Value.ToString(DateFormat, CultureInfo.InvariantCulture)
        End Function

        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal Module1 As String, ByVal Module2 As String)
            ' Appends a line with a sortable 24-hour timestamp, then the full exception text. ex
            ' must not be Nothing, since its ToString is called.
            File.AppendAllText(HttpContext.Current.Server.MapPath("~/App_Data/Error.log"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & Environment.NewLine & ex.ToString() & Environment.NewLine)
        End Sub

        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
            ' The key joins the current second with a Rnd value, so two blocks registered in the
            ' same second get different keys. addScriptTag True wraps Script in script tags.
            ScriptManager.RegisterClientScriptBlock(Page, Page.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") + CType(Rnd(1500), String), Script, addScriptTag)
        End Sub

    End Class

End Namespace
