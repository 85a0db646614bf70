Imports System.IO

''' <summary>
''' Covers claim-batch cover letters and reminder letters. Each seeded batch sets a different party,
''' so each addressee fallback is reached.
''' </summary>
Public Class LetterTests
    Shared Sub New()
        ' B61 has a TPA, B62 only an insurance company and B63 only a customer. OP-69 is in batch
        ' B61 but at hospital H2, so a letter for H1 must leave it out.
        Site.Exec("INSERT OR REPLACE INTO INS_ECLAIMSUB VALUES ('B61', '2034-04-01', 'T1', 'I1', 'C1'), ('B62', '2034-04-01', NULL, 'I2', 'C2'), ('B63', '2034-04-01', NULL, NULL, 'C2');" &
                  "INSERT OR REPLACE INTO BILL (OPC_MODULE, OP_NO, HOC_CODE, PT_NO, IP_NO, OPD_DATE, CUC_CODE, OPC_POCODE, OPN_GROSS, OPN_DISCOUNT, OPN_CREDIT, RPN_PTPAYABLE, INN_SUBNO) VALUES" &
                  " ('OP', 'OP-61', 'H1', 'P1', NULL, '2034-03-01', 'C1', 'UH-61', 1000, 100, 800, 100, 'B61'), ('IP', 'IP-61', 'H1', 'P2', 'IPN-61', '2034-03-02', 'C2', 'UH-62', 2000, 0, 1500, 500, 'B61')," &
                  " ('OP', 'OP-62', 'H1', 'P1', NULL, '2034-03-03', 'C2', NULL, 300, 0, 300, 0, 'B62'), ('OP', 'OP-63', 'H1', 'P2', NULL, '2034-03-04', 'C2', NULL, 400, 0, 400, 0, 'B63'), ('OP', 'OP-69', 'H2', 'P2', NULL, '2034-03-04', 'C1', NULL, 999, 0, 999, 0, 'B61')")
    End Sub

    <Fact>
    Public Sub CoverLetterIsAddressedToTheTpaAndListsTheBatchsBillsWithTheirTotal()
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?BatchNo=B61").Text
        Assert.Contains("Claim No : B61", Text)
        Assert.Contains("TO CLAIM DEPARTMENT NEXTCARE PO BOX 1,DUBAI", Text)
        Assert.Contains("I.P.D Claim For Credit Bills : NEXTCARE", Text)
        ' The first amount is net, gross less discount (1000 − 100 = 900), followed by patient
        ' payable and credit.
        Assert.Contains("1 P1 Ravi Kumar UH-61 OP-61 01/03/2034 900.00 100.00 800.00", Text)
        ' An inpatient bill shows its IP number before the patient number.
        Assert.Contains("2 IPN-61/ P2 Sara Ali UH-62 IP-61 02/03/2034 2000.00 500.00 1500.00", Text)
        Assert.DoesNotContain("OP-69", Text)
        ' The total adds the net amounts: 900 + 2000 = 2900.
        Assert.Contains("Total Bill Amount : 2900", Text)
        Assert.Contains("Yours Sincerely, City Hospital 1 Main St, Dubai Phone : 04-5550000 Email : info@city.test", Text)
    End Sub

    <Fact>
    Public Sub CoverLetterFallsBackToTheInsuranceThenTheCustomerAndCanListOneCustomersBills()
        ' Without a TPA the letter is addressed to the insurance company, and without either it
        ' goes to the customer.
        Assert.Contains("TO CLAIM DEPARTMENT DAMAN TOWER 2,ABU DHABI", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?BatchNo=B62").Text)
        Assert.Contains("TO CLAIM DEPARTMENT ADNOC", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?BatchNo=B63").Text)

        ' custcode narrows the list to C2's bills, so only IP-61 with its net 2000 remains.
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?BatchNo=B61&custcode=C2").Text
        Assert.Contains("IP-61", Text)
        Assert.DoesNotContain("OP-61", Text)
        Assert.Contains("Total Bill Amount : 2000", Text)
    End Sub

    <Fact>
    Public Sub ReminderLetterShowsItsReportFolderTextAndTheBills()
        ' The file name is built to match SSessionid s61 and Sno 1 in the request below.
        File.WriteAllText(Path.Combine(Site.Folder, "ReportFolder", "s61ReminderLetter1.txt"), "Our bills are still unpaid.")
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Mode=R&BatchNo=B61&Sno=1&SSessionid=s61&Showtable=Y").Text
        Assert.Contains("TO CLAIM DEPARTMENT NEXTCARE", Text)
        Assert.Contains("UH-61 OP-61", Text)
        Assert.Contains("UH-62 IP-61", Text)
        Assert.Contains("Our bills are still unpaid.", Text)
        Assert.Contains("Yours Sincerely, City Hospital", Text)

        ' Showtable=N keeps the letter text but leaves out the bill table.
        Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Mode=R&BatchNo=B61&Sno=1&SSessionid=s61&Showtable=N").Text
        Assert.Contains("Our bills are still unpaid.", Text)
        Assert.DoesNotContain("OP-61", Text)
    End Sub
End Class
