' Settings lookups and saves pass straight through to the data layer. Each method creates a new
' CASettingsDAL and returns its result unchanged, so filtering, validation and transaction
' handling all sit in CASettingsDAL. Pharmacies, counters, nurse stations, outlets, triage entries
' and colours are read as DataTables. Parameter, triage and default-pharmacy changes go through
' Boolean save methods. No state is kept between calls, so the methods can be called in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CASettingsBLL
    ''' <summary>
    ''' Both optional arguments default to empty strings and are forwarded as they are;
    ''' CASettingsDAL decides what an empty filter means.
    ''' </summary>
    Public Function LoadPharmacy(Optional ByVal _StrFltr As String = "", Optional ByVal EnablMedReqFrom As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadPharmacy(_StrFltr, EnablMedReqFrom)
    End Function
    Public Function LoadPhcounter(Optional ByVal _StrFltr As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadPhcounter(_StrFltr)
    End Function
    Public Function LoadNurStation(Optional ByVal _StrFltr As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadNurStation(_StrFltr)
    End Function
    Public Function LoadOutlet(Optional ByVal _StrFltr As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadOutlet(_StrFltr)
    End Function
    Public Function LoadOPounter(ByVal _mhcode As String) As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadOPounter(_mhcode)
    End Function
    Public Function LoadOuCode(ByVal _OpcntrCode As String, ByVal _MhCode As String) As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadOuCode(_OpcntrCode, _MhCode)
    End Function
    Public Function LoadParameters(ByVal _OpcntrCode As String) As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadParameters(_OpcntrCode)
    End Function
    ''' <summary>
    ''' Saves one settings DTO against the given counter code, and the Boolean that comes back is
    ''' the DAL's own result.
    ''' </summary>
    Public Function SaveParameters(ByVal _CASetting As CASettingsDto, ByVal _OpcntrCode As String) As Boolean
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.SaveParameters(_CASetting, _OpcntrCode)
    End Function
    '[TRIAGE STARTS]
    Public Function SaveTriageMaster(ByVal _CATriageSetting As Generic.List(Of [CASettingsDto])) As Boolean
        ' The whole list goes to the DAL in a single call, so any all-or-nothing handling of the
        ' batch is up to CASettingsDAL.
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.SaveTriageMaster(_CATriageSetting)
    End Function
    ''' <summary>
    ''' An empty callfrom is the default and is passed on untouched.
    ''' </summary>
    Public Function LoadTriageMaster(Optional ByVal callfrom As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadTriageMaster(callfrom)
    End Function
    Public Function LoadColor(Optional ByVal Triage As String = "") As Data.DataTable
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.LoadColor(Triage)
    End Function

    ''' <summary>
    ''' Like the triage save, the whole list is handed over in one call and the DAL's Boolean is
    ''' returned unchanged.
    ''' </summary>
    Public Function SaveDefaultPharmacy(ByVal _CASettingDto As Generic.List(Of [CASettingsDto])) As Boolean
        Dim CASettingsDAL = New CASettingsDAL
        Return CASettingsDAL.SaveDefaultPharmacy(_CASettingDto)
    End Function
    '[TRIAGE ENDS]
End Class
