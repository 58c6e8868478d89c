' Gives the user-profile screens one entry point, backed by UserProfileDAL, for profile
' maintenance, login checks, rights lookup, password and default settings, and session handling.
' Only Create and Update add logic of their own: they run IsValid first, which throws on the first
' field that breaks a length or blank rule, so an invalid profile never reaches the data layer.
' Every other method builds a new UserProfileDAL for the call and returns its result unchanged.
' The class therefore holds no state, and calls may come in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class UserProfileBLL
    ''' <summary>
    ''' Checks the fields in a fixed order and throws a plain Exception for the first rule broken,
    ''' so a caller sees one message even when several fields are wrong. It never returns False.
    ''' Lengths are measured after Trim: a 72-character name with two trailing spaces counts as 70
    ''' and passes, while 71 trimmed characters fails. Name and short name must be non-blank;
    ''' designation, email and mobile have only upper limits and may be blank. A field that is
    ''' Nothing raises a NullReferenceException from Trim before any rule message.
    ''' </summary>
    Public Function IsValid(ByVal hUserdto As UserProfileDto) As Boolean
        If hUserdto.UserName.Trim.Length > 70 Then
            Throw New Exception("User Name length exceeds [" & hUserdto.UserName.Trim.Length & "] the limit of 70 characters.")
        ElseIf hUserdto.UserName.Trim.Length = 0 Then
            Throw New Exception("User Name cannot be blank.")
        ElseIf hUserdto.UserShortName.Trim.Length > 15 Then
            Throw New Exception("Short Name length exceeds [" & hUserdto.UserShortName.Trim.Length & "] the limit of 15 characters.")
        ElseIf hUserdto.UserShortName.Trim.Length = 0 Then
            Throw New Exception("Short Name cannot be blank.")
        ElseIf hUserdto.UserDesigCode.Trim.Length > 4 Then
            Throw New Exception("User Designation length exceeds [" & hUserdto.UserDesigCode.Trim.Length & "] the limit of 4 characters.")
        ElseIf hUserdto.UserEmail.Trim.Length > 50 Then
            Throw New Exception("User Email length exceeds [" & hUserdto.UserEmail.Trim.Length & "] the limit of 50 characters.")
        ElseIf hUserdto.UserMobileNo.Trim.Length > 20 Then
            Throw New Exception("User Mobile No length exceeds [" & hUserdto.UserMobileNo.Trim.Length & "] the limit of 20 characters.")
        End If
        Return True
    End Function
    Public Function Create(ByVal hUserdto As UserProfileDto) As UserProfileDto
        Dim hUserDal As New UserProfileDAL
        ' The Boolean result is not needed here, because IsValid signals failure only by throwing.
        ' The next line therefore runs only for a profile that passed every rule.
        IsValid(hUserdto)
        Return hUserDal.CreateUserProfile(hUserdto)
    End Function
    Public Function Update(ByVal hUserdto As UserProfileDto) As UserProfileDto
        Dim hUserDal As New UserProfileDAL
        ' Update applies exactly the same rules as Create, so the limits hold for both new and
        ' changed profiles.
        IsValid(hUserdto)
        Return hUserDal.UpdateUserProfile(hUserdto)
    End Function
    Public Function Delete(ByVal nId As Long) As Boolean
        Dim hUserDal As New UserProfileDAL
        Return hUserDal.DeleteUserProfile(nId)
    End Function
    Public Function Retrieve(ByVal _Criteria As Criteria) As IEnumerable(Of UserProfileDto)
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserProfile(_Criteria)
    End Function
    Public Function RetrieveAsDt() As DataTable
        Dim hUserDal As New UserProfileDAL
        Return hUserDal.GetUserProfileAsDt()
    End Function
    Public Function RetrieveAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserProfileAsDt(_Criteria)
    End Function
    Public Function GetUserProfile(ByVal UserCode As String) As UserProfileDto
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserProfile(UserCode)
    End Function

    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As UserProfileDto
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.ValidateUser(UserName, Password)
    End Function
    ''' <summary>
    ''' Always passes False as the DAL's fourth argument, so callers of this overload cannot set it.
    ''' ValidateOnly is forwarded as given, and the result comes back as a String rather than the
    ''' profile DTO the two-argument overload returns.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String, ByVal ValidateOnly As Boolean) As String
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.ValidateUser(UserName, Password, ValidateOnly, False)
    End Function

    Public Function GetUserRights(ByVal UserCode As String, ByVal ModuleCode As String, ByVal AccessOption As String, ByVal MhCode As String) As UserRightsDto
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserRights(UserCode, ModuleCode, AccessOption, MhCode)
    End Function

    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "") As Data.DataTable
        Dim oUserProfileDal As New UserProfileDAL
        Return oUserProfileDal.GetDatatable(sFilterConditions)
    End Function

