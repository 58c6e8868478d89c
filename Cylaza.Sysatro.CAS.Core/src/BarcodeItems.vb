''' <summary>
''' Holds five string values behind pass-through properties: item code, document type and number,
''' serial and store code. It has no validation and no derived state.
''' </summary>
Public Class BarcodeItems : Inherits DTO
#Region "Fields..."

    ''' <summary>
    ''' No constructor sets these fields, so every property returns Nothing until it is assigned,
    ''' and callers that concatenate or compare them must allow for that.
    ''' </summary>
    Private _ItemCode As String
    Private _ItemDocType As String
    Private _ItemDocNo As String
    Private _ItemSerial As String
    Private _StoreCode As String
#End Region
#Region "Properties"
    ''' <summary>
    ''' Comment for BarcodeItems ItemCode
    ''' </summary>
    ''' 
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            ' The setter stores any value, including Nothing or an empty string, without trimming
            ' or checking length; the same holds for every property in this class.
            _ItemCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeItems ItemDocType
    ''' </summary>
    ''' 
    Public Property ItemDocType() As String
        Get
            Return _ItemDocType
        End Get
        Set(ByVal value As String)
            _ItemDocType = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeItems ItemDocNo
    ''' </summary>
    ''' 
    Public Property ItemDocNo() As String
        Get
            Return _ItemDocNo
        End Get
        Set(ByVal value As String)
            _ItemDocNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeItems ItemSerial
    ''' </summary>
    ''' 
    Public Property ItemSerial() As String
        Get
            Return _ItemSerial
        End Get
        Set(ByVal value As String)
            _ItemSerial = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodeItems StoreCode
    ''' </summary>
    ''' 
    Public Property StoreCode() As String
        Get
            Return _StoreCode
        End Get
        Set(ByVal value As String)
            _StoreCode = value
        End Set
    End Property
#End Region
End Class
