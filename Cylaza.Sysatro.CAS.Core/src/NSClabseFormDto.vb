''' <summary>
''' Holds one form entry as plain properties with no base class or logic, plus IsEdited, IsRemoved
''' and IsSaved flags that start False.
''' </summary>
Public Class NSClabseFormDto

    Public Sub New()
    End Sub

    Public Property PT_NO() As String = ""
    Public Property IP_NO() As String = ""
    Public Property DoCode() As String = ""
    Public Property Diagnosis() As String = ""
    ''' <summary>
    ''' Date properties without initializers, here and below, hold Date.MinValue until set.
    ''' </summary>
    Public Property DeviceInsertionDate() As Date
    Public Property DeviceInsertionPlace() As String = ""
    ''' <summary>
    ''' Day counts here and in noofdays are Strings, so any arithmetic needs parsing first.
    ''' </summary>
    Public Property CentralLineDays() As String = ""
    Public Property Dateofevent() As Date
    Public Property HistoryofPatient() As String = ""
    Public Property ClabsiDate() As Date
    ''' <summary>
    ''' Unlike the other String fields, this defaults to a single space, so an empty-string check on
    ''' an unset value returns False.
    ''' </summary>
    Public Property TLC() As String = " "
    Public Property Fever() As String = ""
    Public Property Specimen() As String = ""
    Public Property CulutreReport() As String = ""
    Public Property AHDate() As Date
    Public Property AHStartedon() As Date
    Public Property AHStoppedon() As Date
    Public Property noofdays() As String = ""


    Public Property SerialNo() As String = ""
    Public Property slno() As String = ""


    Public Property IsEdited() As Boolean
    Public Property IsRemoved() As Boolean
    Public Property IsSaved() As Boolean
    Public Property Count() As String = ""
    Public Property CFNSLNO() As String = ""


End Class
