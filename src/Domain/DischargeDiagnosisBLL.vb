Namespace Cylaza.Mediware.CAS.Domain
    Public Class DischargeDiagnosisBLL
        ' The ICD rows of an admission; the one row of diagnosisSlno when it is not 0.
        ' callFrom names the screen that asks; the rows are the same for each.
        Public Function LoadDiagnosis(ByVal ipNo As String, ByVal callFrom As String, ByVal patientNo As String, ByVal diagnosisSlno As Long) As DataTable
            Return DataAccess.GetTable("SELECT SLNO, IP_NO, PT_NO, ICD_CODE FROM IPDIAGNOSIS " +
                "WHERE IP_NO = @ipNo AND PT_NO = @ptNo AND (@slno = 0 OR SLNO = @slno)",
                "@ipNo", ipNo, "@ptNo", patientNo, "@slno", diagnosisSlno)
        End Function
    End Class
End Namespace
