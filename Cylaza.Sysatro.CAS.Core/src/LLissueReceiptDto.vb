''' <summary>
''' Gathers the header values of an issue/receipt entry, with its item rows in ItemList as
''' LLissueReceiptITEMdto objects. ItemList stays Nothing until assigned. The field-backed
''' properties default to Nothing for Strings, 0 for ReferenceNo and SerialNo, and Date.MinValue for
''' ReferenceDate. EntryDate, by contrast, is a String, so no date conversion happens here. The four
''' auto-properties at the end behave differently. IsDeptOrOutlet, OutletCode and HKemployee start
''' as "" rather than Nothing. TransType is a Char set to Nothing, which for a Char means ChrW(0),
''' not an absent value. As a result, checks for Nothing and checks for "" give different results
''' across these properties.
''' </summary>
Public NotInheritable Class LLissueReceiptDto
    Public Property DepartmentCode() As String
        Get
            Return _DepartmentCode
        End Get
        Set(ByVal value As String)
            _DepartmentCode = value
        End Set
    End Property
    Private _DepartmentCode As String

    Public Property NursingStationCode() As String
        Get
            Return _NursingStationCode
        End Get
        Set(ByVal value As String)
            _NursingStationCode = value
        End Set
    End Property
    Private _NursingStationCode As String


    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _Remarks As String

    Public Property WhetherDEPTorNS() As String
        Get
            Return _WhetherDEPTorNS
        End Get
        Set(ByVal value As String)
            _WhetherDEPTorNS = value
        End Set
    End Property
    Private _WhetherDEPTorNS As String

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Private _UserCode As String

    Public Property EntryDate() As String
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As String)
            _EntryDate = value
        End Set
    End Property
    Private _EntryDate As String

    Public Property ReferenceDate() As Date
        Get
            Return _ReferenceDate
        End Get
        Set(ByVal value As Date)
            _ReferenceDate = value
        End Set
    End Property
    Private _ReferenceDate As Date

    Public Property ReferenceNo() As Double
        Get
            Return _ReferenceNo
        End Get
        Set(ByVal value As Double)
            _ReferenceNo = value
        End Set
    End Property
    Private _ReferenceNo As Double

    Public Property SerialNo() As Double
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Double)
            _SerialNo = value
        End Set
    End Property
    Private _SerialNo As Double

    Public Property ItemList() As List(Of LLissueReceiptITEMdto)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of LLissueReceiptITEMdto))
            _ItemList = value
        End Set
    End Property
    Private _ItemList As List(Of LLissueReceiptITEMdto)

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Private _MhCode As String


    Public Property IsDeptOrOutlet() As String = ""
    Public Property OutletCode() As String = ""
    Public Property TransType() As Char = Nothing
    Public Property HKemployee() As String = ""

End Class
