''' <summary>
''' Carries eight string values for one record. Each public property is backed by a single private
''' field that its getter returns and its setter overwrites, with no validation, trimming or
''' conversion. DOC_MOBILE and DOC_EMAIL are plain text, and nothing here checks their format. All
''' fields start as Nothing and may be assigned in any order. DO_CODE and US_CODE also appear as
''' property names on LabBillingDto, but neither class references the other or copies values between
''' them.
''' </summary>
Public Class ReferenceDoctorDto

    Private _DO_CODE As String
    Private _DOC_NAME As String
    Private _DOC_ALIAS As String
    Private _DOC_QUAL As String
    Private _RH_CODE As String
    Private _DOC_MOBILE As String
    Private _DOC_EMAIL As String
    Private _US_CODE As String

    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(value As String)
            _DO_CODE = value
        End Set
    End Property

    Public Property DOC_NAME() As String
        Get
            Return _DOC_NAME
        End Get
        Set(value As String)
            _DOC_NAME = value
        End Set
    End Property

    Public Property DOC_ALIAS() As String
        Get
            Return _DOC_ALIAS
        End Get
        Set(value As String)
            _DOC_ALIAS = value
        End Set
    End Property

    Public Property DOC_QUAL() As String
        Get
            Return _DOC_QUAL
        End Get
        Set(value As String)
            _DOC_QUAL = value
        End Set
    End Property

    Public Property RH_CODE() As String
        Get
            Return _RH_CODE
        End Get
        Set(value As String)
            _RH_CODE = value
        End Set
    End Property

    Public Property DOC_MOBILE() As String
        Get
            Return _DOC_MOBILE
        End Get
        Set(value As String)
            _DOC_MOBILE = value
        End Set
    End Property

    Public Property DOC_EMAIL() As String
        Get
            Return _DOC_EMAIL
        End Get
        Set(value As String)
            _DOC_EMAIL = value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(value As String)
            _US_CODE = value
        End Set
    End Property
End Class
