''' <summary>
''' Exposes RetStoreItem, a list of the nested StockConsum type that starts empty and is returned by
''' reference for callers to fill.
''' </summary>
Public Class StockConsumptionDto

    Public Class StockConsum
    End Class
    Private _RetStoreItem As List(Of StockConsum) = New List(Of StockConsum)
    Public Property RetStoreItem() As List(Of StockConsum)
        Get
            Return _RetStoreItem
        End Get
        Set(ByVal value As List(Of StockConsum))
            _RetStoreItem = value
        End Set
    End Property


End Class
