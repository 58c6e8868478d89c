' Reads and updates outpatient advance-payment records in a SQL database through OleDb, and
' returns DataTables or single values to its callers. Each method opens its own connection from
' AppSettings.GetConnectionString, binds values to positional "?" placeholders, loads the result,
' and disposes the command and connection in Finally. Several methods read the hospital code from
' the ASP.NET session instead of taking it as an argument, so they depend on a web request that
' has "HoCode" set. Lookup methods build composite "code,code" keys, and AdvanceDetails returns
' stored values in the same shape so they can be matched to list items. Of the SQL written here,
' only PrintAdvance issues an UPDATE, and it does so inside a transaction.
Imports Cylaza.Sysatro.CAS.BusinessLayer
Imports System
Imports System.Linq
Imports System.Data.OleDb
Imports System.Data
Imports System.Web


''' <summary>
''' The class has no fields, so every call stands alone. Most failures are swallowed: the exception
''' text, method name and request URL go to AppSettings.SaveTextToFile, and the method returns
''' Nothing (or 0 for GetHON_FMONTH), so callers must test the result before using it.
''' GetMandatoryFieldList is the one method that rethrows.
''' </summary>
Public Class OPAdvanceDAL

    ''' <summary>
    ''' Returns the patient's display row together with the web image path of the hospital whose
    ''' code is given. HOSPITAL is filtered only by HO_CODE and is not joined to PATIENT, so each
    ''' matching hospital row is paired with the patient row. An unknown hospital code, or a patient
    ''' whose SA_CODE has no salutation, yields an empty table rather than Nothing.
    ''' </summary>
    Public Function GetPatientInfo(ByVal ptno As String, ByVal hocode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            ' The name is built as alias, ". ", name, and then ".." is collapsed to "." so aliases
            ' stored with or without a trailing dot print the same way: alias "Mr" gives "Mr.
            ' ABC", and alias "Mr." first gives "Mr.. ABC", which is then reduced to "Mr. ABC".
            sQuery = " select PATIENT.PT_NO ,SALUTATION.SAC_ALIAS ,replace( salutation.SAC_ALIAS ||'. '|| PATIENT.ptc_ptname ,'..','.')as ptc_ptname,PATIENT.ptc_loadd1,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,"
            ' PTD_DATE is emitted twice under two aliases, both as dd/mm/yyyy text, so callers
            ' that read either column name get the same string.
            sQuery = sQuery & "PATIENT.ptc_loadd2,PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4  ,PATIENT.ptc_mobile, to_char(PATIENT.PTD_DATE,'dd/mm/yyyy') PTD_DATE1,"
            sQuery = sQuery & "to_char(PATIENT.PTD_DATE,'dd/mm/yyyy') PTD_DATE,"
            sQuery = sQuery & "patient.ptn_yearage , patient.ptn_monthage , patient.ptn_dayage ,"
            ' Gender text is mapped from the one-letter sex code. Any code other than M, F, T or
            ' O, including null, falls to the DECODE default "Other".
            sQuery = sQuery & "patient.ptc_sex, Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')ptc_gender,patient.PTC_TYPE ,HOSPITAL.HOC_WEB_IMAGEPATH path  "
            sQuery = sQuery & "from patient,salutation,hospital "
            sQuery = sQuery & "where PATIENT.SA_CODE =SALUTATION.SA_CODE and PATIENT.PT_NO =? and HOSPITAL.HO_CODE =? "


            oCommand.CommandText = sQuery
            ' OleDb ignores placeholder names and binds parameters strictly in the order they are
            ' added, so ptno must be added before hocode to match the two "?" marks in the WHERE
            ' clause. Appending "" turns a Nothing argument into an empty string.
            oCommand.Parameters.AddWithValue("?", ptno & "")
            oCommand.Parameters.AddWithValue("?", hocode & "")
            ' The Return inside the Using hands back the loaded table. The reader is closed when
            ' the block exits, and the Finally below still disposes the command and connection.
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using

        Catch ex As Exception
            ' On any failure the class and method names, the message and the current request URL
            ' are passed to SaveTextToFile, and Nothing is returned. HttpContext.Current is read
            ' here as well, so this path also assumes a web request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads opd_wdate from VW_OPPARAM for the session hospital. The value is converted to a String
    ''' by the implicit assignment to the function name, so the exact text depends on how the
    ''' column's type converts. Returns Nothing after a logged failure.
    ''' </summary>
    Public Function GetAdvDate() As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        GetAdvDate = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection

            sQuery = " select  opd_wdate  from VW_OPPARAM where MH_CODE=?"
            oCommand.CommandText = sQuery
            ' Session("HoCode") & "" gives an empty string when the session holds no hospital
            ' code, so the query finds no row instead of throwing.
            oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            GetAdvDate = oCommand.ExecuteScalar()
            Return GetAdvDate

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gets the next advance number for the given hospital by selecting the database function
    ''' gen_opadvance_no from dual, which yields a single row.
    ''' </summary>
    Public Function GetAdvNo(ByVal HoCode As String) As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        GetAdvNo = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection

            sQuery = "Select gen_opadvance_no(?) from dual"
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", HoCode & "")
            ' Concatenating "" makes the result a String and maps a Nothing scalar to an empty
            ' string.
            GetAdvNo = oCommand.ExecuteScalar & ""
            Return GetAdvNo

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Works like GetAdvNo but calls gen_opadv_slno. Its first argument is the current year from
    ''' the web server's clock, written into the SQL text as a quoted literal; the hospital code is
    ''' bound to the single "?".
    ''' </summary>
    Public Function GetAdvSlNo(ByVal HoCode As String) As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        GetAdvSlNo = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection

            sQuery = "Select gen_opadv_slno('" & DateTime.Now.Year & "',?) from dual"
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", HoCode & "")
            GetAdvSlNo = oCommand.ExecuteScalar & ""
            Return GetAdvSlNo

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the fields marked as required for one OP screen in the session hospital. Mdc_Req
    ''' must be 'Y', and a null flag is read as 'N', so rows without the flag are not required.
    ''' Descriptions come back in initial capitals under the alias Fielddesc.
    ''' </summary>
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = "Select Mdc_Field,Initcap(Mdc_Fielddesc) Fielddesc,MDC_SCREEN From Mandatoryfields Where Nvl(Mdc_Req,'N') = 'Y'" & _
                                   " And Mdc_Module = 'OP' And MDC_SCREEN = ? And " & _
                                   " MDC_MHCODE=? "
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", screen & "")
            oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the other methods, this one rethrows after logging, wrapping the error in a
            ' new Exception with the message "Failed ". Its callers therefore need their own
            ' Try/Catch rather than a Nothing check.
            Throw New System.Exception("Failed ", ex)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the receipt rows for one advance serial number and records that the receipt was
    ''' printed, using one transaction for both. The returned table holds the values read before the
    ''' update: on the first print ARC_PRINTED still shows 'N', and on later prints ARN_PRINTCOPY
    ''' still shows the old count.
    ''' </summary>
    Public Function PrintAdvance(ByVal arslno As String) As DataTable
        Dim olditrans As OleDbTransaction
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            olditrans = oConnection.BeginTransaction
            oCommand.Transaction = olditrans


            ' The query is a UNION ALL of three branches, one per payment mode, and each branch is
            ' kept only when that mode's amount is above zero, so an advance yields one row per
            ' mode used. For example, 800 paid as 500 in cash and 300 by card gives a 'Cash' row
            ' with total 500 and a 'Credit Card' row with total 300, and both rows carry
            ' arn_amount 800. All branches must keep the same column count and order.
            sQuery = " select      'Cash'cashtype ,PATIENT.PT_NO ,trim(f_con_ptno(opadvance.pt_no))pt_no, opadvance.arn_amount,nvl(opadvance.arn_cash,0)total, opadvance.ar_no, "
            sQuery = sQuery & "opadvance.ard_date,opadvance.ar_slno,opadvance.ARC_CANCEL , opadvance.US_CODE ,   TO_CHAR(opadvance.ard_date,'dd/mm/yyyy hh:mi:ss AM')advdate, "
            sQuery = sQuery & "' ' arc_chequno,'' Arc_Ref,null arc_cheqdate, opadvance.arc_description, SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME, PATIENT.SA_CODE , SALUTATION.SAC_ALIAS, "
            ' Age shows only the largest non-zero unit, followed by the gender. Year age 45 with
            ' sex M gives "45Y/Male". Year 0 and month 3 with sex F gives "3M/Female". When year,
            ' month and day are all zero or null, the prefix is a single space.
            sQuery = sQuery & "users.USC_ALIAS, (decode(nvl(ptN_YEARAGE,0),0, decode(nvl(ptN_MONTHAGE,0),0,  decode(nvl(ptN_DAYAGE,0),0,' ', to_char(ptN_DAYAGE)||'D/') , to_char(ptN_MONTHAGE) ||'M/') , "
            sQuery = sQuery & "to_char(ptN_YEARAGE) ||'Y/')||decode(ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age,opadvance.arc_type, initcap(users.usc_name)usc_name, INITCAP (hospital.currancy)currancy, "
            sQuery = sQuery & "PATIENT.PTC_LOADD1 ,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4,PATIENT.PTC_TYPE ,PATIENT.PTC_MOBILE,   TO_CHAR (PATIENT.PTD_DOB,'dd/MM/yyyy')PTD_DOB,nvl(opadvance.ARC_PRINTED,'N')ARC_PRINTED,nvl(opadvance.ARN_PRINTCOPY,0)ARN_PRINTCOPY, "
            sQuery = sQuery & " OPADVANCE.OPC_CARDNAME ,OPADVANCE.IP_NO,OPCOUNTER.cnc_desc "
            sQuery = sQuery & " from     opadvance , patient , users , salutation,hospital,OPCOUNTER "
            ' Patient, counter and hospital carry the (+) outer-join marker, so a missing counter
            ' or hospital row leaves those columns null instead of dropping the receipt. USERS is
            ' an inner join, so the advance's US_CODE must exist in USERS for the row to appear.
            sQuery = sQuery & " where opadvance.pt_no = patient.pt_no(+) and opadvance.us_code = users.us_code and opadvance.cn_code=OPCOUNTER.cn_code(+) and hospital.HO_CODE(+) = opadvance.MH_CODE and opadvance.ar_slno = ? and salutation.sa_code = patient.sa_code and "
            sQuery = sQuery & " nvl(opadvance.arn_cash,0) > 0     "

            sQuery = sQuery & "union all  "
            ' In the cheque branch, cashtype comes from OPC_BANKTRANSTYPE: 'D' gives "Cheque", 'B'
            ' gives "Bank Transfer", and any other value, including null, leaves cashtype null.
            ' The reference and date columns come from the cheque fields.
            sQuery = sQuery & " select    DECODE(OPC_BANKTRANSTYPE,'D','Cheque','B','Bank Transfer')cashtype , PATIENT.PT_NO , trim(f_con_ptno(opadvance.pt_no))pt_no,opadvance.arn_amount,nvl(opadvance.arn_cheque ,0)total, opadvance.ar_no,opadvance.ard_date, "
            sQuery = sQuery & " opadvance.ar_slno,opadvance.ARC_CANCEL ,opadvance.US_CODE ,  TO_CHAR(opadvance.ard_date,'dd/mm/yyyy hh:mi:ss AM')advdate,arc_chequno,Arc_Ref,TO_CHAR(opadvance.arc_cheqdate,'dd-MM-yyyy')arc_cheqdate, "
            sQuery = sQuery & " opadvance.arc_description, SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME,PATIENT.SA_CODE ,SALUTATION.SAC_ALIAS,users.USC_ALIAS, "
            sQuery = sQuery & " (decode(nvl(ptN_YEARAGE,0),0, decode(nvl(ptN_MONTHAGE,0),0,decode(nvl(ptN_DAYAGE,0),0,' ', to_char(ptN_DAYAGE)||'D/') ,  to_char(ptN_MONTHAGE) ||'M/') , "
            sQuery = sQuery & " to_char(ptN_YEARAGE) ||'Y/')|| decode(ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age,opadvance.arc_type,initcap(users.usc_name)usc_name,INITCAP (hospital.currancy)currancy,"
            sQuery = sQuery & " PATIENT.PTC_LOADD1 ,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4,PATIENT.PTC_TYPE ,PATIENT.PTC_MOBILE,   TO_CHAR (PATIENT.PTD_DOB,'dd/MM/yyyy')PTD_DOB,nvl(opadvance.ARC_PRINTED,'N')ARC_PRINTED,nvl(opadvance.ARN_PRINTCOPY,0)ARN_PRINTCOPY ,"
            sQuery = sQuery & " OPADVANCE.OPC_CARDNAME,OPADVANCE.IP_NO ,OPCOUNTER.cnc_desc "
            sQuery = sQuery & " from opadvance , patient , users , salutation,hospital,OPCOUNTER "
            sQuery = sQuery & " where opadvance.pt_no = patient.pt_no(+) and  opadvance.us_code = users.us_code and opadvance.cn_code=OPCOUNTER.cn_code(+) and hospital.HO_CODE(+) = opadvance.MH_CODE and  opadvance.ar_slno = ? and  salutation.sa_code = patient.sa_code and "
            sQuery = sQuery & "      nvl(opadvance.arn_cheque,0) > 0      "
            sQuery = sQuery & " union all  "
            ' The card branch reuses the cheque column slots: the card number sits in the
            ' arc_chequno position and the card expiry date in arc_cheqdate. UNION ALL takes its
            ' column names from the first branch.
            sQuery = sQuery & "  select  'Credit Card'cashtype ,PATIENT.PT_NO ,  trim(f_con_ptno(opadvance.pt_no))pt_no, opadvance.arn_amount, nvl(opadvance.arn_card,0)total, opadvance.ar_no,opadvance.ard_date, "
            sQuery = sQuery & " opadvance.ar_slno, opadvance.ARC_CANCEL ,opadvance.US_CODE ,   TO_CHAR(opadvance.ard_date,'dd/mm/yyyy hh:mi:ss AM')advdate,opc_cardno,''Arc_Ref,  TO_CHAR(opadvance.opd_expdate,'dd-MM-yyyy')arc_cheqdate, "
            sQuery = sQuery & " opadvance.arc_description,  SAC_ALIAS||' '|| patient.PTC_PTNAME PTC_NAME,PATIENT.SA_CODE , SALUTATION.SAC_ALIAS, users.USC_ALIAS,(decode(nvl(ptN_YEARAGE,0),0, "
            sQuery = sQuery & " decode(nvl(ptN_MONTHAGE,0),0, decode(nvl(ptN_DAYAGE,0),0,' ',to_char(ptN_DAYAGE)||'D/') ,  to_char(ptN_MONTHAGE) ||'M/') , to_char(ptN_YEARAGE) ||'Y/')|| "
            sQuery = sQuery & "      decode(ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age,opadvance.arc_type, initcap(users.usc_name)usc_name,INITCAP (hospital.currancy)currancy,"
            sQuery = sQuery & "      PATIENT.PTC_LOADD1 ,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4,PATIENT.PTC_TYPE ,PATIENT.PTC_MOBILE,   TO_CHAR (PATIENT.PTD_DOB,'dd/MM/yyyy')PTD_DOB,nvl(opadvance.ARC_PRINTED,'N')ARC_PRINTED,nvl(opadvance.ARN_PRINTCOPY,0)ARN_PRINTCOPY ,"
            sQuery = sQuery & " OPADVANCE.OPC_CARDNAME ,OPADVANCE.IP_NO,OPCOUNTER.cnc_desc "
            sQuery = sQuery & " from opadvance , patient , users , salutation,hospital,OPCOUNTER "
            sQuery = sQuery & " where opadvance.pt_no = patient.pt_no(+) and  opadvance.us_code = users.us_code and opadvance.cn_code=OPCOUNTER.cn_code(+) and hospital.HO_CODE(+) = opadvance.MH_CODE and  opadvance.ar_slno = ? and  salutation.sa_code = patient.sa_code and "
            sQuery = sQuery & "      nvl(opadvance.arn_card,0) > 0     "

            oCommand.CommandText = sQuery
            ' The same serial number is added three times because each branch's WHERE clause has
            ' one "?" and binding is positional. Removing a branch means removing one of these
            ' lines.
            oCommand.Parameters.AddWithValue("?", arslno & "")
            oCommand.Parameters.AddWithValue("?", arslno & "")
            oCommand.Parameters.AddWithValue("?", arslno & "")
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
            End Using
            Dim arcCancel As String
            ' Only the first row's print flags are read, since every row is filtered to the same
            ' AR_SLNO. With no rows, nothing is updated and the empty transaction is still
            ' committed.
            If Not IsNothing(oDatatable) AndAlso oDatatable.Rows.Count > 0 Then
                arcCancel = oDatatable.Rows(0)("ARC_PRINTED").ToString.Trim
                ' On the first print the flag is 'N' (a null was already mapped to 'N' by NVL in
                ' the query), and only ARC_PRINTED is set to 'Y'; the copy counter is left
                ' unchanged.
                If arcCancel = "N" Then
                    sQuery = " UPDATE OPADVANCE SET ARC_PRINTED='Y' WHERE AR_SLNO=?  "
                    oCommand.CommandText = sQuery
                    ' The three positional parameters of the SELECT are still attached, so they
                    ' must be cleared before the UPDATE's single "?" is bound.
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", arslno & "")
                    oCommand.ExecuteNonQuery()
                Else
                    Dim prtcount As Integer
                    ' On later prints the copy counter read from the table is incremented, so a
                    ' stored ARN_PRINTCOPY of 2 is written back as '3'. The string-to-Integer
                    ' conversion relies on NVL having turned a null count into 0.
                    prtcount = oDatatable.Rows(0)("ARN_PRINTCOPY").ToString.Trim
                    prtcount = prtcount + 1
                    sQuery = " UPDATE OPADVANCE SET ARN_PRINTCOPY='" & prtcount & "' WHERE AR_SLNO=?  "
                    oCommand.CommandText = sQuery
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", arslno & "")
                    oCommand.ExecuteNonQuery()
                End If
            End If
            ' The commit happens only after the read and the update have both succeeded; a failure
            ' above goes to the Catch, which rolls back so the print flags stay unchanged.
            olditrans.Commit()
            oConnection.Close()
            Return oDatatable
        Catch ex As Exception
            ' The transaction exists only if the failure came after BeginTransaction. An earlier
            ' failure, such as a failed Open, skips the rollback.
            If olditrans IsNot Nothing Then
                If olditrans IsNot Nothing Then olditrans.Rollback()
            End If
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists advances that match a caller-supplied condition, newest first by date and then by
    ''' advance number. _Filter is appended verbatim after the trailing "AND ", so it must be a
    ''' complete SQL predicate over these tables. An empty filter leaves "AND ORDER BY", the query
    ''' fails, and Nothing is returned.
    ''' </summary>
    Public Function AdvanceSearch(ByVal _Filter As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            ' ARD_SETTLED is reported as settled plus refunded, and Balance as the amount minus
            ' both, with nulls read as 0. For example, amount 1000, settled 300 and refund 200
            ' give ARD_SETTLED 500 and Balance 500. Cancel holds "Cancelled" only when arc_cancel
            ' is 'C'.
            sQuery = " SELECT OPADVANCE.ar_no,OPADVANCE.ar_slno,to_char(OPADVANCE.ard_date,'dd/mm/yyyy hh:mi:ss AM')ard_date, " & _
                     " OPADVANCE.pt_no, OPADVANCE.arn_amount,nvl(OPADVANCE.ARD_SETTLED,0) + nvl(OPADVANCE.ARN_REFUND,0) ARD_SETTLED,(OPADVANCE.arn_amount-nvl(OPADVANCE.ARD_SETTLED,0)-nvl(OPADVANCE.ARN_REFUND,0)) Balance,OPADVANCE.arc_cancel,case when OPADVANCE.arc_cancel='C' then 'Cancelled' Else '' End AS Cancel,  "
            sQuery = sQuery + "   SALUTATION.SAC_ALIAS,initcap(Patient.PTC_PTNAME) PTC_PTNAME, " & _
                     " OPADVANCE.arc_type,OPADVANCE.arc_description,OPADVANCE.US_CODE,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME   "
            sQuery = sQuery + "  ,ARN_CASH,ARN_CHEQUE,ARN_CARD,ARC_BANK FROM OPADVANCE,patient,salutation,users "
            ' Patient and salutation are inner joins, so advances without a matching patient or
            ' salutation do not appear. Users is outer-joined, and USERNAME falls back from the
            ' real name to the login name.
            sQuery = sQuery + "    WHERE OPADVANCE.pt_no = patient.pt_no and patient.sa_code = salutation.sa_code and   "
            sQuery = sQuery + "   OPADVANCE.US_CODE=USERS.US_CODE(+) AND "
            sQuery = sQuery + _Filter
            sQuery = sQuery + "    ORDER BY OPADVANCE.ard_date desc ,OPADVANCE.ar_no desc  "

            oCommand.CommandText = sQuery
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the full row for one advance. Despite its name, _Filter is bound as the AR_SLNO value
    ''' and is not appended as SQL.
    ''' </summary>
    Public Function AdvanceDetails(ByVal _Filter As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = " SELECT  opadvance.PT_NO , nvl(opadvance.arn_cash,0) arn_cash, nvl(opadvance.arn_cheque,0) arn_cheque,opadvance.ARC_CHEQUNO , opadvance.ARC_CHEQDATE ,opadvance.ARC_BANK , "
            sQuery = sQuery & "opadvance.arc_ref,nvl(opadvance.arn_card,0) arn_card, opadvance.opc_cardno, opadvance.opc_cardname, opadvance.opc_cardappcode,opadvance.opd_expdate, "
            sQuery = sQuery & " opadvance.ARC_DESCRIPTION ,nvl(opadvance.ARN_AMOUNT,0) ARN_AMOUNT ,opadvance.ARC_TYPE ,opadvance.AR_no,opadvance.ARc_finyear, opadvance.ARD_DATE , "
            sQuery = sQuery & "nvl(opadvance.ARN_REFUND,0) ARN_REFUND ,opadvance.AR_SLNO, opadvance.ARC_CANCEL ,opadvance.US_CODE , PATIENT.PTC_PTNAME , PATIENT.SA_CODE ,          "
            sQuery = sQuery & " PATIENT.ptc_loadd1, PATIENT.ptc_loadd2,PATIENT.ptc_loadd3, PATIENT.ptc_loadd4, PATIENT.PTC_SEX ,PATIENT.PTC_MOBILE ,PATIENT.PTN_YEARAGE , "
            sQuery = sQuery & "PATIENT.PTN_MONTHAGE ,PATIENT.PTN_DAYAGE , PATIENT.PTC_PATIENTIMAGENAME,PATIENT.PTC_PATIENTIMAGEPATH  path  , SALUTATION.SAC_ALIAS,ARD_SETTLED,  opadvance.cn_code,bl_code,         "
            ' Bp_Code is returned as "transtype,code", the same shape as the keys from
            ' GetBankPaymentDetails. Sw_Code is returned as "bank code,machine code" with spaces
            ' trimmed, matching GetSwipemachines and GetDefaultSwipemachine, so stored values can
            ' select list items directly. currfield is a constant 0 column, and the credit-card
            ' expiry setting is read from the advance's own hospital row.
            sQuery = sQuery & " opadvance.mh_code,0 currfield   ,(select hoc_creditcardexpdt from hospital where hospital.ho_code = opadvance.mh_code)hoc_creditcardexpdt,OPC_OP,OPC_IP,OPC_BILL,OPC_PHARM,Opc_Banktranstype||','|| Bp_Code Bp_Code,"
            ' Sw_Code comes back empty when the stored machine code is null, and also when it is
            ' the literal 'N', because NVL maps null to 'N' before DECODE tests it.
            sQuery = sQuery & " Decode(Nvl(Sw_Code,'N'),'N','',RTRIM(LTRIM(ARC_SWBKCODE))||','||RTRIM(LTRIM(Sw_Code))) Sw_Code,Bkc_Code,Opc_Banktranstype,Nvl(Opc_Other,'N') Opc_Other  "

            sQuery = sQuery & "   FROM opadvance,PATIENT,SALUTATION        "
            sQuery = sQuery & "  WHERE ( opadvance.PT_NO = patient.PT_NO ) and   ( Opadvance.AR_SLNO = ? ) and    ( SALUTATION.SA_CODE = PATIENT.SA_CODE)     "

            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", _Filter & "")
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, a count that tells whether the advance serial already lies inside a
    ''' closed range; "0" means it is not covered. The first check looks for a cash close by this
    ''' user, on or after the given date, with transaction type 'OP Advance', whose from/to serials
    ''' enclose arslno. Only when that finds nothing does it check OPDAYCLOSE for the counter.
    ''' Nothing is returned after a logged failure.
    ''' </summary>
    Public Function GetOPdayclose(ByVal arslno As String, ByVal counter As String, ByVal uscode As String, ByVal arddate As DateTime) As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim count As String = ""
        Dim DClose As String
        Dim objfunc As New ClassDbFunctions
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection

            sQuery = "SELECT COUNT(*) "
            sQuery = sQuery & "FROM CASHCLOSEMAST, "
            sQuery = sQuery & "  CASHCLOSEDETL "
            sQuery = sQuery & "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
            sQuery = sQuery & "AND CASHCLOSEMAST.US_CODE       = ? "
            ' The date is written into the SQL as a dd/MM/yyyy literal from GetDateString, while
            ' the user code and serial are bound to the two "?" in that order.
            sQuery = sQuery & "AND CASHCLOSEMAST.CMD_DATE     >=  to_date( '" & objfunc.GetDateString(arddate, "dd/MM/yyyy") & "','dd/mm/yyyy hh12:mi:ss AM') "
            sQuery = sQuery & "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'OP Advance' "
            ' BETWEEN is inclusive, so a serial equal to CDC_FROM_SL or CDC_TO_SL counts as inside
            ' the closed range.
            sQuery = sQuery & "AND ? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL"

            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", uscode & "")
            oCommand.Parameters.AddWithValue("?", arslno & "")
            count = oCommand.ExecuteScalar()
            ' The counter check runs only when the first count is zero, and its result replaces
            ' count. A non-zero return therefore means one of the two sources covered the serial.
            If CInt(count) = 0 Then
                sQuery = "SELECT COUNT(*) "
                sQuery = sQuery & "FROM OPDAYCLOSE "
                sQuery = sQuery & "WHERE OPDAYCLOSE.CN_CODE = ? "
                sQuery = sQuery & "AND ? BETWEEN OPDAYCLOSE.DAC_FROM_OPADV AND OPDAYCLOSE.DAC_TO_OPADV"

                oCommand.CommandText = sQuery
                ' The first query's two parameters must be cleared before the counter and serial
                ' are bound to the new placeholders in that order.
                oCommand.Parameters.Clear()
                oCommand.Parameters.AddWithValue("?", counter & "")
                oCommand.Parameters.AddWithValue("?", arslno & "")
                count = oCommand.ExecuteScalar()

            End If
            DClose = count
            Return DClose

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs only the cash-close check of GetOPdayclose, with the same user, date and inclusive
    ''' serial-range rules and no OPDAYCLOSE fallback. It returns the count as a string, or Nothing
    ''' on failure.
    ''' </summary>
    Public Function GetBLPHdayclose(ByVal arslno As String, ByVal uscode As String, ByVal arddate As DateTime) As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim squery1 As String = ""
        Dim count As String = ""
        Dim DClose As String
        Dim sQuery As String = ""
        Dim objfunc As New ClassDbFunctions
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            squery1 = "SELECT COUNT(*) "
            squery1 = squery1 & "FROM CASHCLOSEMAST, "
            squery1 = squery1 & "  CASHCLOSEDETL "
            squery1 = squery1 & "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
            squery1 = squery1 & "AND CASHCLOSEMAST.US_CODE       = ? "
            squery1 = squery1 & "AND CASHCLOSEMAST.CMD_DATE     >= to_date( '" & objfunc.GetDateString(arddate, "dd/MM/yyyy") & "','dd/mm/yyyy hh12:mi:ss AM') "
            squery1 = squery1 & "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'OP Advance' "
            squery1 = squery1 & "AND ? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL"
            oCommand.CommandText = squery1
            oCommand.Parameters.AddWithValue("?", uscode & "")
            oCommand.Parameters.AddWithValue("?", arslno & "")
            count = oCommand.ExecuteScalar()
            DClose = count
            Return DClose

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every active discount authority (DAC_STATUS 'Y') with its code and description,
    ''' sorted by description.
    ''' </summary>
    Public Function GetDiscountAuthority(ByVal usercode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = "SELECT  DISCOUNTAUTHORITY.DA_CODE,"
            sQuery = sQuery & "  DISCOUNTAUTHORITY.DAC_DESC  "
            sQuery = sQuery & "  FROM   DISCOUNTAUTHORITY "
            sQuery = sQuery & " WHERE (DISCOUNTAUTHORITY.DAC_STATUS = 'Y') "
            sQuery = sQuery & "  ORDER BY  DISCOUNTAUTHORITY.DAC_DESC ASC "
            oCommand.CommandText = sQuery
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one MULTIHOSPITAL row for a non-empty code, or every row when the code is empty,
    ''' sorted by description. In Visual Basic a Nothing string compares equal to "", so passing
    ''' Nothing also lists every hospital. The parameter is added only in the filtered branch,
    ''' matching the single "?" in that query.
    ''' </summary>
    Public Function GetHospital(ByVal HoCode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            If HoCode <> "" Then
                sQuery = " select MH_CODE ,MHC_DESC   from MULTIHOSPITAL where MH_CODE=?   order by MHC_DESC"
                oCommand.Parameters.AddWithValue("?", HoCode)
            Else
                sQuery = " select MH_CODE ,MHC_DESC   from MULTIHOSPITAL order by MHC_DESC"
            End If
            oCommand.CommandText = sQuery
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active counters (CNC_STATUS 'Y') for one hospital and leaves out casualty counters. A
    ''' null OPC_CASUALTY counts as 'N', so those counters are included.
    ''' </summary>
    Public Function GetCounter(ByVal MHoCode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = " select OPCOUNTER.CN_CODE ,OPCOUNTER.CNC_DESC ,OPCOUNTER.BL_CODE,OPCOUNTER.OPDC_CODE   from opcounter "
            sQuery = sQuery & "where NVL( OPCOUNTER.OPC_CASUALTY , 'N' ) ='N' and OPCOUNTER.OPC_MHCODE =? and OPCOUNTER.CNC_STATUS ='Y' "
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", MHoCode & "")
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the billing code, OPD code and OPD description for one active counter. The inner
    ''' join with OPDMASTER drops a counter whose OPDC_CODE has no master row.
    ''' </summary>
    Public Function GetOPD(ByVal counter As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = " select OPCOUNTER.BL_CODE,OPCOUNTER.OPDC_CODE,OPDMASTER.OPDC_DESC    from opcounter,opdmaster  "
            sQuery = sQuery & "where OPCOUNTER.OPDC_CODE =OPDMASTER.OPDC_CODE  and  OPCOUNTER.CNC_STATUS ='Y' and OPCOUNTER.CN_CODE =? "
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", counter & "")
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads HON_FMONTH from the hospital table without a filter, so the value comes from whichever
    ''' row the database returns first. A missing row becomes 0 through the Integer conversion. A
    ''' failure is logged and also returns 0, so a 0 result cannot be told apart from an error.
    ''' </summary>
    Public Function GetHON_FMONTH() As Integer
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        GetHON_FMONTH = 0
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection

            sQuery = " select HON_FMONTH from hospital "
            oCommand.CommandText = sQuery
            GetHON_FMONTH = oCommand.ExecuteScalar()
            Return GetHON_FMONTH

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active banks for the session hospital, sorted by description; a null status counts as
    ''' inactive.
    ''' </summary>
    Public Function GetBankDetails() As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = "Select Bkc_Code,Bkc_Desc From Bankmast Where Nvl(Bkc_Status,'N') = 'Y' And Bkc_Mhcode = ? order by Bkc_Desc"
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Keys are built as "transtype,code", so transtype D and code 5 give "D,5", and one list value
    ''' carries both parts. AdvanceDetails returns Bp_Code in the same shape. This list is not
    ''' limited to the session hospital.
    ''' </summary>
    Public Function GetBankPaymentDetails() As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = "Select Bpc_Transtype||','||Bp_Code Bp_Code,Bpc_Paytypes From Bankpaymenttypes Where Nvl(Bpc_Status,'N') = 'Y' order by Bpc_Paytypes"
            oCommand.CommandText = sQuery

            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active swipe machines for the session hospital, keyed as "bank code,machine code" with
    ''' both parts trimmed, so each key matches AdvanceDetails' Sw_Code and the result of
    ''' GetDefaultSwipemachine.
    ''' </summary>
    Public Function GetSwipemachines() As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = "Select RTRIM(LTRIM(Bkc_Code))||','||RTRIM(LTRIM(Sw_Code)) Bkc_Code,Swc_Desc From Swipemachines Where Nvl(Swc_Status,'N') = 'Y' And Mh_Code = ? order by Swc_Desc"
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Produces a "bank code,machine code" key for a swipe machine. With an empty swCode it takes
    ''' the session hospital's default machine and then the bank code stored against that machine;
    ''' otherwise it looks up the given machine directly. An empty string or Nothing means no usable
    ''' machine was found.
    ''' </summary>
    Public Function GetDefaultSwipemachine(ByVal swCode As String) As String
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim mhdefault As String = ""
        Dim defaultbankcode As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            If swCode = "" Then
                sQuery = "Select Nvl(Mhc_Defswipemachine,'') Mhc_Defswipemachine From Multihospital Where Mh_Code = ? "
                oCommand.CommandText = sQuery
                ' ToString throws here when the session has no HoCode, unlike the & "" pattern
                ' used elsewhere. The exception is caught below and Nothing is returned.
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                ' A missing row gives Nothing, which is not DBNull and so passes through
                ' unchanged. Because Visual Basic compares Nothing equal to "", the next test
                ' treats it as having no default.
                mhdefault = IIf(IsDBNull(oCommand.ExecuteScalar()), "", oCommand.ExecuteScalar())
                If mhdefault <> "" Then
                    sQuery = "Select Nvl(Bkc_Code,'') Bkc_Code From Swipemachines Where Sw_Code = ? And Mh_Code = ? "
                    oCommand.CommandText = sQuery
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", mhdefault)
                    oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
                    defaultbankcode = IIf(IsDBNull(oCommand.ExecuteScalar()), "", oCommand.ExecuteScalar())
                    If defaultbankcode <> "" Then
                        ' The key is built bank first, so bank "B1" and machine "S2" give "B1,S2".
                        ' If the machine has no bank code, the whole result is "" rather than half
                        ' a key.
                        mhdefault = defaultbankcode & "," & mhdefault
                    Else
                        mhdefault = ""
                    End If
                Else
                    mhdefault = ""
                End If

            Else
                ' Here the SQL itself assembles the trimmed key. An unknown machine code makes
                ' ExecuteScalar return Nothing, and the final Return passes that on.
                sQuery = "Select Rtrim(Ltrim(Bkc_Code))||','||Rtrim(Ltrim(Sw_Code)) Sw_Code From Swipemachines Where Sw_Code = ? And Mh_Code = ? "
                oCommand.CommandText = sQuery
                oCommand.Parameters.AddWithValue("?", swCode)
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)

                mhdefault = IIf(IsDBNull(oCommand.ExecuteScalar()), "", oCommand.ExecuteScalar())
            End If

            Return mhdefault
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's advances in the session hospital, newest serial first, excluding
    ''' cancelled ones (ARC_CANCEL 'C'; null is kept). Null amounts and refunds are shown as 0.
    ''' </summary>
    Public Function GetAdvanceHistory(ByVal _PatientId As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = sQuery & " SELECT AR_NO AR_NO,TO_CHAR(ARD_DATE,'dd/mm/YYYY hh:mi:ss AM') ARD_DATE, "
            sQuery = sQuery & " NVL(ARN_AMOUNT,0) ARN_AMOUNT, NVL(ARN_REFUND,0) ARN_REFUND, AR_SLNO "
            sQuery = sQuery & " FROM OPADVANCE "
            sQuery = sQuery & " WHERE PT_NO = ? AND  NVL(ARC_CANCEL,'N')<>'C' "
            sQuery = sQuery & " AND MH_CODE=? "
            sQuery = sQuery & " ORDER BY AR_SLNO DESC "
            oCommand.CommandText = sQuery
            oCommand.Parameters.AddWithValue("?", _PatientId & "")
            oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a ledger for one advance: a header row with the advance's number, date, amount and
    ''' refund, followed by one row for each non-cancelled refund and each bill the advance was
    ''' applied to. Header rows carry blank bill columns and the other rows carry zero advance
    ''' amounts, so the columns can be summed without double counting. For example, an advance of
    ''' 1000 applied to a 400 pharmacy bill sums to 1000 in ARN_AMOUNT and 400 in OAC_AMOUNT.
    ''' </summary>
    Public Function GetBillDetailsOfAdvance(ByVal _ArSlno As String, ByVal _MhCode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim sQuery As String = ""
        Dim oDatatable As DataTable = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString

            oConnection.Open()
            oCommand.Connection = oConnection
            sQuery = sQuery & " SELECT AR_NO,AR_SLNO,TO_CHAR(ARD_DATE,'dd/mm/YYYY hh:mi:ss AM') ARD_DATE,  "
            sQuery = sQuery & " NVL(ARN_AMOUNT,0)ARN_AMOUNT,NVL(ARN_REFUND,0)ARN_REFUND,  "
            ' Every branch must return the same eleven columns in the same order, so the header
            ' branch fills the bill columns with '', 0 and NULL.
            sQuery = sQuery & " '' OPC_SLNO,'' OAC_MODULE,0 OAC_AMOUNT,'' BILLTYPE,'' BILLNO,NULL BILLDATE "
            sQuery = sQuery & " FROM OPADVANCE WHERE  "
            sQuery = sQuery & " AR_SLNO=? AND  "
            sQuery = sQuery & " MH_CODE=? "
            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT * FROM ( "
            sQuery = sQuery & " SELECT "
            ' Refund rows put RFN_AMT in the OAC_AMOUNT column with BILLTYPE 'Advance Refund', and
            ' leave out refunds whose RFC_CANCEL is 'Y'.
            sQuery = sQuery & " '' AR_NO,AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,'' OPC_SLNO ,'' OAC_MODULE,RFN_AMT OAC_AMOUNT, "
            sQuery = sQuery & " 'Advance Refund' BILLTYPE,RF_NO BILLNO,RFD_DATE BILLDATE "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " REFUNDOPADVANCE"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " AR_SLNO=?  AND "
            sQuery = sQuery & " MH_CODE=? AND  "
            sQuery = sQuery & " NVL(RFC_CANCEL,'N')<>'Y' "
            sQuery = sQuery & " ORDER BY BILLDATE DESC "
            sQuery = sQuery & " ) "

            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT * FROM ( "
            sQuery = sQuery & " SELECT "
            ' Each bill branch joins OPBILLADV to the master table for its module code: OPR to
            ' RECEIPTMAST, OPC to OPBILLMAST, PBL to PBILLMAST, BIL to BILLMAST and IPC to
            ' DISBILLMAST. A row is kept only when the link is not cancelled ('Y') and the bill is
            ' not cancelled ('C'). A link row with any other module code does not appear.
            sQuery = sQuery & " '' AR_NO,O.AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,O.OPC_SLNO ,O.OAC_MODULE,NVL(O.OAC_AMOUNT,0)OAC_AMOUNT, "
            sQuery = sQuery & " 'Op-Bill' BILLTYPE,M.RP_NO BILLNO,M.RPD_DATE BILLDATE  "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " OPBILLADV O,RECEIPTMAST M"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " O.AR_SLNO=?  AND "
            sQuery = sQuery & " O.OAC_MHCODE=? AND  "
            sQuery = sQuery & " O.OAC_MODULE='OPR' AND "
            sQuery = sQuery & " M.RPC_SLNO=O.OPC_SLNO AND "
            sQuery = sQuery & " M.MH_CODE=O.OAC_MHCODE AND  "
            sQuery = sQuery & " NVL(O.OAC_CANCEL,'N')<>'Y' AND "
            sQuery = sQuery & " NVL(M.RPC_CANCEL,'N')<>'C' "
            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT "
            sQuery = sQuery & " '' AR_NO,O.AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,O.OPC_SLNO ,O.OAC_MODULE,NVL(O.OAC_AMOUNT,0)OAC_AMOUNT, "
            sQuery = sQuery & " 'Consolidate Bill' BILLTYPE,M.OP_NO BILLNO,M.OPD_DATE BILLDATE "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " OPBILLADV O,OPBILLMAST M"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " O.AR_SLNO=?  AND "
            sQuery = sQuery & " O.OAC_MHCODE=? AND  "
            sQuery = sQuery & " O.OAC_MODULE='OPC' AND "
            sQuery = sQuery & " M.OPC_SLNO=O.OPC_SLNO AND "
            sQuery = sQuery & " M.MH_CODE=O.OAC_MHCODE AND  "
            sQuery = sQuery & " NVL(O.OAC_CANCEL,'N')<>'Y' AND"
            sQuery = sQuery & " NVL(M.OPN_CANCEL,'N')<>'C' "
            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT "
            sQuery = sQuery & " '' AR_NO,O.AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,O.OPC_SLNO ,O.OAC_MODULE,NVL(O.OAC_AMOUNT,0)OAC_AMOUNT, "
            sQuery = sQuery & " 'Pharmacy Bill' BILLTYPE,M.BM_NO BILLNO,M.BMD_DATE BILLDATE "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " OPBILLADV O,PBILLMAST M"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " O.AR_SLNO=?  AND "
            sQuery = sQuery & " O.OAC_MHCODE=? AND  "
            sQuery = sQuery & " O.OAC_MODULE='PBL' AND "
            sQuery = sQuery & " M.BMC_SLNO=O.OPC_SLNO AND "
            sQuery = sQuery & " M.MH_CODE=O.OAC_MHCODE   AND  "
            sQuery = sQuery & " NVL(O.OAC_CANCEL,'N')<>'Y' AND  "
            sQuery = sQuery & " NVL(M.BMC_CANCEL,'N')<>'C' "
            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT "
            sQuery = sQuery & " '' AR_NO,O.AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,O.OPC_SLNO ,O.OAC_MODULE,NVL(O.OAC_AMOUNT,0)OAC_AMOUNT, "
            sQuery = sQuery & " 'Lab/Radiology Bill' BILLTYPE,M.BM_NO BILLNO,M.BMD_DATE BILLDATE "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " OPBILLADV O,BILLMAST M"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " O.AR_SLNO=?  AND "
            sQuery = sQuery & " O.OAC_MHCODE=? AND  "
            sQuery = sQuery & " O.OAC_MODULE='BIL' AND "
            sQuery = sQuery & " M.BMC_SLNO=O.OPC_SLNO AND "
            sQuery = sQuery & " M.MH_CODE=O.OAC_MHCODE  AND  "
            sQuery = sQuery & " NVL(O.OAC_CANCEL,'N')<>'Y' AND "
            sQuery = sQuery & " NVL(M.BMC_CANCEL,'N')<>'C' "
            sQuery = sQuery & " UNION ALL  "
            sQuery = sQuery & " SELECT "
            sQuery = sQuery & " '' AR_NO,O.AR_SLNO,'' ARD_DATE,0 ARN_AMOUNT,0 ARN_REFUND,O.OPC_SLNO ,O.OAC_MODULE,NVL(O.OAC_AMOUNT,0)OAC_AMOUNT, "
            sQuery = sQuery & " 'Discharge Bill' BILLTYPE,M.DM_NO BILLNO,M.DMD_DATE BILLDATE "
            sQuery = sQuery & " FROM  "
            sQuery = sQuery & " OPBILLADV O,DISBILLMAST M"
            sQuery = sQuery & " WHERE  "
            sQuery = sQuery & " O.AR_SLNO=?  AND "
            sQuery = sQuery & " O.OAC_MHCODE=? AND  "
            sQuery = sQuery & " O.OAC_MODULE='IPC' AND "
            sQuery = sQuery & " M.DMC_SLNO=O.OPC_SLNO AND "
            sQuery = sQuery & " M.MH_CODE=O.OAC_MHCODE   AND  "
            sQuery = sQuery & " NVL(O.OAC_CANCEL,'N')<>'Y' AND "
            sQuery = sQuery & " NVL(M.DMC_CANCEL,'N')<>'C' "
            sQuery = sQuery & " ORDER BY BILLDATE DESC "
            sQuery = sQuery & " ) "


            oCommand.CommandText = sQuery
            ' The query has seven serial/hospital placeholder pairs, one per branch (the header,
            ' the refunds and the five bill modules), so the loop adds the serial and then the
            ' hospital code seven times in that order. Adding or removing a branch means changing
            ' the loop bound.
            For i As Integer = 1 To 7
                oCommand.Parameters.AddWithValue("?", _ArSlno & "")
                oCommand.Parameters.AddWithValue("?", _MhCode & "")
            Next
            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDatatable.Load(dr)
                Return oDatatable
            End Using
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
