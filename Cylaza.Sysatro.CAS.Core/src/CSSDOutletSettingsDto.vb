' Holds outlet-level settings as three read/write properties over private fields with defaults, so
' a new instance is usable at once and each setter stores its value unchanged.
Imports System

Public Class CSSDOutletSettingsDto
#Region " Private Variables "
    ''' <summary>
    ''' The code and name start as "" and ZeroStock starts as False, so they are never Nothing
    ''' before being set.
    ''' </summary>
    Private _OutletCode As String = ""
    Private _OutletName As String = ""
    Private _ZeroStock As Boolean = False
#End Region

#Region " Public Get/Set Properties "
    Public Property OutletCode() As String
        Get
            OutletCode = _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property

    Public Property OutletName() As String
        Get
            OutletName = _OutletName
        End Get
        Set(ByVal value As String)
            _OutletName = value
        End Set
    End Property

    Public Property ZeroStock() As Boolean
        Get
            ZeroStock = _ZeroStock
        End Get
        Set(ByVal value As Boolean)
            _ZeroStock = value
        End Set
    End Property

#End Region

End Class
