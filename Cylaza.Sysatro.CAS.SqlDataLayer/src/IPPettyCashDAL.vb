' Reads and generates petty cash data through OLE DB: the working date, new voucher and serial
' numbers from database functions, doctor and petty cash head lookups, one entry's print and edit
' rows, a day-close check and a filtered search. Every method opens its own connection from
' AppSettings.GetConnectionString, runs its query (two for the day-close check) and disposes
' command and connection in Finally. No state is kept between calls. On any exception a method
' logs through AppSettings.SaveTextToFile and returns Nothing instead of rethrowing.
Imports System
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' The class has no fields, so calls can happen in any order; for the DataTable methods an empty
''' table means no matching rows, while Nothing means the query failed.
''' </summary>
Public Class IPPettyCashDAL
    Public Function GetDate() As String
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim Sql As String = ""
        GetDate = ""
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' The working date is looked up for the head-office code kept in the web session under
            ' "HoCode"; a missing session value becomes an empty string through Convert.ToString,
            ' which Oracle treats as NULL and which matches no row.
            Sql = " select  ipd_wdate from ipparam where MH_CODE=?"
            ' OLE DB binds parameters by position, not by name, so "?" is only a label and the
            ' value fills the first ? in the text.
            oledbcomm.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            oledbcomm.CommandText = Sql
            ' ExecuteScalar returns the first column of the first row as Object, converted
            ' implicitly to String; with no row it is Nothing, and a database NULL fails the
            ' conversion and lands in the Catch.
            GetDate = oledbcomm.ExecuteScalar
            Return GetDate
        Catch ex As Exception
            ' The log line combines the type and method name, the exception message and the
            ' request's raw URL, and the exception object is passed along with it.
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs even after the Return in Try or Catch, so the connection is released on
            ' both paths.
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    Public Function GePettyCashNo(ByVal CnCode As String) As String
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim Sql As String = ""
        GePettyCashNo = ""
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' The next voucher number comes from the database function GEN_IP_PCNO_NEW, evaluated
            ' once against the one-row dual table for the given counter code; a Nothing code is
            ' sent as an empty string.
            Sql = "Select GEN_IP_PCNO_NEW(?) from dual"
            oledbcomm.Parameters.AddWithValue("?", If(CnCode, ""))
            oledbcomm.CommandText = Sql
            GePettyCashNo = oledbcomm.ExecuteScalar
            Return GePettyCashNo
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The sql argument is a WHERE-clause fragment inserted after an "and", so it must be a
    ''' non-empty condition; an empty string leaves a dangling "and", the query fails and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GeDoctorList(ByVal sql As String) As DataTable
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim strSql As String = ""
        Dim Dt As New DataTable
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' initcap yields a capitalised copy of the name as doctorname, while DOC_NAME keeps
            ' the stored form.
            strSql = " SELECT  DOCTOR.DO_CODE,DOCTOR.DOC_NAME, initcap(DOCTOR.DOC_NAME)doctorname , "
            strSql = strSql & "DOCTOR.DOC_ALIAS ,DOCTOR_MULTI.DOC_RENTYPE, DOCTOR_MULTI.DOC_NONCON, "
            strSql = strSql & "DOCTOR_MULTI.DON_CONFIRST,DOCTOR.DT_CODE,doc_qual FROM DOCTOR , DOCTOR_MULTI   "
            ' Only doctors active both in DOCTOR and in DOCTOR_MULTI (status 'Y') are listed; the
            ' inner join drops doctors with no DOCTOR_MULTI row, and a doctor with several such
            ' rows appears once per row.
            strSql = strSql & " wHERE ( DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE )  and  (  DOCTOR.DOC_STATUS = 'Y') "
            strSql = strSql & " and  (  DOCTOR_MULTI.DOC_STATUS = 'Y')  and  " & sql
            strSql = strSql & " ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME ASC "
            oledbcomm.CommandText = strSql
            ' Dt.Load reads the whole result set, and the Using block closes the reader before the
            ' connection is disposed.
            Using Reader As OleDbDataReader = oledbcomm.ExecuteReader
                Dt.Load(Reader)
            End Using
            Return Dt
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    Public Function GeDescriptionList(Optional ByVal searchvalue As String = "") As DataTable
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim strSql As String = ""
        Dim Dt As New DataTable
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' NVL treats a NULL status as 'N', so heads with no status set are excluded together
            ' with inactive ones.
            strSql = " SELECT  PtC_DESCRIPTION,PtC_CODE  FROM PETTYCASHHEADMAST  WHERE NVL(PTC_STATUS,'N') ='Y'   ORDER BY  PtC_DESCRIPTION ASC   "

            oledbcomm.CommandText = strSql
            Using Reader As OleDbDataReader = oledbcomm.ExecuteReader
                Dt.Load(Reader)
            End Using
            Return Dt
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' finyear and HoCode are passed to GEN_IP_PCCSLNO in that order, matching its two ? marks;
    ''' swapping the AddWithValue calls would swap the function's arguments.
    ''' </summary>
    Public Function GetSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim Sql As String = ""
        GetSlNo = ""
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            Sql = "Select GEN_IP_PCCSLNO(?,?) from dual"
            oledbcomm.Parameters.AddWithValue("?", If(finyear, ""))
            oledbcomm.Parameters.AddWithValue("?", If(HoCode, ""))
            oledbcomm.CommandText = Sql
            GetSlNo = oledbcomm.ExecuteScalar
            Return GetSlNo
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the header row of one petty cash entry for printing, looked up by its serial
    ''' pcc_slno.
    ''' </summary>
    Public Function PettyCashPrint(ByVal pccslno As String) As DataTable
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim Sql As String = ""
        Dim dta As New DataTable
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' decode maps type 'P' to Payment and 'R' to Receipt; any other type gives NULL in
            ' cashtype.
            Sql = " select decode(pcc_type,'P','Payment','R','Receipt') cashtype,ippettycash.PCC_SLNO, ippettycash.PCD_DATE, ippettycash.PC_NO,  "
            ' nvl turns a NULL amount into 0, so totamt is never NULL on the printout.
            Sql = Sql & " nvl(ippettycash.PCN_AMOUNT,0) totamt,ippettycash.pcc_desc, IPPETTYCASH.PCC_CANCEL   "
            Sql = Sql & "from ippettycash  "
            Sql = Sql & "where ippettycash.pcc_SLNO = ? "
            oledbcomm.Parameters.AddWithValue("?", If(pccslno, ""))
            oledbcomm.CommandText = Sql
            Using Reader As OleDbDataReader = oledbcomm.ExecuteReader
                dta.Load(Reader)
            End Using
            Return dta
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    Public Function PettyCashDetails(ByVal pccslno As String) As DataTable
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim strQuery As String = ""
        Dim dta As New DataTable
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' For editing, the type becomes a flag: 'P' gives '1', and every other value, NULL
            ' included, gives '0'.
            strQuery = " SELECT  decode(IPPETTYCASH.PCC_TYPE,'P','1','0') PCC_TYPE,IPPETTYCASH.DO_CODE ,IPPETTYCASH.PCN_AMOUNT , IPPETTYCASH.PCC_DESC , "
            ' The date comes back as text in day/month/year form, so callers receive a string
            ' rather than a date column.
            strQuery = strQuery & " IPPETTYCASH.PCC_SLNO, IPPETTYCASH.PCC_CANCEL , IPPETTYCASH.PC_NO , to_char(IPPETTYCASH.PCD_DATE,'dd/mm/YYYY') PCD_DATE ,DOCTOR.DOC_NAME , "
            ' currfield is a constant 0 column present on every returned row.
            strQuery = strQuery & "  IPPETTYCASH.US_CODE , IPPETTYCASH.CN_CODE  ,IPPETTYCASH.itc_mhcode ,0 currfield       "
            strQuery = strQuery & "   FROM IPPETTYCASH,doctor      "
            ' The Oracle (+) outer join keeps entries with no matching doctor; their DOC_NAME is
            ' NULL.
            strQuery = strQuery & "  WHERE IPPETTYCASH.DO_CODE =DOCTOR.DO_CODE(+)  and ( IPPETTYCASH.PCC_SLNO = ? )    "
            oledbcomm.Parameters.AddWithValue("?", If(pccslno, ""))
            oledbcomm.CommandText = strQuery
            Using Reader As OleDbDataReader = oledbcomm.ExecuteReader
                dta.Load(Reader)
            End Using
            Return dta
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts day-close records that already cover the serial pccslno, choosing between two closing
    ''' schemes by the head office's user-wise cash close setting; the count is returned as text,
    ''' "0" when nothing covers it.
    ''' </summary>
    Public Function GetOPdayclose(ByVal pccslno As String, ByVal counter As String, ByVal usCode As String, ByVal dBillDate As Date) As String
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim Sql As String = ""
        GetOPdayclose = ""
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' NVL turns an unset flag into 'N'; if no Multihospital row exists ExecuteScalar gives
            ' Nothing, which also falls to Case Else along with 'N'.
            Sql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            oledbcomm.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            oledbcomm.CommandText = Sql
            Select Case oledbcomm.ExecuteScalar
                Case "Y"
                    ' Clearing is required because the HoCode parameter from the flag query would
                    ' otherwise stay first and shift every ? that follows.
                    oledbcomm.Parameters.Clear()
                    Sql = "Select Count(*) From Cashclosemast, Cashclosedetl "
                    Sql = Sql & "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
                    Sql = Sql & "And Cashclosemast.Us_Code = ? "
                    oledbcomm.Parameters.AddWithValue("?", If(usCode, ""))
                    ' The bill date is embedded as a dd/MM/yyyy literal using the invariant
                    ' culture, so it matches the 'dd/mm/yyyy' mask whatever the server culture;
                    ' only close records on or after that date count.
                    Sql = Sql & "And Cashclosemast.Cmd_Date >= To_Date('" & dBillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
                    Sql = Sql & "And Cashclosedetl.Cdc_Transtype In ('Ippetycashpaid','IppetycashRecv') "
                    ' BETWEEN includes both ends, so with Cdc_From_Sl 10 and Cdc_To_Sl 20 a serial
                    ' of 20 is counted; parameters follow the order of the ? marks, usCode first,
                    ' then pccslno.
                    Sql = Sql & "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl) "
                    oledbcomm.Parameters.AddWithValue("?", If(pccslno, ""))
                Case Else
                    oledbcomm.Parameters.Clear()
                    ' Counter-wise scheme: an Ipdayclose row for the counter whose petty cash
                    ' range Dac_From_Petty to Dac_To_Petty includes pccslno; usCode and dBillDate
                    ' play no part on this path.
                    Sql = "Select Count(*) From Ipdayclose "
                    Sql = Sql & "Where ? Between "
                    ' pccslno is added before counter because its ? comes first in the text.
                    oledbcomm.Parameters.AddWithValue("?", If(pccslno, ""))
                    Sql = Sql & "Dac_From_Petty And Dac_To_Petty "
                    Sql = Sql & "And Cn_Code = ? "
                    oledbcomm.Parameters.AddWithValue("?", If(counter, ""))
            End Select
            oledbcomm.CommandText = Sql
            ' Count(*) always yields one row, so on success the result is a number converted to
            ' text, never Nothing.
            GetOPdayclose = oledbcomm.ExecuteScalar
            Return GetOPdayclose
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' sql is a condition fragment placed after "and" and directly before ORDER BY with no space in
    ''' between, so it must be non-empty and end with a space.
    ''' </summary>
    Public Function SearchPettyCash(ByVal sql As String) As DataTable
        Dim objTrace As New AppSettings
        Dim Oledbconnection As OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Oledbconnection = New OleDbConnection
        Dim strSql As String = ""
        Dim Dt As New DataTable
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            ' Type 'R' is shown with the spelling 'Reciept', and every other type, NULL included,
            ' as 'Payment'.
            strSql = "  SELECT IPPETTYCASH.PC_NO,to_char(IPPETTYCASH.PCD_DATE,'dd/mm/yyyy') PCD_DATE,IPPETTYCASH.PCC_SLNO,decode(IPPETTYCASH.PCC_TYPE,'R','Reciept','Payment' )PCC_TYPE,  "
            ' PCCANCEL is the text 'true' only when PCC_CANCEL is 'C' and 'false' otherwise; the
            ' raw PCC_CANCEL column is returned as well.
            strSql = strSql & "IPPETTYCASH.PCC_DESC,IPPETTYCASH.PCN_AMOUNT, IPPETTYCASH.PCC_CANCEL,IPPETTYCASH.US_CODE,decode(IPPETTYCASH.PCC_CANCEL,'C', 'true','false')PCCANCEL,  "
            strSql = strSql & " IPPETTYCASH.CN_CODE,initcap(users.usc_name)usc_name FROM IPPETTYCASH,users    "
            ' The inner join on users drops entries whose US_CODE has no users row.
            strSql = strSql & " WHERE IPPETTYCASH.us_code = users.us_code  and   "
            strSql = strSql & sql
            ' Newest dates come first; entries on the same day are ordered by voucher number
            ' ascending.
            strSql = strSql & "ORDER BY IPPETTYCASH.PCd_date desc ,IPPETTYCASH.PC_no asc   "
            oledbcomm.CommandText = strSql
            Using Reader As OleDbDataReader = oledbcomm.ExecuteReader
                Dt.Load(Reader)
            End Using
            Return Dt
        Catch ex As Exception
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function

End Class
