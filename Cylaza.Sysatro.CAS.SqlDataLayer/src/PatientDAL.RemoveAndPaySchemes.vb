' Removes a patient's scheme from the patient record and from chosen visits, and lists the
' patient's active payment schemes. RemoveScheme runs all its updates and an audit insert on one
' command inside one transaction, committing only after the insert. It optionally deactivates the
' patient's payment-type rows for the scheme. GetPatientPayScheme reads active payment-type rows
' for a patient, scheme and head office into a DataTable. Both methods bind values through
' AddParameter, so placeholder order must match call order.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PatientDAL

    ''' <summary>
    ''' OleDb binds parameters by position, not name, so each call fills the next "?" in order; a
    ''' Nothing value is sent as an empty string.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal _cmd As OleDbCommand, ByVal Value As String)
        _cmd.Parameters.AddWithValue("?", If(Value, ""))
    End Sub

    ''' <summary>
    ''' Returns True only after commit; on any exception it rolls back, logs and returns False.
    ''' </summary>
    Public Function RemoveScheme(ByVal _ChangePatientdto As ChangePatientDTO, Optional ByVal PatientPayment As Boolean = False) As Boolean


        Dim _apps As New AppSettings
        Dim _oledbTransaction As OleDbTransaction = Nothing
        Dim _dbConnection As New OleDbConnection
        Dim _oledbCommand As New OleDbCommand
        Dim _dtTariff As New DataTable
        Dim Query As String = ""
        Dim User As String = ""

        Try
            _dbConnection.ConnectionString = _apps.GetConnectionString()
            _dbConnection.Open()
            User = _apps.GetClinicalUser
            _oledbCommand.Connection = _dbConnection
            ' The command must carry the transaction before it runs, because OleDb rejects
            ' commands on a connection that has an open transaction they are not enlisted in.
            _oledbTransaction = _dbConnection.BeginTransaction()
            _oledbCommand.Transaction = _oledbTransaction

            ' With a null DTO the updates are skipped, but the audit insert below reads its
            ' properties, so that call ends in the Catch path.
            If _ChangePatientdto IsNot Nothing Then

                ' This clears the patient's scheme whatever its current code is, unlike the visit
                ' updates, which match on SchemeCode.
                Query = "UPDATE PATIENT SET SC_CODE=NULL WHERE PT_NO=?"
                _oledbCommand.CommandText = Query
                _oledbCommand.Parameters.Clear()
                AddParameter(_oledbCommand, _ChangePatientdto.PatientNo)
                _oledbCommand.ExecuteNonQuery()

                ' VisitNo is a comma-separated list, e.g. "12,15" gives VisitList "?,?" and
                ' parameters SchemeCode, "12", "15"; items are not trimmed.
                If _ChangePatientdto.VisitNo <> "" Then
                    Dim VisitNos() As String = _ChangePatientdto.VisitNo.Split(","c)
                    Dim VisitList As String = String.Join(",", Enumerable.Repeat("?", VisitNos.Length))
                    ' One parameter set serves all three updates below, since each has the scheme
                    ' placeholder first and then the visit list.
                    _oledbCommand.Parameters.Clear()
                    AddParameter(_oledbCommand, _ChangePatientdto.SchemeCode)
                    For Each VisitNo As String In VisitNos
                        AddParameter(_oledbCommand, VisitNo)
                    Next

                    Query = "UPDATE VISITMAST  SET  SC_CODE=NULL WHERE  SC_CODE=? AND VSC_SLNO IN (" & VisitList & ")"
                    _oledbCommand.CommandText = Query
                    _oledbCommand.ExecuteNonQuery()
                    Query = "UPDATE VISITDETL SET  SC_CODE=NULL WHERE  SC_CODE=? AND VSC_SLNO IN (" & VisitList & ")"
                    _oledbCommand.CommandText = Query
                    _oledbCommand.ExecuteNonQuery()
                    ' VISITKEY is matched through VISITMAST's VSC_SLNOUNIQ; the earlier VISITMAST
                    ' update changes only SC_CODE, so this lookup still finds the same rows.
                    Query = "UPDATE VISITKEY SET  SC_CODE=NULL WHERE SC_CODE=? AND VSC_SLNO IN (SELECT VSC_SLNOUNIQ FROM VISITMAST WHERE VSC_SLNO IN (" & VisitList & "))"
                    _oledbCommand.CommandText = Query
                    _oledbCommand.ExecuteNonQuery()

                End If
                If PatientPayment Then
                    Dim count As Int32
                    ' ExecuteScalar returns the first row's PTN_SLNO, with a null serial turned
                    ' into 0, so count is a serial number rather than a row count.
                    Query = "SELECT nvl(PTN_SLNO,0)ptnslno FROM PATIENT_PAYMENTTYPE WHERE PT_NO=? AND SC_CODE=?"
                    Query += " AND NVL(PTC_STATUS,'N')='Y' and MH_CODE=? "
                    _oledbCommand.CommandText = Query
                    _oledbCommand.Parameters.Clear()
                    AddParameter(_oledbCommand, _ChangePatientdto.PatientNo)
                    AddParameter(_oledbCommand, _ChangePatientdto.SchemeCode)
                    AddParameter(_oledbCommand, CStr(Web.HttpContext.Current.Session("HOCODE")))
                    count = _oledbCommand.ExecuteScalar
                    If count > 0 Then
                        ' The update is not filtered by status or MH_CODE, so it closes every row
                        ' for this patient and scheme and stamps the database time.
                        Query = " UPDATE PATIENT_PAYMENTTYPE SET PTC_STATUS ='N', PTD_EDDATE=SYSDATE WHERE PT_NO=? AND SC_CODE=? "
                        _oledbCommand.CommandText = Query
                        _oledbCommand.Parameters.Clear()
                        AddParameter(_oledbCommand, _ChangePatientdto.PatientNo)
                        AddParameter(_oledbCommand, _ChangePatientdto.SchemeCode)
                        _oledbCommand.ExecuteNonQuery()
                    End If
                End If
            End If


            ' The audit row records PatientNo as the document number, PrevSchemeCode as the before
            ' value, and the session user code for both user columns.
            Query = "INSERT  INTO APPLOG ("
            Query += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE, "
            Query += " APC_ACTION ,APC_AFTER ,PT_NO ,US_CODE ,APC_REASON ,CREATED_US_CODE ) "
            Query += " VALUES ( 'OP',SYSDATE ,?,SYSDATE,'PATIENT SCHEME REMOVED', "
            Query += " ?,'M','', "
            Query += " ?,?,'',? ) "
            _oledbCommand.CommandText = Query
            _oledbCommand.Parameters.Clear()
            AddParameter(_oledbCommand, _ChangePatientdto.PatientNo)
            AddParameter(_oledbCommand, _ChangePatientdto.PrevSchemeCode)
            AddParameter(_oledbCommand, _ChangePatientdto.PatientNo)
            AddParameter(_oledbCommand, CStr(Web.HttpContext.Current.Session("UserCode")))
            AddParameter(_oledbCommand, CStr(Web.HttpContext.Current.Session("UserCode")))
            _oledbCommand.ExecuteNonQuery()

            ' Commit follows the audit insert, so a failed insert also undoes the scheme removal.
            _oledbTransaction.Commit()
            _dbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, and then there is
            ' nothing to roll back.
            If _oledbTransaction IsNot Nothing Then
                If _oledbTransaction IsNot Nothing Then _oledbTransaction.Rollback()
            End If
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing the connection also closes it on the failure path.
            _oledbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns matching active rows, highest PTN_SLNO first; it returns an empty table when nothing
    ''' matches and Nothing on error.
    ''' </summary>
    Public Function GetPatientPayScheme(ByVal PtNo As String, ByVal SchemeCode As String, ByVal HOCode As String) As DataTable
        Dim _apps As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _oledbCommand As New OleDbCommand
        Dim _dtScheme As New DataTable
        Dim Query As String = ""
        Dim User As String = ""
        Try
            _dbConnection.ConnectionString = _apps.GetConnectionString()
            _dbConnection.Open()
            User = _apps.GetClinicalUser
            _oledbCommand.Connection = _dbConnection
            Query = "SELECT PATIENT_PAYMENTTYPE.SC_CODE,Schememast.SCC_DESC, Ptd_Validfrom , Ptd_Validto FROM PATIENT_PAYMENTTYPE,Schememast "
            Query += " WHERE PATIENT_PAYMENTTYPE.PT_NO=? AND PATIENT_PAYMENTTYPE.SC_CODE=? "
            ' The Oracle (+) outer join keeps payment rows that have no Schememast match, giving
            ' SCC_DESC as null.
            Query += " And Patient_Paymenttype.Sc_Code = Schememast.Sc_Code(+) AND  Ptc_Status = 'Y'  "
            Query += " And Mh_Code = ? ORDER BY PTN_SLNO DESC "
            _oledbCommand.CommandText = Query
            AddParameter(_oledbCommand, PtNo)
            AddParameter(_oledbCommand, SchemeCode)
            AddParameter(_oledbCommand, HOCode)

            ' Load reads every row before the Finally block disposes the connection, so the table
            ' stays usable after return.
            Using _oReader As OleDbDataReader = _oledbCommand.ExecuteReader
                _dtScheme.Load(_oReader)
            End Using

            Return _dtScheme

        Catch ex As Exception
            _apps.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function


End Class
