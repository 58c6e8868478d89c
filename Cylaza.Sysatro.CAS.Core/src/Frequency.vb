' Carries frequency data as six string properties with no defaults, so unset ones stay Nothing.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public Class Frequency
    Public Property ItemCode As String
    Public Property FreqTime As String
    Public Property FreqName As String
    Public Property FMCode As String
    Public Property FreqId As String
    Public Property FreqDesc As String

End Class
