''' <summary>
''' Wrapper over SysatroSessionLockDAL for listing and ending locked sessions. The five numbered
''' fetch methods each take a hospital code and return the matching data-layer table. KillSession
''' passes a case selector string together with screen, serial, session and user identifiers.
''' DissummaryKillSession, casedissummary and CheckUserSession cover the patient and IP-number
''' variants. Each method creates a fresh data-layer object per call and keeps no state, so the
''' methods can be called in any order. The Boolean results and DataTables come straight from the
''' data layer, and the optional patient, IP and web-session arguments are forwarded as empty
''' strings when omitted.
''' </summary>
Public Class MediwareSessionLockBLL
    Public Function case4fetchdata(ByVal mhcode As String) As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.case4fetchdata(mhcode)
    End Function

    Public Function case1fetchdata(ByVal mhcode As String) As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.case1fetchdata(mhcode)
    End Function
    Public Function case2fetchdata(ByVal mhcode As String) As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.case2fetchdata(mhcode)
    End Function
    Public Function case3fetchdata(ByVal mhcode As String) As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.case3fetchdata(mhcode)
    End Function
    Public Function case5fetchdata(ByVal mhcode As String) As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.case5fetchdata(mhcode)
    End Function
    Public Function KillSession(ByVal selectcase As String,
                                ByVal trcscrn As String,
                                ByVal trcslno As String,
                                ByVal orasid As String,
                                ByVal oraserial As String,
                                ByVal docode As String, Optional ByVal websessionid As String = "") As Boolean
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.KillSession(selectcase, trcscrn, trcslno, orasid, oraserial, docode, websessionid)

    End Function
    Public Function getVSesion() As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.getVSesion()
    End Function

    Public Function casedissummary(ByVal mhcode As String, Optional ByVal PatientID As String = "", Optional ByVal ipno As String = "") As DataTable
        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.casedissummary(mhcode, PatientID, ipno)
    End Function

    Public Function DissummaryKillSession(ByVal ptno As String,
                                ByVal ipno As String,
                                ByVal uscode As String,
                                ByVal cvslno As String) As Boolean

        Dim obj As New SqlDataLayer.SysatroSessionLockDAL
        Return obj.DissummaryKillSession(ptno, ipno, uscode, cvslno)
    End Function

    Public Function CheckUserSession(ByVal mhcode As String, Optional ByVal PatientID As String = "", Optional ByVal ipno As String = "") As DataTable
        Return (New SqlDataLayer.SysatroSessionLockDAL()).CheckUserSession(mhcode, PatientID, ipno)
    End Function
End Class
