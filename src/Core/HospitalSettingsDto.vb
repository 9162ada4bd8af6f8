Namespace Cylaza.Mediware.CAS.Core
    ' The hospital's settings row.
    Public Class HospitalSettingsDto
        ' Where patient photos are served from: WebImagePath/PatientPhoto/<photo>.
        Public Property WebImagePath As String = ""
    End Class
End Namespace
