' Adds one private, per-instance string field to the partial SettingsDAL class.
Option Strict On
Option Explicit On


Imports Cylaza.Sysatro.CAS.CausticEnums
Imports Cylaza.Sysatro.CAS.CausticLib
Imports Cylaza.Sysatro.CAS.ObjLib
Imports System.Data.SqlClient

Partial Public Class SettingsDAL
    ''' <summary>
    ''' Declared with Dim, so it is private and each instance has its own copy.
    ''' </summary>
    Dim sClinicalUser As String = ""
End Class
