''' <summary>
''' Exposes session lock queries and a session kill through SqlDataLayer.OPMediwareSessionLockDAL,
''' creating a fresh DAL for each call so no state carries over between calls. Three lookups are
''' filtered by mhcode and case4fetchdata takes no filter. KillSession hands its six string
''' identifiers over untouched and returns the DAL's Boolean.
''' </summary>
Public Class OPMediwareSessionLockBLL

    Public Function case1fetchdata(ByVal mhcode As String) As DataTable
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.case1fetchdata(mhcode)
    End Function
    Public Function case2fetchdata(ByVal mhcode As String) As DataTable
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.case2fetchdata(mhcode)
    End Function
    Public Function case3fetchdata(ByVal mhcode As String) As DataTable
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.case3fetchdata(mhcode)
    End Function

    Public Function case4fetchdata() As DataTable
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.case4fetchdata()
    End Function

    ''' <summary>
    ''' Every identifier is a String here; any conversion or checking of the sid and serial values
    ''' is left to the DAL.
    ''' </summary>
    Public Function KillSession(ByVal selectcase As String, ByVal trcslno As String, ByVal docode As String, ByVal orasid As String, ByVal oraserial As String, ByVal trcscrn As String) As Boolean
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.KillSession(selectcase, trcslno, docode, orasid, oraserial, trcscrn)
    End Function

    Public Function getVSesion() As DataTable
        Dim _sessionDAL As New SqlDataLayer.OPMediwareSessionLockDAL()
        Return _sessionDAL.getVSesion()
    End Function
End Class
