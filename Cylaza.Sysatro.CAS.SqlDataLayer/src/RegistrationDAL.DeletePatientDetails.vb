' Cancels a patient registration inside one OLE DB transaction, and provides two lookups used
' around registration. DeletePatientDetails either removes the patient entirely or cancels only
' one visit, depending on the receipt's Rpc_Ent flag. It runs every statement through one shared
' command bound to the transaction and writes an APPLOG audit row in both branches. Nothing is
' committed until all statements succeed; any exception rolls the whole set back, is logged
' through AppSettings.SaveTextToFile and is rethrown wrapped. CheckValidOpNumber and
' CheckDeathOfPatient each open their own short connection without a transaction and return a
' single database value as a string. All three error paths read HttpContext.Current.Request, so
' the methods expect to run inside a web request.
Option Strict Off
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RegistrationDAL

#Region "DeletePatientDetails"
    ''' <summary>
    ''' Cancels the registration described by _receiptDto, cancels its billing lines from
    ''' _ListBilling and records the action from _ApplogDTO. It returns True only after the commit.
    ''' It never returns False: any failure rolls back and throws.
    ''' </summary>
    Public Function DeletePatientDetails(ByVal _ListBilling As List(Of ReceiptDTO), ByVal _receiptDto As ReceiptDTO, ByVal _ApplogDTO As ApplogDto) As Boolean
        Dim sqlCmd_upd As String = ""
        Dim DbFunction As New ClassDbFunctions
        Dim sqlCmd As String = ""
        Dim objDBAccess As New AppSettings
        Dim DbCon As New OleDbConnection, DbComd As New OleDbCommand
        Dim HospDt As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        sqlCmd = ""
        Dim objSettingsDAL As New SettingsDAL
        Dim objHosSetDto As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
        Dim objApptDto As New AppointmentDto
        Dim Acti_Date As String = ""
        Dim Prev_Date As String = ""
        Dim Diff_Date As String = ""
        Dim CF_Code As String = ""
        Dim Pt_No As String = ""
        Dim strRefd_by As String
        ' The transaction stays Nothing if opening the connection fails, which is why the Catch
        ' block checks it before rolling back.
        Dim transaction As OleDbTransaction

        Try
            DbCon.ConnectionString = objDBAccess.GetConnectionString
            DbCon.Open()
            sClinicalUser = objDBAccess.GetClinicalUser
            DbComd.Connection = DbCon

            transaction = DbCon.BeginTransaction
            ' Every later statement reuses DbComd, so binding the transaction once here puts all
            ' of them in the same unit of work. Each step clears the parameters and sets a new
            ' CommandText before executing.
            DbComd.Transaction = transaction
            objHosSetDto = objSettingsDAL.GetHospitalSettings("")
            ' With "N" the patient is removed entirely and unlinked from visits and receipts. Any
            ' other value, including Nothing, takes the Else branch, which only cancels the visit
            ' and its receipt and keeps the patient.
            If _receiptDto.Rpc_Ent = "N" Then    ''TO KNOW WHETHER TO DELETE PATIENT DETAILS
                With _receiptDto
                    ' An empty Pt_No skips every patient-keyed step in this branch, while the
                    ' receipt steps still run if Rpc_SlNo is set.
                    If _receiptDto.Pt_No <> "" Then
                        sqlCmd_upd = "UPDATE patientlog  "
                        sqlCmd_upd = sqlCmd_upd + " set pt_no =null "
                        sqlCmd_upd = sqlCmd_upd + " WHERE pt_no =?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        ' This delete must run before the visitkey delete below, because its
                        ' subquery finds the visit serials through visitkey. Once those rows are
                        ' gone, the subquery would match nothing and the visit_doctors rows would
                        ' remain.
                        sqlCmd_upd = "Delete  FROM visit_doctors WHERE vsc_slnouniq in(select vsc_slno from visitkey where pt_no =?) "
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        sqlCmd_upd = " delete from visitkey where pt_no =?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        ' Only the detail line for this doctor and visit serial is unlinked and
                        ' marked 'C'. In the next step the whole VISITMAST header for the serial
                        ' is cancelled.
                        sqlCmd_upd = "UPDATE VISITDETL  "
                        sqlCmd_upd = sqlCmd_upd + " set pt_no =null, VSC_CANCEL='C'"
                        sqlCmd_upd = sqlCmd_upd + " WHERE DO_CODE =? AND VSC_SLNO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Do_Code, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        sqlCmd_upd = "UPDATE VISITMAST  "
                        sqlCmd_upd = sqlCmd_upd + " set pt_no =null, VSC_CANCEL='C'"
                        sqlCmd_upd = sqlCmd_upd + " WHERE VSC_SLNO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto   ''TO UPDATE BILLING AS CANCELLED
                    If _receiptDto.Rpc_SlNo <> "" Then
                        ' The receipt serial comes from _receiptDto and the line code from each
                        ' billingDto, because inside the inner With, ".Rpc_Code" refers to the
                        ' list item. An empty list leaves RECEIPTDETL untouched.
                        For Each billingDto As ReceiptDTO In _ListBilling
                            With billingDto
                                sqlCmd_upd = "UPDATE RECEIPTDETL  "
                                sqlCmd_upd = sqlCmd_upd + " set RPC_CANCEL='C',PT_NO=NULL"
                                sqlCmd_upd = sqlCmd_upd + " WHERE RPC_SLNO =? "
                                sqlCmd_upd = sqlCmd_upd + " AND  RPC_CODE =?"
                                DbComd.CommandText = sqlCmd_upd
                                DbComd.Parameters.Clear()
                                DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                                DbComd.Parameters.AddWithValue("?", If(.Rpc_Code, ""))
                                DbComd.ExecuteScalar()
                            End With
                        Next
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Rpc_SlNo <> "" Then
                        sqlCmd_upd = "UPDATE OPADVANCE  "
                        sqlCmd_upd = sqlCmd_upd + " set ARC_CANCEL='C', ARC_CANREMARKS = ?, ARC_CANUSCODE = ?, ARD_CANDATE =SYSDATE"
                        ' The advance rows are found through the receipt header's RPC_ARSLNO. A
                        ' header with no linked advance yields 'X' instead of null, so only an
                        ' advance whose AR_SLNO equals that value would be touched.
                        sqlCmd_upd = sqlCmd_upd + " WHERE AR_SLNO IN (SELECT NVL(RPC_ARSLNO,'X') FROM RECEIPTMAST WHERE RPC_SLNO=?)"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        ' Rpc_userRemark is written into the canceller user-code column
                        ' (ARC_CANUSCODE here and BMC_CANUSCODE below). The cancellation date is
                        ' the database SYSDATE.
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_CanRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_userRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        DbComd.ExecuteScalar()

                        sqlCmd_upd = "UPDATE RECEIPTMAST  "
                        sqlCmd_upd = sqlCmd_upd + " set PT_NO=NULL, RPC_CANCEL='C', RPC_CANREMARKS = ?, BMC_CANUSCODE = ?, BMD_CANDATE =SYSDATE "
                        sqlCmd_upd = sqlCmd_upd + " WHERE RPC_SLNO =?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_CanRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_userRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        DbComd.ExecuteScalar()

                        ' The IN list holds one bound value, so this matches billing-advance rows
                        ' whose OPC_SLNO equals the receipt serial and whose module is 'OPR'. It
                        ' marks them with 'Y', not the 'C' used elsewhere.
                        sqlCmd_upd = " UPDATE OPBILLADV SET OAC_CANCEL = 'Y' WHERE OPC_SLNO IN (?) AND OAC_MODULE = 'OPR'"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        DbComd.ExecuteNonQuery()

                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then   ''TO DELETE PATIENT DETAILS
                        ' CFORM rows for the patient are deleted before the PATIENT row, so no
                        ' CFORM row is left carrying a patient number that no longer exists.
                        sqlCmd_upd = "DELETE FROM CFORM  "
                        sqlCmd_upd = sqlCmd_upd + " WHERE PT_NO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.ExecuteScalar()

                        sqlCmd_upd = "DELETE FROM PATIENT  "
                        sqlCmd_upd = sqlCmd_upd + " WHERE PT_NO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With

            Else    ''TO UN-DO THE REREGISTRATION - CANCELLED ONLY THE VISIT DETAILS
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        ' Counts visit detail rows for this patient and doctor that share the
                        ' unique visit serial of the given visit. The doctor's Visit_Doctors entry
                        ' is deleted only when the count is exactly 1. For example, a count of 0
                        ' or 2 leaves Visit_Doctors unchanged.
                        sqlCmd_upd = "SELECT COUNT(*) FROM Visitmast,   Visitdetl WHERE Visitmast.Vsc_Slno = Visitdetl.Vsc_Slno AND Visitmast.Pt_No      = ? AND Vsc_Slnouniq        IN   (SELECT Vsc_Slnouniq FROM Visitmast WHERE Vsc_Slno = ?   ) AND Visitdetl.Do_Code = ?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Do_Code, ""))
                        Dim Checkcount As Integer = CInt(DbComd.ExecuteScalar)
                        If Checkcount = 1 Then
                            sqlCmd_upd = "Delete From Visit_Doctors Where Vsc_Slnouniq In (SELECT Vsc_Slnouniq FROM Visitmast WHERE Vsc_Slno = ? ) And Do_Code = ? "
                            DbComd.CommandText = sqlCmd_upd
                            DbComd.Parameters.Clear()
                            DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                            DbComd.Parameters.AddWithValue("?", If(_receiptDto.Do_Code, ""))
                            DbComd.ExecuteScalar()

                        End If
                    End If
                End With

                With _receiptDto  ''TO CANCEL VISIT DETAILS 
                    If _receiptDto.Pt_No <> "" Then
                        ' Unlike the full-delete branch, PT_NO is kept on the visit detail, visit
                        ' header and receipt lines; only the cancel flag is set.
                        sqlCmd_upd = "UPDATE VISITDETL  "
                        sqlCmd_upd = sqlCmd_upd + " set  VSC_CANCEL='C'"
                        sqlCmd_upd = sqlCmd_upd + " WHERE DO_CODE =? AND VSC_SLNO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Do_Code, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With
                With _receiptDto
                    If _receiptDto.Pt_No <> "" Then
                        sqlCmd_upd = "UPDATE VISITMAST  "
                        sqlCmd_upd = sqlCmd_upd + " set VSC_CANCEL='C'"
                        sqlCmd_upd = sqlCmd_upd + " WHERE VSC_SLNO=?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        DbComd.ExecuteScalar()
                    End If
                End With

                With _receiptDto
                    If _receiptDto.Rpc_SlNo <> "" Then
                        For Each billingDto As ReceiptDTO In _ListBilling
                            With billingDto
                                sqlCmd_upd = "UPDATE RECEIPTDETL  "
                                sqlCmd_upd = sqlCmd_upd + " set RPC_CANCEL='C'"
                                sqlCmd_upd = sqlCmd_upd + " WHERE RPC_SLNO =? "
                                sqlCmd_upd = sqlCmd_upd + " AND  RPC_CODE =?"
                                DbComd.CommandText = sqlCmd_upd
                                DbComd.Parameters.Clear()
                                DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                                DbComd.Parameters.AddWithValue("?", If(.Rpc_Code, ""))
                                DbComd.ExecuteScalar()
                            End With
                        Next
                    End If
                End With

                With _receiptDto
                    If _receiptDto.Rpc_SlNo <> "" Then
                        sqlCmd_upd = "UPDATE RECEIPTMAST  "
                        ' The cancel date is the receipt's Rpd_Date, not SYSDATE as in the
                        ' full-delete branch. It is formatted with the invariant culture, so a
                        ' time of 14:05:09 becomes "02:05:09 PM", and Oracle reads it back with
                        ' the matching 'hh:mi:ss AM' mask.
                        sqlCmd_upd = sqlCmd_upd + " set  RPC_CANCEL='C', RPC_CANREMARKS = ?, BMC_CANUSCODE = ?, BMD_CANDATE = to_date('" & _receiptDto.Rpd_Date.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
                        sqlCmd_upd = sqlCmd_upd + " WHERE RPC_SLNO =?"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_CanRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_userRemark, ""))
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        DbComd.ExecuteScalar()

                        'FOR UPDATING BILLINGADVANCE CAANCEL    
                        sqlCmd_upd = " UPDATE OPBILLADV SET OAC_CANCEL = 'Y' WHERE OPC_SLNO IN (?) AND OAC_MODULE = 'OPR'"
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        DbComd.ExecuteNonQuery()


                        ' The visit date read here is used by all the credit-limit calls below
                        ' through Rows(0). If no Visitkey row exists and a credit-limit check is
                        ' reached, the index throws and the whole transaction rolls back.
                        sqlCmd_upd = "Select Vsd_Date From Visitkey Where Vsc_Slno In (Select Vsc_Slnouniq From Visitmast Where Vsc_Slno = ? )"
                        Dim dtVisitDate As New DataTable
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                        Using datareader As OleDbDataReader = DbComd.ExecuteReader
                            dtVisitDate.Load(datareader)
                        End Using

                        ' Rpn_Actcredit is read through Nvl(...,0), so CDbl below never receives
                        ' DBNull. dbbalance is the amount passed on to the credit-limit function
                        ' and procedure calls.
                        sqlCmd_upd = "Select Cu_Code,Rpc_Cacr,Ins_Slno,Nvl(Rpn_Actcredit,0) Rpn_Actcredit From Receiptmast Where Rpc_Slno = ?"
                        Dim dtrecm As New DataTable
                        DbComd.CommandText = sqlCmd_upd
                        DbComd.Parameters.Clear()
                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Rpc_SlNo, ""))
                        Using datareader As OleDbDataReader = DbComd.ExecuteReader
                            dtrecm.Load(datareader)
                        End Using
                        Dim sCu_Code As String = ""
                        Dim sRpc_Cacr As String = ""
                        Dim sIns_Slno As String = ""
                        Dim dbbalance As Double = 0
                        If dtrecm.Rows.Count > 0 Then
                            sCu_Code = dtrecm.Rows(0).Item("Cu_Code").ToString()
                            sRpc_Cacr = dtrecm.Rows(0).Item("Rpc_Cacr").ToString()
                            sIns_Slno = dtrecm.Rows(0).Item("Ins_Slno").ToString()
                            dbbalance = CDbl(dtrecm.Rows(0).Item("Rpn_Actcredit"))
                            ' In VB, And binds tighter than Or, so this reads as (customer set And
                            ' type "R") Or (type "O" And insurance serial set). Only the second
                            ' case can reach the customer lookup below with an empty customer
                            ' code.
                            If sCu_Code <> "" And sRpc_Cacr = "R" Or sRpc_Cacr = "O" And sIns_Slno <> "" Then
                                sqlCmd_upd = "Select Cu_Code From Insurancemaster Where In_Code = (Select In_Code From Patinsurance Where Ins_Slno = ?)"
                                ' When no customer code is stored on the receipt, the customer is
                                ' derived from the insurer of the patient's insurance record.
                                ' ExecuteScalar returns Nothing if no row matches, and CStr turns
                                ' that into an empty string.
                                If sCu_Code = "" And sIns_Slno <> "" Then
                                    DbComd.CommandText = sqlCmd_upd
                                    DbComd.Parameters.Clear()
                                    DbComd.Parameters.AddWithValue("?", If(sIns_Slno, ""))
                                    sCu_Code = CStr(DbComd.ExecuteScalar)
                                End If

                                ' Fn_Getcustomercrlimit returns a comma-separated string, and only
                                ' its first field is tested. The visit date and balance are built
                                ' into the SQL text, while the customer code and the session's
                                ' HoCode are bound as parameters in that order.
                                sqlCmd_upd = "Select Fn_Getcustomercrlimit(?,to_date( '" & DbFunction.GetDateString(dtVisitDate.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dbbalance & ",?) From Dual"
                                DbComd.CommandText = sqlCmd_upd
                                DbComd.Parameters.Clear()
                                DbComd.Parameters.AddWithValue("?", If(sCu_Code, ""))
                                DbComd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

                                Dim customercrlimit() As String = DbComd.ExecuteScalar().ToString.Split(","c)
                                If customercrlimit(0) = "Y" Then
                                    ' When the first field is "Y", the customer credit-limit
                                    ' procedure is called with the visit date, 0, the balance and
                                    ' HoCode, and the literal 2 is passed as the last argument.
                                    sqlCmd_upd = "Begin Proc_Customercrlimit_Upd(?,to_date( '" & DbFunction.GetDateString(dtVisitDate.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy'),0," & dbbalance & ",?,2);End;"
                                    DbComd.CommandText = sqlCmd_upd
                                    DbComd.Parameters.Clear()
                                    DbComd.Parameters.AddWithValue("?", If(sCu_Code, ""))
                                    DbComd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                                    DbComd.ExecuteNonQuery()

                                End If
                                If Trim(_receiptDto.Pt_No) <> "" Then
                                    ' The per-patient daily credit limit is handled the same way
                                    ' as the customer limit. Here the function's argument order is
                                    ' patient, customer, date, balance, HoCode and 0, and the
                                    ' procedure takes 2 before HoCode.
                                    sqlCmd_upd = "Select Fn_Getptdailycrlimit(?,?,to_date( '" & DbFunction.GetDateString(dtVisitDate.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy')," & dbbalance & ",?,0) From Dual"
                                    DbComd.CommandText = sqlCmd_upd
                                    DbComd.Parameters.Clear()
                                    DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                                    DbComd.Parameters.AddWithValue("?", If(sCu_Code, ""))
                                    DbComd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                                    Dim ptcrlimit() As String = DbComd.ExecuteScalar().ToString.Split(","c)
                                    If ptcrlimit(0) = "Y" Then
                                        sqlCmd_upd = "Begin Proc_Ptdailycrlimit_Upd(?,?,to_date( '" & DbFunction.GetDateString(dtVisitDate.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy'),0," & dbbalance & ",2,?);End;"
                                        DbComd.CommandText = sqlCmd_upd
                                        DbComd.Parameters.Clear()
                                        DbComd.Parameters.AddWithValue("?", If(_receiptDto.Pt_No, ""))
                                        DbComd.Parameters.AddWithValue("?", If(sCu_Code, ""))
                                        DbComd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                                        DbComd.ExecuteNonQuery()
                                    End If
                                End If

                            End If
                        End If

                    End If
                End With
                ' This block runs whenever Rpc_Ent is not "N", even if Pt_No and Rpc_SlNo are
                ' empty. Only the first visit-detail row for this doctor and visit serial is used.
                With _receiptDto
                    Dim dtVisd_Bk_Slno As New DataTable
                    sqlCmd_upd = "Select Bk_Slno,Mh_Code,Ccc_Slno From Visitdetl Where Do_Code = ? And Vsc_Slno = ?"
                    DbComd.CommandText = sqlCmd_upd
                    DbComd.Parameters.Clear()
                    DbComd.Parameters.AddWithValue("?", If(_receiptDto.Do_Code, ""))
                    DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                    Using datareader As OleDbDataReader = DbComd.ExecuteReader
                        dtVisd_Bk_Slno.Load(datareader)
                    End Using
                    If dtVisd_Bk_Slno.Rows.Count > 0 Then
                        If dtVisd_Bk_Slno.Rows(0).Item("Bk_Slno").ToString <> "" Then
                            ' A linked advance booking is released by resetting Ptc_Mark to 'N'.
                            ' The row is matched on its booking serial and on Lh_Code taken from
                            ' the visit's Mh_Code; the raw column values are bound, not strings.
                            sqlCmd_upd = "Update Advbookblck Set Ptc_Mark = 'N' Where Bk_Slno = ? And Lh_Code = ?"
                            DbComd.CommandText = sqlCmd_upd
                            DbComd.Parameters.Clear()
                            DbComd.Parameters.AddWithValue("?", dtVisd_Bk_Slno.Rows(0).Item("Bk_Slno"))
                            DbComd.Parameters.AddWithValue("?", dtVisd_Bk_Slno.Rows(0).Item("Mh_Code"))
                            DbComd.ExecuteScalar()
                        End If
                        ' A linked cross-consultation is cancelled only for this visit serial.
                        If dtVisd_Bk_Slno.Rows(0).Item("Ccc_Slno").ToString <> "" Then
                            sqlCmd_upd = "Update Crossconsultation Set Cc_Cancel = 'C' Where Cc_Slno = ? And Vsc_Slno = ?"
                            DbComd.CommandText = sqlCmd_upd
                            DbComd.Parameters.Clear()
                            DbComd.Parameters.AddWithValue("?", dtVisd_Bk_Slno.Rows(0).Item("Ccc_Slno"))
                            DbComd.Parameters.AddWithValue("?", If(_receiptDto.Vsc_SlNo, ""))
                            DbComd.ExecuteScalar()
                        End If
                    End If
                End With

            End If
            Dim sqlQuery As String = ""
            With _ApplogDTO
                ' The audit row is written in both branches with module 'OP', type 'NEW
                ' REGISTRATION' and action 'C', using SYSDATE as the log date. The document date
                ' is formatted into the text the same way as the receipt cancel date.
                sqlCmd_upd = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON ,  "
                sqlCmd_upd = sqlCmd_upd + "CREATED_US_CODE , APC_MHCODE , apc_machine , apc_osuser , apc_modulefrom,DA_CODE ) VALUES ( 'OP' , SYSDATE , ? , to_date('" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') , "
                sqlCmd_upd = sqlCmd_upd + " 'NEW REGISTRATION' , ? , 'C' , ? , ? ,  "
                ' OLE DB binds the "?" markers by position, so the twelve AddWithValue calls below
                ' must follow the column order. APC_DOCNO is bound both as the document number and
                ' as PT_NO, and US_CODE fills both US_CODE and CREATED_US_CODE.
                sqlCmd_upd = sqlCmd_upd + " ? , ? ,  ? , ? , ? , ? , ?,? )  "
                DbComd.Parameters.Clear()
                DbComd.Parameters.AddWithValue("?", If(.APC_DOCNO, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_BEFORE, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_AFTER, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_DOCNO, ""))
                DbComd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_REASON, ""))
                DbComd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                DbComd.Parameters.AddWithValue("?", If(.apc_mhcode, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_MACHINE, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_OSUSER, ""))
                DbComd.Parameters.AddWithValue("?", If(.APC_MODULEFROM, ""))
                DbComd.Parameters.AddWithValue("?", If(.DA_CODE, ""))
            End With
            ' The parameters were added before the command text was replaced, which is harmless
            ' because they are only bound when the command executes.
            DbComd.CommandText = sqlCmd_upd
            DbComd.ExecuteNonQuery()

            ' The commit happens only after the audit insert succeeds, so a failure at any earlier
            ' step leaves no partial cancellation behind.
            transaction.Commit()
            DbCon.Close()
            Return True

        Catch ex As Exception
            ' The error is logged with the current request URL and then rethrown wrapped as
            ' "Failed ", with the original exception as InnerException.
            If transaction IsNot Nothing Then transaction.Rollback()
            objDBAccess.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            DbComd.Dispose()
            DbCon.Dispose()
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Passes the patient number to the database function VALD_PTNO and returns its result as a
    ''' string. When the function returns DBNull, the method returns "0".
    ''' </summary>
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
        Dim objDBAccess As New AppSettings
        Dim DbCon As New OleDbConnection, DbComd As New OleDbCommand
        Dim sqlcmd As String = ""
        Dim Data_num As String = "0"
        Try
            DbCon.ConnectionString = objDBAccess.GetConnectionString
            DbCon.Open()
            sClinicalUser = objDBAccess.GetClinicalUser
            DbComd.Connection = DbCon

            sqlcmd = "Select VALD_PTNO(?) from dual "
            DbComd.CommandText = sqlcmd
            DbComd.Parameters.Clear()
            DbComd.Parameters.AddWithValue("?", If(Pt_No, ""))
            ' The function is executed once for the null test and again for the value, so it runs
            ' twice whenever the result is not null.
            If IsDBNull(DbComd.ExecuteScalar()) Then
            Else
                Data_num = CStr(DbComd.ExecuteScalar())
            End If

            Return Data_num
        Catch ex As Exception
            objDBAccess.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            DbComd.Dispose()
            DbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Without GraceHours, returns the number of death-register rows for the patient, where "0"
    ''' means none. With GraceHours, returns the whole hours since the latest recorded death, or "0"
    ''' if that is within the grace period or no death is recorded.
    ''' </summary>
    Public Function CheckDeathOfPatient(ByVal Pt_No As String, Optional ByVal GraceHours As Integer = 0) As String
        Dim objDBAccess As New AppSettings
        Dim DbCon As New OleDbConnection, DbComd As New OleDbCommand
        Dim sqlcmd As String = ""
        Dim Data_num As String = "0"
        Try
            DbCon.ConnectionString = objDBAccess.GetConnectionString
            DbCon.Open()
            sClinicalUser = objDBAccess.GetClinicalUser
            DbComd.Connection = DbCon
            If GraceHours > 0 Then
                ' The difference of two Oracle dates is in days, so multiplying by 24 gives hours,
                ' and trunc drops the fraction. With no rows, max is null and nvl turns the result
                ' into 0.
                sqlcmd = "Select trunc(nvl( (sysdate-max(DRD_DEATH))*24,0)) from  DEATHREGMAST where pt_no =?"
                DbComd.CommandText = sqlcmd
                DbComd.Parameters.Clear()
                DbComd.Parameters.AddWithValue("?", If(Pt_No, ""))
                Data_num = CStr(DbComd.ExecuteScalar())
                ' For example, a death 5 hours ago with GraceHours 24 gives 5 <= 24, so the result
                ' is "0". A death 30 hours ago returns "30".
                If Val(Data_num) <= GraceHours Then Data_num = "0"

            Else
                sqlcmd = "Select count (pt_no)  from  DEATHREGMAST where pt_no =?"
                DbComd.CommandText = sqlcmd
                DbComd.Parameters.Clear()
                DbComd.Parameters.AddWithValue("?", If(Pt_No, ""))
                Data_num = CStr(DbComd.ExecuteScalar())
            End If
            DbCon.Close()
            Return Data_num
        Catch ex As Exception
            objDBAccess.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            DbComd.Dispose()
            DbCon.Dispose()
        End Try

    End Function
End Class
