Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Reads the first HOSPITALSETTINGS row, so an empty table throws on Rows(0).
            Return New HospitalSettingsDto With {.WebImagePath = DataAccess.GetDataTable("SELECT HSC_WEBIMAGEPATH FROM HOSPITALSETTINGS").Rows(0)("HSC_WEBIMAGEPATH")}
        End Function

    End Class

End Namespace
