Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain
    Public Class SettingsBLL
        ' The hospital's settings row; empty settings when there is none.
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim settings As New HospitalSettingsDto
            Dim dt As DataTable = DataAccess.GetTable("SELECT WEBIMAGEPATH FROM HOSPITALSETTINGS LIMIT 1")
            ' With no row, WebImagePath keeps the DTO's default "", so callers always get a
            ' settings object, never Nothing.
            If dt.Rows.Count > 0 Then settings.WebImagePath = dt.Rows(0)("WEBIMAGEPATH")
            Return settings
        End Function
    End Class
End Namespace
