''' <summary>
''' Seeds two procedure requests with their lines and two pre-approval requests. It then checks the
''' procedure-request list and the pre-approval list, with each of their filters, through signed-in
''' page requests. ProcedureList fixes the date range and Status=All, so each procedure test only
''' adds one filter. Request 31 has one approved and one rejected line, and request 32 has one
''' pending line. Pre-approval 41 is extended and 42 is not, which drives the highlight check.
''' </summary>
Public Class ListReportTests
    Shared Sub New()
        ' The net amounts come out as 1 × 1000 less 10% = 900, 2 × 500 = 1000 and 1 × 700 = 700.
        Site.Exec("INSERT OR REPLACE INTO INS_PROCREQ (INC_SLNO, PT_NO, INC_CODE, TPA_CODE, INS_POLICYNO, INS_DATE, INC_CLOSE) VALUES (31, 'P1', 'I1', 'T1', 'POL-31', '2031-01-10', 'S'), (32, 'P2', 'I2', 'T2', 'POL-32', '2031-01-11', 'N');" &
                  "DELETE FROM INS_PROCDET WHERE INC_SLNO IN (31, 32);" &
                  "INSERT INTO INS_PROCDET (INC_SLNO, PDC_CODE, PRN_QTY, SCN_OPRATE, SCN_DISCOUNTPER, INS_MARK, INS_APPROVALCODE) VALUES (31, 'PR1', 1, 1000, 10, 'Y', 'APP-31'), (31, 'PR2', 2, 500, 0, 'R', NULL), (32, 'PR2', 1, 700, 0, 'N', NULL);" &
                  "INSERT OR REPLACE INTO INS_PREREQ VALUES (41, 'P1', 'I1', 'T1', 'Gold', 'CARD-41', '2032-02-05', 2500, 'Pending', 'Y'), (42, 'P2', 'I2', 'T2', 'Silver', 'CARD-42', '2032-02-06', 800, 'Approved', 'N')")
    End Sub

    Private Shared Function ProcedureList(ByVal Filter As String) As String
        ' AllOrEmpty turns Status=All into '', so every line of each request is listed.
        Return Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=P&FDate=01/01/2031&TDate=31/01/2031&Status=All" & Filter).Text
    End Function

    <Fact>
    Public Sub ProcedureRequestListShowsRequestsLinesAndDerivedStatus()
        Dim Text = ProcedureList("")
        ' INC_CLOSE "S" on request 31 and "N" on request 32 are expected to show as Completed(R)
        ' and Not Sent.
        Assert.Contains("POL-31 P1 RAVI KUMAR NEXTCARE AXA GULF 10/01/2031 Completed(R) MRI BRAIN 1 1000.00 10.00 900.00 Approved", Text)
        Assert.Contains("CT CHEST 2 500.00 0.00 1000.00 Rejected", Text)
        Assert.Contains("POL-32 P2 SARA ALI MEDNET DAMAN 11/01/2031 Not Sent CT CHEST 1 700.00 0.00 700.00 Pending", Text)
        Assert.Contains("Printed By : Asha Nair", Text)

        Text = ProcedureList("&TPA=T1")
        Assert.Contains("POL-31", Text)
        Assert.DoesNotContain("POL-32", Text)
    End Sub

    <Fact>
    Public Sub ProcedureRequestListFiltersByInsurancePatientAndLineStatus()
        Dim Text = ProcedureList("&Insurance=I2")
        Assert.Contains("POL-32", Text)
        Assert.DoesNotContain("POL-31", Text)

        Text = ProcedureList("&ptno=P1")
        Assert.Contains("POL-31", Text)
        Assert.DoesNotContain("POL-32", Text)

        ' Status=Y keeps only approved lines. Request 32 has no approved line, so it is not listed
        ' at all.
        Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=P&FDate=01/01/2031&TDate=31/01/2031&Status=Y").Text
        Assert.Contains("MRI BRAIN", Text)
        Assert.DoesNotContain("CT CHEST", Text)
        Assert.DoesNotContain("POL-32", Text)
    End Sub

    <Fact>
    Public Sub PreApprovalListShowsRequestsInRangeWithExtendedHighlighted()
        Dim Page = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PA&Fdate=01/02/2032&Tdate=28/02/2032&Status=All")
        Assert.Contains("1 P1 RAVI KUMAR NEXTCARE AXA GULF Gold CARD-41 05/02/2032 2500.00 Pending", Page.Text)
        Assert.Contains("2 P2 SARA ALI MEDNET DAMAN Silver CARD-42 06/02/2032 800.00 Approved", Page.Text)
        ' Only the extended request 41 gets the light-yellow row style.
        Assert.Matches("lightyellow;'>\s*<td>1</td>\s*<td>P1</td>", Page.Html)
        Assert.DoesNotMatch("lightyellow;'>\s*<td>2</td>", Page.Html)

        ' Status is left out, which AllOrEmpty reads as every status. The range contains no
        ' request.
        Assert.Contains("No Pre Approval Request To Display.", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PA&Fdate=01/03/2032&Tdate=31/03/2032").Text)
    End Sub

    ''' <summary>
    ''' Each case gives one filter, the card number it must show and the one it must hide.
    ''' </summary>
    <Theory>
    <InlineData("&Status=Approved", "CARD-42", "CARD-41")>
    <InlineData("&InsCmpny=I1", "CARD-41", "CARD-42")>
    <InlineData("&tpa=T2", "CARD-42", "CARD-41")>
    Public Sub PreApprovalListFilters(ByVal Filter As String, ByVal Shown As String, ByVal Hidden As String)
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PA&Fdate=01/02/2032&Tdate=28/02/2032" & Filter).Text
        Assert.Contains(Shown, Text)
        Assert.DoesNotContain(Hidden, Text)
    End Sub
End Class
