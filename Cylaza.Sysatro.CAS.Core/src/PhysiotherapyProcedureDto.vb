''' <summary>
''' Holds one procedure entry: a date, the integers times, psn_slno and phycount, a remark, pd_code
''' and result_status. Setters accept any value without checks. Fields left unset keep their type
''' defaults: Nothing for pd_code and result_status, zero for the integers, and Date.MinValue for
''' phydate, since Date is a value type and cannot be Nothing. VB identifiers ignore case, so
''' PhysiotherapyProcedureDto in other code resolves to this class.
''' </summary>
Public Class PhysiotherapyprocedureDto

    Inherits DTO
    Private _phydate As Date
    Public Property phydate() As Date
        Get
            Return _phydate
        End Get
        Set(ByVal value As Date)
            _phydate = value
        End Set
    End Property
    Private _times As Integer
    Public Property times() As Integer
        Get
            Return _times
        End Get
        Set(ByVal value As Integer)
            _times = value
        End Set
    End Property
    ''' <summary>
    ''' Only this text field starts as "", so ph_remark reads as an empty string rather than Nothing
    ''' on a fresh instance.
    ''' </summary>
    Private _ph_remark As String = ""
    Public Property ph_remark() As String
        Get
            Return _ph_remark
        End Get
        Set(ByVal value As String)
            _ph_remark = value
        End Set
    End Property
    Private _pd_code As String
    Public Property pd_code() As String
        Get
            Return _pd_code
        End Get
        Set(ByVal value As String)
            _pd_code = value
        End Set
    End Property
    Private _result_status As String
    Public Property result_status() As String
        Get
            Return _result_status
        End Get
        Set(ByVal value As String)
            _result_status = value
        End Set
    End Property
    Private _psn_slno As Integer = 0
    Public Property psn_slno() As Integer
        Get
            Return _psn_slno
        End Get
        Set(ByVal value As Integer)
            _psn_slno = value
        End Set
    End Property
    Private _phycount As Integer
    Public Property phycount() As Integer
        Get
            Return _phycount
        End Get
        Set(ByVal value As Integer)
            _phycount = value
        End Set
    End Property

End Class
