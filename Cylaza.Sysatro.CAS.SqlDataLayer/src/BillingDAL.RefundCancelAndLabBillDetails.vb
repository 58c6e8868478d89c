' Provides the lab-billing data access for reading lab bill lines and scan-entry counts,
' cancelling pending refund requisitions, looking up shift, discount, outlet and posting settings,
' deleting held bills and computing a patient's age. Each method opens its own OLE DB connection
' from the AppSettings connection string and runs Oracle SQL such as NVL, SYSDATE, dual and (+)
' joins. Each method disposes its command and connection in Finally, and none keeps state between
' calls. Errors are logged through SaveTextToFile and returned as Nothing, False or a default
' value instead of being rethrown.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL

#Region " CheckScanResultEntry "
    ''' <summary>
    ''' Counts scan results for one bill serial, procedure, bill line counter and hospital code that
    ''' are already marked SCAN_ENTERED = 'Y'. The result is a one-row table with a BillCOUNT
    ''' column, so a caller can treat a count above zero as "scan already entered". It returns
    ''' Nothing if the query fails.
    ''' </summary>
    Public Function CheckScanResultEntry(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
        Dim ModApp As New AppSettings
        Dim Sqlcmd As New OleDb.OleDbCommand
        Dim Sqlcon As New OleDb.OleDbConnection
        Dim SQLStr As String = ""
        Dim Dt As DataTable
        Try
            Sqlcon.ConnectionString = ModApp.GetConnectionString
            Sqlcon.Open()
            Sqlcmd.Connection = Sqlcon
            Dt = New DataTable

            SQLStr = "SELECT NVL(COUNT(*),0) BillCOUNT "
            SQLStr &= "FROM scanresult "
            ' Every text filter doubles embedded single quotes before it is spliced into the
            ' literal, so a value like O'Neil becomes 'O''Neil' and the string stays closed.
            SQLStr &= "WHERE bmc_slno   ='" & Replace(bmcslno, "'", "''") & "' "
            SQLStr &= "AND pd_code      = '" & Replace(pdCode, "'", "''") & "' "
            SQLStr &= "AND bmc_cnt      ='" & Replace(bmccnt, "'", "''") & "' "
            SQLStr &= "AND SRC_MHCODE      ='" & Replace(MhCode, "'", "''") & "' "
            SQLStr &= "And SCAN_ENTERED ='Y'"


            Sqlcmd.CommandText = SQLStr
            Using SqlReader As OleDb.OleDbDataReader = Sqlcmd.ExecuteReader
                Dt.Load(SqlReader)
            End Using
            Return Dt
        Catch ex As Exception

            ' The log line reads HttpContext.Current.Request, so this handler needs a live web
            ' request to build its message. The same holds for every other catch block here.
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            Sqlcon.Dispose()
        End Try
    End Function
#End Region

#Region " GetLabBillDetails "
    ''' <summary>
    ''' Returns the lab lines of one bill, joining bill master and detail to procedure description,
    ''' group and category, and keeping only categories whose PCC_TYPE is 'L'. The bill number, date
    ''' and hospital code are always applied, while patient id and name narrow the result only when
    ''' non-empty. It returns Nothing on failure, because control falls through past the Finally.
    ''' </summary>
    Public Function GetLabBillDetails(ByVal BillNo As String, ByVal dDate As Date, ByVal Patientid As String, ByVal PatientName As String, ByVal MhCode As String) As DataTable
        Dim Sqlstr As String = ""
        Dim DtDetails As New DataTable
        Dim ModApp As New AppSettings
        Dim SqlCon As New OleDb.OleDbConnection
        Dim Sqlcmd As New OleDb.OleDbCommand
        Dim ClsDb As New ClassDbFunctions
        Try
            SqlCon.ConnectionString = ModApp.GetConnectionString
            SqlCon.Open()
            Sqlcmd.Connection = SqlCon
            Sqlstr &= "SELECT billmast.BM_NO, "
            Sqlstr &= "  billmast.BMD_DATE, "
            Sqlstr &= "  billmast.BMC_SLNO, "
            Sqlstr &= "  billdetl.PD_CODE, "
            Sqlstr &= "  prodescription.PD_CODE, "
            Sqlstr &= "  prodescription.PDC_DESC, "
            Sqlstr &= "  prodescription.PG_CODE, "
            Sqlstr &= "  progroup.PGC_DESC, "
            Sqlstr &= "  progroup.PC_CODE, "
            Sqlstr &= "  procategory.pc_code, "
            Sqlstr &= "  procategory.PCC_DESC, "
            Sqlstr &= "  billdetl.BMC_CNT"
            Sqlstr &= "  FROM billmast, "
            Sqlstr &= "  billdetl, "
            Sqlstr &= "  prodescription, "
            Sqlstr &= "  procategory, "
            Sqlstr &= "  progroup "
            Sqlstr &= " WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
            Sqlstr &= " AND billdetl.PD_CODE      =prodescription.PD_CODE "
            Sqlstr &= " AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
            Sqlstr &= " AND progroup.PC_CODE      =procategory.PC_CODE "
            Sqlstr &= " AND procategory.PCC_TYPE  ='L' "
            ' Here single quotes are removed from the bill number rather than doubled, unlike the
            ' other filters.
            Sqlstr &= " AND billmast.BM_NO     ='" & BillNo.Replace("'", "") & "'"
            If Patientid <> "" Then
                Sqlstr &= " AND billmast.PT_NO     ='" & Replace(Patientid, "'", "''") & "'"
            End If
            If PatientName <> "" Then
                ' The name filter is a prefix match that is trimmed and upper-cased. For example,
                ' " smith " becomes LIKE 'SMITH%', which matches SMITH and SMITHSON.
                Sqlstr &= " AND Billmast.PTC_NAME like '" & UCase(Trim(Replace(PatientName, "'", "''"))) & "%' "
            End If
            Sqlstr &= " AND billmast.BMD_DATE = TO_DATE('" & (New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy")) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            Sqlstr &= " AND billmast.MH_CODE = '" & Replace(MhCode, "'", "''") & "' "


            Sqlcmd.CommandText = Sqlstr
            Using Dr As OleDb.OleDbDataReader = Sqlcmd.ExecuteReader
                DtDetails.Load(Dr)
            End Using
            Return DtDetails
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            Sqlcmd.Dispose()
            SqlCon.Dispose()
        End Try
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Cancels pending refund requisitions in one transaction. For each item it sets RFC_CANCEL on
    ''' the requisition master and on its detail rows, then writes an APPLOG audit row tagged 'LB'.
    ''' If any statement throws, everything done for all items is rolled back and False is returned.
    ''' An empty list commits nothing and still returns True.
    ''' </summary>
    Public Function UpdateBillRefund(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of BillingDto)) As Boolean
        Dim SqlCmd As New OleDb.OleDbCommand
        Dim SqlCon As New OleDb.OleDbConnection
        Dim ModApp As New AppSettings
        Dim SQLTran As OleDb.OleDbTransaction = Nothing
        Try
            Try
                SqlCon.ConnectionString = ModApp.GetConnectionString
                SqlCon.Open()
                SqlCmd.Connection = SqlCon
                Dim sqlstr As String = ""
                Dim sqlstr1 As String = ""
                Dim i As Integer = 0
                ' The transaction starts before the loop and the command is enlisted once, so
                ' every update and insert for every item commits or rolls back together.
                SQLTran = SqlCon.BeginTransaction
                SqlCmd.Transaction = SQLTran
                For Each obj In List
                    Dim item As BillingDto = obj
                    sqlstr = " UPDATE REFUNDREQMAST SET RFC_CANCEL = ? " & _
                    " WHERE RRC_SLNO = ? "
                    SqlCmd.CommandText = sqlstr
                    SqlCmd.Parameters.Clear()
                    ' OLE DB binds "?" placeholders by position, so the values must be added in
                    ' SQL order: RFC_CANCEL first, then RRC_SLNO. A null property is sent as
                    ' DBNull.
                    SqlCmd.Parameters.AddWithValue("?", If(CObj(item.RFC_CANCEL), DBNull.Value))
                    SqlCmd.Parameters.AddWithValue("?", If(CObj(item.RRC_SLNO), DBNull.Value))
                    i = SqlCmd.ExecuteNonQuery

                    sqlstr = "  update REFUNDREQDETL SET RFC_CANCEL = ?" & _
                    " WHERE RRC_SLNO = ?   "
                    SqlCmd.CommandText = sqlstr
                    SqlCmd.Parameters.Clear()
                    SqlCmd.Parameters.AddWithValue("?", If(CObj(item.RFC_CANCEL), DBNull.Value))
                    SqlCmd.Parameters.AddWithValue("?", If(CObj(item.RRC_SLNO), DBNull.Value))
                    i = SqlCmd.ExecuteNonQuery
                    ' Parameters are cleared because the APPLOG insert below uses inline literals
                    ' and has no placeholders.
                    SqlCmd.Parameters.Clear()

                    sqlstr = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , "
                    sqlstr += "  PT_NO , US_CODE , APC_REASON , DA_CODE , CREATED_US_CODE , APC_MHCODE , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) "
                    sqlstr += "  VALUES ( 'LB' , SYSDATE , "
                    sqlstr += " 'PENDING BILL REFUND' , '' , 'C' , "
                    sqlstr += "  'CANCELLED PENDING BILL REFUND REQUISITION OF " & Replace(item.PT_NO, "'", "''") & "' , '" & Replace(item.PT_NO, "'", "''") & "' , '" & Replace(user, "'", "''") & "' , "
                    sqlstr += "   '" & Replace(item.RFC_APC_REASON, "'", "''") & "' , '' ,  '" & Replace(user, "'", "''") & "' ,  '" & Replace(mhcode, "'", "''") & "' , '" & Replace(machine, "'", "''") & "' , '" & Replace(user, "'", "''") & "' , 'LABANDGENERAL' )  "
                    SqlCmd.CommandText = sqlstr
                    i = SqlCmd.ExecuteNonQuery

                    item = Nothing
                Next
                SQLTran.Commit()
                SqlCon.Close()
                Return True
            Catch ex As Exception
                ' SQLTran is Nothing if the failure came before BeginTransaction, for example
                ' while opening the connection, so rollback is skipped in that case.
                If SQLTran IsNot Nothing Then SQLTran.Rollback()
                ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                Return False
            End Try
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the distinct open requisition serials (RFC_CLOSE = 'N') that have uncancelled detail
    ''' rows pointing at any of the given module serials for one hospital.
    ''' </summary>
    Public Function GetRequestSlnos(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
        Dim ModApp As New AppSettings
        Dim Sqlcmd As New OleDb.OleDbCommand
        Dim Sqlcon As New OleDb.OleDbConnection
        Dim SQLStr As String = ""
        Dim Dt As DataTable
        Try
            Sqlcon.ConnectionString = ModApp.GetConnectionString
            Sqlcon.Open()
            Sqlcmd.Connection = Sqlcon
            Dt = New DataTable

            ' The caller passes several serials joined by the ',' separator. For example,
            ' 101','102 splits into 101 and 102, giving the placeholder text "?,?" with two
            ' parameters in the same order. Appending "" turns a Nothing input into one empty
            ' element.
            Dim Slnos() As String = Split(bmcslno & "", "','")
            Dim Placeholders As String = ""
            For Each Slno As String In Slnos
                If Placeholders <> "" Then Placeholders &= ","
                Placeholders &= "?"
                ' Parameters are added before CommandText is set. This is fine because MhCode is
                ' inlined, so the only "?" markers are these placeholders and their count matches
                ' the parameter count.
                Sqlcmd.Parameters.AddWithValue("?", Slno)
            Next

            SQLStr = " select distinct refundreqmast.RRC_SLNO   "
            SQLStr &= "from refundreqmast,refundreqdetl  "
            SQLStr &= "where refundreqdetl.RFC_MODULESLNO IN (" & Placeholders & ")  "
            SQLStr &= "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            SQLStr &= "and refundreqmast.RFC_CLOSE='N' "
            SQLStr &= "and refundreqdetl.MH_CODE='" & Replace(MhCode, "'", "''") & "'   "

            Sqlcmd.CommandText = SQLStr
            Using SqlReader As OleDb.OleDbDataReader = Sqlcmd.ExecuteReader
                Dt.Load(SqlReader)
            End Using
            Return Dt
        Catch ex As Exception

            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            Sqlcon.Dispose()
        End Try
    End Function

#Region "CheckUserShift"
    ''' <summary>
    ''' Asks the database function CHK_USERSHIFT about a user's shift on a date for a hospital, and
    ''' returns its result as text. A NULL result becomes "", while a failure returns Nothing, so
    ''' callers can tell the two apart.
    ''' </summary>
    Public Function CheckUserShift(ByVal dShiftDate As Date, ByVal usCode As String, ByVal mhCode As String) As String
        Dim ModApp As New AppSettings
        Dim SqlCon As New OleDb.OleDbConnection
        Dim SQLCmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Dim shift As String = ""
        Try
            SqlCon.ConnectionString = ModApp.GetConnectionString
            SqlCon.Open()
            SQLCmd.Connection = SqlCon

            ' The date is formatted with the invariant culture so the day/month order always
            ' matches the 'dd/mm/yyyy' mask, whatever the server culture is.
            SqlStr = " select CHK_USERSHIFT(to_date('" & dShiftDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),'" & Replace(usCode, "'", "''") & "','" & Replace(mhCode, "'", "''") & "') from dual "

            SQLCmd.CommandText = SqlStr
            ' Concatenating with "" turns a DBNull or Nothing scalar into an empty string instead
            ' of throwing on the String conversion.
            shift = SQLCmd.ExecuteScalar & ""
            Return shift
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SQLCmd.Dispose()
            SqlCon.Dispose()

        End Try
    End Function

#End Region

#Region "ProcedureWiseDiscount"
    ''' <summary>
    ''' Reads the maximum discount percentage allowed for a procedure at a hospital as column
    ''' Discountper. NVL turns a NULL limit into 0, and an unknown procedure gives an empty table
    ''' rather than a zero row.
    ''' </summary>
    Public Function ProcedureWiseDiscount(ByVal pdCode As String, ByVal mhCode As String) As DataTable
        Dim ModApp As New AppSettings
        Dim SqlCon As New OleDb.OleDbConnection
        Dim SQLCmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Dim DtProcedure As New DataTable
        Try
            SqlCon.ConnectionString = ModApp.GetConnectionString
            SqlCon.Open()
            SQLCmd.Connection = SqlCon

            SqlStr = "Select Nvl(Pdn_Maxdisper,0) Discountper From Prodescription_Multi Where Pd_Code = '" & Replace(pdCode, "'", "''") & "' And Mh_Code = '" & Replace(mhCode, "'", "''") & "' "

            SQLCmd.CommandText = SqlStr
            Using SqlReader As OleDb.OleDbDataReader = SQLCmd.ExecuteReader
                DtProcedure.Load(SqlReader)
            End Using

            Return DtProcedure
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SQLCmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists the active billing counters (BCC_STATUS = 'Y') at a hospital whose outlets are
    ''' assigned to the user for module 'BL', with description and outlet code, sorted by
    ''' description.
    ''' </summary>
    Public Function GetUserWiseOutlets(ByVal MHoCode As String, ByVal UserCode As String) As DataTable
        Dim SqlStr As String = ""
        Dim DtBillCounters As New DataTable
        Dim ModApp As New AppSettings
        Dim SqlCon As New OleDb.OleDbConnection
        Dim Sqlcmd As New OleDb.OleDbCommand
        Dim ClsDb As New ClassDbFunctions
        Try
            SqlCon.ConnectionString = ModApp.GetConnectionString
            SqlCon.Open()
            Sqlcmd.Connection = SqlCon
            SqlStr = " SELECT BCC_DESC,BILLCOUNTER.OU_CODE  FROM BILLCOUNTER,ASSIGN_OUTLET  WHERE "
            SqlStr &= " ASSIGN_OUTLET.US_CODE = '" & Replace(UserCode, "'", "''") & "'"
            SqlStr &= " AND BILLCOUNTER.OU_CODE = ASSIGN_OUTLET.OU_CODE "
            SqlStr &= " AND ASSIGN_OUTLET.OUC_CMODULE='BL' "
            SqlStr &= " AND BCC_STATUS='Y' AND MH_CODE='" & Replace(MHoCode, "'", "''") & "'  ORDER BY  BCC_DESC"
            Sqlcmd.CommandText = SqlStr
            Using Sqlrdr As OleDb.OleDbDataReader = Sqlcmd.ExecuteReader
                DtBillCounters.Load(Sqlrdr)
            End Using

            Return DtBillCounters
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Sqlcmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a held lab bill, detail rows first and then the master, and then writes an APPLOG
    ''' row with the patient number and the session's user code. No transaction wraps the three
    ''' statements, so each one stands alone: if a later one throws, the earlier deletes remain and
    ''' False is returned.
    ''' </summary>
    Public Function DeleteHoldBillDetails(ByVal Slno As String, ByVal Ptno As String) As Boolean
        Dim ModApp As New AppSettings
        Dim Dt As New DataTable
        Dim SqlCon As New OleDb.OleDbConnection
        Dim SqlCmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Try
            SqlCon.ConnectionString = ModApp.GetConnectionString
            SqlCon.Open()
            SqlCmd.Connection = SqlCon
            ' Val reads the leading numeric part of the serial, so "125" gives 125, "12A" gives 12
            ' and a non-numeric value gives 0. The number is then spliced in unquoted.
            SqlStr = "delete from Billdetl_Hold where bmn_slno=" & Val(Slno) & ""
            SqlCmd.CommandText = SqlStr
            SqlCmd.ExecuteNonQuery()

            SqlStr = "delete from Billmast_Hold where bmn_slno=" & Val(Slno) & ""
            SqlCmd.CommandText = SqlStr
            SqlCmd.ExecuteNonQuery()

            SqlStr = " INSERT INTO APPLOG ( "
            SqlStr &= "   APC_MODULE,APD_DATE,"
            SqlStr &= "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
            SqlStr &= "   APC_BEFORE,APC_ACTION,APC_AFTER,"
            SqlStr &= "   PT_NO,US_CODE,APC_REASON,"
            SqlStr &= "   DA_CODE)  "
            SqlStr += "VALUES ("
            SqlStr &= " 'BL', "
            SqlStr &= " SYSDATE , "
            SqlStr &= " '" & Replace(Slno, "'", "''") & "', "
            SqlStr &= " SYSDATE , "
            SqlStr &= " 'LAB BILLING', "
            SqlStr &= " '', "
            SqlStr &= " 'M', "
            SqlStr &= " 'DELETE HOLD LAB BILL " & Replace(Ptno, "'", "''") & "', "
            SqlStr &= " '" & Replace(Ptno, "'", "''") & "', "
            ' The user code comes straight from the web session, so this method needs a current
            ' HTTP session.
            SqlStr &= " '" & System.Web.HttpContext.Current.Session.Item("UserCode") & "' , "
            SqlStr &= " 'DELETE HOLD LAB BILL', "
            SqlStr &= " ' ') "
            SqlCmd.CommandText = SqlStr
            SqlCmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reads the FAPARAM flag pac_opipcrposting for a hospital, with NVL defaulting a NULL to 'N'.
    ''' If no FAPARAM row exists, ExecuteScalar yields Nothing and that is returned. On an error the
    ''' method returns whatever Param holds at that point, which is "N" if the query never
    ''' completed.
    ''' </summary>
    Public Function GetIPCreditPostingParam(ByVal mhcode As String) As String
        Dim ModApp As New AppSettings
        Dim SQLCon As New OleDb.OleDbConnection
        Dim SQLCmd As New OleDb.OleDbCommand
        Dim SQLStr As String = ""
        Dim Param As String = "N"
        Try
            SQLCon.ConnectionString = ModApp.GetConnectionString
            SQLCon.Open()

            SQLCmd.Connection = SQLCon
            SQLStr = "Select nvl(pac_opipcrposting,'N') from faparam where mh_code= '" & Replace(mhcode, "'", "''") & "' "
            SQLCmd.CommandText = SQLStr
            Param = SQLCmd.ExecuteScalar
            SQLCon.Close()
            Return Param
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Param
        Finally
            SQLCmd.Dispose()
            SQLCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Computes age as whole years, leftover months and leftover days between today and the date of
    ''' birth, all in Oracle. For example, with a birth date of 15/03/2000 and today 20/05/2024,
    ''' months_between gives about 290.16. That yields 24 years (trunc of 290/12) and 2 months (290
    ''' mod 12), plus 20/05/2024 minus add_months(15/03/2000, 290), which is 5 days.
    ''' </summary>
    Public Function GetAgeDetails(ByVal dob As Date) As DataTable
        Dim ModApp As New AppSettings
        Dim SQLCon As New OleDb.OleDbConnection
        Dim SQLCmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim SQLStr As String = ""
        Try
            SQLCon.ConnectionString = ModApp.GetConnectionString
            SQLCon.Open()


            ' Today comes from the application server's clock through Date.Now, not from SYSDATE.
            ' Both dates are formatted to day precision, so times of day play no part in the
            ' result.
            SQLStr = " select trunc ( months_between ( to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) / 12 ) Years ,  "
            SQLStr &= "mod ( trunc ( months_between ( to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) ), 12 ) months ,  to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') - add_months ( to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , "
            SQLStr &= " trunc ( months_between ( to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ) ) ) days from dual  "
            SQLCmd.Connection = SQLCon
            SQLCmd.CommandText = SQLStr

            Using SqlReader As OleDb.OleDbDataReader = SQLCmd.ExecuteReader
                dt.Load(SqlReader)
            End Using
            SQLCon.Close()
            Return dt
        Catch ex As Exception
            ModApp.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SQLCmd.Dispose()
            SQLCon.Dispose()
        End Try
    End Function


End Class
