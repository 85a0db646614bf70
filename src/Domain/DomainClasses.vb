Namespace Cylaza.Mediware.CAS.Domain

    Public Class Criteria
    End Class

    ''' <summary>
    ''' HospitalAddress holds the non-blank address lines joined with ", ". HospitalDecimal is 0
    ''' when the column is empty or not numeric.
    ''' </summary>
    Public Class HospitalDto
        Public Property HospitalCode As String
        Public Property HospitalName As String
        Public Property HospitalAddress As String
        Public Property HospitalPhone As String
        Public Property HospitalEmail As String
        Public Property HospitalDecimal As Integer
    End Class

    ''' <summary>
    ''' Holds only the decimal count, which IndentBLL copies from the first hospital row.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property HospitalDecimal As Integer
    End Class

    ''' <summary>
    ''' GetEauthDetails fills this. The strings come from the request header and stay Nothing when
    ''' no request matches. dtDiagnosis has the columns LevelType, ICD_CODE and icc_desc.
    ''' </summary>
    Public Class InsEauthDetails
        Public Property Ptno As String
        Public Property PatientName As String
        Public Property MemberID As String
        Public Property EmiratesID As String
        Public Property IDPayer As String
        Public Property ReqDate As String
        Public Property Comments As String
        Public Property EncounterType As String
        Public Property dtDiagnosis As DataTable
    End Class

    Public Class OpConsultDto
    End Class

    Public Class StoreNewRequisitionDto
    End Class

    Public Class FeedBackFormDto
    End Class

    Public Class FeedBackFormDetlDto
    End Class

End Namespace
