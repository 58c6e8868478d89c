''' <summary>
''' Every string field in this class starts as "" rather than Nothing, so a new instance can be
''' read, compared or concatenated without a null check. The one exception is the contract date,
''' which is a value type.
''' </summary>
Public Class InsuranceHospitalDto
    ''' <summary>
    ''' A setter accepts Nothing and stores it over the "" default, so the empty-string guarantee
    ''' only holds for properties that were never assigned.
    ''' </summary>
    Private _HIC_SLNO As String = ""
    ''' <summary>
    ''' S value of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_SLNO() As String
        Get
            Return _HIC_SLNO
        End Get
        Set(ByVal value As String)
            _HIC_SLNO = value
        End Set
    End Property

    Private _INSSLNO As String = ""
    ''' <summary>
    ''' Insurance S no of INS_MAS table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property INSSLNO() As String
        Get
            Return _INSSLNO
        End Get
        Set(ByVal value As String)
            _INSSLNO = value
        End Set
    End Property

    Private _INSUNIQUE As String = ""
    ''' <summary>
    ''' Insurance unique code of INS_MAS table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property INSUNIQUE() As String
        Get
            Return _INSUNIQUE
        End Get
        Set(ByVal value As String)
            _INSUNIQUE = value
        End Set
    End Property

    Private _HIC_POLICYNO As String = ""
    ''' <summary>
    ''' Hospital insurance policy no of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_POLICYNO() As String
        Get
            Return _HIC_POLICYNO
        End Get
        Set(ByVal value As String)
            _HIC_POLICYNO = value
        End Set
    End Property

    ''' <summary>
    ''' This field has no initializer and Date cannot be Nothing, so an unset contract date reads as
    ''' Date.MinValue (1/1/0001 00:00:00). Test for that value before saving or comparing it.
    ''' </summary>
    Private _HID_DATE As Date
    ''' <summary>
    ''' Hospital insurance contract date of HMS_INS_DETAIL  table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HID_DATE() As Date
        Get
            Return _HID_DATE
        End Get
        Set(ByVal value As Date)
            _HID_DATE = value
        End Set
    End Property

    Private _HIC_BENEFICIARY As String = ""
    ''' <summary>
    ''' Hospital insurance benificiary of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_BENEFICIARY() As String
        Get
            Return _HIC_BENEFICIARY
        End Get
        Set(ByVal value As String)
            _HIC_BENEFICIARY = value
        End Set
    End Property

    Private _HIC_ADD1 As String = ""
    ''' <summary>
    ''' Primary Address of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_ADD1() As String
        Get
            Return _HIC_ADD1
        End Get
        Set(ByVal value As String)
            _HIC_ADD1 = value
        End Set
    End Property

    Private _HIC_ADD2 As String = ""
    ''' <summary>
    ''' Secondary Address of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_ADD2() As String
        Get
            Return _HIC_ADD2
        End Get
        Set(ByVal value As String)
            _HIC_ADD2 = value
        End Set
    End Property

    Private _HIC_ADD3 As String = ""
    ''' <summary>
    ''' Third Address of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_ADD3() As String
        Get
            Return _HIC_ADD3
        End Get
        Set(ByVal value As String)
            _HIC_ADD3 = value
        End Set
    End Property

    Private _HIC_ADD4 As String = ""
    ''' <summary>
    ''' Fourth Address of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_ADD4() As String
        Get
            Return _HIC_ADD4
        End Get
        Set(ByVal value As String)
            _HIC_ADD4 = value
        End Set
    End Property

    ''' <summary>
    ''' The premium is kept as text, so this class checks no number format, sign or range. Callers
    ''' must parse it, and an empty string, the default, will not parse as a number.
    ''' </summary>
    Private _HIN_PREMIUM As String = ""
    ''' <summary>
    ''' Hospital Insurance contract premium of HMS_INS_DETAIL table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIN_PREMIUM() As String
        Get
            Return _HIN_PREMIUM
        End Get
        Set(ByVal value As String)
            _HIN_PREMIUM = value
        End Set
    End Property

    ''' <summary>
    ''' The maximum limit is also text with no numeric check here. It is not compared with the
    ''' premium or with any amount, so any limit rule has to be applied by the caller.
    ''' </summary>
    Private _HIN_MAXLIMIT As String = ""
    ''' <summary>
    ''' Hospital Insurance contract maximum limit of HMS_INS_DETAIL table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIN_MAXLIMIT() As String
        Get
            Return _HIN_MAXLIMIT
        End Get
        Set(ByVal value As String)
            _HIN_MAXLIMIT = value
        End Set
    End Property

    ''' <summary>
    ''' The user code is stored as given, with no check that it is filled in before a save.
    ''' </summary>
    Private _US_CODE As String = ""
    ''' <summary>
    ''' User code to update or save of HMS_INS_DETAIL table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel flag is free text. No set of allowed values is enforced here, so readers must
    ''' agree on the exact strings, and "" means it was never set.
    ''' </summary>
    Private _HIC_CANCEL As String = ""
    ''' <summary>
    ''' Flag to save cancel status  of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_CANCEL() As String
        Get
            Return _HIC_CANCEL
        End Get
        Set(ByVal value As String)
            _HIC_CANCEL = value
        End Set
    End Property

    Private _MH_CODE As String = ""
    ''' <summary>
    ''' Hospital code of HMS_INS_DETAIL table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property

    Private _HIC_REMARKS As String = ""
    ''' <summary>
    ''' Remarks of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_REMARKS() As String
        Get
            Return _HIC_REMARKS
        End Get
        Set(ByVal value As String)
            _HIC_REMARKS = value
        End Set
    End Property

    Private _HIC_PHONE As String = ""
    ''' <summary>
    ''' Hospital insurance phone number of HMS_INS_COMP table
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HIC_PHONE() As String
        Get
            Return _HIC_PHONE
        End Get
        Set(ByVal value As String)
            _HIC_PHONE = value
        End Set
    End Property

    ''' <summary>
    ''' The list is created with the instance so Add works at once on a new object. The setter
    ''' stores the caller's list itself, not a copy, so later changes to that list show here, and
    ''' assigning Nothing removes the empty-list default.
    ''' </summary>
    Private _HospInsDetails As New List(Of InsuranceHospitalDetailDto)()
    ''' <summary>
    ''' Insurance hospital detail list
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HospInsDetails() As List(Of InsuranceHospitalDetailDto)
        Get
            Return _HospInsDetails
        End Get
        Set(ByVal value As List(Of InsuranceHospitalDetailDto))
            _HospInsDetails = value
        End Set
    End Property
End Class
