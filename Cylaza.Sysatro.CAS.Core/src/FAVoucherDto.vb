' Carries a financial voucher as a three-level tree of plain data: a Voucher header owns its
' Ledgers list of VoucherItem lines, and each line owns a CostCentres list of CostCentreItem
' splits. No member computes, validates or balances anything; every property simply stores and
' returns its field. Both lists are created empty along with their owning object. They are handed
' out by reference, so callers add lines and splits directly into the object being built.
Imports System.Collections.Generic

''' <summary>
''' Declares no fields, properties or methods; the voucher data itself lives in Voucher, VoucherItem
''' and CostCentreItem.
''' </summary>
Public Class FAVoucherDto
End Class

''' <summary>
''' One line of a voucher: an account code and amount, optional invoice, GRN and bill references,
''' cheque instrument details and its cost centre splits. Every string field starts as an empty
''' string, so a line built without them reads back "" rather than Nothing.
''' </summary>
Public Class VoucherItem
    Private _AccountCode As Long
    Private _Narration As String = ""
    Private _Amount As Double
    Private _InvoiceNumber As String = ""
    ''' <summary>
    ''' Dates here are plain strings with no format imposed, so whatever text the caller stores is
    ''' exactly what a reader gets back.
    ''' </summary>
    Private _InvoiceDate As String = ""
    Private _GrnNumber As String = ""
    Private _GrnDate As String = ""
    Private _BillReferenceSerial As String = ""
    ''' <summary>
    ''' Created as an empty list with the item, so CostCentres is not Nothing unless a caller
    ''' assigns Nothing. Nothing here checks that the split amounts add up to the line's Amount.
    ''' </summary>
    Private _CostCentres As List(Of CostCentreItem) = New List(Of CostCentreItem)

    ' Cheque details
    Private _InstrumentNumber As String = ""
    Private _InstrumentDate As String = ""
    Private _InstrumentBank As String = ""

    Public Property AccountCode() As Long
        Get
            Return _AccountCode
        End Get
        Set(value As Long)
            _AccountCode = value
        End Set
    End Property

    Public Property Narration() As String
        Get
            Return _Narration
        End Get
        Set(value As String)
            _Narration = value
        End Set
    End Property

    ''' <summary>
    ''' Amount is a Double, so sums carry binary rounding: 0.1 + 0.2 gives 0.30000000000000004, and
    ''' an exact equality test between two totals can fail.
    ''' </summary>
    Public Property Amount() As Double
        Get
            Return _Amount
        End Get
        Set(value As Double)
            _Amount = value
        End Set
    End Property

    Public Property InvoiceNumber() As String
        Get
            Return _InvoiceNumber
        End Get
        Set(value As String)
            _InvoiceNumber = value
        End Set
    End Property

    Public Property InvoiceDate() As String
        Get
            Return _InvoiceDate
        End Get
        Set(value As String)
            _InvoiceDate = value
        End Set
    End Property

    Public Property GrnNumber() As String
        Get
            Return _GrnNumber
        End Get
        Set(value As String)
            _GrnNumber = value
        End Set
    End Property

    Public Property GrnDate() As String
        Get
            Return _GrnDate
        End Get
        Set(value As String)
            _GrnDate = value
        End Set
    End Property

    Public Property BillReferenceSerial() As String
        Get
            Return _BillReferenceSerial
        End Get
        Set(value As String)
            _BillReferenceSerial = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, so adding to CostCentres changes this item. The
    ''' setter keeps the caller's list reference, so later changes the caller makes to that list
    ''' show up here too.
    ''' </summary>
    Public Property CostCentres() As List(Of CostCentreItem)
        Get
            Return _CostCentres
        End Get
        Set(value As List(Of CostCentreItem))
            _CostCentres = value
        End Set
    End Property

    Public Property InstrumentNumber() As String
        Get
            Return _InstrumentNumber
        End Get
        Set(value As String)
            _InstrumentNumber = value
        End Set
    End Property

    Public Property InstrumentDate() As String
        Get
            Return _InstrumentDate
        End Get
        Set(value As String)
            _InstrumentDate = value
        End Set
    End Property

    Public Property InstrumentBank() As String
        Get
            Return _InstrumentBank
        End Get
        Set(value As String)
            _InstrumentBank = value
        End Set
    End Property
End Class

''' <summary>
''' Header of a voucher: date, type, number and serial, book and branch codes, module and other
''' codes, plus its lines in Ledgers.
''' </summary>
Public Class Voucher
    ''' <summary>
    ''' VoucherDate and VoucherType have no initializer, so they are Nothing until set, while
    ''' ReferenceNo, ModuleCode, StCode and HoCode start as empty strings.
    ''' </summary>
    Private _VoucherDate As String
    Private _VoucherType As String
    Private _VoucherNumber As Long
    Private _VoucherSerial As Long
    Private _ReferenceNo As String = ""
    Private _BookCode As Long
    Private _BranchCode As Long
    Private _ModuleCode As String = ""
    Private _StCode As String = ""
    Private _HoCode As String = ""
    ''' <summary>
    ''' Starts as an empty list, and the getter hands out this same instance, so Ledgers.Add on a
    ''' new Voucher works without first assigning a list.
    ''' </summary>
    Private _Ledgers As List(Of VoucherItem) = New List(Of VoucherItem)

    Public Property VoucherDate() As String
        Get
            Return _VoucherDate
        End Get
        Set(value As String)
            _VoucherDate = value
        End Set
    End Property

    Public Property VoucherType() As String
        Get
            Return _VoucherType
        End Get
        Set(value As String)
            _VoucherType = value
        End Set
    End Property

    Public Property VoucherNumber() As Long
        Get
            Return _VoucherNumber
        End Get
        Set(value As Long)
            _VoucherNumber = value
        End Set
    End Property

    Public Property VoucherSerial() As Long
        Get
            Return _VoucherSerial
        End Get
        Set(value As Long)
            _VoucherSerial = value
        End Set
    End Property

    Public Property ReferenceNo() As String
        Get
            Return _ReferenceNo
        End Get
        Set(value As String)
            _ReferenceNo = value
        End Set
    End Property

    Public Property BookCode() As Long
        Get
            Return _BookCode
        End Get
        Set(value As Long)
            _BookCode = value
        End Set
    End Property

    Public Property BranchCode() As Long
        Get
            Return _BranchCode
        End Get
        Set(value As Long)
            _BranchCode = value
        End Set
    End Property

    Public Property ModuleCode() As String
        Get
            Return _ModuleCode
        End Get
        Set(value As String)
            _ModuleCode = value
        End Set
    End Property

    Public Property StCode() As String
        Get
            Return _StCode
        End Get
        Set(value As String)
            _StCode = value
        End Set
    End Property

    Public Property HoCode() As String
        Get
            Return _HoCode
        End Get
        Set(value As String)
            _HoCode = value
        End Set
    End Property

    Public Property Ledgers() As List(Of VoucherItem)
        Get
            Return _Ledgers
        End Get
        Set(value As List(Of VoucherItem))
            _Ledgers = value
        End Set
    End Property
End Class

''' <summary>
''' One cost centre split of a voucher line: a code and the amount charged to it, both zero until
''' set.
''' </summary>
Public Class CostCentreItem
    Private _CostCentreCode As Long
    Private _Amount As Double

    Public Property CostCentreCode() As Long
        Get
            Return _CostCentreCode
        End Get
        Set(value As Long)
            _CostCentreCode = value
        End Set
    End Property

    Public Property Amount() As Double
        Get
            Return _Amount
        End Get
        Set(value As Double)
            _Amount = value
        End Set
    End Property
End Class
