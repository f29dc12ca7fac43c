Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Search criteria for HospitalBLL.Retrieve; an empty one returns every hospital.</summary>
    Public Class Criteria
    End Class

    Public Class HospitalDto
        Public Property HospitalCode As String
        Public Property HospitalName As String
        Public Property HospitalAddress As String
        Public Property HospitalPhone As String
        Public Property HospitalDecimal As Integer
    End Class

End Namespace
