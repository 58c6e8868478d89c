''' <summary>
''' A sealed record, derived from DTO, that only stores values for a sample. The properties from
''' OutsideTest onward start as empty strings, or "N" for SampCollRequired, while the earlier
''' strings have no initializer and start as Nothing. Calling a string method on one of those
''' earlier properties before it is set throws NullReferenceException.
''' </summary>
Public NotInheritable Class SampleCollectionDto
    Inherits DTO

    Public Property SampleNo As String
    Public Property BillNo As String
    Public Property BillSlno As String
    Public Property BillCnt As String
    Public Property MainPdCode As String
    Public Property SubPdCode As String
    Public Property Marked As String
    Public Property OriginalOuCode As String
    Public Property UserName As String
    Public Property UserDomainName As String
    Public Property MachineName As String
    Public Property PatientName As String
    Public Property PatientID As String
    Public Property Remarks As String
    Public Property Sampledate As DateTime
    Public Property SampleName As String
    Public Property AppName As String
    Public Property WorkListNo As String
    Public Property WorkGroupCode As String
    Public Property LastNo As String
    Public Property OutsideTest As String = ""
    Public Property DestinationOutlet As String = ""
    Public Property RejctReason As String = ""
    Public Property informedto As String = ""
    Public Property actionrequired As String = ""
    Public Property OutsideTestRemarks As String = ""
    Public Property SampleNogenerationChar As String = ""
    Public Property SampCollRequired As String = "N"
    Public Property DisCode As String = ""
    ''' <summary>
    ''' OUCode is a separate property from OriginalOuCode, so setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Property OUCode As String = ""
    Public Property PdGrpCode As String = ""
    Public Property PdCode As String = ""
    Public Property SampleType As String = ""
    ''' <summary>
    ''' This is kept apart from DestinationOutlet, and neither property copies its value into the
    ''' other.
    ''' </summary>
    Public Property OutSideTestDestinationOutlet As String = ""
    Public Property billLabOutLet As String = ""
    ''' <summary>
    ''' The original outlet; the same value as OriginalOuCode, so it starts as Nothing.
    ''' </summary>
    Public Property OriginalOutLet As String
        Get
            ' There is no backing field of its own, so a read always returns the latest value
            ' written under either name.
            Return OriginalOuCode
        End Get
        Set(value As String)
            ' A write here replaces OriginalOuCode, and writing Nothing clears it as well.
            OriginalOuCode = value
        End Set
    End Property

End Class
