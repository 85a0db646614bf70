''' <summary>
''' Walks one browser through the sign-in redirect. Refused user codes leave it signed out, and a
''' known code sends it back to the page it first asked for, which then prints for that user.
''' </summary>
Public Class SignInTests
    <Fact>
    Public Sub PageSendsVisitorToSignInUntilSignedIn()
        Dim B As New Site.Browser
        Dim First = B.Get("/InsPrintPreview.aspx?Page=PrevBill")
        Assert.Equal(302, First.Status)
        Assert.StartsWith("/SignIn.axd?ReturnUrl=", First.Location)

        Assert.Equal(403, B.Get("/SignIn.axd?UserCode=NOBODY&ReturnUrl=%2FInsPrintPreview.aspx").Status)
        Assert.Equal(403, B.Get("/SignIn.axd?UserCode=&ReturnUrl=%2FInsPrintPreview.aspx").Status)
        ' It is still redirected, so a refused sign-in sets no cookie.
        Assert.Equal(302, B.Get("/InsPrintPreview.aspx?Page=PrevBill").Status)

        ' The user code goes in ahead of the existing ReturnUrl.
        Dim SignIn = B.Get(First.Location.Replace("?", "?UserCode=U1&"))
        Assert.Equal(302, SignIn.Status)
        Assert.Equal("/InsPrintPreview.aspx?Page=PrevBill", SignIn.Location)
        Dim Page = B.Get(SignIn.Location)
        Assert.Equal(200, Page.Status)
        Assert.Contains("id=""PrintAreaDiv""", Page.Html)
        Assert.Contains("Previous Bill from", Page.Text)
        Assert.Contains("Printed By : Asha Nair", Page.Text)
    End Sub
End Class
