Namespace Cylaza.Mediware.CAS.Domain
    Public Class DiagnosisBLL
        ' The ICD rows of a patient's OP visits (VSC_SLNO); each non-empty argument narrows them.
        Public Function LoadDiagnosis(ByVal patientNo As String, ByVal opnKey As String, ByVal doctorCode As String, ByVal moduleNo As String) As DataTable
            ' The patient number is always required. Rows without a VSC_SLNO, such as diagnoses
            ' kept by bill module, are excluded. The visit, doctor and module filters each apply
            ' only when given.
            Return DataAccess.GetTable("SELECT PT_NO, VSC_SLNO, MODULENO, MODULENAME, DO_CODE, ICD_CODE FROM OPDIAGNOSIS " +
                "WHERE PT_NO = @ptNo AND VSC_SLNO IS NOT NULL AND (@opnKey = '' OR VSC_SLNO = @opnKey) " +
                "AND (@doCode = '' OR DO_CODE = @doCode) AND (@moduleNo = '' OR MODULENO = @moduleNo)",
                "@ptNo", patientNo, "@opnKey", opnKey, "@doCode", doctorCode, "@moduleNo", moduleNo)
        End Function
    End Class
End Namespace
