''' <summary>
''' Holds a set of string parameters, each defaulting to an empty string rather than Nothing, so a
''' new instance can be read without null checks.
''' </summary>
Public Class NurseparamInTHParameterDto
    Public Property Lab As String = ""

    Public Property Lcounter As String = ""

    Public Property Pharmacy As String = ""

    Public Property Pcounter As String = ""

    Public Property idleTime As String = ""

    Public Property showSR As String = ""

    Public Property Outlet As String = ""
    Public Property NsKey As String = ""
End Class
