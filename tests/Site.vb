Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The site that tests/run started (SITE_URL, serving the folder SITE_DIR), its database, and a browser that keeps its cookies.
Public Class Site
    ''' <summary>
    ''' Every request URL is this value followed by the path and query.
    ''' </summary>
    Public Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("SITE_URL")
    Public Shared ReadOnly Folder As String = Environment.GetEnvironmentVariable("SITE_DIR")

    ''' <summary>
    ''' Seeds the shared rows. It runs before the first use of any Site member, so it runs ahead of
    ''' the PrintoutTests rows that refer to these codes.
    ''' </summary>
    Shared Sub New()
        Exec("INSERT OR REPLACE INTO HOSPITAL VALUES ('H1', 'City Hospital', '1 Main St', 'Dubai', NULL, NULL, '04-5550000', 'info@city.test', 3);" &
             "INSERT OR REPLACE INTO USERS VALUES ('U1', 'Asha Nair');" &
             "INSERT OR REPLACE INTO PATIENT (PT_NO, PTC_PTNAME, PTC_EMIRATESID) VALUES ('P1', 'RAVI KUMAR', '784-1'), ('P2', 'SARA ALI', '784-2');" &
             "INSERT OR REPLACE INTO TPA VALUES ('T1', 'NEXTCARE', 'PO Box 1', NULL, 'Dubai'), ('T2', 'MEDNET', 'PO Box 2', NULL, 'Sharjah');" &
             "INSERT OR REPLACE INTO INSCOMPANY VALUES ('I1', 'AXA GULF', 'Tower 1', 'Dubai'), ('I2', 'DAMAN', 'Tower 2', 'Abu Dhabi');" &
             "INSERT OR REPLACE INTO CUSTOMER VALUES ('C1', 'EMIRATES AIRLINE'), ('C2', 'ADNOC');" &
             "INSERT OR REPLACE INTO DOCTOR VALUES ('D1', 'DR JOHN SMITH');" &
             "INSERT OR REPLACE INTO PROCEDURES VALUES ('PR1', 'MRI BRAIN', 'MRI01', '70551'), ('PR2', 'CT CHEST', 'CT02', '71250');" &
             "INSERT OR REPLACE INTO ICD VALUES ('R51', 'Headache'), ('J45', 'Asthma');" &
             "INSERT OR REPLACE INTO INS_CHECKLISTITEM VALUES (1, 'Claim form'), (2, 'Discharge summary')")
    End Sub

    Public Shared Sub Exec(ByVal Sql As String)
        ' Each call opens its own connection to the database file inside the site folder, which is
        ' the one the page reads. Callers pack several semicolon-separated statements into one
        ' string.
        Using Con As New SqliteConnection("Data Source=" & Path.Combine(Folder, "App_Data", "Insurance.db"))
            Con.Open()
            Using Cmd As New SqliteCommand(Sql, Con)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Class Response
        Public Status As Integer
        Public Location As String
        Public Html As String
        ' The print area's text, tags dropped and white space folded.
        Public ReadOnly Property Text As String
            Get
                ' IndexOf gives -1 when the print area is missing, and Math.Max turns that into 0
                ' so the whole page is used.
                Dim Area As String = Html.Substring(Math.Max(0, Html.IndexOf("id=""PrintAreaDiv""")))
                ' Tags become spaces before decoding, so neighbouring cells stay apart and decoded
                ' angle brackets are not taken for tags. Each white-space run, &nbsp; included,
                ' folds to one space so tests can match across cells.
                Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(Area, "<[^>]*>", " ")), "\s+", " ")
            End Get
        End Property
    End Class

    Public Class Browser
        ''' <summary>
        ''' Every Get shares this container, so the sign-in cookie is sent on later requests.
        ''' </summary>
        Private ReadOnly Cookies As New CookieContainer

        Public Function [Get](ByVal PathAndQuery As String) As Response
            Dim Request As HttpWebRequest = CType(WebRequest.Create(Url & PathAndQuery), HttpWebRequest)
            Request.CookieContainer = Cookies
            ' Redirects are returned rather than followed, so tests can check the 302 and its
            ' Location.
            Request.AllowAutoRedirect = False
            Dim Web As HttpWebResponse
            Try
                Web = CType(Request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                Web = CType(ex.Response, HttpWebResponse)
            End Try
            Using Reader As New StreamReader(Web.GetResponseStream())
                Dim Result As New Response With {.Status = CInt(Web.StatusCode), .Location = Web.Headers("Location"), .Html = Reader.ReadToEnd()}
                Web.Close()
                Return Result
            End Using
        End Function

        ' A browser signed in through the sign-in stand-in.
        Public Shared Function SignedIn() As Browser
            Dim B As New Browser
            ' Signs in as U1, whose name prints as Printed By; a 302 means the code was accepted.
            Assert.Equal(302, B.Get("/SignIn.axd?UserCode=U1&ReturnUrl=%2F").Status)
            Return B
        End Function
    End Class
End Class
