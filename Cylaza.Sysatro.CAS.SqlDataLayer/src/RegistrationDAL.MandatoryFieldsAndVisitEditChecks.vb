' Reads and writes mandatory-field settings and runs visit, doctor and receipt lookups against an
' OleDb data source, scoping several queries to the hospital code held in the web session under
' "HoCode". Each method opens its own connection from AppSettings, binds positional "?" parameters
' in the order their placeholders appear, and disposes the command and connection in Finally. Each
' method catches its own failures: the reads fall back to an empty string, Nothing or zero, the
' update rolls back and reports False, and every method except GetdetailsforMANDT logs through
' SaveTextToFile. CheckForVisit runs its lookups in a fixed order and returns at the first
' blocking condition.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns the MDC_REQ value for one field on the screen picked by menu ("R", "CNBILL",
    ''' "BILLING", or anything else for the OP visit screen). With an empty field, no field or
    ''' screen filter is added, so the scalar is simply the first MDC_REQ row the hospital has in
    ''' that module. No matching row gives Nothing, and any exception gives an empty string without
    ''' logging.
    ''' </summary>
    Public Function GetdetailsforMANDT(Optional ByVal field As String = "", Optional ByVal menu As String = "") As String

        Dim config As New AppSettings

        Dim cmd As New OleDbCommand()

        Dim DbConnection As New OleDbConnection()

        Dim dtbl As New DataTable '' Temp table

        Dim str As String = ""

        Try

            '''' ----------  connection string -----------------------------------------------------

            DbConnection.ConnectionString = config.GetConnectionString()

            DbConnection.Open()

            '''' ---------------------------------------------------------------------------

            cmd.Connection = DbConnection

            If menu = "R" Then
                str = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='OP' AND MDC_MHCODE=?  "
                ' OleDb binds "?" by position, so the hospital code must be added before the field
                ' parameter to match the placeholder order in the SQL.
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                If Field <> "" Then
                    ' rownum=1 keeps only the first matching row. The field is compared
                    ' upper-cased on both sides, so a field of "mobile" matches a stored "Mobile".
                    str = str + " AND upper(MDC_FIELD)=? and MDC_SCREEN='OP NEW REGISTRATION' and rownum=1 "
                    cmd.Parameters.AddWithValue("?", Field.ToUpper)
                End If
            ElseIf menu = "CNBILL" Then
                str = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='OP' AND MDC_MHCODE=?  "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                If Field <> "" Then
                    str = str + " AND upper(MDC_FIELD)=? and MDC_SCREEN='CONSOLIDATED BILL' and rownum=1 "
                    cmd.Parameters.AddWithValue("?", Field.ToUpper)
                End If
            ElseIf menu = "BILLING" Then
                ' The BILLING menu is the only branch that reads module 'BL'; all the other
                ' branches read module 'OP'.
                str = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='BL' AND MDC_MHCODE=?  "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                If Field <> "" Then
                    str = str + " AND upper(MDC_FIELD)=? and MDC_SCREEN='BILLING' and rownum=1 "
                    cmd.Parameters.AddWithValue("?", Field.ToUpper)
                End If
            Else
                str = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='OP' AND MDC_MHCODE=?  "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                If Field <> "" Then
                    str = str + " AND upper(MDC_FIELD)=? and MDC_SCREEN='OP VISIT' and rownum=1 "
                    cmd.Parameters.AddWithValue("?", Field.ToUpper)
                End If
            End If

            cmd.CommandText = str

            ' ExecuteScalar returns the first column of the first row, and the implicit conversion
            ' to String relies on late binding.
            Dim str1 As String = cmd.ExecuteScalar()

            DbConnection.Close()
            'Return a single value
            Return str1

        Catch ex As Exception
            Return ""
        Finally
            cmd.Dispose()
            DbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Updates MDC_REQ and US_CODE for each DTO inside one transaction, matching on field, module,
    ''' screen and the session hospital code. Either every update commits or the whole batch rolls
    ''' back. An empty list commits nothing and returns True, and an update that matches zero rows
    ''' is not treated as a failure.
    ''' </summary>
    Public Function Updatemandatoryfields(ByVal List As List(Of MandatoryfieldDTO)) As Boolean

        Dim config As New AppSettings

        Dim cmd As New OleDbCommand()

        Dim DbConnection As New OleDbConnection()

        Dim DbTransaction As OleDbTransaction

        Dim str As String = ""

        Try

            '''' ----------  connection string -----------------------------------------------------

            DbConnection.ConnectionString = config.GetConnectionString
            DbConnection.Open()

            cmd.Connection = DbConnection

            Dim Result As Integer = 0


            ' The transaction has to be attached to the command before any ExecuteNonQuery, or the
            ' updates would run outside it.
            DbTransaction = DbConnection.BeginTransaction
            cmd.Transaction = DbTransaction

            For Each pr_list In List

                Dim Entity = pr_list

                str = "UPDATE ""MANDATORYFIELDS"" SET ""MDC_REQ"" = ?, ""US_CODE"" = ? " & _
                                    "WHERE ""MDC_FIELD"" = ? and ""MDC_MODULE"" =? and ""MDC_SCREEN"" =? "

                str += "  and ""MDC_MHCODE""=?  "

                cmd.CommandText = str

                ' The same command is reused on each pass, so its parameters are cleared first.
                ' Otherwise they would pile up and throw off the positional binding.
                cmd.Parameters.Clear()
                ' Null DTO members are sent as empty strings, so an entry with a null MDC_SCREEN
                ' only matches rows whose screen equals that empty value.
                cmd.Parameters.AddWithValue("?", If(Entity.MDC_REQ, ""))
                cmd.Parameters.AddWithValue("?", If(Entity.US_CODE, ""))
                cmd.Parameters.AddWithValue("?", If(Entity.MDC_FIELD, ""))
                cmd.Parameters.AddWithValue("?", If(Entity.MDC_MODULE, ""))
                cmd.Parameters.AddWithValue("?", If(Entity.MDC_SCREEN, ""))
                ' The hospital code comes from the session, not the DTO, so a caller can only
                ' update rows belonging to its current session hospital.
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

                Result = cmd.ExecuteNonQuery

            Next

            DbTransaction.Commit()

            DbConnection.Close()

            Return True

        Catch ex As Exception

            ' If Open or BeginTransaction throws, DbTransaction is still Nothing, so no rollback
            ' is tried before the failure is logged.
            If DbTransaction IsNot Nothing Then
                If DbTransaction IsNot Nothing Then DbTransaction.Rollback()
            End If

            config.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")

            Return False

        Finally
            cmd.Dispose()
            DbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the doctor's code and name with the speciality and department codes and the department
    ''' description by joining Doctor, Speciality and Department. An unknown code yields an empty
    ''' table. Because the Catch block only logs and has no Return, a failure returns Nothing.
    ''' </summary>
    Public Function GetDoctorDetails(ByVal doCode As String) As DataTable
        Dim config As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim DbConnection As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try
            '''' ----------  connection string -----------------------------------------------------
            DbConnection.ConnectionString = config.GetConnectionString()
            DbConnection.Open()
            '''' ---------------------------------------------------------------------------
            cmd.Connection = DbConnection
            sqlStr = "Select Doctor.Do_Code,Doctor.Doc_Name,Speciality.Sp_Code, Department.Dp_Code,Department.Dpc_Desc From Doctor,Department,Speciality Where Doctor.Sp_Code = Speciality.Sp_Code And Speciality.Dp_Code = Department.Dp_Code And Doctor.Do_Code = ?"
            cmd.CommandText = sqlStr
            cmd.Parameters.AddWithValue("?", If(doCode, ""))
            ' The reader is fully consumed into the DataTable before it is disposed, so the table
            ' can still be used after the connection closes.
            Using reader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            DbConnection.Close()
            Return dt
        Catch ex As Exception
            config.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
        Finally
            cmd.Dispose()
            DbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts the doctor's non-cancelled schedule detail rows for the given hospital, OPD and day.
    ''' A result above zero means the doctor has a time-based schedule on that date. Errors are
    ''' logged and return 0, which looks the same as having no schedule.
    ''' </summary>
    Public Function GetDoctorScheduleTimeBased(ByVal do_date As Date, ByVal doc_mhcode As String, ByVal opdccode As String, ByVal docode As String) As Integer
        Dim config As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim DbConnection As New OleDb.OleDbConnection
        Dim userGrp As New List(Of UserGroupDto)
        Dim sqlStr As String = ""
        Dim result As Integer = 0

        Try

            '''' ----------  connection string -----------------------------------------------------

            DbConnection.ConnectionString = config.GetConnectionString()
            DbConnection.Open()

            '''' ---------------------------------------------------------------------------

            cmd.Connection = DbConnection

            sqlStr = "SELECT Count(*) Cnt FROM docappschedulemast, docappscheduledetl, Opdmaster " & _
                     "WHERE docappschedulemast.doc_slno = DOCAPPSCHEDULEDETL.DOC_SLNO " & _
                     "And Docappschedulemast.Opdc_Code = Opdmaster.Opdc_Code " & _
                     "AND DOCAPPSCHEDULEDETL.DOC_CANCEL      = 'N' " & _
                     "AND DOCAPPSCHEDULEMAST.MH_CODE         = ? " & _
                     "And Opdmaster.Opdc_Code = ? " & _
                     "And dod_date = to_date(?,'dd/MM/yyyy') " & _
                     "AND DOCAPPSCHEDULEDETL.DO_CODE = ? "

            cmd.CommandText = sqlStr
            cmd.Parameters.AddWithValue("?", If(doc_mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(opdccode, ""))
            ' Formatting with InvariantCulture keeps the day/month order and digits fixed whatever
            ' the server culture is, so to_date always gets two-digit day, two-digit month and
            ' four-digit year.
            cmd.Parameters.AddWithValue("?", do_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            result = cmd.ExecuteScalar
            DbConnection.Close()
            Return result
        Catch ex As Exception
            config.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return result
        Finally
            cmd.Dispose()
            DbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Decides whether a visit's receipt may be edited (mode "E") or deleted (mode "D"). It returns
    ''' "success" or the message for the first blocking check, and Nothing if an exception occurs.
    ''' Checks run in this order: consolidated bill, refund, FA posting, cash or day close, credit
    ''' collection and insurance (credit receipts only), billing counter (delete only), then
    ''' back-date limit (delete only). For any other mode a blocking check still returns early, but
    ''' with "success".
    ''' </summary>
    Public Function CheckForVisit(ByVal vscSlno As String, ByVal rpcSlno As String, ByVal mode As String) As String
        Dim config As New AppSettings
        Dim cntr As Integer
        Dim dtblDayCloseCheck As New DataTable
        Dim dtblReceiptMast As New DataTable
        Dim cmd As New OleDb.OleDbCommand()
        Dim DbConnection As New OleDb.OleDbConnection()
        Dim class_dbfunction As New ClassDbFunctions
        Dim dtblBackDelControl As New DataTable
        Dim Creditamt As Double
        Dim keeper As String = ""
        Dim func As String
        Dim MessageFlag As String = "success"

        Try
            Dim tmp As String
            '''' ----------  connection string -----------------------------------------------------
            DbConnection.ConnectionString = config.GetConnectionString()
            DbConnection.Open()
            '''' ---------------------------------------------------------------------------
            cmd.Connection = DbConnection
            ' The visit number passed in is mapped through Visitmast to Vsc_Slnouniq, which is
            ' what Opbillmast stores. Cancelled bills are ignored.
            keeper = "Select Count(*) From Opbillmast Where Op_Vistno = (Select Vsc_Slnouniq From Visitmast Where Vsc_Slno = ?) And Nvl(Opn_Cancel,'N') = 'N'"
            cmd.CommandText = keeper
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(vscSlno, ""))
            cntr = CType(cmd.ExecuteScalar, Integer)
            ' This check runs before the receipt number is examined, so it blocks a visit even
            ' when rpcSlno is empty.
            If cntr > 0 Then
                MessageFlag = "Consolidate Bill generated for this bill"
                func = MessageFlag
                Return func
            End If
            ' With an empty receipt number, or one not found in Receiptmast, none of the receipt
            ' checks run and the result is "success".
            If rpcSlno <> "" Then
                keeper = "Select Us_Code,Rpd_Date,Trunc(Rpd_Date) Tdate,Cn_Code,Mh_Code,Rpc_Slno,Rpc_Cancel,Rpc_Cacr,Vsc_Slno,Do_Code From " & _
                       "Receiptmast Where Rpc_Slno = ?"
                cmd.CommandText = keeper
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", rpcSlno)
                Using reader = cmd.ExecuteReader
                    dtblReceiptMast.Load(reader)
                End Using
                If dtblReceiptMast.Rows.Count > 0 Then
                    ' Any refund receipt against this receipt that has not been cancelled blocks
                    ' both edit and delete.
                    keeper = "Select Count(*) From Refundreceiptmast Where Rpc_Slno = ? And Nvl(Rfc_Cancel,'N') = 'N' "
                    cmd.CommandText = keeper
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", rpcSlno)
                    cntr = CType(cmd.ExecuteScalar, Integer)
                    If cntr > 0 Then
                        If mode = "E" Then
                            MessageFlag = "Cannot edit, refund is already done"
                        ElseIf mode = "D" Then
                            MessageFlag = "Cannot delete, refund is already done"
                        End If
                        func = MessageFlag
                        Return func
                    End If
                    keeper = "Select Pod_Date From Post Where Poc_Flag = 'OPP' And Mh_Code = ?"
                    cmd.CommandText = keeper
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", dtblReceiptMast.Rows(0)("Mh_Code").ToString)
                    ' With no OPP posting row, ExecuteScalar gives Nothing, which converts to
                    ' Date's default value. The posting comparison below is then never true.
                    Dim dtFaPost As Date = CType(cmd.ExecuteScalar, Date)
                    keeper = "Select Nvl(Pac_Blkposteddata,'N') Pac_Blkposteddata From Faparam"
                    cmd.CommandText = keeper
                    cmd.Parameters.Clear()
                    tmp = CType(cmd.ExecuteScalar, String)
                    Dim rcptrecdt As Date = CType(dtblReceiptMast.Rows(0)("Rpd_Date"), Date)
                    ' When Faparam blocks posted data, a receipt dated on or before the last FA
                    ' posting date is treated as posted, for both edit and delete.
                    If tmp = "Y" AndAlso rcptrecdt <= dtFaPost Then
                        If mode = "E" Then
                            MessageFlag = "Cannot edit,Bill Already Posted into FA"
                        ElseIf mode = "D" Then
                            MessageFlag = "Cannot delete,Bill Already Posted into FA"
                        End If
                        func = MessageFlag
                        Return func
                    End If
                    keeper = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
                    cmd.CommandText = keeper
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' Only "Y" and "N" pick a close check. Any other value, including a hospital
                    ' with no row, skips both the cash-close and day-close checks.
                    Dim usrwisecashcls As String = CType(cmd.ExecuteScalar, String)
                    If usrwisecashcls = "Y" Then
                        ' Blocks the change when this receipt's serial lies within a user's OP
                        ' Billing cash-close range, for a close made on or after the receipt's day
                        ' by the user who created the receipt.
                        keeper = "Select Count(*) From Cashclosemast, Cashclosedetl " & _
                                 "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno " & _
                                 "And Cashclosemast.Us_Code = ? " & _
                                 " And Cashclosemast.Cmd_Date >= To_Date(?,'dd/MM/yyyy hh:mi:ss AM') " & _
                                 "And Cashclosedetl.Cdc_Transtype = 'OP Billing' And Cmc_Mhcode = ? " & _
                                 "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl)"
                        cmd.CommandText = keeper
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", dtblReceiptMast.Rows(0)("Us_Code").ToString)
                        ' Tdate is the receipt date truncated to midnight, so a cash close made at
                        ' any time on the receipt's day still counts.
                        cmd.Parameters.AddWithValue("?", If(class_dbfunction.GetDateString(CDate(dtblReceiptMast.Rows(0)("Tdate")), "dd/MM/yyyy"), ""))
                        cmd.Parameters.AddWithValue("?", dtblReceiptMast.Rows(0)("Mh_Code").ToString)
                        cmd.Parameters.AddWithValue("?", rpcSlno)
                        cntr = CType(cmd.ExecuteScalar, Integer)
                        If cntr > 0 Then
                            If mode = "E" Then
                                MessageFlag = "Cannot edit, User wise cash close had done"
                            ElseIf mode = "D" Then
                                MessageFlag = "Cannot delete, User wise cash close had done"
                            End If
                            func = MessageFlag
                            Return func
                        End If
                    ElseIf usrwisecashcls = "N" Then
                        ' Without user-wise closing, the check looks for a day close on the
                        ' receipt's counter and hospital whose receipt range contains this serial.
                        keeper = "Select Count(*) From Opdayclose Where ? Between Dac_From_Rp And Dac_To_Rp " &
                                 "And Cn_Code = ? And Dac_Mhcode = ? "
                        cmd.CommandText = keeper
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", rpcSlno)
                        cmd.Parameters.AddWithValue("?", dtblReceiptMast.Rows(0)("Cn_Code").ToString)
                        cmd.Parameters.AddWithValue("?", dtblReceiptMast.Rows(0)("Mh_Code").ToString)
                        cntr = CType(cmd.ExecuteScalar, Integer)
                        If cntr > 0 Then
                            If mode = "E" Then
                                MessageFlag = "Cannot edit, Day close had done"
                            ElseIf mode = "D" Then
                                MessageFlag = "Cannot delete, Day close had done"
                            End If
                            func = MessageFlag
                            Return func
                        End If
                    End If
                    ' Rpc_Cacr "R" marks the receipts that get the credit-collection and insurance
                    ' checks. All other receipts skip both.
                    If dtblReceiptMast.Rows(0)("Rpc_Cacr").ToString = "R" Then
                        keeper = "Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0)),0) Amount From Recpcollectionmast, Recpcollectiondetl " & _
                                 "Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno And Modules = 'OPR' And Moduleslno = ? " & _
                                 "And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'"
                        cmd.CommandText = keeper
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", rpcSlno)
                        ' The SQL wraps the sum in Nvl, so an empty collection gives 0 rather than
                        ' null, and only a positive collected amount blocks the change.
                        Creditamt = CType(cmd.ExecuteScalar, Double)
                        If Creditamt > 0 Then
                            If mode = "E" Then
                                MessageFlag = "Cannot edit, Credit collection had done"
                            ElseIf mode = "D" Then
                                MessageFlag = "Cannot delete, Credit collection had done"
                            End If
                            func = MessageFlag
                            Return func
                        End If
                        ' A receipt whose Rpc_Claim is filled in counts as submitted for
                        ' insurance.
                        keeper = "Select Count(*) From Receiptmast Where Rpc_Claim Is Not Null And Rpc_Slno = ?"
                        cmd.CommandText = keeper
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", rpcSlno)
                        cntr = CType(cmd.ExecuteScalar, Integer)
                        If cntr > 0 Then
                            If mode = "E" Then
                                MessageFlag = "Cannot edit, Insurance submission started"
                            ElseIf mode = "D" Then
                                MessageFlag = "Cannot delete, Insurance submission started"
                            End If
                            func = MessageFlag
                            Return func
                        End If
                    End If
                    ' Only deletion requires the session's OP counter to match the counter that
                    ' billed the receipt. Editing from another counter is allowed.
                    If dtblReceiptMast.Rows(0)("Cn_Code").ToString <> HttpContext.Current.Session("OpCounter").ToString Then
                        If mode = "D" Then
                            MessageFlag = "Cannot delete, Billed counter is different"
                            func = MessageFlag
                            Return func
                        End If
                    End If
                    ' Reads the permitted number of back days and the current OP working date for
                    ' the session hospital. With no row, backDay stays 0 and the back-date check
                    ' is off.
                    keeper = "Select Nvl(Opn_Backdays,0) Backday,Opd_Wdate From VW_OPPARAM where MH_CODE=?"
                    cmd.CommandText = keeper
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                    Dim backDay As Integer
                    Dim opsvdat As Date
                    Using ReadersSeb As OleDbDataReader = cmd.ExecuteReader()
                        dtblBackDelControl.Load(ReadersSeb)
                    End Using
                    If dtblBackDelControl.Rows.Count > 0 Then
                        opsvdat = dtblBackDelControl.Rows(0)("Opd_Wdate")
                        backDay = dtblBackDelControl.Rows(0)("Backday")
                    End If
                    ' Example: with Backday 3, a receipt dated on day D gives a back date of D+3.
                    ' A working date of D+5 blocks deletion because D+3 is earlier, while a
                    ' working date of D+2 allows it. Editing is never blocked here.
                    Dim BackDate As Date = CDate(dtblReceiptMast.Rows(0)("Rpd_Date")).AddDays(backDay)
                    If backDay > 0 Then
                        If BackDate < opsvdat Then
                            If mode = "D" Then
                                MessageFlag = "Cannot delete, Back date Deletion blocked"
                                func = MessageFlag
                                Return func
                            End If
                        End If
                    End If

                End If
            End If
            func = MessageFlag
            Return func
        Catch ex As Exception
            ' Returning Nothing lets the caller tell a failed check apart from both "success" and
            ' a blocking message.
            config.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            DbConnection.Dispose()
        End Try
    End Function
End Class
