''' <summary>
''' Holds one result entry as plain auto-implemented String properties with no initializers, so
''' every value starts as Nothing until a caller sets it. The class derives from DTO. It exposes
''' HideResult and ProvisionalResult through ICommondata, and ReturnRemark and ReturnStatus through
''' ILabVerificationCheckDTO, so code that works only with those interfaces can read and set these
''' four properties.
''' </summary>
Public Class DCResultEntryDto
    Inherits DTO
    Implements ICommondata, ILabVerificationCheckDTO

    Public Property Slno() As String
    Public Property Neutro() As String
    Public Property Lymph() As String
    Public Property Eosin() As String
    Public Property Mono() As String
    Public Property Baso() As String
    Public Property Blast() As String
    Public Property PMeylo() As String
    Public Property Meylo() As String
    Public Property MMeylo() As String
    Public Property Stab() As String
    Public Property Mode() As String
    Public Property Others() As String
    Public Property BillNo() As String
    Public Property BmcCnt() As String
    Public Property EntryDone() As String
    ''' <summary>
    ''' Implementing the interface member directly means a read or write through ICommondata and one
    ''' through this class use the same stored value.
    ''' </summary>
    Public Property HideResult() As String Implements ICommondata.HideResult
    Public Property OuCode() As String
    Public Property PdCode() As String
    Public Property PdSubCode() As String
    Public Property ProvisionalResult() As String Implements ICommondata.ProvisionalResult
    Public Property ReturnRemark() As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus() As String Implements ILabVerificationCheckDTO.ReturnStatus

End Class
