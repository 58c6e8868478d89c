' Relays code blue saves and lookups to CACodeBlueDAL, creating a new instance per call so nothing
' is kept between calls.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CACodeBlueBLL

    ''' <summary>
    ''' The header DTO and its list of detail rows go to the data layer in a single call, and the
    ''' Boolean it gives back is returned unchanged.
    ''' </summary>
    Public Function SaveCodeBlueCall(ByVal _Dtdata As CACodeBlueDto, ByVal _Codebluelist As List(Of CACodeBlueDetDto)) As Boolean
        Dim objCodeBlue As New CACodeBlueDAL
        Return objCodeBlue.SaveCodeBlueCall(_Dtdata, _Codebluelist)
    End Function
    Public Function GetCodeBlueDataByCodeBlueSlNo(ByVal _codeBlueNo As String) As DataTable
        Dim objCodeBlue As New CACodeBlueDAL
        Return objCodeBlue.GetCodeBlueDataByCodeBlueSlNo(_codeBlueNo)


    End Function
    Public Function GetCodeBlueDataByPatientNoandVscSlNo(ByVal _PtNo As String, ByVal _VscSlNo As String) As DataTable
        Dim objCodeBlue As New CACodeBlueDAL
        Return objCodeBlue.GetCodeBlueDataByPatientNoandVscSlNo(_PtNo, _VscSlNo)
    End Function

End Class
