''' <summary>
''' Pairs a header of three strings with a list of LabResultWorkListInfo rows, each row holding the
''' codes and serials for one work entry. The header strings start as empty strings, while the list
''' stays Nothing until a caller assigns one, so code that adds rows must create the list first.
''' Both classes are sealed and hold no logic.
''' </summary>
Public NotInheritable Class LabResultWorkListDto
    Private _SerialNo As String = ""
    Public Property SerialNo() As String
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As String)
            _SerialNo = value
        End Set
    End Property

    Private _MHcode As String = ""
    Public Property MHcode() As String
        Get
            Return _MHcode
        End Get
        Set(ByVal value As String)
            _MHcode = value
        End Set
    End Property

    Private _UserCode As String = ""
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property

    ''' <summary>
    ''' Not initialised: reading WorkNumList on a new instance returns Nothing, and calling Add on
    ''' that result throws NullReferenceException.
    ''' </summary>
    Private _WorkNumList As List(Of LabResultWorkListInfo)
    Public Property WorkNumList() As List(Of LabResultWorkListInfo)
        Get
            Return _WorkNumList
        End Get
        Set(ByVal value As List(Of LabResultWorkListInfo))
            _WorkNumList = value
        End Set
    End Property
End Class
''' <summary>
''' Its six string properties have no initialisers, so unlike the header fields above they start as
''' Nothing rather than empty strings; code that concatenates or compares them should allow for
''' that.
''' </summary>
Public NotInheritable Class LabResultWorkListInfo
    Private _WorkGroupCode As String
    Public Property WorkGroupCode() As String
        Get
            Return _WorkGroupCode
        End Get
        Set(ByVal value As String)
            _WorkGroupCode = value
        End Set
    End Property

    Private _SubProcedure As String
    Public Property SubProcedure() As String
        Get
            Return _SubProcedure
        End Get
        Set(ByVal value As String)
            _SubProcedure = value
        End Set
    End Property

    Private _BillSerail As String
    Public Property BillSerail() As String
        Get
            Return _BillSerail
        End Get
        Set(ByVal value As String)
            _BillSerail = value
        End Set
    End Property

    Private _BillDetailSerial As String
    Public Property BillDetailSerial() As String
        Get
            Return _BillDetailSerial
        End Get
        Set(ByVal value As String)
            _BillDetailSerial = value
        End Set
    End Property

    Private _ProcedureGroup As String
    Public Property ProcedureGroup() As String
        Get
            Return _ProcedureGroup
        End Get
        Set(ByVal value As String)
            _ProcedureGroup = value
        End Set
    End Property

    Private _WorkNum As String
    Public Property WorkNum() As String
        Get
            Return _WorkNum
        End Get
        Set(ByVal value As String)
            _WorkNum = value
        End Set
    End Property
End Class
