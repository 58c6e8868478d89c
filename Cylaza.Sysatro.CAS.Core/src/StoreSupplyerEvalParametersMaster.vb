''' <summary>
''' Holds a range given by FromVal and ToVal, a weight value and a type text as plain read/write
''' properties with no logic.
''' </summary>
Public Class StoreSupplyerEvalParametersMaster
    ''' <summary>
    ''' The three Integers start at 0 and Type starts as an empty string; nothing here checks that
    ''' FromVal is not above ToVal.
    ''' </summary>
    Private _ToVal As Integer = 0
    Public Property ToVal() As Integer
        Get
            Return Me._ToVal
        End Get
        Set(ByVal Value As Integer)
            Me._ToVal = Value
        End Set
    End Property

    Private _FromVal As Integer = 0
    Public Property FromVal() As Integer
        Get
            Return Me._FromVal
        End Get
        Set(ByVal Value As Integer)
            Me._FromVal = Value
        End Set
    End Property

    Private _WeitageVal As Integer = 0
    Public Property WeitageVal() As Integer
        Get
            Return Me._WeitageVal
        End Get
        Set(ByVal Value As Integer)
            Me._WeitageVal = Value
        End Set
    End Property

    Private _Type As String = ""
    Public Property Type() As String
        Get
            Return Me._Type
        End Get
        Set(ByVal Value As String)
            Me._Type = Value
        End Set
    End Property
End Class
