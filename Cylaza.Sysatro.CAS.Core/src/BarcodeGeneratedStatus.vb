''' <summary>
''' Holds a pair of integer bounds and a Boolean flag behind pass-through properties with no checks,
''' so nothing keeps LastNo at or above StartNo.
''' </summary>
Public Class BarcodeGeneratedStatus : Inherits DTO
#Region "Fields..."

    Private _StartNo As Integer
    Private _LastNo As Integer
    Private _Status As Boolean
#End Region
    Public Sub New()
        ' Assigning Nothing to an Integer or Boolean stores that type's default, so the three
        ' properties start at 0, 0 and False, the same values the fields would hold anyway.
        StartNo = Nothing
        LastNo = Nothing
        Status = Nothing
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Comment for BarcodeGeneratedStatus StartNo
    ''' </summary>
    ''' 
    Public Property StartNo() As Integer
        Get
            Return _StartNo
        End Get
        Set(ByVal value As Integer)
            _StartNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeGeneratedStatus LastNo
    ''' </summary>
    ''' 
    Public Property LastNo() As Integer
        Get
            Return _LastNo
        End Get
        Set(ByVal value As Integer)
            _LastNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeGeneratedStatus Status
    ''' </summary>
    ''' 
    Public Property Status() As Boolean
        Get
            Return _Status
        End Get
        Set(ByVal value As Boolean)
            _Status = value
        End Set
    End Property
#End Region
End Class
