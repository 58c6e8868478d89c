''' <summary>
''' Describes one row of the RequestedComponents list in EClaimSaveDto: an item with code and
''' description fields, an integer Primkey and a Boolean Chkselect flag. Selection-like values such
''' as itemSelect and primary are strings, not Booleans.
''' </summary>
Public NotInheritable Class EclaimSaveDETAILSDto
    Public Property Primkey() As Integer
    Public Property itCode() As String
    Public Property itcDesc() As String
    Public Property Iccdesc() As String
    Public Property icdCode() As String
    Public Property primary() As String
    Public Property odnReport() As String
    Public Property itemSelect() As String
    Public Property prinCode() As String
    Public Property finalCode() As String
    Public Property orgIcdcode() As String
    Public Property Chkselect() As Boolean

    Public Property MHcode() As String
End Class
