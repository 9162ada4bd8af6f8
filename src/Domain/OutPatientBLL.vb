Namespace Cylaza.Mediware.CAS.Domain
    ' Out-patient bills; the bill review page only creates it.
    Public Class OutPatientBLL
    End Class
End Namespace
