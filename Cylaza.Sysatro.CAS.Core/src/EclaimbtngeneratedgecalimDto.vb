''' <summary>
''' Sealed RequestedComponents row: a flag, text identifiers and two Double amounts that default to
''' 0.
''' </summary>
Public NotInheritable Class EclaimbtngeneratedgecalimDto
    Public Property chkflg As Boolean

    Public Property Strmodule As String

    Public Property strmuduleSlno As String

    Public Property StrInsSlno As String

    Public Property subamount As Double
    Public Property Ptpay As Double
    Public Property PtNo As String
End Class
