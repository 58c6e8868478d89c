''' <summary>
''' Mobile-app support methods that insert, verify and remove app tokens through a new
''' SqlDataLayer.MobAppSettingsDAL per call and return its Boolean result. VerifyAppToken forwards
''' an empty user code when none is given. GetHospitalList uses EMRAppDAL instead. It forwards a
''' list size of 100 by default and always passes an empty string as the fourth argument.
''' </summary>
Public Class MobAppSettingsBLL
    Public Function InsertAppToken(ByVal AppID As String, ByVal AppToken As String, ByVal UserCode As String) As Boolean
        Return New SqlDataLayer.MobAppSettingsDAL().InsertAppToken(AppID, AppToken, UserCode)
    End Function
    Public Function VerifyAppToken(AppID As String, ByVal AppToken As String, ByVal sVerificationMode As String, Optional ByVal UserCode As String = "") As Boolean
        Return New SqlDataLayer.MobAppSettingsDAL().VerifyAppToken(AppID, AppToken, sVerificationMode, UserCode)
    End Function
    Public Function RemoveUserToken(ByVal AppID As String, ByVal UserToken As String, ByVal UserCode As String) As Boolean
        Return New SqlDataLayer.MobAppSettingsDAL().RemoveUserToken(AppID, UserToken, UserCode)
    End Function
    Public Function GetHospitalList(sUserCode As String, Optional sHospitalCode As String = "", Optional ListCount As Integer = 100) As DataTable
        Return New SqlDataLayer.EMRAppDAL().GetHospitalList(sUserCode, sHospitalCode, ListCount, "")
    End Function
End Class
