''' <summary>
''' Unlike the receipt classes this one is not NotInheritable, so it can be subclassed. Every field
''' starts as Nothing.
''' </summary>
Public Class AssignroomDto
    Inherits DTO


    '-- Column Name : rcode
    Public Property rcode As String

    '-- Column Name : pcode
    Public Property pcode As String

    '-- Column Name : vscode
    Public Property vscode As String

    '-- Column Name : dcode
    Public Property dcode As String

    '-- Column Name : uscode
    Public Property uscode As String

    '-- Column Name : mhcode
    Public Property mhcode As String

End Class
