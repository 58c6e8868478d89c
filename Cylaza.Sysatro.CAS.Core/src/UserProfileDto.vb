''' <summary>
''' Holds one user profile's values as plain get/set properties over private fields, with no
''' validation or derived values. Booleans start False, GroupCode and IdleTimoutMinutes start at 0,
''' dates start at DateTime.MinValue and strings start at Nothing. GroupCode is a Long, the same
''' type as UserGroupDto.GroupCode, so the two compare without conversion. EnableChat and
''' ResetPwdFirstLogin are strings, while ResetPassword, Active and AllowPublicAccess are Booleans,
''' so the accepted values of the string settings are decided by callers, not here.
''' </summary>
Public Class UserProfileDto

    ''' <summary>
    ''' UserCode, UserName, UserShortName and UserRealName are separate strings, and setting one
    ''' never fills or changes another.
    ''' </summary>
    Private _UserCode As String
    Private _UserName As String
    Private _UserShortName As String
    ''' <summary>
    ''' UserDesigCode and UserDesignation are stored independently, so nothing here keeps the code
    ''' and the text in step.
    ''' </summary>
    Private _UserDesigCode As String
    Private _UserDesignation As String
    Private _UserEmail As String
    Private _UserMobileNo As String
    ''' <summary>
    ''' ResetPassword is a Boolean and ResetPwdFirstLogin is a string, and this class never keeps
    ''' the two in step.
    ''' </summary>
    Private _ResetPassword As Boolean
    Private _UserPassword As String
    Private _Active As Boolean
    Private _GroupCode As Long
    ''' <summary>
    ''' EditDate is not stamped on set; it stays DateTime.MinValue until a caller assigns it.
    ''' </summary>
    Private _EditDate As DateTime
    Private _DoctorCode As String
    Private _UserRealName As String
    Private _DefaultModule As String
    Private _DefaultHospital As String
    Private _EnableChat As String
    ''' <summary>
    ''' No range check is made, so 0, negative or very large minute counts are all stored as given.
    ''' </summary>
    Private _IdleTimoutMinutes As Integer
    Private _ResetPwdFirstLogin As String
    ''' <summary>
    ''' LastPwdResetDate and RemindPwdResetDate are independent; nothing here derives the reminder
    ''' from the last reset or checks their order.
    ''' </summary>
    Private _LastPwdResetDate As DateTime
    Private _RemindPwdResetDate As DateTime
    Private _AllowPublicAccess As Boolean


    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    Public Property UserShortName() As String
        Get
            Return _UserShortName
        End Get
        Set(ByVal value As String)
            _UserShortName = value
        End Set
    End Property

    Public Property UserDesigCode() As String
        Get
            Return _UserDesigCode
        End Get
        Set(ByVal value As String)
            _UserDesigCode = value
        End Set
    End Property

    Public Property UserDesignation() As String
        Get
            Return _UserDesignation
        End Get
        Set(ByVal value As String)
            _UserDesignation = value
        End Set
    End Property

    Public Property UserEmail() As String
        Get
            Return _UserEmail
        End Get
        Set(ByVal value As String)
            _UserEmail = value
        End Set
    End Property

    Public Property UserMobileNo() As String
        Get
            Return _UserMobileNo
        End Get
        Set(ByVal value As String)
            _UserMobileNo = value
        End Set
    End Property

    Public Property ResetPassword() As Boolean
        Get
            Return _ResetPassword
        End Get
        Set(ByVal value As Boolean)
            _ResetPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Returned exactly as assigned, with no transformation in this class.
    ''' </summary>
    Public Property UserPassword() As String
        Get
            Return _UserPassword
        End Get
        Set(ByVal value As String)
            _UserPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so a profile built without setting Active reads as inactive.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property

    Public Property GroupCode() As Long
        Get
            Return _GroupCode
        End Get
        Set(ByVal value As Long)
            _GroupCode = value
        End Set
    End Property

    Public Property EditDate() As DateTime
        Get
            Return _EditDate
        End Get
        Set(ByVal value As DateTime)
            _EditDate = value
        End Set
    End Property

    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property


    Public Property UserRealName() As String
        Get
            Return _UserRealName
        End Get
        Set(ByVal value As String)
            _UserRealName = value
        End Set
    End Property

    ''' <summary>
    ''' DefaultModule and DefaultHospital are free strings, and no check ties them to existing
    ''' values.
    ''' </summary>
    Public Property DefaultModule() As String
        Get
            Return _DefaultModule
        End Get
        Set(ByVal value As String)
            _DefaultModule = value
        End Set
    End Property

    Public Property DefaultHospital() As String
        Get
            Return _DefaultHospital
        End Get
        Set(ByVal value As String)
            _DefaultHospital = value
        End Set
    End Property

    Public Property EnableChat() As String
        Get
            Return _EnableChat
        End Get
        Set(ByVal value As String)
            _EnableChat = value
        End Set
    End Property

    Public Property IdleTimoutMinutes() As Integer
        Get
            Return _IdleTimoutMinutes
        End Get
        Set(ByVal value As Integer)
            _IdleTimoutMinutes = value
        End Set
    End Property

    Public Property ResetPwdFirstLogin() As String
        Get
            Return _ResetPwdFirstLogin
        End Get
        Set(ByVal value As String)
            _ResetPwdFirstLogin = value
        End Set
    End Property

    Public Property LastPwdResetDate() As DateTime
        Get
            Return _LastPwdResetDate
        End Get
        Set(ByVal value As DateTime)
            _LastPwdResetDate = value
        End Set
    End Property

    Public Property RemindPwdResetDate() As DateTime
        Get
            Return _RemindPwdResetDate
        End Get
        Set(ByVal value As DateTime)
            _RemindPwdResetDate = value
        End Set
    End Property

    ''' <summary>
    ''' AllowPublicAccess defaults to False for a new instance and changes only when a caller sets
    ''' it.
    ''' </summary>
    Public Property AllowPublicAccess() As Boolean
        Get
            Return _AllowPublicAccess
        End Get
        Set(ByVal value As Boolean)
            _AllowPublicAccess = value
        End Set
    End Property


End Class
