' Supplies the parameter-settings screen with lookup tables (procedure categories, auto visit
' types, outlets, schemes, salutations, hospitals) and saves the settings. Each method creates a
' new ParameterSettingsDAL and returns its result unchanged, so no state is shared. Only the
' hospital and parameter reads are keyed by Mhcode.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class ParameterSettingsBLL
    ''' <summary>
    ''' Reads the stored parameters for one Mhcode. Lookups with no parameters return whole tables.
    ''' </summary>
    Public Function RetrieveparamData(ByVal Mhcode As String) As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveparamData(Mhcode)

    End Function
    Public Function RetrieveProcategory() As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveProcategory()

    End Function

    Public Function RetrieveAutovisitype() As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveAutovisitype()

    End Function
    Public Function RetrieveOutlet() As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveOutlet()

    End Function
    Public Function RetrieveScheme() As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveScheme()

    End Function
    Public Function RetrieveSalutation() As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveSalutation()

    End Function


    ''' <summary>
    ''' RetrieveHospital takes the same Mhcode key as RetrieveparamData.
    ''' </summary>
    Public Function RetrieveHospital(ByVal Mhcode As String) As DataTable

        Dim ParameterSettingsDAL As New ParameterSettingsDAL
        Return ParameterSettingsDAL.RetrieveHospital(Mhcode)

    End Function
    ''' <summary>
    ''' The entire settings DTO is saved in one call, and the data layer's Boolean is returned
    ''' as-is.
    ''' </summary>
    Public Function SaveData(ByVal SaveDto As ParameterSettingsDto) As Boolean
        Dim ParameterSettingsDAL As New ParameterSettingsDAL()
        Return ParameterSettingsDAL.SaveData(SaveDto)
    End Function

End Class