#Region "ChangePassword"
    ''' <summary>
    ''' InputUserAsCode defaults to False when omitted and is forwarded with the three strings
    ''' unchanged. Success or failure is whatever Boolean the DAL reports.
    ''' </summary>
    Public Function ChangePassword(ByVal UserName As String, ByVal OldPassword As String, ByVal NewPassword As String, Optional ByVal InputUserAsCode As Boolean = False) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.ChangePassword(UserName, OldPassword, NewPassword, InputUserAsCode)
    End Function

#End Region

#Region "Set Default Module"
    Public Function SetDefaultModule(ByVal UserCode As String, ByVal ModuleCode As String, ByVal HospitalCode As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.SetDefaultModule(UserCode, ModuleCode, HospitalCode)
    End Function
#End Region

#Region "SET Default Hosp Code"
    Public Function SetDefaultHospital(ByVal UserCode As String, ByVal HospitalCode As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.SetDefaultHospital(UserCode, HospitalCode)
    End Function
#End Region

    ''' <summary>
    ''' Forwards to the DAL's GetUsersByMenu, passing the name and password, and returns its profile
    ''' DTO.
    ''' </summary>
    Public Function GetUsersbyPage(UserName As String, PassWord As String) As UserProfileDto
        Dim oUserProfileDal As New UserProfileDAL
        Return oUserProfileDal.GetUsersByMenu(UserName, PassWord)
    End Function
    Public Function GetDefaultDoctor(ByVal _usCode As String, ByVal _MhCode As String) As String
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetDefaultDoctor(_usCode, _MhCode)
    End Function

    Public Function UpdateLastPingTime(ModuleCode As String, UserCode As String) As Boolean

        Dim hUserDal As New UserProfileDAL
        Return hUserDal.UpdateLastPingTime(ModuleCode, UserCode)

    End Function

    ''' <summary>
    ''' Both parameters are optional. A bare call forwards an empty user code with
    ''' ExludeCurrentSession set to True.
    ''' </summary>
    Public Function GetActiveLoginList(Optional ByVal UserCode As String = "", Optional ByVal ExludeCurrentSession As Boolean = True) As DataTable
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetActiveLoginList(UserCode, ExludeCurrentSession)
    End Function

    ''' <summary>
    ''' LogoutCurrentSession, ForceLogoutSession and ForceLogoutAllOtherSessions differ only in
    ''' which DAL method they call. The first two take a session id and the last takes a user code.
    ''' </summary>
    Public Function LogoutCurrentSession(ByVal SessionId As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.LogoutCurrentSession(SessionId)
    End Function

    Public Function ForceLogoutSession(ByVal SessionId As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.ForceLogoutSession(SessionId)
    End Function
    Public Function ForceLogoutAllOtherSessions(ByVal UserCode As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.ForceLogoutAllOtherSessions(UserCode)
    End Function
    Public Function GetNurseUserbyUsCode(ByVal UsCode As String) As Data.DataTable
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetNurseUserbyUsCode(UsCode)
    End Function
    Public Function GetUserGroups(ByVal UserCode As String) As DataTable
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserGroups(UserCode)
    End Function

    Public Function GetLoginDoctorName(ByVal DoCode As String) As String
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetLoginDoctorName(DoCode)
    End Function
    ''' <summary>
    ''' Takes the same four arguments as GetUserRights and forwards them in the same order, but to a
    ''' different DAL lookup.
    ''' </summary>
    Public Function GetUserRightsByUniqueid(ByVal UserCode As String, ByVal ModuleCode As String, ByVal AccessOption As String, ByVal MhCode As String) As UserRightsDto
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserRightsByUniqueid(UserCode, ModuleCode, AccessOption, MhCode)
    End Function
    Public Function GetUserDetails(ByVal usCode As String) As String
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.GetUserDetails(usCode)
    End Function
    Public Function Getusercode() As DataTable
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.Getusercode()
    End Function
    ''' <summary>
    ''' The reminder day count is forwarded without a range check here, so zero or negative values
    ''' reach the DAL as given.
    ''' </summary>
    Public Function SaveResetPwdReminder(ByVal nRemindays As Integer, ByVal usCode As String) As Boolean
        Dim hUserDAL As New UserProfileDAL
        Return hUserDAL.SaveResetPwdReminder(nRemindays, usCode)
    End Function
End Class
