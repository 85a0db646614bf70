''' <summary>
''' Checks the insurance print preview against fixed rows: an authorization request with procedure
''' lines, diagnoses and queries, a request with no queries, and a pre-approval request. Each test
''' fetches the page signed in and searches either the folded print-area text or the raw HTML.
''' Calling Site.Exec first runs Site's shared constructor, so the patients, insurers and codes
''' these rows refer to already exist.
''' </summary>
Public Class PrintoutTests
    Shared Sub New()
        ' Parent rows are replaced and detail rows are deleted before insertion, so reruns on the
        ' same database file keep one copy of each. Clearing the queries for request 52 is what
        ' makes it print No Data Found.
        Site.Exec("INSERT OR REPLACE INTO INS_PROCREQ VALUES (51, 'P1', 'I1', 'T1', 'POL-51', 'MEM-51', 'AUTH-51', '2033-03-10', 'urgent', 'Outpatient', 'S'), (52, 'P2', 'I2', 'T2', 'POL-52', NULL, NULL, '2033-03-11', NULL, 'Inpatient', 'N');" &
                  "DELETE FROM INS_PROCDET WHERE INC_SLNO = 51; DELETE FROM INS_DIAGNOSIS WHERE INC_SLNO = 51; DELETE FROM INS_QUERY WHERE INC_SLNO IN (51, 52, 53);" &
                  "INSERT INTO INS_PROCDET VALUES (51, 'PR1', 1, 1000, 10, 'Y', 'APP-51', '2033-03-12', 'covered'), (51, 'PR2', 2, 500, 0, 'R', NULL, '2033-03-12', 'not covered'), (51, 'PR2', 1, 300, 0, 'N', NULL, NULL, NULL);" &
                  "INSERT INTO INS_DIAGNOSIS VALUES (51, 'Principal', 'R51'), (51, 'Secondary', 'J45');" &
                  "INSERT INTO INS_QUERY (INC_SLNO, IQC_TYPE, IQC_QUERYTYPE, IQC_QUERYASKTO, USC_CODE, IQD_DATETIME, IQC_QUERY) VALUES (51, 'ASK', 'E', 'I', 'U1', '2033-03-10 09:15:00', 'Send the MRI report')," &
                  " (51, 'REP', 'E', 'I', 'U1', '2033-03-10 11:30:00', 'Report attached'), (51, 'REP', 'E', 'I', 'U1', '2033-03-10 11:45:00', 'The patient''s X-ray too'), (51, 'ASK', 'E', 'I', 'U1', '2033-03-11 08:00:00', 'Any update'), (51, 'ASK', 'E', 'I', 'U1', '2033-03-11 08:30:00', 'And the patient''s bill'), (51, 'ASK', 'I', 'D', 'U1', '2033-03-11 10:00:00', 'Internal question'), (53, 'ASK', 'I', 'D', 'U1', '2033-03-12 10:00:00', 'Pre-approval question');" &
                  "INSERT OR REPLACE INTO INS_PREREQ VALUES (53, 'P2', 'I2', 'T2', 'Silver', 'CARD-53', '2033-03-12', 100, 'Pending', 'N')")
    End Sub

    <Fact>
    Public Sub EAuthorizationShowsPatientDiagnosesAndEachLinesMark()
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Page=PROC&Inc_slno=51&Visitslno=1&DoCode=D1").Text
        Assert.Contains("Patient ID : P1 Patient Name : RAVI KUMAR Encounter Type : Outpatient Member ID : MEM-51 Emirates ID : 784-1 Authorization Ref. No : AUTH-51", Text)
        Assert.Contains("Insurance : Axa Gulf TPA : Nextcare Requested Date : 10/03/2033 Comments : urgent", Text)
        Assert.Contains("1 Principal R51 - Headache 2 Secondary J45 - Asthma", Text)
        ' The expected figures fit quantity × rate less a percent discount: 1 × 1000 less 10% is
        ' 900.00, and 2 × 500 is 1000.00. Marks Y, R and N print as Approved, Rejected and
        ' Pending, and names stored in capitals appear in title case.
        Assert.Contains("1 70551 MRI01 Mri Brain 1 1000.00 10.00 900.00 Approved APP-51 12/03/2033 covered", Text)
        Assert.Contains("2 71250 CT02 Ct Chest 2 500.00 0.00 1000.00 Rejected 12/03/2033 not covered", Text)
        ' With no approval number, date or remark, the pending line ends at its mark.
        Assert.Contains("3 71250 CT02 Ct Chest 1 300.00 0.00 300.00 Pending", Text)
        Assert.Contains("Printed By : Asha Nair", Text)
    End Sub

    <Fact>
    Public Sub QueryLogShowsQuestionsAndRepliesOfTheAskedKindUnderTheirDay()
        Dim Page = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Mode=Q&Inc_slno=51&Type=P&Ex=E&Page=PROC&Visitslno=1&DoCode=D1")
        Dim Text = Page.Text
        Assert.Contains("Patient ID : P1 Patient Name : RAVI KUMAR", Text)
        ' Ex=E keeps only external queries, so request 51's internal row must not appear; entries
        ' sit under day headings with 12-hour times.
        Assert.Contains("External Query - 10/03/2033 I Asha Nair Asked > 09:15:00 am Send the MRI report", Text)
        ' In Text, the &nbsp; between name and verb folds into a plain space, so this pairing is
        ' checked in the raw HTML.
        Assert.Contains("Asha Nair&nbsp;Replied", Page.Html)
        Assert.Contains("I 11:30:00 am Report attached", Text)
        Assert.Contains("11/03/2033 I Asha Nair Asked > 08:00:00 am Any update", Text)
        Assert.Contains("I 11:45:00 am The patient's X-ray too", Text)
        Assert.Contains("I Asha Nair Asked > 08:30:00 am And the patient's bill", Text)
        ' Tooltips hold the whole entry with the apostrophe encoded as &#39;, which Text decodes.
        Assert.Contains("title='Asha Nair&nbsp;Replied :&nbsp;The patient&#39;s X-ray too'", Page.Html)
        Assert.Contains("title='Asha Nair&nbsp;Asked :&nbsp;And the patient&#39;s bill'", Page.Html)
        Assert.DoesNotContain("Internal question", Text)

        Assert.Contains("No Data Found.", Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Mode=Q&Inc_slno=52&Type=P&Ex=E&Page=PROC").Text)
    End Sub

    <Fact>
    Public Sub QueryLogOfAPreApprovalRequestShowsItsPatient()
        Dim Text = Site.Browser.SignedIn().Get("/InsPrintPreview.aspx?Mode=Q&Inc_slno=53&Type=P&Ex=I&Page=Prereq").Text
        Assert.Contains("Patient ID : P2 Patient Name : SARA ALI", Text)
        Assert.Contains("Insurance : DAMAN TPA : MEDNET", Text)
        Assert.Contains("Internal Query - 12/03/2033 I Asha Nair Asked > 10:00:00 am Pre-approval question", Text)
    End Sub
End Class
