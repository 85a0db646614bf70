Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Reads the HOSPITAL table. Other code takes element (0) of Retrieve, so at least one hospital
    ''' row must exist or those callers throw.
    ''' </summary>
    Public Class HospitalBLL
        Public Function RetrieveAsDt() As DataTable
            ' The aliases let Retrieve read the columns by their Hospital* names. Ordering by code
            ' makes element 0 the hospital with the lowest code.
            Return DataAccess.GetDataTable("SELECT HOC_CODE AS HospitalCode, HOC_NAME AS HospitalName, HOC_ADD1 AS HospitalAddress1, HOC_ADD2 AS HospitalAddress2, HOC_ADD3 AS HospitalAddress3, HOC_ADD4 AS HospitalAddress4, HOC_PHONE AS HospitalPhone, HOC_EMAIL AS HospitalEmail, HON_DECIMAL AS HospitalDecimal FROM HOSPITAL ORDER BY HOC_CODE")
        End Function

        Public Function Retrieve(ByVal _Criteria As Criteria) As List(Of HospitalDto)
            Dim _List As New List(Of HospitalDto)
            For Each _Row As DataRow In RetrieveAsDt().Rows
                ' Address lines that are blank or only whitespace are skipped, but kept lines are
                ' added untrimmed. For example, lines "A", "", "B" and " " join to "A, B".
                Dim _Address As New List(Of String)
                For i = 1 To 4
                    If _Row("HospitalAddress" & i).ToString.Trim.Length > 0 Then _Address.Add(_Row("HospitalAddress" & i).ToString)
                Next
                ' Val reads the leading number of the text. A null or non-numeric value gives 0,
                ' and the Double result is converted to the Integer property.
                _List.Add(New HospitalDto With {.HospitalCode = _Row("HospitalCode").ToString, .HospitalName = _Row("HospitalName").ToString,
                    .HospitalAddress = String.Join(", ", _Address), .HospitalPhone = _Row("HospitalPhone").ToString,
                    .HospitalEmail = _Row("HospitalEmail").ToString, .HospitalDecimal = Val(_Row("HospitalDecimal").ToString)})
            Next
            Return _List
        End Function
    End Class

    Public Class IndentBLL
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Takes the decimal count from the first hospital row and throws if HOSPITAL has no
            ' rows.
            Return New HospitalSettingsDto With {.HospitalDecimal = New HospitalBLL().Retrieve(New Criteria)(0).HospitalDecimal}
        End Function
    End Class

    Public Class UserProfileBLL
        ' The users whose code is UserCode, or all users when it is empty.
        Public Function GetDatatable(ByVal UserCode As String) As DataTable
            ' DataAccess binds Nothing as '', so a missing code also returns every user.
            Return DataAccess.GetDataTable("SELECT USC_CODE AS UserCode, USC_NAME AS UserName FROM USERS WHERE @p0 = '' OR USC_CODE = @p0", UserCode)
        End Function
    End Class

    Public Class PatientBLL
        Public Function GetPatientById(ByVal PtNo As String, ByVal Filter1 As String, ByVal Filter2 As String, ByVal Filter3 As String, ByVal Filter4 As String) As DataTable
            ' Age is the difference in years, less 1 when today's month-day sorts before the birth
            ' month-day. SQLite returns that comparison as 1 or 0, so someone whose birthday is
            ' still ahead this year gets one year less.
            Return DataAccess.GetDataTable("SELECT *, (strftime('%Y','now') - strftime('%Y',PTD_DOB)) - (strftime('%m-%d','now') < strftime('%m-%d',PTD_DOB)) AS PtAge FROM PATIENT WHERE PT_NO = @p0", PtNo)
        End Function
    End Class

    Public Class OpConsultBLL
    End Class

    Public Class OutPatientBLL
    End Class

    Public Class AppointmentBLL
    End Class

    Public Class ReferenceBLL
    End Class

    Public Class SettingsBLL
    End Class

    Public Class DoctorBLL
    End Class

    Public Class InvestigationBLL
    End Class

End Namespace
