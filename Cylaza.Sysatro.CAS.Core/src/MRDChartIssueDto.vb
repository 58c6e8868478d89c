''' <summary>
''' Groups eleven read-write values on top of the DTO base type: ten strings and one Date. Each
''' property only reads or writes its own backing field, so the object carries whatever a caller
''' assigns. There are no defaults beyond the field initializers and no rules linking one value to
''' another.
''' </summary>
Public Class MRDChartIssueDto
    Inherits DTO
    ''' <summary>
    ''' Every string field begins as an empty string, so an unassigned property reads back as "" and
    ''' a caller can test for that instead of Nothing.
    ''' </summary>
    Private _PTNO As String = ""
    Private _RRCDESC As String = ""
    Private _RRCCANCEL As String = ""
    Private _USCODE As String = ""
    ''' <summary>
    ''' The only Date field has no initializer and therefore holds DateTime.MinValue until RRDDATE
    ''' is set.
    ''' </summary>
    Private _RRDDATE As Date
    Private _RRSLNO As String = ""
    Private _RRCREQBY As String = ""
    ''' <summary>
    ''' Values such as RRCCANCEL, RRCCHATOUTSTATUS and RRCTAKEN are stored as free strings, so no
    ''' set of allowed values is enforced here; whatever text is assigned is returned unchanged.
    ''' </summary>
    Private _RRCCHATOUTSTATUS As String = ""
    Private _OUCODE As String = ""
    Private _RRCTAKEN As String = ""
    Private _RRCMHCODE As String = ""

    Public Property PTNO() As String
        Get
            Return _PTNO
        End Get
        Set(ByVal value As String)
            _PTNO = value
        End Set
    End Property
    Public Property RRCDESC() As String
        Get
            Return _RRCDESC
        End Get
        Set(ByVal value As String)
            _RRCDESC = value
        End Set
    End Property
    Public Property RRCCANCEL() As String
        Get
            Return _RRCCANCEL
        End Get
        Set(ByVal value As String)
            _RRCCANCEL = value
        End Set
    End Property
    Public Property USCODE() As String
        Get
            Return _USCODE
        End Get
        Set(ByVal value As String)
            _USCODE = value
        End Set
    End Property
    Public Property RRDDATE() As Date
        Get
            Return _RRDDATE
        End Get
        Set(ByVal value As Date)
            _RRDDATE = value
        End Set
    End Property
    Public Property RRSLNO() As String
        Get
            Return _RRSLNO
        End Get
        Set(ByVal value As String)
            _RRSLNO = value
        End Set
    End Property
    Public Property RRCREQBY() As String
        Get
            Return _RRCREQBY
        End Get
        Set(ByVal value As String)
            _RRCREQBY = value
        End Set
    End Property
    Public Property RRCCHATOUTSTATUS() As String
        Get
            Return _RRCCHATOUTSTATUS
        End Get
        Set(ByVal value As String)
            _RRCCHATOUTSTATUS = value
        End Set
    End Property
    Public Property OUCODE() As String
        Get
            Return _OUCODE
        End Get
        Set(ByVal value As String)
            _OUCODE = value
        End Set
    End Property
    Public Property RRCTAKEN() As String
        Get
            Return _RRCTAKEN
        End Get
        Set(ByVal value As String)
            _RRCTAKEN = value
        End Set
    End Property
    Public Property RRCMHCODE() As String
        Get
            Return _RRCMHCODE
        End Get
        Set(ByVal value As String)
            _RRCMHCODE = value
        End Set
    End Property

End Class
