' Holds copay settings as strings only, so the percentages need parsing before any arithmetic.
Imports System

Public NotInheritable Class InsCategoryWiseCopayDto

    Public Property Insslno() As [String]
    Public Property Pccode() As [String]
    Public Property InsOpCopayPer() As [String]
    Public Property InsIpCopayPer() As [String]
    Public Property IncExcludelmt() As [String]

End Class
