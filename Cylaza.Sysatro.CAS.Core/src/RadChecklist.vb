' Holds one checklist row as read/write properties on the DTO base type, named here by its full
' namespace; each getter returns, and each setter overwrites, a private field with no checks.
Imports System

Public Class RadChecklist
    Inherits Cylaza.Sysatro.CAS.Core.DTO
    ''' <summary>
    ''' Stored as Double, so whole serial numbers are exact only up to 2^53 (9,007,199,254,740,992);
    ''' beyond that, adjacent integers can round to the same value.
    ''' </summary>
    Private _RcSlno As Double
    Public Property RcSlno() As Double
        Get
            Return _RcSlno
        End Get
        Set(ByVal value As Double)
            _RcSlno = value
        End Set
    End Property

    ''' <summary>
    ''' The String fields in this class have no initializer, so each reads as Nothing until it is
    ''' assigned.
    ''' </summary>
    Private _Plain As String
    Public Property Plain() As String
        Get
            Return _Plain
        End Get
        Set(ByVal value As String)
            _Plain = value
        End Set
    End Property

    Private _IVContrast As String
    Public Property IVContrast() As String
        Get
            Return _IVContrast
        End Get
        Set(ByVal value As String)
            _IVContrast = value
        End Set
    End Property

    Private _RectalContrast As String
    Public Property RectalContrast() As String
        Get
            Return _RectalContrast
        End Get
        Set(ByVal value As String)
            _RectalContrast = value
        End Set
    End Property

    Private _OralContrast As String
    Public Property OralContrast() As String
        Get
            Return _OralContrast
        End Get
        Set(ByVal value As String)
            _OralContrast = value
        End Set
    End Property

    Private _Mannitol As String
    Public Property Mannitol() As String
        Get
            Return _Mannitol
        End Get
        Set(ByVal value As String)
            _Mannitol = value
        End Set
    End Property

    Private _ProcCode As String
    Public Property ProcCode() As String
        Get
            Return _ProcCode
        End Get
        Set(ByVal value As String)
            _ProcCode = value
        End Set
    End Property


    ''' <summary>
    ''' RCOrder starts at Integer's default of 0, so an unset instance and one explicitly given
    ''' order 0 look the same to any code that sorts on it.
    ''' </summary>
    Private _RCOrder As Integer
    Public Property RCOrder() As Integer
        Get
            Return _RCOrder
        End Get
        Set(ByVal value As Integer)
            _RCOrder = value
        End Set
    End Property

End Class
