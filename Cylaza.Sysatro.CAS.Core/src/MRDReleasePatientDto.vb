''' <summary>
''' Holds two strings and one Date behind read-write properties that only store and return their
''' fields.
''' </summary>
Public Class MRDReleasePatientDto

    Private _BPC_BLNO As String = ""
    Private _BPC_OUCODE As String = ""
    ''' <summary>
    ''' This field has no initializer, so BPD_DATE reads as DateTime.MinValue until assigned; the
    ''' string fields instead start empty.
    ''' </summary>
    Private _BPD_DATE As Date

    Public Property BPC_BLNO() As String
        Get
            Return _BPC_BLNO
        End Get
        Set(ByVal value As String)
            _BPC_BLNO = value
        End Set
    End Property
    Public Property BPC_OUCODE() As String
        Get
            Return _BPC_OUCODE
        End Get
        Set(ByVal value As String)
            _BPC_OUCODE = value
        End Set
    End Property
    Public Property BPD_DATE() As Date
        Get
            Return _BPD_DATE
        End Get
        Set(ByVal value As Date)
            _BPD_DATE = value
        End Set
    End Property

End Class
