Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ' The insurance reports' data. A parameter named Unused* is accepted from the page and not read.
    Public Class InsuranceBLL

        ''' <summary>
        ''' Shared by the INS_PROCREQ and INS_PREREQ queries, which both alias their main table as
        ''' R. The LEFT JOINs keep a request whose patient, TPA or company row is missing, with
        ''' those columns null.
        ''' </summary>
        Private Const PartyJoins As String = " LEFT JOIN PATIENT P ON P.PT_NO = R.PT_NO LEFT JOIN TPA T ON T.TPA_CODE = R.TPA_CODE LEFT JOIN INSCOMPANY I ON I.INC_CODE = R.INC_CODE"

        ''' <summary>
        ''' Turns Nothing and "All" in any letter case into '', the value the SQL filters read as
        ''' "no filter". For example, "all" gives '' and "Y" stays "Y".
        ''' </summary>
        Private Shared Function AllOrEmpty(ByVal Value As String) As String
            If Value Is Nothing OrElse Value.Equals("All", StringComparison.OrdinalIgnoreCase) Then Return ""
            Return Value
        End Function

        Private Shared Function DateOrNull(ByVal Value As Date) As Object
            If Value = Date.MinValue Then Return DBNull.Value
            Return Value
        End Function

        ' Procedure requests dated in the range, narrowed to the TPA, the insurance company and the patient where given.
        Public Function GetProcedureRequests(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Unused1 As String, ByVal Unused2 As String, ByVal TpaCode As String, ByVal InsCode As String, ByVal PtNo As String, ByVal Unused3 As String, ByVal Unused4 As String) As DataTable
            ' Both dates go through SQLite date(), so only the day counts and both ends are
            ' inclusive. An empty TPA, company or patient code turns that filter off. Note that
            ' TPA is @p2 and company is @p3 here, the reverse of the pre-approval list.
            Return DataAccess.GetDataTable("SELECT R.INC_SLNO, R.INS_POLICYNO, R.PT_NO AS PatientNo, P.PTC_PTNAME, T.TPA_NAME, I.INC_DESC, strftime('%d/%m/%Y', R.INS_DATE) AS INS_DATE, R.INC_CLOSE FROM INS_PROCREQ R" & PartyJoins &
                " WHERE date(R.INS_DATE) BETWEEN date(@p0) AND date(@p1) AND (@p2 = '' OR R.TPA_CODE = @p2) AND (@p3 = '' OR R.INC_CODE = @p3) AND (@p4 = '' OR R.PT_NO = @p4) ORDER BY R.INS_DATE, R.INC_SLNO",
                FromDate, ToDate, TpaCode, InsCode, PtNo)
        End Function

        ' A request's procedure lines whose mark (Y approved, R rejected, N pending) is in the comma list Marks; all lines when it is empty.
        Private Function ProcedureLines(ByVal IncSlno As String, ByVal Marks As String) As DataTable
            ' Net amount is quantity × rate less the discount percent, rounded to 2 places: 1 ×
            ' 1000 at 10% gives 900, and 2 × 500 at 0% gives 1000. Marks is wrapped in commas and
            ' must contain ",mark,", with a null mark counted as N. So "Y,N" keeps approved and
            ' pending lines and drops rejected ones. Any mark other than Y or R shows as Pending.
            ' The approval code is returned under two column names. Lines come in rowid order.
            Return DataAccess.GetDataTable("SELECT S.CPT_CODE, S.PDC_ALIAS, S.PDC_DESC, D.PRN_QTY, D.SCN_OPRATE, D.SCN_DISCOUNTPER, ROUND(D.PRN_QTY * D.SCN_OPRATE * (100 - D.SCN_DISCOUNTPER) / 100.0, 2) AS NetAmnt," &
                " D.INS_MARK, CASE D.INS_MARK WHEN 'Y' THEN 'Approved' WHEN 'R' THEN 'Rejected' ELSE 'Pending' END AS Status, D.INS_APPROVALCODE, D.INS_APPROVALCODE AS approvalcode, strftime('%d/%m/%Y', D.INS_APPDATE) AS INS_APPDATE, D.INS_REMARKS AS remarks" &
                " FROM INS_PROCDET D LEFT JOIN PROCEDURES S ON S.PDC_CODE = D.PDC_CODE WHERE D.INC_SLNO = @p0 AND (@p1 = '' OR ',' || @p1 || ',' LIKE '%,' || IFNULL(D.INS_MARK, 'N') || ',%') ORDER BY D.rowid",
                IncSlno, AllOrEmpty(Marks))
        End Function

        ''' <summary>
        ''' Both entry points go through ProcedureLines, so a status of "All", empty or Nothing
        ''' returns every line of the request.
        ''' </summary>
        Public Function GetProcedureDetails_pro(ByVal IncSlno As String, ByVal Status As String, ByVal Unused1 As String) As DataTable
            Return ProcedureLines(IncSlno, Status)
        End Function

        Public Function GetProcedureDetails(ByVal IncSlno As String, ByVal Marks As String, ByVal Unused1 As String) As DataTable
            Return ProcedureLines(IncSlno, Marks)
        End Function

        ' Pre-approval requests dated in the range, narrowed by status, insurance company and TPA where given.
        Public Function GetPreapprovalRequestList(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Status As String, ByVal InsCode As String, ByVal TpaCode As String, ByVal Unused1 As String) As DataTable
            ' exstatus is "Extended" only when IPR_EXTENDED is "Y" and empty otherwise. A status
            ' of "All" or empty lists every status. An empty company or TPA code drops that
            ' filter. Here the company is @p3 and the TPA is @p4.
            Return DataAccess.GetDataTable("SELECT CASE R.IPR_EXTENDED WHEN 'Y' THEN 'Extended' ELSE '' END AS exstatus, R.PT_NO AS patientno, P.PTC_PTNAME AS patientname, T.TPA_NAME AS tpa, I.INC_DESC AS insurance," &
                " R.IPR_POLICYNAME AS PolicyName, R.IPR_POLICYNO AS PolicyNo, strftime('%d/%m/%Y', R.IPD_REQDATE) AS ReqDate, R.IPN_REQAMT AS PreReqAmt, R.IPR_STATUS AS status FROM INS_PREREQ R" & PartyJoins &
                " WHERE date(R.IPD_REQDATE) BETWEEN date(@p0) AND date(@p1) AND (@p2 = '' OR R.IPR_STATUS = @p2) AND (@p3 = '' OR R.INC_CODE = @p3) AND (@p4 = '' OR R.TPA_CODE = @p4) ORDER BY R.IPD_REQDATE, R.IPR_SLNO",
                FromDate, ToDate, AllOrEmpty(Status), InsCode, TpaCode)
        End Function

        Public Function GetInsurancePreRequest(ByVal IprSlno As String) As DataTable
            ' An unknown serial gives an empty table. A serial with no matching patient, company
            ' or TPA still gives a row, with those columns null.
            Return DataAccess.GetDataTable("SELECT R.PT_NO AS PatientNo, P.PTC_PTNAME AS PatientName, I.INC_DESC AS INSDESC, T.TPA_NAME AS TPAName FROM INS_PREREQ R" & PartyJoins & " WHERE R.IPR_SLNO = @p0", IprSlno)
        End Function

        Public Function GetEauthDetails(ByVal Unused1 As String, ByVal IncSlno As String, ByVal Unused2 As String) As InsEauthDetails
            Dim _Eauth As New InsEauthDetails
            ' Only the first matching request fills the header. With no match the string
            ' properties stay Nothing, but the diagnosis table is still queried.
            Dim _Dt As DataTable = DataAccess.GetDataTable("SELECT R.PT_NO, P.PTC_PTNAME, R.INS_MEMBERID, P.PTC_EMIRATESID, R.INS_IDPAYER, strftime('%d/%m/%Y', R.INS_DATE) AS ReqDate, R.INS_COMMENTS, R.INS_ENCOUNTERTYPE FROM INS_PROCREQ R" & PartyJoins & " WHERE R.INC_SLNO = @p0", IncSlno)
            If _Dt.Rows.Count > 0 Then
                With _Dt.Rows(0)
                    ' Null columns, including those of a patient row that is missing, read as ""
                    ' because DBNull.ToString is empty.
                    _Eauth.Ptno = .Item("PT_NO").ToString
                    _Eauth.PatientName = .Item("PTC_PTNAME").ToString
                    _Eauth.MemberID = .Item("INS_MEMBERID").ToString
                    _Eauth.EmiratesID = .Item("PTC_EMIRATESID").ToString
                    _Eauth.IDPayer = .Item("INS_IDPAYER").ToString
                    _Eauth.ReqDate = .Item("ReqDate").ToString
                    _Eauth.Comments = .Item("INS_COMMENTS").ToString
                    _Eauth.EncounterType = .Item("INS_ENCOUNTERTYPE").ToString
                End With
            End If
            ' Diagnoses come in the order they were inserted. A code with no ICD row keeps
            ' icc_desc null.
            _Eauth.dtDiagnosis = DataAccess.GetDataTable("SELECT D.IDG_LEVELTYPE AS LevelType, D.ICD_CODE, C.ICC_DESC AS icc_desc FROM INS_DIAGNOSIS D LEFT JOIN ICD C ON C.ICD_CODE = D.ICD_CODE WHERE D.INC_SLNO = @p0 ORDER BY D.rowid", IncSlno)
            Return _Eauth
        End Function

        Public Function GetInsuranceDetailsByProcedureId(ByVal IncSlno As String, ByVal Unused1 As String, ByVal Unused2 As String) As DataTable
            ' Returns one row for each matching request, with the company or TPA name null where
            ' its join finds nothing.
            Return DataAccess.GetDataTable("SELECT I.INC_DESC, T.TPA_NAME FROM INS_PROCREQ R" & PartyJoins & " WHERE R.INC_SLNO = @p0", IncSlno)
        End Function

        ' A request's questions (ASK) and replies (REP) of one kind (I internal, E external), oldest first.
        Public Function GetQueryData(ByVal IncSlno As String, ByVal Unused1 As String, ByVal QueryFlag As String) As DataTable
            ' An empty or Nothing QueryFlag returns both kinds. Entries with the same date-time
            ' are ordered by IQC_SLNO.
            Return DataAccess.GetDataTable("SELECT strftime('%d/%m/%Y', Q.IQD_DATETIME) AS QDATE, Q.IQC_TYPE AS TYPE, Q.IQC_QUERYTYPE, Q.IQC_QUERYASKTO, U.USC_NAME, Q.IQD_DATETIME AS QDATETIME, Q.IQC_QUERY AS QUERY" &
                " FROM INS_QUERY Q LEFT JOIN USERS U ON U.USC_CODE = Q.USC_CODE WHERE Q.INC_SLNO = @p0 AND (@p1 = '' OR Q.IQC_QUERYTYPE = @p1) ORDER BY Q.IQD_DATETIME, Q.IQC_SLNO", IncSlno, QueryFlag)
        End Function

        ' Claim batches with their TPA, insurance company and customer; Condition is appended to the WHERE as the page gives it.
        Public Function GetBatchDetails(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Unused1 As String, ByVal Unused2 As String, ByVal Unused3 As String, ByVal DateFilter As String, ByVal Condition As String, ByVal Unused4 As String) As DataTable
            Dim Sql As String = "SELECT T.TPA_NAME, T.TPA_ADD1, T.TPA_ADD3, I.INC_DESC, I.INC_ADD1, I.INC_ADD2, C.CUC_NAME AS CUC_CUST FROM INS_ECLAIMSUB" &
                " LEFT JOIN TPA T ON T.TPA_CODE = INS_ECLAIMSUB.TPA_CODE LEFT JOIN INSCOMPANY I ON I.INC_CODE = INS_ECLAIMSUB.INC_CODE LEFT JOIN CUSTOMER C ON C.CUC_CODE = INS_ECLAIMSUB.CUC_CODE WHERE 1 = 1"
            ' Only the exact, case-sensitive text "NoFilter" leaves out the date range. Any other
            ' value, including Nothing, keeps it.
            If DateFilter <> "NoFilter" Then Sql &= " AND date(INS_ECLAIMSUB.IND_DATE) BETWEEN date(@p0) AND date(@p1)"
            Return DataAccess.GetDataTable(Sql & Condition, FromDate, ToDate)
        End Function

        ' The bills of a claim batch in one hospital, of one customer where given, dated in the range where one is given.
        Private Function PendingClaims(ByVal HoCode As String, ByVal CustCode As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal BatchNo As String) As DataTable
            ' Hospital and batch must match exactly, and an empty customer code lists every
            ' customer. The range applies only when FromDate is set. If FromDate is set but ToDate
            ' is not, date(NULL) makes BETWEEN unknown and no bill matches. NETAMOUNT is gross
            ' less discount, for example 1000 − 100 = 900.
            Return DataAccess.GetDataTable("SELECT B.IP_NO AS IPNO, B.PT_NO AS PTNO, P.PTC_PTNAME AS PATIENTNAME, B.OPC_POCODE AS POCODE, B.OP_NO AS OPNO, strftime('%d/%m/%Y', B.OPD_DATE) AS OPDATE," &
                " ROUND(B.OPN_GROSS - B.OPN_DISCOUNT, 2) AS NETAMOUNT, B.RPN_PTPAYABLE, B.OPN_CREDIT AS DUEAMOUNT, C.CUC_NAME AS Customer FROM BILL B LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO LEFT JOIN CUSTOMER C ON C.CUC_CODE = B.CUC_CODE" &
                " WHERE B.HOC_CODE = @p0 AND B.INN_SUBNO = @p1 AND (@p2 = '' OR B.CUC_CODE = @p2) AND (@p3 IS NULL OR date(B.OPD_DATE) BETWEEN date(@p3) AND date(@p4)) ORDER BY B.OPD_DATE, B.OP_NO",
                HoCode, BatchNo, CustCode, DateOrNull(FromDate), DateOrNull(ToDate))
        End Function

        Public Function GetPendingClaims(ByVal HoCode As String, ByVal Unused1 As String, ByVal Unused2 As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Unused3 As String, ByVal Unused4 As String, ByVal Unused5 As String,
                                         ByVal Unused6 As Boolean, ByVal Unused7 As Boolean, ByVal Unused8 As Boolean, ByVal Unused9 As Boolean, ByVal Unused10 As String, ByVal Unused11 As String, ByVal BatchNo As String, ByVal Unused12 As String, ByVal Unused13 As String) As DataTable
            ' Passing '' as the customer lists the bills of every customer in the batch.
            Return PendingClaims(HoCode, "", FromDate, ToDate, BatchNo)
        End Function

        Public Function GetCust_PendingClaims(ByVal HoCode As String, ByVal CustCode As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Unused1 As String, ByVal Unused2 As String, ByVal Unused3 As String,
                                              ByVal Unused4 As Boolean, ByVal Unused5 As Boolean, ByVal Unused6 As Boolean, ByVal Unused7 As Boolean, ByVal Unused8 As String, ByVal Unused9 As String, ByVal BatchNo As String, ByVal Unused10 As String) As DataTable
            ' This is the same query narrowed to CustCode. An empty code behaves like
            ' GetPendingClaims.
            Return PendingClaims(HoCode, CustCode, FromDate, ToDate, BatchNo)
        End Function

        ' One row for each item of a bill's reimbursement requisition, of requisitions dated in the range where one is given.
        Public Function GetBillDetailsIndmodePrint(ByVal FromDate As Date, ByVal ToDate As Date, ByVal PtNo As String, ByVal Unused1 As String, ByVal BillNo As String, ByVal BillType As String, ByVal Unused2 As String, ByVal Unused3 As String, ByVal Unused4 As String, ByVal Unused5 As String) As DataTable
            ' The inner joins mean a bill with no requisition, or a requisition with no items,
            ' yields no rows. A bill is matched by both module and number. BillNo must match
            ' exactly, while an empty patient or module code, or an unset FromDate, turns that
            ' filter off. billdate is returned unformatted, unlike the requisition dates.
            Return DataAccess.GetDataTable("SELECT B.PT_NO AS pt_no, P.PTC_PTNAME AS ptc_ptname, B.OPD_DATE AS billdate, B.OP_NO AS billno, D.DOC_NAME AS doc_name, C.CUC_NAME AS cuc_name, R.RI_NO AS ri_no, strftime('%d/%m/%Y', R.RID_DATE) AS rid_date," &
                " strftime('%d/%m/%Y', R.RID_RECVDDATE) AS RID_RECVDDATE, strftime('%d/%m/%Y', R.RID_DUEDATE) AS RID_DUEDATE, U.USC_NAME, L.INSCL_ITEMNAME FROM INS_REIMB R JOIN BILL B ON B.OPC_MODULE = R.OPC_MODULE AND B.OP_NO = R.OP_NO" &
                " JOIN INS_REIMBITEM RI ON RI.RI_NO = R.RI_NO LEFT JOIN INS_CHECKLISTITEM L ON L.INSCL_CODE = RI.INSCL_CODE LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO LEFT JOIN DOCTOR D ON D.DOC_CODE = B.DOC_CODE" &
                " LEFT JOIN CUSTOMER C ON C.CUC_CODE = B.CUC_CODE LEFT JOIN USERS U ON U.USC_CODE = R.USC_CODE WHERE B.OP_NO = @p0 AND (@p1 = '' OR B.PT_NO = @p1) AND (@p2 = '' OR B.OPC_MODULE = @p2)" &
                " AND (@p3 IS NULL OR date(R.RID_DATE) BETWEEN date(@p3) AND date(@p4)) ORDER BY RI.rowid",
                BillNo, PtNo, BillType, DateOrNull(FromDate), DateOrNull(ToDate))
        End Function

        ' The enclosure checklist of a bill: of its first submission (ResubNo 0) or of a resubmission.
        Private Function CheckList(ByVal BillModule As String, ByVal BillNo As String, ByVal ResubNo As String) As DataTable
            ' The inner join drops checklist entries whose item code has no INS_CHECKLISTITEM row.
            ' Items are ordered by item code.
            Return DataAccess.GetDataTable("SELECT L.INSCL_ITEMNAME, K.ICL_STATUS AS Status, K.ICL_REMARK AS remark FROM INS_BILLCHECKLIST K JOIN INS_CHECKLISTITEM L ON L.INSCL_CODE = K.INSCL_CODE" &
                " WHERE K.OPC_MODULE = @p0 AND K.OP_NO = @p1 AND K.ICL_RESUBNO = @p2 ORDER BY L.INSCL_CODE", BillModule, BillNo, ResubNo)
        End Function

        Public Function GetCheckList(ByVal BillModule As String, ByVal BillNo As String, ByVal Unused1 As String, ByVal Unused2 As String) As DataTable
            ' "0" selects the entries of the first submission.
            Return CheckList(BillModule, BillNo, "0")
        End Function

        Public Function GetCheckListResubmission(ByVal BillModule As String, ByVal BillNo As String, ByVal ResubNo As String, ByVal Unused1 As String, ByVal Unused2 As String) As DataTable
            ' ResubNo is passed on unchanged, so "0" returns the same rows as GetCheckList.
            Return CheckList(BillModule, BillNo, ResubNo)
        End Function

        Public Function GetInsuranceDetailsForCheckList(ByVal PtNo As String, ByVal InsCode As String, ByVal TpaCode As String) As DataTable
            ' Three scalar subqueries with no FROM always give exactly one row. An unknown code
            ' leaves only its own column null.
            Return DataAccess.GetDataTable("SELECT (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO = @p0) AS pname, (SELECT INC_DESC FROM INSCOMPANY WHERE INC_CODE = @p1) AS iname, (SELECT TPA_NAME FROM TPA WHERE TPA_CODE = @p2) AS tname", PtNo, InsCode, TpaCode)
        End Function

        ' A patient's bills dated in the range, of one module where given.
        Public Function GetPreviousBill(ByVal PtNo As String, ByVal BillModule As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Unused1 As String) As DataTable
            ' DUEAMT is patient payable less received, for example 200 − 50 = 150. The date range
            ' has no null test here, so both dates are required. An empty module lists all
            ' modules.
            Return DataAccess.GetDataTable("SELECT B.PT_NO, P.PTC_PTNAME, B.OPC_MODULE AS MODULES, B.OP_NO, B.OPD_DATE, D.DOC_NAME, C.CUC_NAME, I.INC_DESC, B.OPN_GROSS, B.OPN_DISCOUNT, B.OPN_CREDIT AS CREDIT, B.RPN_PTPAYABLE," &
                " ROUND(B.RPN_PTPAYABLE - B.OPN_RECEIVED, 2) AS DUEAMT, B.OPN_RECEIVED AS RECEIVE FROM BILL B LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO LEFT JOIN DOCTOR D ON D.DOC_CODE = B.DOC_CODE" &
                " LEFT JOIN CUSTOMER C ON C.CUC_CODE = B.CUC_CODE LEFT JOIN INSCOMPANY I ON I.INC_CODE = B.INC_CODE WHERE B.PT_NO = @p0 AND (@p1 = '' OR B.OPC_MODULE = @p1) AND date(B.OPD_DATE) BETWEEN date(@p2) AND date(@p3) ORDER BY B.OPD_DATE, B.OP_NO",
                PtNo, BillModule, FromDate, ToDate)
        End Function

    End Class

End Namespace
