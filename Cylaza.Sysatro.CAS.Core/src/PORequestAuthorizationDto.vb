''' <summary>
''' Holds four text fields, named after their source columns, as plain read/write properties; unlike
''' the DTO-derived classes nearby it has no base class or constructor.
''' </summary>
Public Class PORequestAuthorizationDto
    ''' <summary>
    ''' None of the four fields has an initializer, so each reads as Nothing until it is set.
    ''' </summary>
    Private _DA_CODE_LV2 As String
    Property DA_CODE_LV2() As String
        Get
            Return _DA_CODE_LV2
        End Get
        Set(ByVal Value As String)
            _DA_CODE_LV2 = Value
        End Set
    End Property

    Private _INC_SLNO As String
    Property INC_SLNO() As String
        Get
            Return _INC_SLNO
        End Get
        Set(ByVal Value As String)
            _INC_SLNO = Value
        End Set
    End Property

    Private _IT_CODE As String
    Property IT_CODE() As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal Value As String)
            _IT_CODE = Value
        End Set
    End Property

    Private _ITN_SLNO As String
    Property ITN_SLNO() As String
        Get
            Return _ITN_SLNO
        End Get
        Set(ByVal Value As String)
            _ITN_SLNO = Value
        End Set
    End Property
End Class
