' Bundles an endpoint address, a login pair, identifiers and two block-setting strings; none has a
' default, so each is Nothing until set.
Imports System

Public NotInheritable Class PolicyValidationDto

    Public Property ValidationUrl() As String
    Public Property UserName() As String
    Public Property PassWord() As String
    Public Property RecieverId() As String
    Public Property PayerId() As String
    Public Property PTC_AdvInsCredtBLock() As String
    Public Property PTC_CreditLMTBilBlock() As String

End Class
