' Gives the radiology screens one entry point: each method creates its own GraphicalRadiologyDAL,
' forwards its arguments and returns the DAL result unchanged. The class keeps no state and makes
' no checks of its own. Save, GetSavedData and Remove fill two extra trailing DAL arguments with
' Nothing, so callers of this class cannot supply them.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class GraphicalRadiologyBLL
    Public Function GetRadiologyType(Optional ByVal _rType As String = "") As DataTable
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetRadiologyType(_rType)
    End Function
    Public Function GetRadiologyCoords(ByVal StrMenutype As String) As DataTable
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetRadiologyCoords(StrMenutype)
    End Function


    Public Function GetRadiologyMenu(ByVal _sPeCode As String, ByVal StrMenutype As String, ByVal StrLeftRight As String, ByVal Fav As Boolean, ByVal docode As String) As DataTable
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetRadiologyMenu(_sPeCode, StrMenutype, StrLeftRight, Fav, docode)
    End Function


    ''' <summary>
    ''' Insured defaults to False, and InsSlNo and DoCode default to empty strings, so callers that
    ''' omit them have those values passed through to the DAL.
    ''' </summary>
    Public Function GetRadiologyProcedures(ByVal prc_code As String, ByVal pe_code As String, ByVal po_code As String, ByVal schemeCode As String, Optional ByVal Insured As Boolean = False, Optional ByVal InsSlNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetRadiologyProcedures(prc_code, pe_code, po_code, schemeCode, Insured, InsSlNo, DoCode)
    End Function

    Public Function Save(ByVal _invDtoList As List(Of GraphicalRadiologyDto), ByVal _OpConsultDto As OpConsultDto, ByVal bSendRequest As Boolean, ByVal DrComments As String) As Boolean
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        ' The last two DAL arguments are always Nothing here, while bSendRequest and DrComments go
        ' through as given.
        Return _RadiologyDAL.Save(_invDtoList, _OpConsultDto, bSendRequest, DrComments, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Leaving VsdDate out gives the default DateTime value, DateTime.MinValue, which is forwarded
    ''' like any other date.
    ''' </summary>
    Public Function GetSavedData(ByVal ptno As String, ByVal vscslno As String, ByVal docode As String, Optional ByVal VsdDate As DateTime = Nothing) As DataTable
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetSavedData(ptno, vscslno, docode, VsdDate, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' _OpConsultDto may be left out, and then Nothing reaches the DAL; the String result comes
    ''' straight from the DAL.
    ''' </summary>
    Public Function Remove(ByVal _invDto As GraphicalRadiologyDto, Optional ByVal _OpConsultDto As OpConsultDto = Nothing) As String
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.Remove(_invDto, _OpConsultDto, Nothing, Nothing)
    End Function
    Public Function GetDefaultRadiologyType(ByVal docode As String) As String
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.GetDefaultRadiologyType(docode)
    End Function
    ''' <summary>
    ''' Mode is forwarded untouched, and this class does not check its value.
    ''' </summary>
    Public Function AddRemoveFavourites(ByVal PoCode As String, ByVal DoCode As String, ByVal Mode As String) As Boolean
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.AddRemoveFavourites(PoCode, DoCode, Mode)
    End Function
    Public Function CheckdataExist(ByVal PrcCode As String) As String
        Dim _RadiologyDAL As New GraphicalRadiologyDAL
        Return _RadiologyDAL.CheckdataExist(PrcCode)
    End Function
End Class
