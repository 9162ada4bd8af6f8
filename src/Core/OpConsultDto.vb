Namespace Cylaza.Mediware.CAS.Core
    ' An out-patient consultation.
    Public Class OpConsultDto
        ' The consultation's visit key (VSC_SLNO); empty for none.
        Public Property OpnKey As String = ""
    End Class
End Namespace
