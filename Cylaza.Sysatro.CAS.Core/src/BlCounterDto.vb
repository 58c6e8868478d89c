''' <summary>
''' Holds two string values as read-write properties that store and return their fields unchanged.
''' It inherits DTO without overriding anything, and both fields start as Nothing until assigned.
''' </summary>
Public Class BlCounterDto
    Inherits DTO

#Region "Private member variable"

    Private _Bcc_Partialpay_Opcounter As String
    Private _Bcc_Partialpay_Ipcounter As String

#End Region

#Region "Public Properts"

    Public Property Bcc_Partialpay_Opcounter() As String
        Get
            Return _Bcc_Partialpay_Opcounter
        End Get
        Set(ByVal value As String)
            _Bcc_Partialpay_Opcounter = value
        End Set
    End Property

    Public Property Bcc_Partialpay_Ipcounter() As String
        Get
            Return _Bcc_Partialpay_Ipcounter
        End Get
        Set(ByVal value As String)
            _Bcc_Partialpay_Ipcounter = value
        End Set
    End Property

#End Region

End Class
