' Passes opening cash operations to SqlDataLayer.OpeningCashDAL, building a new DAL per call so
' nothing is shared between calls. Two reads return the last and the full IP cash tables, and
' validateFullIPCash checks a date and a user code. Save, update and cancel act on a record keyed
' by opslno and return the DAL's Boolean.
Imports Cylaza.Sysatro.CAS.Core

Public Class OpeningCashBLL
    Public Function FetchLastIPCash() As DataTable
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Return _OpeningCashDAL.FetchLastIPCash()
    End Function

    Public Function FetchFullIPCash() As DataTable
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Return _OpeningCashDAL.FetchFullIPCash()
    End Function

    ''' <summary>
    ''' Despite its name, it calls the DAL's validatesaveopeningcash for the given date and user
    ''' code and returns that table.
    ''' </summary>
    Public Function validateFullIPCash(ByVal opdate As Date, ByVal uscode As String) As DataTable
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Dim _validatesaveopeningcashDTO As New DataTable
        _validatesaveopeningcashDTO = _OpeningCashDAL.validatesaveopeningcash(opdate, uscode)
        Return _validatesaveopeningcashDTO
    End Function

    Public Function SaveOpeningCash(ByVal opamnt As Double, ByVal uscode As String, ByVal opslno As String, ByVal opdate As Date, ByVal cncode As String,
                                    ByVal mhcode As String) As Boolean
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Return _OpeningCashDAL.SaveOpeningCash(opamnt, uscode, opslno, opdate, cncode, mhcode)
    End Function

    ''' <summary>
    ''' Only the amount and date are sent for the opslno; uscode, cncode and mhcode are not passed
    ''' on an update.
    ''' </summary>
    Public Function UpdateOpeningCash(ByVal opamnt As Double, ByVal opslno As String, ByVal opdate As Date) As Boolean
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Return _OpeningCashDAL.UpdateOpeningCash(opamnt, opslno, opdate)
    End Function

    Public Function CancelOpeningCash(ByVal opslno As String) As Boolean
        Dim _OpeningCashDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OpeningCashDAL()
        Return _OpeningCashDAL.CancelOpeningCash(opslno)
    End Function
End Class
