''' <summary>
''' Holds one record on top of the DTO base: text identifiers, a date, a type and description, an
''' amount, a cancel value and several code fields. No field is initialised, so every string reads
''' Nothing and the date reads Date.MinValue until set. Code that persists or displays a new
''' instance must fill the fields first. The properties are plain pass-throughs with no checks.
''' </summary>
Public Class PhPettyCashDto
    Inherits DTO

    Private _Pc_No As String
    Public Property Pc_No() As String
        Get
            Return _Pc_No
        End Get
        Set(ByVal value As String)
            _Pc_No = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so an unset value is Date.MinValue rather than Nothing. Code that
    ''' needs to tell an unentered date from a real one must compare against Date.MinValue.
    ''' </summary>
    Private _Pcd_Date As Date
    Public Property Pcd_Date() As Date
        Get
            Return _Pcd_Date
        End Get
        Set(ByVal value As Date)
            _Pcd_Date = value
        End Set
    End Property

    Private _Pcc_Slno As String
    Public Property Pcc_Slno() As String
        Get
            Return _Pcc_Slno
        End Get
        Set(ByVal value As String)
            _Pcc_Slno = value
        End Set
    End Property

    Private _Pcc_Type As String
    Public Property Pcc_Type() As String
        Get
            Return _Pcc_Type
        End Get
        Set(ByVal value As String)
            _Pcc_Type = value
        End Set
    End Property

    Private _Pcc_Desc As String
    Public Property Pcc_Desc() As String
        Get
            Return _Pcc_Desc
        End Get
        Set(ByVal value As String)
            _Pcc_Desc = value
        End Set
    End Property

    ''' <summary>
    ''' The amount is kept as a String, not a number. Arithmetic or totals need an explicit
    ''' conversion. Text that is not a valid number fails only at that conversion, never here.
    ''' </summary>
    Private _Pcn_Amount As String
    Public Property Pcn_Amount() As String
        Get
            Return _Pcn_Amount
        End Get
        Set(ByVal value As String)
            _Pcn_Amount = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel value is free text, and the class enforces no allowed values.
    ''' </summary>
    Private _Pcc_Cancel As String
    Public Property Pcc_Cancel() As String
        Get
            Return _Pcc_Cancel
        End Get
        Set(ByVal value As String)
            _Pcc_Cancel = value
        End Set
    End Property

    ''' <summary>
    ''' This and the three code fields after it are independent strings, and nothing in the class
    ''' checks them against each other.
    ''' </summary>
    Private _Ou_Code As String
    Public Property Ou_Code() As String
        Get
            Return _Ou_Code
        End Get
        Set(ByVal value As String)
            _Ou_Code = value
        End Set
    End Property

    Private _Cn_Code As String
    Public Property Cn_Code() As String
        Get
            Return _Cn_Code
        End Get
        Set(ByVal value As String)
            _Cn_Code = value
        End Set
    End Property

    Private _Us_Code As String
    Public Property Us_Code() As String
        Get
            Return _Us_Code
        End Get
        Set(ByVal value As String)
            _Us_Code = value
        End Set
    End Property

    Private _Pcc_Mhcode As String
    Public Property Pcc_Mhcode() As String
        Get
            Return _Pcc_Mhcode
        End Get
        Set(ByVal value As String)
            _Pcc_Mhcode = value
        End Set
    End Property
End Class
