''' <summary>
''' Holds thirteen string values for one record as a plain mutable object with no behaviour of its
''' own. Each public property reads and writes exactly one private backing field with the same name
''' plus a leading underscore, so a value that is set comes back unchanged from the next get.
''' Nothing is validated, trimmed or converted. PRN_QTY and PRN_ITEMSLNO are kept as text, so
''' nothing here parses them as numbers or checks their range. Every property is Nothing until it is
''' assigned. Properties can be set in any order, and no property depends on another.
''' </summary>
Public Class LabBillingDto

    Private _PD_CODE As String
    Private _REMARKS As String
    Private _PRN_QTY As String
    Private _PRN_ITEMSLNO As String
    Private _PRC_MHCODE As String
    Private _PRC_MODULE As String
    Private _US_CODE As String
    Private _PRC_PRIORITY As String
    Private _DO_CODE As String
    Private _PT_NO As String
    Private _PRC_RFDOCODE As String
    Private _PRC_RHCODE As String
    Private _PK_CODE As String

    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(value As String)
            _PD_CODE = value
        End Set
    End Property

    Public Property REMARKS() As String
        Get
            Return _REMARKS
        End Get
        Set(value As String)
            _REMARKS = value
        End Set
    End Property

    Public Property PRN_QTY() As String
        Get
            Return _PRN_QTY
        End Get
        Set(value As String)
            _PRN_QTY = value
        End Set
    End Property

    Public Property PRN_ITEMSLNO() As String
        Get
            Return _PRN_ITEMSLNO
        End Get
        Set(value As String)
            _PRN_ITEMSLNO = value
        End Set
    End Property

    Public Property PRC_MHCODE() As String
        Get
            Return _PRC_MHCODE
        End Get
        Set(value As String)
            _PRC_MHCODE = value
        End Set
    End Property

    Public Property PRC_MODULE() As String
        Get
            Return _PRC_MODULE
        End Get
        Set(value As String)
            _PRC_MODULE = value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property PRC_PRIORITY() As String
        Get
            Return _PRC_PRIORITY
        End Get
        Set(value As String)
            _PRC_PRIORITY = value
        End Set
    End Property

    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(value As String)
            _DO_CODE = value
        End Set
    End Property

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(value As String)
            _PT_NO = value
        End Set
    End Property

    Public Property PRC_RFDOCODE() As String
        Get
            Return _PRC_RFDOCODE
        End Get
        Set(value As String)
            _PRC_RFDOCODE = value
        End Set
    End Property

    Public Property PRC_RHCODE() As String
        Get
            Return _PRC_RHCODE
        End Get
        Set(value As String)
            _PRC_RHCODE = value
        End Set
    End Property

    Public Property PK_CODE() As String
        Get
            Return _PK_CODE
        End Get
        Set(value As String)
            _PK_CODE = value
        End Set
    End Property
End Class
