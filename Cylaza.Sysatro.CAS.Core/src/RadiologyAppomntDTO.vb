''' <summary>
''' Holds one record of values as plain get/set properties, each reading and writing exactly one
''' private field, with no validation, calculation or cross-field checks, so every rule about these
''' values lives in the code that fills and reads an instance; the defaults below are what a freshly
''' constructed instance reports.
''' </summary>
Public Class RadiologyAppomntDTO

    Private _EQBLK_No As Integer
    ''' <summary>
    ''' These String fields start as empty strings rather than Nothing, so string methods on a new
    ''' instance do not throw, though a caller can still assign Nothing through a setter.
    ''' </summary>
    Private _EQ_Code As String = ""
    Private _EQ_TypeCode As String = ""

    ''' <summary>
    ''' The three Date fields have no initializer, so until set they hold Date.MinValue; the date
    ''' and the two times are stored separately, and nothing here requires the from-time to come
    ''' before the to-time.
    ''' </summary>
    Private _EQBLK_Date As Date
    Private _EQBLK_FrmTime As Date
    Private _EQBLK_ToTime As Date

    Private _EQBLK_Remarks As String = ""
    ''' <summary>
    ''' A Char defaulting to "N", held as a single character.
    ''' </summary>
    Private _EQBLK_Cancel As Char = "N"
    Private _EQBLK_User As String = ""

#Region "Property Decleration"

    Public Property EQBLK_No As Integer
        Get
            Return _EQBLK_No
        End Get
        Set(value As Integer)
            _EQBLK_No = value
        End Set
    End Property

    Public Property EQ_Code As String
        Get
            Return _EQ_Code
        End Get
        Set(value As String)
            _EQ_Code = value
        End Set
    End Property

    Public Property EQ_TypeCode As String
        Get
            Return _EQ_TypeCode
        End Get
        Set(value As String)
            _EQ_TypeCode = value
        End Set
    End Property

    Public Property EQBLK_Date As Date
        Get
            Return _EQBLK_Date
        End Get
        Set(value As Date)
            _EQBLK_Date = value
        End Set
    End Property

    Public Property EQBLK_FrmTime As Date
        Get
            Return _EQBLK_FrmTime
        End Get
        Set(value As Date)
            _EQBLK_FrmTime = value
        End Set
    End Property

    Public Property EQBLK_ToTime As Date
        Get
            Return _EQBLK_ToTime
        End Get
        Set(value As Date)
            _EQBLK_ToTime = value
        End Set
    End Property

    Public Property EQBLK_Remarks As String
        Get
            Return _EQBLK_Remarks
        End Get
        Set(value As String)
            _EQBLK_Remarks = value
        End Set
    End Property

    Public Property EQBLK_Cancel As Char
        Get
            Return _EQBLK_Cancel
        End Get
        Set(value As Char)
            _EQBLK_Cancel = value
        End Set
    End Property

    Public Property EQBLK_User As String
        Get
            Return _EQBLK_User
        End Get
        Set(value As String)
            _EQBLK_User = value
        End Set
    End Property

#End Region

End Class
