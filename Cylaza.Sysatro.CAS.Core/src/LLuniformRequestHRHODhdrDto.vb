''' <summary>
''' Carries the header of a uniform request, with its lines in UnfrmRqstList as a List(Of
''' LLuniformRequestHRHODdtlDto). All properties are field-backed pass-throughs with no checks.
''' SerialNo and ReferenceNo start at 0, ReferenceDate and EntryDate start at DateTime.MinValue, and
''' UserCode, WhetherHRorHOD, UsercodeHRorHOD and Remarks start as Nothing. WhetherHRorHOD is free
''' text, so any string is accepted, not just two choices. UnfrmRqstList is Nothing until assigned,
''' and once set the getter returns that same list. Lines whose RemoveMode is True are not dropped
''' by this class and stay in the list until removed from it directly.
''' </summary>
Public NotInheritable Class LLuniformRequestHRHODhdrDto

    Public Property SerialNo() As Double
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Double)
            _SerialNo = value
        End Set
    End Property
    Private _SerialNo As Double

    Public Property ReferenceNo() As Double
        Get
            Return _ReferenceNo
        End Get
        Set(ByVal value As Double)
            _ReferenceNo = value
        End Set
    End Property
    Private _ReferenceNo As Double

    Public Property ReferenceDate() As System.DateTime
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As System.DateTime)
            _ReferenceDate = value
        End Set
    End Property
    Private _ReferenceDate As System.DateTime

    Public Property EntryDate() As System.DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As System.DateTime)
            _EntryDate = value
        End Set
    End Property
    Private _EntryDate As System.DateTime

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Private _UserCode As String

    Public Property WhetherHRorHOD() As String
        Get
            Return _WhetherHRorHOD
        End Get
        Set(ByVal value As String)
            _WhetherHRorHOD = value
        End Set
    End Property
    Private _WhetherHRorHOD As String

    Public Property UsercodeHRorHOD() As String
        Get
            Return _UsercodeHRorHOD
        End Get
        Set(ByVal value As String)
            _UsercodeHRorHOD = value
        End Set
    End Property
    Private _UsercodeHRorHOD As String

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _Remarks As String


    Public Property UnfrmRqstList() As List(Of LLuniformRequestHRHODdtlDto)
        Get
            Return _UnfrmRqstList
        End Get
        Set(ByVal value As List(Of LLuniformRequestHRHODdtlDto))
            _UnfrmRqstList = value
        End Set
    End Property
    Private _UnfrmRqstList As List(Of LLuniformRequestHRHODdtlDto)

End Class
