' Maps lab equipment to procedures, and organisms or antibiotics to equipment, by forwarding each
' call to a new TestMappingDAL. Several public names differ from the DAL methods they call, so
' follow the call rather than the name when tracing. The organism and antibiotic methods share a
' TypeCode that defaults to "A"; callers should pass the same value to insert, load and delete so
' that they act on the same set.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class TestMappingBLL


    Dim _testMappingDto As New TestMappingDto

    Public Function GetLabAnalyzers() As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetLabAnalyzers
    End Function

    ''' <summary>
    ''' This calls GetSavedEquipmentProceduresMapping, so it returns mappings already saved, not
    ''' candidates.
    ''' </summary>
    Public Function GetEquipmentProcedureMapping(ByVal Parameter As String) As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetSavedEquipmentProceduresMapping(Parameter)
    End Function

    Public Function GetEquipmentTypeCodeforEquipmentSelected(ByVal Parameter As String) As String
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetEquipmentTypeCodeforEquipmentSelected(Parameter)
    End Function

    ''' <summary>
    ''' This calls the DAL's GetProceduresForTestMaping. An omitted filter or MHCode is passed as an
    ''' empty string.
    ''' </summary>
    Public Function GetProceduresForMaping(Optional ByVal sFilter As String = "", Optional ByVal MHCode As String = "") As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetProceduresForTestMaping(sFilter, MHCode)
    End Function

    ''' <summary>
    ''' This is a Sub that calls the DAL's insertDetail. No result comes back, so a caller learns of
    ''' failure only through an exception raised below.
    ''' </summary>
    Public Sub InsertEquipmentProcedureData(ByVal EqCode As String, ByVal _testMappingDtoList As List(Of TestMappingDto))
        Dim _testMappingDAL As New TestMappingDAL()
        _testMappingDAL.insertDetail(EqCode, _testMappingDtoList)
    End Sub

    Public Function GetOrganismsForMaping(Optional ByVal sFilter As String = "", Optional ByVal TypeCode As String = "A") As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetOrganismsForMaping(sFilter, TypeCode)
    End Function

    ''' <summary>
    ''' Like the procedure insert, this returns nothing. TypeCode selects which mapping set the rows
    ''' go to.
    ''' </summary>
    Public Sub InsertAntibioticOrganismMapCode(ByVal EqCode As String, ByVal _testMappingDtoList As List(Of TestMappingDto), Optional ByVal TypeCode As String = "A")
        Dim _testMappingDAL As New TestMappingDAL()
        _testMappingDAL.InsertAntibioticOrganismMapCode(EqCode, _testMappingDtoList, TypeCode)
    End Sub

    Public Function GetSavedEquipmentItemMapping(ByVal EquipmentCode As String, Optional ByVal TypeCode As String = "A") As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.GetSavedEquipmentItemMapping(EquipmentCode, TypeCode)
    End Function

    Public Function LoadAllOrganismsForItemMapping(ByVal EquipmentCode As String, Optional ByVal TypeCode As String = "A") As DataTable
        Dim _testMappingDAL As New TestMappingDAL
        Return _testMappingDAL.LoadAllOrganismsForItemMapping(EquipmentCode, TypeCode)
    End Function


    ''' <summary>
    ''' Only EqCode and TypeCode are passed, so the DAL decides which rows of that equipment and
    ''' type are removed. Calling this with the wrong TypeCode affects a different set from the one
    ''' inserted.
    ''' </summary>
    Public Sub DeleteAntibioticOrganismMapCode(ByVal EqCode As String, Optional ByVal TypeCode As String = "A")
        Dim _testMappingDAL As New TestMappingDAL()
        _testMappingDAL.DeleteAntibioticOrganismMapCode(EqCode, TypeCode)
    End Sub
End Class
