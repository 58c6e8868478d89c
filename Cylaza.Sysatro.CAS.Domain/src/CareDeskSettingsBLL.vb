' Forwards CareDesk settings reads and writes, keyed by hospital code, to a new
' CareDeskSettingsDAL on each call and returns its result unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CareDeskSettingsBLL

    Public Function SetCareDeskSettings(_CareDeskSettingsDto As CareDeskSettingsDto) As Boolean
        Return New CareDeskSettingsDAL().SetCareDeskSettings(_CareDeskSettingsDto)
    End Function

    Public Function GetCareDeskSettings(mhCode As String) As CareDeskSettingsDto
        Return New CareDeskSettingsDAL().GetCareDeskSettings(mhCode)
    End Function

End Class
