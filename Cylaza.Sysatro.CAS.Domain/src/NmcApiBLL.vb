' Forwards visit data reads, multi-hospital detail lookups, user validation and API token calls to
' NmcApiDAL, making a new DAL object in every method. Token handling is split across calls:
' GenerateTokenData hands an app id and a token to generateToken, while GetApIToken reads by app
' id and GetTokenValidity reads by token.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NmcApiBLL

 Public Function GetVisitDataList(ByVal sFromDate As Date, ByVal sTodate As Date, ByVal _mhcode As String) As DataTable
  Dim _NmcApiDAL As New NmcApiDAL
  Return _NmcApiDAL.GetVisitDataList(sFromDate, sTodate, _mhcode)
 End Function
 Public Function GetVisitDataListforIP(ByVal sFromDate As Date, ByVal sTodate As Date, ByVal _mhcode As String) As DataTable
  Dim _NmcApiDAL As New NmcApiDAL
  Return _NmcApiDAL.GetVisitDataListforIP(sFromDate, sTodate, _mhcode)
 End Function
 Public Function GetMultihospitalDetails(ByVal hocSenderId As String) As DataTable
  Dim MultiHospitalDAL As New NmcApiDAL
  Return MultiHospitalDAL.getMultihospitalDetails(hocSenderId)
 End Function
 ''' <summary>
 ''' Declared without an As clause, so the return type is Object and callers get the DAL result
 ''' untyped.
 ''' </summary>
 Public Function ValidateUser(ByVal UserName As String, ByVal AuthorizationID As String)
  Dim UserValidateDAL As New NmcApiDAL
  Return UserValidateDAL.ValidateUser(UserName, AuthorizationID)
 End Function

 ''' <summary>
 ''' A Sub, so whatever generateToken yields is not returned to the caller.
 ''' </summary>
 Public Sub GenerateTokenData(Apc_AppId As String, RandomToken As String)
  Dim TokenDataDAL As New NmcApiDAL
  TokenDataDAL.generateToken(Apc_AppId, RandomToken)
 End Sub
 Public Function GetApIToken(ByVal AppID As String) As String
  Dim AppliToken As New NmcApiDAL
  Return AppliToken.getApIToken(AppID)
 End Function
 Public Function GetTokenValidity(ByVal Apptoken As String) As String
  Dim TokenValidity As New NmcApiDAL
  Return TokenValidity.getTokenValidity(Apptoken)
 End Function

End Class
