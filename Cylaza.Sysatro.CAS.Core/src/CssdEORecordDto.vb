''' <summary>
''' Holds codes, a report date and untyped HTML data, and does not inherit DTO.
''' </summary>
Public Class CssdEORecordDto
    Public Property CEN_CODE As Integer
    Public Property MH_CODE As String
    Public Property US_CODE As String
    Public Property CEC_HTMLDATA As Object
    ''' <summary>
    ''' Starts as "N" unless the caller sets it.
    ''' </summary>
    Public Property CEC_CANCEL As String = "N"
    Public Property CED_REPORTDATE As DateTime

End Class
