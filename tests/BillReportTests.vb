''' <summary>
''' Seeds three bills for one patient, one reimbursement requisition with two items, and a bill
''' checklist. Each test then fetches InsPrintPreview.aspx pages as a signed-in user and checks the
''' rendered text. The shared constructor runs once before the first test. INSERT OR REPLACE, plus
''' DELETE before each plain INSERT, keeps the seed repeatable against the same database. The tests
''' cover the requisition print, the enclosure checklist for a submission and a resubmission, and
''' the previous-bill list with its module filter and empty message.
''' </summary>
Public Class BillReportTests
    Shared Sub New()
        ' OP-73 is dated outside the month the previous-bill test queries, so it must not appear.
        ' The checklist has items 1 and 2 under resubmission 0 but only item 2 under resubmission
        ' 1.
        Site.Exec("INSERT OR REPLACE INTO BILL (OPC_MODULE, OP_NO, HOC_CODE, PT_NO, OPD_DATE, DOC_CODE, CUC_CODE, INC_CODE, OPN_GROSS, OPN_DISCOUNT, OPN_CREDIT, RPN_PTPAYABLE, OPN_RECEIVED) VALUES" &
                  " ('OP', 'OP-71', 'H1', 'P1', '2035-05-01', 'D1', 'C1', 'I1', 1234.5, 34.5, 1000, 200, 50), ('IP', 'IP-72', 'H1', 'P1', '2035-05-20', 'D1', 'C2', 'I2', 2000, 0, 1500, 500, 500), ('OP', 'OP-73', 'H1', 'P1', '2035-07-01', 'D1', 'C1', 'I1', 10, 0, 0, 10, 10);" &
                  "INSERT OR REPLACE INTO INS_REIMB VALUES ('RI-71', 'OP', 'OP-71', '2035-05-03', '2035-05-04', '2035-05-30', 'U1');" &
                  "DELETE FROM INS_REIMBITEM WHERE RI_NO = 'RI-71'; INSERT INTO INS_REIMBITEM VALUES ('RI-71', 1), ('RI-71', 2);" &
                  "DELETE FROM INS_BILLCHECKLIST WHERE OP_NO = 'OP-71';" &
                  "INSERT INTO INS_BILLCHECKLIST VALUES ('OP', 'OP-71', 0, 1, 'true', 'signed by patient'), ('OP', 'OP-71', 0, 2, 'false', NULL), ('OP', 'OP-71', 1, 2, 'true', 'sent later')")
    End Sub

    <Fact>
    Public Sub RequisitionShowsTheBillPatientAndItsItems()
        ' The date range is given as dd/MM/yyyy and contains the requisition date, so both items
        ' are listed.
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=ReI&ptno=P1&billno=OP-71&billtype=OP&dis=&dismode=&frmdate=01/05/2035&todte=31/05/2035&recdte=&duedte=").Text
        Assert.Contains("City Hospital 1 Main St Dubai Phone : 04-5550000 Email : info@city.test Reimbursement Requisition", Text)
        Assert.Contains("Patient ID : P1 Patient Name : RAVI KUMAR Customer : Emirates Airline Bill # : Op-71 Bill Date : 01/05/2035 Doctor : Dr John Smith", Text)
        Assert.Contains("Requisition # : Ri-71 Requisition Date : 03/05/2035 Received Date : 04/05/2035 Return Date : 30/05/2035", Text)
        Assert.Contains("1 Claim Form 2 Discharge Summary Printed By : Asha Nair", Text)

        ' IP-72 has no requisition, so the inner joins return no rows. The second request names
        ' the right bill, but its range misses the requisition date.
        Assert.Contains("Item Details Not Found.", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=ReI&ptno=P1&billno=IP-72&billtype=IP").Text)
        Assert.Contains("Item Details Not Found.", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=ReI&ptno=P1&billno=OP-71&billtype=OP&frmdate=01/06/2035&todte=30/06/2035").Text)
    End Sub

    <Fact>
    Public Sub ChecklistShowsEachItemEnclosedOrNotForASubmissionAndAResubmission()
        ' details carries the bill number, amount and credit amount separated by "?". The
        ' assertions show them as Bill #, Amount and Credit Amount.
        Const Url As String = "/InsPrintPreview.aspx?Mode=CLPrint&Module=OP&SlNo=OP-71&Ptno=P1&InsCode=I1&TPCode=T1&details=OP-71?1234.5?1000&checkno="
        ' The first-submission entries (resubmission 0) are expected here, with item 1 enclosed
        ' and item 2 not.
        Dim Text = Site.Browser.SignedIn().Get(Url & "True").Text
        Assert.Contains("CHECKLIST FOR ENCLOSURES Patient Name : RAVI KUMAR Patient ID : P1 Bill # : OP-71 Amount : 1234.5 Credit Amount : 1000 Company Name : AXA GULF TPA Name : NEXTCARE", Text)
        Assert.Contains("Claim form Yes signed by patient Discharge summary No", Text)

        Text = Site.Browser.SignedIn().Get(Url & "1").Text
        Assert.Contains("Discharge summary Yes sent later", Text)
        ' Resubmission 1 holds only item 2, so item 1's name must be absent.
        Assert.DoesNotContain("Claim form", Text)
    End Sub

    <Fact>
    Public Sub PreviousBillsShowEachBillInRangeAtTheHospitalsDecimals()
        ' An empty Type lists all modules. Amounts show three decimal places, as the test name
        ' ties to the hospital's decimals.
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PrevBill&FDate=01/05/2035&TDate=31/05/2035&PtNo=P1&Type=").Text
        Assert.Contains("Previous Bill from 01/05/2035 To 31/05/2035", Text)
        ' The amounts are gross, discount, credit, patient payable, due (200 − 50 = 150) and
        ' received.
        Assert.Contains("1 P1 Ravi Kumar Op OP-71 01/05/2035 Dr John Smith Emirates Airline Axa Gulf 1,234.500 34.500 1,000.000 200.000 150.000 50.000", Text)
        ' This bill is fully paid: 500 − 500 gives 0.000 due.
        Assert.Contains("2 P1 Ravi Kumar Ip IP-72 20/05/2035 Dr John Smith Adnoc Daman 2,000.000 0.000 1,500.000 500.000 0.000 500.000", Text)
        Assert.DoesNotContain("OP-73", Text)

        Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PrevBill&FDate=01/05/2035&TDate=31/05/2035&PtNo=P1&Type=IP").Text
        Assert.Contains("IP-72", Text)
        Assert.DoesNotContain("OP-71", Text)

        ' P2 has no bills in the range, so only the empty message shows.
        Assert.Contains("No Data Found.", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PrevBill&FDate=01/05/2035&TDate=31/05/2035&PtNo=P2&Type=").Text)
    End Sub
End Class
