' Exposes session-lock lookups and session termination to the billing screens by forwarding each
' call to a new BillingSysatroSessionLockDAL, even though this class's name differs from the
' data-layer type it uses. Each numbered caseNfetchdata method takes only mhcode and returns a
' DataTable. KillSession returns the data layer's Boolean.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Web

Public Class BillingMediwareSessionLockBLL

#Region " Methods  "
    Public Function case1fetchdata(ByVal mhcode As String) As DataTable
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.case1fetchdata(mhcode)

    End Function
    Public Function case5fetchdata(ByVal mhcode As String) As DataTable
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.case5fetchdata(mhcode)

    End Function

    Public Function case6fetchdata(ByVal mhcode As String) As DataTable
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.case6fetchdata(mhcode)

    End Function
    ''' <summary>
    ''' All six identifiers, among them orasid and oraserial, go straight to the data layer, which
    ''' alone acts on them and reports success or failure.
    ''' </summary>
    Public Function KillSession(ByVal selectcase As String, ByVal trcslno As String, ByVal docode As String, ByVal orasid As String, ByVal oraserial As String, ByVal trcscrn As String) As Boolean
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.KillSession(selectcase, trcslno, docode, orasid, oraserial, trcscrn)
    End Function
    ''' <summary>
    ''' added for extract sessions of module- other modules function shared
    ''' added on 27-DEC-2012
    ''' </summary>
    Public Function getVSesion() As DataTable
        ' Unlike the numbered fetch methods, this one takes no mhcode argument.
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.getVSesion()
    End Function
    Public Function case12fetchdata(ByVal mhcode As String) As DataTable
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.case12fetchdata(mhcode)

    End Function
    Public Function case13fetchdata(ByVal mhcode As String) As DataTable
        Dim objBillingMediwareSessionLockDAL As New BillingSysatroSessionLockDAL
        Return objBillingMediwareSessionLockDAL.case13fetchdata(mhcode)

    End Function


#End Region

End Class
