' Saves a patient's procedure requisition as Patprocdreqmst header rows and Patprocdreqdet detail
' rows, and reads blood component stock rows for one processing header. SaveProcedureRequest runs
' every insert, update, delete and audit row through one command bound to one OleDb transaction,
' so a save either commits as a whole or is rolled back. Items are grouped under one header per
' doctor, lab, patient, package and request day. The thread-static _lastFailedReqNo is shared only
' between a failed save and the retry it starts on the same thread.
' GetBloodComponentSubDetailsInfo stands alone: it opens its own connection and returns a
' DataTable, or Nothing after logging an error.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class BloodBankDAL

#Region "Add & Delete Component"

    ''' <summary>
    ''' Holds the request number that was current when a save on this thread failed with an error
    ''' naming PR_PATPROCDREQMST. The catch compares against it to decide whether to retry. Because
    ''' the field is ThreadStatic, saves running on other threads each see their own copy, which
    ''' starts as Nothing.
    ''' </summary>
    <ThreadStatic()> Private Shared _lastFailedReqNo As String

    ''' <summary>
    ''' Saves the header held in _patreqdto together with each item of _ListProcedure. EntryFrom
    ''' chooses where the insurance number or outlet comes from. For each item the method picks a
    ''' header number, either an existing header for the same day or a fresh number with a new
    ''' header row. It then inserts, updates or deletes the item's detail row according to the
    ''' IsSaved, IsEdited and IsRemoved flags. Returns True after commit, or False after rollback
    ''' and logging.
    ''' </summary>
    Public Function SaveProcedureRequest(ByVal _patreqdto As ProcedureRequestDto, ByVal _ListProcedure As List(Of ProcedureRequestDto), Optional ByVal EntryFrom As String = "") As Boolean
        Dim AppSettings As New AppSettings
        Dim olecommand As New OleDbCommand
        Dim oleconnection As New OleDbConnection
        Dim sqlTransaction As OleDbTransaction
        Dim dbFunctions As New ClassDbFunctions
        Dim sqlQuery, Prd_Date, QueryStr, Str As String
        Dim PkgPr_date As Date
        Dim newreqno As String = ""

        ' ipnumber is filled only in the unsaved-header branch. Header rows inserted by the
        ' saved-header branch therefore get whatever value an earlier item left here, or an empty
        ' string.
        Dim ipnumber As String = ""
        Dim billoutlet As String = ""
        Try
            oleconnection.ConnectionString = AppSettings.GetConnectionString
            oleconnection.Open()
            olecommand.Connection = oleconnection
            ' Every command below runs under this one transaction, so a failure anywhere undoes
            ' all header, detail and audit rows written in this call. The shared transaction also
            ' lets later header lookups in the loop see rows inserted by earlier passes.
            sqlTransaction = oleconnection.BeginTransaction()
            olecommand.Transaction = sqlTransaction
            ' Header values come from _patreqdto on every pass. Only the request date, the flags
            ' and the procedure fields vary per item, so items that share a request date end up
            ' under one header number.
            For Each item In _ListProcedure
                newreqno = ""
                With _patreqdto
                    ' With an unsaved header, a header for this item's day is looked up or
                    ' created. With a saved header, its number is reused only when its stored date
                    ' matches the item's date.
                    If Not .IsSaved Then

                        ' "CA" reads the insurance number from the visit. "DL" reads no insurance
                        ' number and instead replaces the DTO's OuCode with the hospital's
                        ' dialysis billing outlet. Any other value reads the insurance number from
                        ' the inpatient admission.
                        If EntryFrom = "CA" Then
                            '## Get the Insurance number
                            sqlQuery = "Select Ins_Slno From Visitmast Where Vsc_Slno = ?"
                            olecommand.Parameters.Clear()
                            olecommand.Parameters.AddWithValue("?", _patreqdto.VISIT_SLNO & "")
                            olecommand.CommandText = sqlQuery
                            ' ExecuteScalar returns Nothing when no row matches, and appending ""
                            ' turns that, or a DBNull, into an empty string.
                            ipnumber = olecommand.ExecuteScalar & ""
                        ElseIf EntryFrom = "DL" Then
                            sqlQuery = "Select Dpc_Billoutlet From Dialysisparam Where Mh_Code = ?"
                            olecommand.Parameters.Clear()
                            olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                            olecommand.CommandText = sqlQuery
                            billoutlet = olecommand.ExecuteScalar & ""
                            ' Because OuCode is overwritten here, the header inserted below and
                            ' both audit entries use the dialysis billing outlet rather than the
                            ' value the caller set.
                            _patreqdto.OuCode = billoutlet
                        Else
                            '## Get the Insurance number
                            sqlQuery = "Select Ins_Slno From Ipadmiss Where Ip_No = ?"
                            olecommand.Parameters.Clear()
                            olecommand.Parameters.AddWithValue("?", _patreqdto.IpNo & "")
                            olecommand.CommandText = sqlQuery
                            ipnumber = olecommand.ExecuteScalar & ""
                        End If
                        sqlQuery = "Select Gen_Procd_Req_Slno('" & Date.Today.Year & "',?) From Dual"
                        olecommand.Parameters.Clear()
                        olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                        olecommand.CommandText = sqlQuery
                        newreqno = olecommand.ExecuteScalar & ""
                        ' When the generator returns nothing, the number falls back to the
                        ' four-digit current year followed by 000001.
                        If (newreqno = "") Then
                            newreqno = Date.Today.Year & "000001"
                        End If
                        olecommand.Parameters.Clear()
                        ' Looks for an uncancelled header with the same doctor, lab and patient on
                        ' the item's request day. With a package code the package must also match;
                        ' without one, only headers that have no package qualify, so package and
                        ' non-package items never share a header.
                        If _patreqdto.PackageCode <> "" Then
                            sqlQuery = "Select Max(Pr_Slno) From Patprocdreqmst "
                            sqlQuery = sqlQuery & "Where Do_Code = ? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.DoctorCode & "")
                            sqlQuery = sqlQuery & "And Lb_Code = ? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.LabCode & "")
                            sqlQuery = sqlQuery & "And Pt_No = ? And Prc_Cancel Is Null And Pk_Code=? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PatientNo & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PackageCode & "")
                            ' The window runs from 00:00:00 to 23:59:59 of ReqDate, formatted with
                            ' the invariant culture. It covers both a Sysdate stamp with its time
                            ' of day and a midnight date written by the insert below.
                            sqlQuery = sqlQuery & "And Prd_Date Between To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            sqlQuery = sqlQuery & "And To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        Else
                            sqlQuery = "Select Max(Pr_Slno) From Patprocdreqmst "
                            sqlQuery = sqlQuery & "Where Do_Code = ? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.DoctorCode & "")
                            sqlQuery = sqlQuery & "And Lb_Code = ? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.LabCode & "")
                            sqlQuery = sqlQuery & "And Pt_No = ? And Prc_Cancel Is Null And Pk_Code Is Null "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PatientNo & "")
                            sqlQuery = sqlQuery & "And Prd_Date Between To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            sqlQuery = sqlQuery & "And To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                        olecommand.CommandText = sqlQuery
                        ' A non-null maximum means a matching header already exists, and its
                        ' number is reused so this item's detail joins it. DBNull becomes an empty
                        ' string, which leads to a new header.
                        newreqno = IIf(Not IsDBNull(olecommand.ExecuteScalar), olecommand.ExecuteScalar, "")
                        If IsDBNull(newreqno) Or newreqno = "" Then
                            ' Example: two unsaved items dated the same day. The first pass finds
                            ' no header, generates a number and inserts a header row. The second
                            ' pass then finds that row through Max(Pr_Slno) inside the same
                            ' transaction, and both details share the number.
                            sqlQuery = "Select Gen_Procd_Req_Slno('" & Date.Today.Year & "',?) From Dual"
                            olecommand.Parameters.Clear()
                            olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                            olecommand.CommandText = sqlQuery
                            newreqno = olecommand.ExecuteScalar & ""
                            If (newreqno = "") Then
                                newreqno = Date.Today.Year & "000001"
                            End If
                            olecommand.Parameters.Clear()
                            ' OleDb placeholders are positional, so the AddWithValue calls must
                            ' follow the order of the ? marks in the finished text. The Prd_Date
                            ' slot is an inline literal and takes no parameter. The Visit_Slno
                            ' column and its value are appended only for "CA".
                            sqlQuery = "Insert Into Patprocdreqmst( "
                            sqlQuery = sqlQuery & "Pt_No,Do_Code,Bd_Code,Prd_Date,Lb_Code,Ip_No,Pr_Slno,Ou_Code,Prc_Cancel, "
                            sqlQuery = sqlQuery & "Us_Code,Ins_Slno,Prc_Mhcode,Prc_Module,Prd_Ordered_Date,PK_CODE "
                            If EntryFrom = "CA" Then
                                sqlQuery = sqlQuery & ",Visit_Slno"
                            End If
                            sqlQuery = sqlQuery & ") "
                            sqlQuery = sqlQuery & " Values (?,?,?, "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PatientNo & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.DoctorCode & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.BedCode & "")
                            ' A request for today stores Sysdate, which includes the time of
                            ' saving; a request for any other day stores midnight of that day.
                            If item.ReqDate = Date.Now.Date Then
                                sqlQuery = sqlQuery & "Sysdate,"
                            Else
                                sqlQuery = sqlQuery & "To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                            End If
                            sqlQuery = sqlQuery & " ?,?,?,?,'',"
                            olecommand.Parameters.AddWithValue("?", _patreqdto.LabCode & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.IpNo & "")
                            olecommand.Parameters.AddWithValue("?", newreqno & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.OuCode & "")
                            ' Prd_Ordered_Date always takes Sysdate, whatever the requested date.
                            sqlQuery = sqlQuery & "?,?,?,?,Sysdate,? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.UserCode & "")
                            olecommand.Parameters.AddWithValue("?", ipnumber & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                            ' ModuleCode must not be Nothing. Trim is called on it directly, and
                            ' an exception here rolls back the whole save.
                            olecommand.Parameters.AddWithValue("?", _patreqdto.ModuleCode.Trim)
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PackageCode & "")
                            If EntryFrom = "CA" Then
                                sqlQuery = sqlQuery & " ,?"
                                olecommand.Parameters.AddWithValue("?", _patreqdto.VISIT_SLNO & "")
                            End If
                            sqlQuery = sqlQuery & ")"
                            olecommand.CommandText = sqlQuery
                            olecommand.ExecuteNonQuery()
                        End If
                    Else
                        Dim dtPatProc As New DataTable
                        ' The stored date is read as dd/MM/yyyy text, so only the day is compared
                        ' with the item's request date.
                        sqlQuery = "Select To_Char(Prd_Date,'dd/MM/yyyy') Prd_Date From Patprocdreqmst Where Pr_Slno = ?"
                        olecommand.Parameters.Clear()
                        olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
                        olecommand.CommandText = sqlQuery
                        Using dreader As OleDbDataReader = olecommand.ExecuteReader
                            dtPatProc.Load(dreader)
                        End Using

                        ' When no row matches, Prd_Date and PkgPr_date keep the values from an
                        ' earlier pass, because both are declared outside the loop.
                        If dtPatProc.Rows.Count > 0 Then
                            Prd_Date = IIf(IsDBNull(dtPatProc.Rows(0).Item("Prd_Date")), "", dtPatProc.Rows(0).Item("Prd_Date"))
                        End If
                        If Prd_Date <> "" Then
                            ' The text is passed with the same dd/MM/yyyy pattern used to produce
                            ' it. PkgPr_date is what the comparison below reads.
                            dbFunctions.ConvertToDate(Prd_Date, PkgPr_date, "dd/MM/yyyy")
                        End If
                        ' On the same day, the item's detail joins the saved header. On a
                        ' different day, for example a header stored on one day and an item
                        ' requested for the next, a new header with a fresh number is inserted for
                        ' the item's day, and its detail goes there.
                        If PkgPr_date = item.ReqDate Then
                            newreqno = _patreqdto.ProcedureNo
                        Else
                            sqlQuery = "Select Gen_Procd_Req_Slno('" & Date.Today.Year & "',?) From Dual"
                            olecommand.Parameters.Clear()
                            olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                            olecommand.CommandText = sqlQuery
                            newreqno = olecommand.ExecuteScalar & ""
                            If (newreqno = "") Then
                                newreqno = Date.Today.Year & "000001"
                            End If
                            olecommand.Parameters.Clear()
                            sqlQuery = "Insert Into Patprocdreqmst( "
                            sqlQuery = sqlQuery & "Pt_No,Do_Code,Bd_Code,Prd_Date,Lb_Code,Ip_No,Pr_Slno,Ou_Code,Prc_Cancel, "
                            sqlQuery = sqlQuery & "Us_Code,Ins_Slno,Prc_Mhcode,Prc_Module,Prd_Ordered_Date,PK_CODE "
                            If EntryFrom = "CA" Then
                                sqlQuery = sqlQuery & ",Visit_Slno"
                            End If
                            sqlQuery = sqlQuery & ") "
                            sqlQuery = sqlQuery & " Values (?,?,?, "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PatientNo & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.DoctorCode & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.BedCode & "")
                            If item.ReqDate = Date.Now.Date Then
                                sqlQuery = sqlQuery & "Sysdate,"
                            Else
                                sqlQuery = sqlQuery & "To_Date('" & item.ReqDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                            End If
                            sqlQuery = sqlQuery & " ?,?,?,?,'',"
                            olecommand.Parameters.AddWithValue("?", _patreqdto.LabCode & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.IpNo & "")
                            olecommand.Parameters.AddWithValue("?", newreqno & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.OuCode & "")
                            sqlQuery = sqlQuery & "?,?,?,?,Sysdate,? "
                            olecommand.Parameters.AddWithValue("?", _patreqdto.UserCode & "")
                            olecommand.Parameters.AddWithValue("?", ipnumber & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")
                            olecommand.Parameters.AddWithValue("?", _patreqdto.ModuleCode.Trim)
                            olecommand.Parameters.AddWithValue("?", _patreqdto.PackageCode & "")
                            If EntryFrom = "CA" Then
                                sqlQuery = sqlQuery & " ,?"
                                olecommand.Parameters.AddWithValue("?", _patreqdto.VISIT_SLNO & "")
                            End If
                            sqlQuery = sqlQuery & ")"
                            olecommand.CommandText = sqlQuery
                            olecommand.ExecuteNonQuery()
                        End If

                    End If
                End With

                'Inserting Procedure Codes to Database
                With item
                    ' A new item's detail row is tied to the header chosen above through newreqno.
                    If Not .IsSaved Then

                        olecommand.Parameters.Clear()
                        sqlQuery = "Insert Into Patprocdreqdet( "
                        sqlQuery = sqlQuery & "Pd_Code,Pp_Code,Prn_Qty,Pr_Slno,Usc_Pickupusercode,Usd_Pickupdate, "
                        sqlQuery = sqlQuery & "Ppc_Code,Procedure_Priority,Pdc_Mhcode,Prn_Itemslno) "
                        sqlQuery = sqlQuery & "Values (?,?,?,?,"
                        olecommand.Parameters.AddWithValue("?", .ProcCode & "")
                        olecommand.Parameters.AddWithValue("?", .PicupTimeCode & "")
                        olecommand.Parameters.AddWithValue("?", .Qty & "")
                        olecommand.Parameters.AddWithValue("?", newreqno & "")
                        sqlQuery = sqlQuery & " ?,"
                        olecommand.Parameters.AddWithValue("?", .PickUpBy & "")
                        ' An unset pickup date, Nothing for a Date, stores Null. Otherwise the
                        ' date and 12-hour time with AM/PM are inlined as text.
                        If .PicupDate = Nothing Then
                            sqlQuery = sqlQuery & " Null,"
                        Else
                            sqlQuery = sqlQuery & "To_Date('" & .PicupDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'),"
                        End If
                        ' ItemSlno is concatenated into the text rather than bound, so the eight ?
                        ' marks match the eight values added.
                        sqlQuery = sqlQuery & " ?,?,?," & .ItemSlno & ")"
                        olecommand.Parameters.AddWithValue("?", .PPCCode & "")
                        olecommand.Parameters.AddWithValue("?", .Priority & "")
                        olecommand.Parameters.AddWithValue("?", _patreqdto.MultiHospitalCode & "")

                        olecommand.CommandText = sqlQuery
                        olecommand.ExecuteNonQuery()

                    End If
                    ' An edited item updates the detail row found by its previous procedure code
                    ' under the header's own ProcedureNo, not newreqno. Edits therefore stay on
                    ' the saved header even when the item's date differs from it, and Pr_Slno is
                    ' set to that same number.
                    If .IsEdited Then
                        olecommand.Parameters.Clear()
                        sqlQuery = "Update Patprocdreqdet Set "
                        sqlQuery = sqlQuery & "Pd_Code = ?,Pp_Code = ?,"
                        olecommand.Parameters.AddWithValue("?", .ProcCode & "")
                        olecommand.Parameters.AddWithValue("?", .PicupTimeCode & "")
                        sqlQuery = sqlQuery & "Prn_Qty = ?,Pr_Slno = ?,Usc_Pickupusercode = ?,"
                        olecommand.Parameters.AddWithValue("?", .Qty & "")
                        olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
                        olecommand.Parameters.AddWithValue("?", .PickUpBy & "")
                        If .PicupDate = Nothing Then
                            sqlQuery = sqlQuery & "Usd_Pickupdate = Null,"
                        Else
                            sqlQuery = sqlQuery & "Usd_Pickupdate = To_Date('" & .PicupDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'), "
                        End If
                        sqlQuery = sqlQuery & "Ppc_Code = ?,Procedure_Priority = ? "
                        olecommand.Parameters.AddWithValue("?", .PPCCode & "")
                        olecommand.Parameters.AddWithValue("?", .Priority & "")

                        sqlQuery = sqlQuery & "Where Pd_Code = ? And Pr_Slno = ?"
                        olecommand.Parameters.AddWithValue("?", .ProcCodeOld & "")
                        olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
                        olecommand.CommandText = sqlQuery
                        olecommand.ExecuteNonQuery()
                    End If
                    ' A removal deletes the detail row only while its Pac_Mark is null or 'N'. A
                    ' row with any other mark stays in place, and the call still succeeds.
                    If .IsRemoved Then
                        QueryStr = ""
                        QueryStr = "Delete From Patprocdreqdet "
                        QueryStr = QueryStr & "Where Pr_Slno = ? And Pd_Code = ? And Nvl(Pac_Mark,'N')='N'"
                        olecommand.Parameters.Clear()
                        olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
                        olecommand.Parameters.AddWithValue("?", .ProcCode & "")
                        olecommand.CommandText = QueryStr
                        olecommand.ExecuteNonQuery()
                    End If
                End With
            Next
            ' After the loop, the header named by ProcedureNo is checked for remaining detail
            ' rows. If none remain, for example after its last item was removed, it is marked 'C'
            ' with the caller's CancelReason. Headers created earlier in this call are not
            ' checked.
            sqlQuery = "Select Count(*) From Patprocdreqdet Where Pr_Slno = ?"
            olecommand.Parameters.Clear()
            olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
            olecommand.CommandText = sqlQuery
            Dim procount As Integer = Convert.ToInt32(olecommand.ExecuteScalar)
            If procount < 1 Then
                sqlQuery = "Update Patprocdreqmst Set Prc_Cancel = 'C',Prc_Cancelreason = ? Where Pr_Slno = ? "
                olecommand.Parameters.Clear()
                olecommand.Parameters.AddWithValue("?", _patreqdto.CancelReason & "")
                olecommand.Parameters.AddWithValue("?", _patreqdto.ProcedureNo & "")
                olecommand.CommandText = sqlQuery
                olecommand.ExecuteNonQuery()
            End If
            ' Audit rows are written once per save from the header flags: 'M' for an edit, 'C' for
            ' a removal, and both when both flags are set. Apc_Module gets EntryFrom, Apc_Docno
            ' and Pt_No get PatientNo, and the before and after values are both the outlet
            ' description for OuCode.
            With _patreqdto
                If .IsEdited Then
                    olecommand.Parameters.Clear()
                    sqlQuery = "Insert Into Applog ("
                    sqlQuery = sqlQuery & "Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type,Apc_Before, "
                    sqlQuery = sqlQuery & "Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code) "
                    sqlQuery = sqlQuery & "Values ( ?,Sysdate,?,Sysdate,'PROCEDURE REQUISITION', "
                    olecommand.Parameters.AddWithValue("?", EntryFrom & "")
                    olecommand.Parameters.AddWithValue("?", .PatientNo & "")
                    sqlQuery = sqlQuery & "(Select Ouc_Desc From Outlet Where Ou_Code = ?),'M',(Select Ouc_Desc From Outlet Where Ou_Code = ?), "
                    olecommand.Parameters.AddWithValue("?", .OuCode & "")
                    olecommand.Parameters.AddWithValue("?", .OuCode & "")
                    sqlQuery = sqlQuery & " ?,?,'',? ) "
                    olecommand.Parameters.AddWithValue("?", .PatientNo & "")
                    olecommand.Parameters.AddWithValue("?", .UserCode & "")
                    olecommand.Parameters.AddWithValue("?", .UserCode & "")
                    olecommand.CommandText = sqlQuery
                    olecommand.ExecuteNonQuery()
                End If
                If .IsRemoved Then
                    olecommand.Parameters.Clear()
                    sqlQuery = "Insert Into Applog ("
                    sqlQuery = sqlQuery & "Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type,Apc_Before, "
                    sqlQuery = sqlQuery & "Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code) "
                    sqlQuery = sqlQuery & "Values ( ?,Sysdate,?,Sysdate,'PROCEDURE REQUISITION', "
                    olecommand.Parameters.AddWithValue("?", EntryFrom & "")
                    olecommand.Parameters.AddWithValue("?", .PatientNo & "")
                    sqlQuery = sqlQuery & "(Select Ouc_Desc From Outlet Where Ou_Code = ?),'C',(Select Ouc_Desc From Outlet Where Ou_Code = ?), "
                    olecommand.Parameters.AddWithValue("?", .OuCode & "")
                    olecommand.Parameters.AddWithValue("?", .OuCode & "")
                    sqlQuery = sqlQuery & " ?,?,'',? ) "
                    olecommand.Parameters.AddWithValue("?", .PatientNo & "")
                    olecommand.Parameters.AddWithValue("?", .UserCode & "")
                    olecommand.Parameters.AddWithValue("?", .UserCode & "")
                    olecommand.CommandText = sqlQuery
                    olecommand.ExecuteNonQuery()
                End If
            End With
            ' The commit is reached only after every statement has succeeded, so the caller sees
            ' True only for a fully written save.
            sqlTransaction.Commit()
            oleconnection.Close()
            Return True
        Catch ex As Exception
            If sqlTransaction IsNot Nothing Then
                If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            End If
            ' An error naming PR_PATPROCDREQMST reruns the whole save from the start on a new
            ' connection. The rollback above has undone every row, so nothing is written twice,
            ' and every number is fetched again. This repeats while the error keeps naming
            ' PR_PATPROCDREQMST and each attempt gets a number different from the previous one.
            If ex.Message.Contains("PR_PATPROCDREQMST") AndAlso newreqno <> _lastFailedReqNo Then
                oleconnection.Close()
                ' The number is stored before the nested call so that the nested call's own catch
                ' can compare against it. The Finally clears it once the nested call returns,
                ' whatever the outcome.
                _lastFailedReqNo = newreqno
                Try
                    ' The nested call's True or False becomes this call's result. It opens its own
                    ' connection and transaction, separate from the ones this call's Finally
                    ' disposes.
                    Return SaveProcedureRequest(_patreqdto, _ListProcedure, EntryFrom)
                Finally
                    _lastFailedReqNo = Nothing
                End Try
            Else
                ' Any other error, or a repeated failure with an unchanged number, is logged with
                ' the class and method name, the message and the current web request's raw URL.
                ' The method then reports failure with False.
                AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            End If
        Finally
            ' Runs on every exit, including after a retry returns, so this attempt's command and
            ' connection are always released.
            olecommand.Dispose()
            oleconnection.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the component rows of one processing header for hospital mhCode whose issued status
    ''' is 'N', optionally narrowed to one component code and ordered by sort order. HeaderCode is
    ''' trimmed before binding. Columns are aliased for the caller, with Edited always 0 and
    ''' Expirydate returned as dd/MM/yyyy text.
    ''' </summary>
    Public Function GetBloodComponentSubDetailsInfo(ByVal HeaderCode As String, ByVal mhCode As String, Optional ByVal compCode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim oleDbcommand As New OleDbCommand
        Dim oleDbconnection As New OleDbConnection
        Dim SQuery As String = ""
        Dim dtComponentInfo As New DataTable
        Try
            oleDbconnection.ConnectionString = AppSettings.GetConnectionString
            oleDbconnection.Open()
            oleDbcommand.Connection = oleDbconnection
            SQuery = "Select D.Bcsd_Sortorder As Slno,D.Bcsd_Component Componentcode,0 Edited,C.Bcc_Componentname Componentname,"
            SQuery = SQuery & "D.Bcsd_Type Typecode,T.Brt_Typename Typename,D.Bcsd_Bagno Unformattedbagno,D.Bcsd_Finalbagno Bagno,"
            ' Bloodper is the bag volume as a whole-number percentage of the screening test's
            ' maximum blood drawn; for example, 225 against a maximum of 450 gives Round(50) = 50.
            ' With no matching screening row, the outer join leaves the maximum null and Bloodper
            ' null. A zero maximum raises a division error, which the catch turns into Nothing.
            SQuery = SQuery & "D.Bcsd_Bloodvolume Bloodvolume,Round(((D.Bcsd_Bloodvolume/ S.Bst_Maxblooddrawn)*100),0) Bloodper,"
            SQuery = SQuery & "To_Char(D.Bcsh_Expirydate,'dd/MM/yyyy') Expirydate,D.Bcsd_Expiryperioddays Expiryperioddays,"
            SQuery = SQuery & "D.Bcsd_Remarks Remarks,D.Bcsd_Segmentno As Segmentno,D.Bcsd_Rackid As Rackcode,"
            ' The rack name comes from a scalar subquery on the rack id, so a null or unknown rack
            ' id yields a null name instead of dropping the row.
            SQuery = SQuery & "(Select Bbrc_Rackname  From Bloodbankracks Where D.Bcsd_Rackid = Bloodbankracks.Bbrc_Rackid) As Rackname "
            SQuery = SQuery & "From Bloodcomponentstockdetail D, Bloodscreeningtests S,Bloodcomponentstockheader H,Bloodcomponent C,Bloodrbctypes T "
            ' The (+) marks are Oracle outer joins: rows with no RBC type or screening test stay
            ' in the result with nulls. The component and header joins are inner, so rows that
            ' lack either are dropped.
            SQuery = SQuery & "Where T.Brt_Typecode(+) = D.Bcsd_Type And  C.Bc_Code = D.Bcsd_Component And H.Bcsh_Processcode = D.Bcsd_Headercode "
            SQuery = SQuery & "And S.Bst_Bleedingcode(+) = H.Bcsh_Bleedcode And D.Bcsd_Headercode = ? "
            oleDbcommand.Parameters.AddWithValue("?", HeaderCode.Trim)
            SQuery = SQuery & "And D.Bcsd_Issuedstatus = 'N' And  H.Mh_Code = ? "
            oleDbcommand.Parameters.AddWithValue("?", mhCode & "")
            ' The optional filter is appended before Order By and its value bound last, which
            ' keeps the positional ? values in step with the text. When compCode is "", every
            ' component is returned.
            If compCode <> "" Then
                SQuery = SQuery & "And D.Bcsd_Component = ? "
                oleDbcommand.Parameters.AddWithValue("?", compCode)
            End If
            SQuery = SQuery & "Order By  D.Bcsd_Sortorder"

            oleDbcommand.CommandText = SQuery
            Using dreader As OleDbDataReader = oleDbcommand.ExecuteReader
                dtComponentInfo.Load(dreader)
            End Using
            Return dtComponentInfo
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing when the query fails, whereas a query with no matching rows
            ' returns an empty table.
            Return Nothing
        Finally
            ' Disposing the connection also closes it, on both the success and failure paths.
            oleDbcommand.Dispose()
            oleDbconnection.Dispose()
        End Try
    End Function


End Class
