Namespace Cylaza.Mediware.CAS.Domain
    Public Class PatientBLL
        ' The patient number as stored for what a user typed (any case, spaces around); the typed text when no patient has it.
        Public Function PatientNumberConvert(ByVal patientId As String) As String
            Dim dt As DataTable = DataAccess.GetTable("SELECT PT_NO FROM PATIENT WHERE UPPER(PT_NO) = UPPER(@ptNo)", "@ptNo", patientId.Trim())
            If dt.Rows.Count > 0 Then Return dt.Rows(0)("PT_NO")
            Return patientId.Trim()
        End Function
    End Class
End Namespace
