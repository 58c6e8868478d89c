' Saves and reads laser hair removal records in an Oracle schema. The schema prefix comes from
' AppSettings.GetClinicalUser and is stored in the shared sClinicalUser field before each method
' queries. The save runs in one OleDb transaction. It finds or creates the OPPATIENTCONSULT row
' for the patient, doctor, visit and code, then inserts or updates the laserhremv row under that
' row's OPN_KEY, then replaces the medication and treatment child rows for that key. The two read
' methods use OracleClient with named binds: one returns the latest record for a visit or the
' record for a given key, and the other returns every record for a patient, doctor and code. All
' parameters go through AddLaserParameter, and a failure is logged through SaveTextToFile, with
' False or Nothing returned in place of a result.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Web

Partial Public Class DoctorDAL

#Region " Laser Hair Removal "


    ''' <summary>
    ''' Returns True only after Commit has run. Any exception reaching the Catch rolls back every
    ''' statement issued here and returns False, so a caller never sees the consult row written
    ''' without the laser row or its child rows. The DTO's ptno, docode, visitno and mhcode together
    ''' identify the consultation, and visitdate supplies both VSD_DATE and LHRT_DATE.
    ''' </summary>
    Public Function SaveLaserHairRemoval(ByVal _laserdto As LaserHairRemovalDto) As Boolean

        Dim objAppSettings As New AppSettings
        Dim _oledbcmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction

        Dim sql = "", sqlcas = "", sqlcoll = ""
        ' lcode carries the OPN_KEY that links the consult row, the laserhremv row and both child
        ' tables, so it must be set on every branch before the child deletes run.
        Dim cas = "", lcode = ""
        Dim dtprevious As New DataTable
        Dim ClsDbfuncs As New ClassDbFunctions
        Try

            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            _oledbcmd.Connection = conn

            ' The transaction starts before the first lookup, so the read, the table lock and all
            ' writes share it. OleDb refuses to run a command on a connection with a pending
            ' transaction unless the command's Transaction is set, which the next line does.
            trans = conn.BeginTransaction()
            _oledbcmd.Transaction = trans
            ' sClinicalUser is concatenated directly in front of each table name, so any schema
            ' separator must be part of the value itself.
            sClinicalUser = objAppSettings.GetClinicalUser()

            Dim _laser As LaserHairRemovalDto = _laserdto
            Dim dtchecklat As New DataTable
            ' OleDb binds "?" markers by position, not by name. Parameters must therefore be added
            ' in exactly the order the markers appear, here pt_no, DO_CODE, VSC_SLNO, then
            ' OPC_MHCODE.
            sql = "SELECT * FROM " & sClinicalUser & "OPPATIENTCONSULT " & _
                             "WHERE pt_no=? and DO_CODE=?  AND VSC_SLNO =?" & _
                             " and OPC_MHCODE=?"
            _oledbcmd.CommandText = sql
            _oledbcmd.Parameters.Clear()
            AddLaserParameter(_oledbcmd, "?", _laser.ptno)
            AddLaserParameter(_oledbcmd, "?", _laser.docode)
            AddLaserParameter(_oledbcmd, "?", _laser.visitno)
            AddLaserParameter(_oledbcmd, "?", _laser.mhcode)
            Using dread As OleDbDataReader = _oledbcmd.ExecuteReader()
                dtchecklat.Load(dread)
            End Using

            ' With no consult row for this patient, doctor, visit and code, a new key is made and
            ' both the consult row and the laserhremv row are inserted under it.
            If dtchecklat.Rows.Count = 0 Then

                ' The new key is one more than the current highest key. With a maximum of 41,
                ' lcode becomes 42.
                ' The table stays locked until commit or rollback, so no other save can read
                ' the same maximum before this key is inserted.
                sql = "lock table " & sClinicalUser & "OPPATIENTCONSULT in exclusive mode"
                _oledbcmd.CommandText = sql
                _oledbcmd.Parameters.Clear()
                _oledbcmd.ExecuteNonQuery()
                sql = "select nvl(max(OPN_KEY),0) laserno from " & sClinicalUser & "OPPATIENTCONSULT"
                _oledbcmd.CommandText = sql
                _oledbcmd.Parameters.Clear()
                ' NVL turns the MAX of an empty table into 0, so the very first key becomes 1.
                ' ExecuteScalar returns an Object, which is stored into the String lcode.
                lcode = _oledbcmd.ExecuteScalar
                ' lcode is a String, so "41" is converted to a number for the addition and the
                ' result is stored back as the text "42".
                lcode = lcode + 1

                ' The consult row is created with all ten FLG columns set to 'Y' and ENT_DATE
                ' taken from the database clock. The seven markers are bound below in column
                ' order.
                sql = "insert into " & sClinicalUser & "OPPATIENTCONSULT(OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, VSD_DATE,US_CODE,"
                sql += " ENT_DATE,FLGFOLLOWUP, FLGCOMPLAINTS, FLGPRESENT, FLGPAST, FLGFAMILY, FLGGENERAL, "
                sql += " FLGLOCAL, FLGOTHERREPORTS,FLGPROCEDURE,NursNotes_STATUS,OPC_MHCode) values "
                sql += " (?,?,?,?,"
                sql += " TO_DATE (?, 'dd/MM/yyyy'),?,"
                sql += " sysdate,'Y','Y','Y','Y','Y','Y','Y','Y','Y','Y',?) "
                _oledbcmd.CommandText = sql
                _oledbcmd.Parameters.Clear()
                AddLaserParameter(_oledbcmd, "?", lcode)
                AddLaserParameter(_oledbcmd, "?", _laser.visitno)
                AddLaserParameter(_oledbcmd, "?", _laser.ptno)
                AddLaserParameter(_oledbcmd, "?", _laser.docode)
                ' The date is sent as dd/MM/yyyy text built with the invariant culture and parsed
                ' by TO_DATE with the same mask, so the stored date does not depend on the culture
                ' of the web thread or of the server.
                AddLaserParameter(_oledbcmd, "?", _laser.visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                AddLaserParameter(_oledbcmd, "?", _laser.usercode)
                AddLaserParameter(_oledbcmd, "?", _laser.mhcode)
                _oledbcmd.ExecuteNonQuery()

                ' There are sixteen markers, and the sixteen parameters below must follow the
                ' column order. LHRT_EDDATE is filled by sysdate rather than by a parameter.
                sql = "insert into " & sClinicalUser & "laserhremv (OPN_KEY,PT_NO,VSC_SLNO,DO_CODE,LHRT_DATE,EARLIER_SESSION,"
                sql += " LAST_SESSION,PREGNENT,ABNORMAL_BLEEDING,PSORIASIS,HERPES_SIMPLEX,DIABETES,EPILEPSY,"
                sql += " KELOIDAL_TENDANCY,US_CODE,LHRT_EDDATE,LAC_MHCODE) "
                sql += " values (?,?,?,"
                sql += " ?,TO_DATE (?, 'dd/MM/yyyy')," & _
                            " ?,"
                sql += " ?,?,?,"
                sql += " ?,?,?,"
                sql += " ?,?,"
                sql += " ?,sysdate,? ) "
                _oledbcmd.CommandText = sql
                _oledbcmd.Parameters.Clear()
                AddLaserParameter(_oledbcmd, "?", lcode)
                AddLaserParameter(_oledbcmd, "?", _laser.ptno)
                AddLaserParameter(_oledbcmd, "?", _laser.visitno)
                AddLaserParameter(_oledbcmd, "?", _laser.docode)
                AddLaserParameter(_oledbcmd, "?", _laser.visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                AddLaserParameter(_oledbcmd, "?", _laser.EarlierSession)
                AddLaserParameter(_oledbcmd, "?", _laser.LastSession)
                AddLaserParameter(_oledbcmd, "?", _laser.pregnancy)
                AddLaserParameter(_oledbcmd, "?", _laser.BleedingAbnormality)
                AddLaserParameter(_oledbcmd, "?", _laser.psoriasis)
                AddLaserParameter(_oledbcmd, "?", _laser.HerpesSimplex)
                AddLaserParameter(_oledbcmd, "?", _laser.diabetes)
                AddLaserParameter(_oledbcmd, "?", _laser.Epilepsy)
                AddLaserParameter(_oledbcmd, "?", _laser.KeloidalTendency)
                AddLaserParameter(_oledbcmd, "?", _laser.usercode)
                AddLaserParameter(_oledbcmd, "?", _laser.mhcode)
                _oledbcmd.ExecuteNonQuery()

            ElseIf dtchecklat.Rows.Count > 0 Then

                Dim dtchkpre As New DataTable
                ' An existing consult row supplies the key. If several rows match, only the first
                ' row's OPN_KEY is used.
                lcode = dtchecklat.Rows(0).Item("opn_key")

                sqlcas = "select * from " & sClinicalUser & "laserhremv where opn_key=?"
                _oledbcmd.CommandText = sqlcas
                _oledbcmd.Parameters.Clear()
                AddLaserParameter(_oledbcmd, "?", lcode)
                Using dread As OleDbDataReader = _oledbcmd.ExecuteReader()
                    dtchkpre.Load(dread)
                End Using

                ' A laserhremv row already exists for this key, so it is updated in place. PT_NO,
                ' VSC_SLNO, DO_CODE and LAC_MHCODE are left as they are, since the key already
                ' ties them to this consultation.
                If dtchkpre.Rows.Count > 0 Then
                    lcode = dtchkpre.Rows(0).Item("opn_key")
                    sqlcas = "update " & sClinicalUser & "laserhremv set " & _
                             " LHRT_DATE=TO_DATE (?, 'dd/MM/yyyy')," & _
                             "  EARLIER_SESSION=?," & _
                             "  LAST_SESSION=?," & _
                             "  PREGNENT=?," & _
                             "  ABNORMAL_BLEEDING=?," & _
                             "  PSORIASIS=?," & _
                             "  HERPES_SIMPLEX=?," & _
                             "  DIABETES=?," & _
                             "  EPILEPSY=?," & _
                             "  KELOIDAL_TENDANCY=?," & _
                             "  US_CODE=?," & _
                             "  LHRT_EDDATE=sysdate " & _
                             "  where OPN_KEY=?"
                    _oledbcmd.CommandText = sqlcas
                    _oledbcmd.Parameters.Clear()
                    AddLaserParameter(_oledbcmd, "?", _laser.visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    AddLaserParameter(_oledbcmd, "?", _laser.EarlierSession)
                    AddLaserParameter(_oledbcmd, "?", _laser.LastSession)
                    AddLaserParameter(_oledbcmd, "?", _laser.pregnancy)
                    AddLaserParameter(_oledbcmd, "?", _laser.BleedingAbnormality)
                    AddLaserParameter(_oledbcmd, "?", _laser.psoriasis)
                    AddLaserParameter(_oledbcmd, "?", _laser.HerpesSimplex)
                    AddLaserParameter(_oledbcmd, "?", _laser.diabetes)
                    AddLaserParameter(_oledbcmd, "?", _laser.Epilepsy)
                    AddLaserParameter(_oledbcmd, "?", _laser.KeloidalTendency)
                    AddLaserParameter(_oledbcmd, "?", _laser.usercode)
                    ' The key is bound last because its WHERE marker follows the eleven SET
                    ' markers.
                    AddLaserParameter(_oledbcmd, "?", lcode)
                    _oledbcmd.ExecuteNonQuery()
                Else
                    ' The consult row exists but has no laserhremv row yet, so one is inserted
                    ' under the existing key, with the same column and parameter order as the
                    ' new-consult insert.
                    sqlcas = "insert into " & sClinicalUser & "laserhremv (OPN_KEY,PT_NO,VSC_SLNO,DO_CODE,LHRT_DATE,EARLIER_SESSION,"
                    sqlcas += "  LAST_SESSION,PREGNENT,ABNORMAL_BLEEDING,PSORIASIS,HERPES_SIMPLEX,DIABETES,EPILEPSY,"
                    sqlcas += "   KELOIDAL_TENDANCY,US_CODE,LHRT_EDDATE,LAC_MHCODE) "
                    sqlcas += "  values(?,?,?,"
                    sqlcas += "  ?,TO_DATE (?, 'dd/MM/yyyy')," & _
                                 "  ?,"
                    sqlcas += "  ?,?,?,"
                    sqlcas += "  ?,?,?,"
                    sqlcas += "  ?  ,?,"
                    sqlcas += "  ?,sysdate,? )"

                    _oledbcmd.CommandText = sqlcas
                    _oledbcmd.Parameters.Clear()
                    AddLaserParameter(_oledbcmd, "?", lcode)
                    AddLaserParameter(_oledbcmd, "?", _laser.ptno)
                    AddLaserParameter(_oledbcmd, "?", _laser.visitno)
                    AddLaserParameter(_oledbcmd, "?", _laser.docode)
                    AddLaserParameter(_oledbcmd, "?", _laser.visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    AddLaserParameter(_oledbcmd, "?", _laser.EarlierSession)
                    AddLaserParameter(_oledbcmd, "?", _laser.LastSession)
                    AddLaserParameter(_oledbcmd, "?", _laser.pregnancy)
                    AddLaserParameter(_oledbcmd, "?", _laser.BleedingAbnormality)
                    AddLaserParameter(_oledbcmd, "?", _laser.psoriasis)
                    AddLaserParameter(_oledbcmd, "?", _laser.HerpesSimplex)
                    AddLaserParameter(_oledbcmd, "?", _laser.diabetes)
                    AddLaserParameter(_oledbcmd, "?", _laser.Epilepsy)
                    AddLaserParameter(_oledbcmd, "?", _laser.KeloidalTendency)
                    AddLaserParameter(_oledbcmd, "?", _laser.usercode)
                    AddLaserParameter(_oledbcmd, "?", _laser.mhcode)
                    _oledbcmd.ExecuteNonQuery()
                End If

            End If

            'for medication
            sqlcoll = "delete from " & sClinicalUser & "laserhremv_TAKENMED where OPN_KEY=?"
            ' Child rows are replaced rather than merged. All rows for the key are deleted, then
            ' the DTO's list is inserted, so an empty list leaves no medication rows. The delete
            ' runs inside the transaction, so a later failure restores the old rows.
            _oledbcmd.CommandText = sqlcoll
            _oledbcmd.Parameters.Clear()
            AddLaserParameter(_oledbcmd, "?", lcode)
            Dim sqlcollcount As Integer = _oledbcmd.ExecuteNonQuery

            ' A Nothing list makes For Each throw, which sends control to the Catch and rolls back
            ' the whole save.
            For Each med As MedicationDetails In _laser.ListMedication


                sqlcoll = "insert into " & sClinicalUser & "laserhremv_TAKENMED(OPN_KEY,IT_CODE,MED_DESC,MED_TAKEN,US_CODE,EDIT_DATE,LTC_MHCODE)values "
                sqlcoll += "  (?,?,?,"
                sqlcoll += "  ?,?,"
                sqlcoll += "  sysdate,?)"

                _oledbcmd.CommandText = sqlcoll
                _oledbcmd.Parameters.Clear()
                AddLaserParameter(_oledbcmd, "?", lcode)
                AddLaserParameter(_oledbcmd, "?", med.itcode)
                AddLaserParameter(_oledbcmd, "?", med.meddesc)
                AddLaserParameter(_oledbcmd, "?", med.medmark)
                ' _laserdto and _laser refer to the same object, so the user and code match those
                ' written to the parent rows.
                AddLaserParameter(_oledbcmd, "?", _laserdto.usercode)
                AddLaserParameter(_oledbcmd, "?", _laserdto.mhcode)
                _oledbcmd.ExecuteNonQuery()

            Next

            'for treatment
            sqlcoll = "delete from " & sClinicalUser & "laserhremv_Treatment where OPN_KEY=?"
            ' The treatment rows follow the same delete-then-insert pattern, keyed by the same
            ' lcode.
            _oledbcmd.CommandText = sqlcoll
            _oledbcmd.Parameters.Clear()
            AddLaserParameter(_oledbcmd, "?", lcode)
            Dim sqlcollcount1 As Integer = _oledbcmd.ExecuteNonQuery

            For Each tr As TreatmentDetails In _laser.ListTreatment

                sqlcoll = "insert into " & sClinicalUser & "laserhremv_Treatment(OPN_KEY,LHRT_SLNO,TREATMENT_DATE,FLUENCE,PULSEWIDTH,"
                sqlcoll += "  LT_CODE,LS_CODE,REMARKS,US_CODE,EDIT_DATE,LHC_MHCODE)values "
                sqlcoll += "  (?,?,"
                sqlcoll += "  TO_DATE (?, 'dd/MM/yyyy'),"
                sqlcoll += "  ?,?,?,"
                sqlcoll += "   ?,?,"
                sqlcoll += "  ?,sysdate,?)"

                _oledbcmd.CommandText = sqlcoll
                _oledbcmd.Parameters.Clear()
                AddLaserParameter(_oledbcmd, "?", lcode)
                ' The serial number, treatment code and side-effect code are converted to strings
                ' before binding. The treatment date uses the same invariant dd/MM/yyyy text that
                ' TO_DATE parses.
                AddLaserParameter(_oledbcmd, "?", CStr(tr.TrSlno))
                AddLaserParameter(_oledbcmd, "?", tr.Trdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                AddLaserParameter(_oledbcmd, "?", tr.TrFluence)
                AddLaserParameter(_oledbcmd, "?", tr.Pulse)
                AddLaserParameter(_oledbcmd, "?", CStr(tr.Trcode))
                AddLaserParameter(_oledbcmd, "?", CStr(tr.teSideEffect))
                AddLaserParameter(_oledbcmd, "?", tr.Remarks)
                AddLaserParameter(_oledbcmd, "?", _laserdto.usercode)
                AddLaserParameter(_oledbcmd, "?", _laserdto.mhcode)
                _oledbcmd.ExecuteNonQuery()
            Next

            ' Nothing is visible to other sessions until this Commit. The Finally disposes the
            ' command and the connection on both the success and the failure path.
            trans.Commit()
            conn.Close()
            Return True

        Catch ex As Exception
            ' trans is still Nothing if the failure came before BeginTransaction, for example when
            ' the connection could not be opened, so Rollback is only attempted once a transaction
            ' exists.
            If trans IsNot Nothing Then trans.Rollback()
            ' The log entry reads HttpContext.Current.Request.RawUrl, so it relies on the call
            ' being made during a web request.
            objAppSettings.SaveTextToFile("Method : " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & _
                            HttpContext.Current.Request.RawUrl & " - " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _oledbcmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' With no opnkey, the highest OPN_KEY among laserhremv rows for the patient, doctor, visit and
    ''' code is looked up, and that single row is returned with all its columns. With an opnkey,
    ''' that row is read directly. An empty table means no record was found, and Nothing means the
    ''' query failed.
    ''' </summary>
    Public Function GetLaserTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "",
                                             Optional ByVal visitno As String = "", Optional ByVal hocode As String = "",
                                             Optional ByVal opnkey As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        ' Unlike the save, reads go through OracleClient using GetConnectionStringForFunc, so
        ' binds are named with a colon prefix rather than positional.
        Dim conn As New OracleConnection
        Dim cmd As New OracleCommand
        Dim sql As String = ""
        Dim dataTable As New DataTable, dt As New DataTable
        Try
            conn.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = objAppSettings.GetClinicalUser()
            If opnkey.Length = 0 Then
                ' MAX without GROUP BY always yields one row, which holds NULL when nothing
                ' matches. That is why the DBNull test below, rather than the row count, decides
                ' whether a record exists.
                sql = "select max(OPN_key) as Opn_key from " & sClinicalUser _
                     & "laserhremv where  pt_no=:ptno and DO_CODE=:docode  AND VSC_SLNO =:visitno  and LAC_MHCODE=:hocode "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AddLaserParameter(cmd, "ptno", ptno)
                AddLaserParameter(cmd, "docode", docode)
                AddLaserParameter(cmd, "visitno", visitno)
                AddLaserParameter(cmd, "hocode", hocode)
                Using dreader As OracleDataReader = cmd.ExecuteReader()
                    dt.Load(dreader)
                End Using
                If dt.Rows.Count > 0 Then
                    ' When no key is found, the empty table is returned without a second
                    ' query.
                    If Not IsDBNull(dt.Rows(0).Item("OPN_KEY")) Then
                        sql = "Select *  from " & sClinicalUser + _
                              "laserhremv where OPN_KEY=:opnkey "
                        ' The four lookup binds are cleared so they do not travel with the second
                        ' query. CommandText is assigned after the If, once for both branches.
                        cmd.Parameters.Clear()
                        AddLaserParameter(cmd, "opnkey", CStr(dt.Rows(0).Item("OPN_KEY")))
                    Else
                        Return dataTable
                    End If
                End If
            Else
                sql = "Select *  from " & sClinicalUser + _
                      "laserhremv where OPN_KEY=:opnkey "
                cmd.Parameters.Clear()
                ' The given key is bound as text, and Oracle converts it when comparing with
                ' OPN_KEY.
                AddLaserParameter(cmd, "opnkey", opnkey)
            End If


            cmd.CommandText = sql
            Using dreader As OracleDataReader = cmd.ExecuteReader()
                dataTable.Load(dreader)
            End Using
            Return dataTable

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & _
                            HttpContext.Current.Request.RawUrl & " - " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns every laserhremv row for the patient, doctor and code across all visits, with the
    ''' latest LHRT_DATE first. An empty table means there is no history, and Nothing means the
    ''' query failed.
    ''' </summary>
    Public Function GetPrevLaserTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "",
                                                 Optional ByVal hocode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New OracleConnection
        Dim cmd As New OracleCommand
        Dim sql As String = ""
        Dim dataTable As New DataTable, dt As New DataTable
        Try
            conn.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = objAppSettings.GetClinicalUser()

            ' Rows with a NULL LHRT_DATE sort first under Oracle's default for DESC ordering.
            sql = "Select *  from " & sClinicalUser + _
                  "laserhremv where pt_no=:ptno and DO_CODE=:docode  and LAC_MHCODE=:hocode " & _
                  " order by LHRT_DATE DESC "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AddLaserParameter(cmd, "ptno", ptno)
            AddLaserParameter(cmd, "docode", docode)
            AddLaserParameter(cmd, "hocode", hocode)
            Using dreader As OracleDataReader = cmd.ExecuteReader()
                dataTable.Load(dreader)
            End Using
            Return dataTable

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & _
                            HttpContext.Current.Request.RawUrl & " - " & _
                            MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Accepts the provider-neutral DbCommand, so the same helper serves the OleDb save with "?"
    ''' names and the Oracle reads with bind names. A Nothing value is sent as DBNull.Value, since
    ''' providers require that to write SQL NULL. The provider infers the parameter type from the
    ''' value.
    ''' </summary>
    Private Shared Sub AddLaserParameter(ByVal command As System.Data.Common.DbCommand, ByVal name As String, ByVal value As Object)
        Dim parameter As System.Data.Common.DbParameter = command.CreateParameter()
        parameter.ParameterName = name
        parameter.Value = If(value, DBNull.Value)
        command.Parameters.Add(parameter)
    End Sub
#End Region


End Class
