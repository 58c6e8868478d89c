''' <summary>
''' Holds four string values for one entry, inheriting from DTO, and each property reads and writes
''' its own field unchanged. All four start as Nothing. OrderNo and CancelVal are text, so any
''' ordering or numeric meaning depends on how callers parse them.
''' </summary>
Public Class UTIProcedureMapDTO : Inherits DTO
    Private _ProCode As String
    Private _ProDesc As String
    Private _CancelVal As String
    Private _OrderNo As String

    Public Property ProCode() As String
        Get
            Return _ProCode
        End Get
        Set(ByVal value As String)
            _ProCode = value
        End Set
    End Property

    Public Property ProDesc() As String
        Get
            Return _ProDesc
        End Get
        Set(ByVal value As String)
            _ProDesc = value
        End Set
    End Property

    Public Property CancelVal() As String
        Get
            Return _CancelVal
        End Get
        Set(ByVal value As String)
            _CancelVal = value
        End Set
    End Property
    Public Property OrderNo() As String
        Get
            Return _OrderNo
        End Get
        Set(ByVal value As String)
            _OrderNo = value
        End Set
    End Property
End Class
