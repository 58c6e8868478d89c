''' <summary>
''' Plain data record carrying one row's fields, grouped by the INM, IND and OR name prefixes, as
''' settable properties with no behaviour. Every String starts as an empty string and every Double
''' as zero, so unset text is never Nothing. The two DateTime fields start at DateTime.MinValue.
''' </summary>
Public NotInheritable Class POprepIndentPODto
    Public Property INMslno As String = ""
    Public Property INMno As String = ""
    Public Property INMdate As DateTime

    Public Property INMoucode As String = ""
    Public Property INMtype As String = ""
    Public Property INMremarks As String = ""
    Public Property INMcancel As String = ""

    Public Property INMuser As String = ""
    Public Property INMstore As String = ""
    Public Property INMmark As String = ""

    Public Property INMfinyear As String = ""
    Public Property INMmhcode As String = ""

    Public Property INDslno As String = ""

    Public Property INDitem As String = ""
    Public Property INDqty As Double = 0.0
    Public Property INDstore As String = ""
    Public Property INDmark As String = ""
    Public Property INDmarkLevel As String = ""
    Public Property INDsupplier As String = ""
    ''' <summary>
    ''' INDrate and INDordQty, like ORrate, ORqoh and the OR level fields below, are held as text,
    ''' so any arithmetic on them needs parsing first.
    ''' </summary>
    Public Property INDrate As String = ""
    Public Property INDordQty As String = ""

    Public Property INDitnslno As String = ""
    Public Property INDmhcode As String = ""

    Public Property ORdate As DateTime

    Public Property ORitem As String = ""
    Public Property ORrate As String = ""
    Public Property ORqoh As String = ""
    Public Property ORphqoh As String = ""

    Public Property ORmedium As String = ""
    Public Property ORminimum As String = ""
    Public Property ORmaximum As String = ""
    Public Property ORreorder As String = ""

    Public Property ORmanual As Double = 0.0
    Public Property ORfree As Double = 0.0

    Public Property ORsupplier As String = ""
    Public Property ORstore As String = ""
    Public Property ORinno As String = ""
    Public Property ORfinyear As String = ""
    Public Property ORincslno As String = ""

    Public Property ORmhcode As String = ""
End Class

Public NotInheritable Class POprepDatas
    ''' <summary>
    ''' Each instance creates its own empty list, so rows can be added straight away without a
    ''' Nothing check.
    ''' </summary>
    Public Property MasterList As List(Of POprepIndentPODto) = New List(Of POprepIndentPODto)
End Class
