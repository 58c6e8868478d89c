''' <summary>
''' Carries blood bank parameter settings as plain properties with no logic: numeric limits are
''' Decimal, and flags and codes are strings. HsptlOutltDto is the element type of the outlet list,
''' and each item pairs an MHCODE with an OUCODE.
''' </summary>
Public Class BloodBankParamSetingDTO

    ''' <summary>
    ''' New Decimal() is zero, so every Decimal limit here reads 0 until it is set, and that cannot
    ''' be told apart from a real zero.
    ''' </summary>
    Public Property PositveExpiryDays As Decimal = New Decimal()
    Public Property NegativeExpiryDays As Decimal = New Decimal()
    Public Property HaemoUpper As Decimal = New Decimal()
    Public Property HaemoLower As Decimal = New Decimal()
    Public Property SBPUpperLimit As Decimal = New Decimal()
    Public Property SBPLowerLimit As Decimal = New Decimal()
    Public Property DBPUpperLimit As Decimal = New Decimal()
    Public Property DBPLowerLimit As Decimal = New Decimal()
    Public Property Temprature As Decimal = New Decimal()
    Public Property MaleWeigthAbove55 As Decimal = New Decimal()
    Public Property FemaleWeigthAbove45 As Decimal = New Decimal()
    Public Property MaleWeigthBetwee45and55 As Decimal = New Decimal()
    Public Property DefaultBledType As String = String.Empty
    Public Property ComponentIssueAsService As String = String.Empty
    Public Property DetailedTranfuseEnable As String = String.Empty
    Public Property MultiTransEnable As String = String.Empty
    Public Property DefaultBBCounter As String = String.Empty

    '----------------- New Fields For Screen Checks : 2015-10-09 ------------------
    Public Property MinAge As Decimal = New Decimal()
    Public Property MaxAge As Decimal = New Decimal()
    Public Property MinWeight As Decimal = New Decimal()
    '--------------------------------------------------------
    Public Property BagGenerationType As String = String.Empty
    '---------------------------------------------------------
    Public Property ShowOnluMarkedTechi As String = String.Empty
    Public Property Infectionstypes As String = String.Empty
    Public Property Opcncode As String = String.Empty
    Public Property Ptcode As String = String.Empty
    Public Property Otpindonorreg As String = String.Empty

    ''' <summary>
    ''' This is the only property left without an initializer, so it is Nothing until assigned; set
    ''' a list before adding to it or iterating it.
    ''' </summary>
    Public Property HsptlOutlts As List(Of HsptlOutltDto)

    ''' <summary>
    ''' This starts as "N" rather than empty, unlike the other string settings, and nothing in the
    ''' class restricts the value.
    ''' </summary>
    Public Property DonorIdYearly As String = "N" ''-N or Y

    Public Property DonorIdPrefix As String = String.Empty


End Class

Public Class HsptlOutltDto


    Public Property MHCODE As String = String.Empty
    Public Property OUCODE As String = String.Empty


End Class
