''' <summary>
''' A sealed print record, derived from DTO, in which only SampleType has an initializer. The other
''' strings therefore start as Nothing, NoCopy starts at zero and SampleDate starts at
''' DateTime.MinValue.
''' </summary>
Public NotInheritable Class SampleCollectionPrintDto
    Inherits DTO

    Public Property PrintSlno As String
    Public Property Ptno As String
    Public Property Ptname As String
    Public Property Age As String
    Public Property Gender As String
    Public Property Bilno As String
    Public Property BillType As String
    Public Property SampleNo As String
    ''' <summary>
    ''' Nothing here checks this value, so a count of zero or a negative count is stored exactly as
    ''' given.
    ''' </summary>
    Public Property NoCopy As Integer
    Public Property PType As String
    Public Property SampleChar As String
    Public Property SampleDate As DateTime
    Public Property ServiceNo As String
    Public Property DocName As String
    Public Property pdcode As String
    Public Property pdcodesub As String
    Public Property bmcslno As String
    Public Property SampleType As String = ""

End Class
