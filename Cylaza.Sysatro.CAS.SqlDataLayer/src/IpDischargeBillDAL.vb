' Reads inpatient discharge-billing data from an Oracle database over OLE DB: scalar values from
' the database functions FIND_DISCHIPNO, GEN_DIS_BILLNO, GEN_DISCHARGE_SLNO and FN_GETFINYEAR, the
' ipparam row of a hospital code, a few patient columns and an admission record. Every method
' follows one pattern: build a new connection from AppSettings.GetConnectionString, run one or two
' commands whose values are bound to positional ? markers, close the connection, and return a
' string or a DataTable loaded from a reader. The methods read no instance fields, so no state
' passes from one call to the next; each opens and disposes its own connection and command. On an
' exception a method writes a log entry through AppSettings.SaveTextToFile and returns Nothing, so
' callers must test for Nothing rather than catch.
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math

Partial Public Class IpDischargeBillDAL

    Dim sClinicalUser As String = ""
    Dim sPastryUser As String = ""

    ''' <summary>
    ''' Returns the scalar from FIND_DISCHIPNO for the given patient number. A Nothing ptno is bound
    ''' as an empty string rather than DBNull, so the function always receives a value; a database
    ''' or connection error yields Nothing.
    ''' </summary>
    Public Function GET_IPNO(ByVal ptno As String) As String

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqpr As String = ""
        Dim dmno As String
        Dim tmnop As String
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqpr = "select FIND_DISCHIPNO(?) from dual"
            cmd.CommandText = sqpr
            ' OleDbCommand binds parameters by position, not by name, so each "?" is matched to
            ' the AddWithValue calls in the order they are made; the If(x, "") form sends an empty
            ' string when the argument is Nothing.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' Appending "" before CStr turns a null scalar into an empty string, so a patient with
            ' no match yields "" instead of throwing; compare GET_DMNO, which applies CStr
            ' directly.
            tmnop = CStr(cmd.ExecuteScalar() & "")
            conn.Close()
            dmno = tmnop
            Return dmno
        Catch ex As Exception
            ' The log line holds the declaring class and method names, the exception message and
            ' the current request's raw URL; reading HttpContext.Current.Request assumes the call
            ' runs inside an HTTP request, otherwise this line itself throws and that exception
            ' leaves the method after Finally runs.
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing, not an empty string, is what signals failure to the caller.
            Return Nothing
        Finally
            ' Disposing here runs on both paths, which also closes a connection left open when an
            ' exception skipped conn.Close.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns GEN_DIS_BILLNO computed from the three arguments, passed in the order cacr, ptno,
    ''' mhcode; the database function's parameter order must match the three AddWithValue calls
    ''' below, since OLE DB binds by position.
    ''' </summary>
    Public Function GET_DMNO(ByVal cacr As String, ByVal ptno As String, ByVal mhcode As String) As String

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqpr As String = ""
        Dim dmno As String
        Dim tmnop As String
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqpr = "select  GEN_DIS_BILLNO(?,?,?) from dual"
            cmd.CommandText = sqpr
            cmd.Parameters.AddWithValue("?", If(cacr, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Unlike GET_IPNO, CStr is applied straight to the scalar: if the function returns SQL
            ' NULL, ExecuteScalar gives DBNull, CStr throws InvalidCastException, and the method
            ' logs and returns Nothing instead of an empty string.
            tmnop = CStr(cmd.ExecuteScalar())
            conn.Close()
            dmno = tmnop
            Return dmno
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls GEN_DISCHARGE_SLNO with the current calendar year and the hospital code and returns
    ''' the result as a string.
    ''' </summary>
    Public Function GET_DMCSLNO(ByVal mhcode As String) As String

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqpr As String = ""
        Dim cacr As String
        Dim dmcs As String
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The year comes from the web server's clock and is spliced into the SQL as a quoted
            ' four-digit literal, while only mhcode is bound; GET_FINYEAR instead uses the
            ' database's sysdate, so when the two clocks sit on different sides of a year change
            ' the two methods work from different years.
            sqpr = "select GEN_DISCHARGE_SLNO('" & DateTime.Now.Year.ToString() & "',?) from dual"
            cmd.CommandText = sqpr
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Same NULL rule as GET_DMNO: a NULL result ends in the Catch branch and Nothing.
            dmcs = CStr(cmd.ExecuteScalar())
            conn.Close()
            cacr = dmcs
            Return cacr
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns FN_GETFINYEAR evaluated at the database server's sysdate; nothing is bound, and the
    ''' date never comes from the application server.
    ''' </summary>
    Public Function GET_FINYEAR() As String

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqpr As String = ""
        Dim cacr As String
        Dim dmcs As String
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqpr = "select FN_GETFINYEAR(sysdate) from dual"
            cmd.CommandText = sqpr
            dmcs = CStr(cmd.ExecuteScalar())
            conn.Close()
            cacr = dmcs
            Return cacr
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the ipparam rows for a hospital code into a DataTable. Each code column is followed by
    ''' its description from procategory, and many flags are given defaults with NVL. An unknown
    ''' mhcode returns an empty table, not Nothing.
    ''' </summary>
    Public Function GET_IPPARAMDATA(ByVal mhcode As String) As DataTable

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sqpr As String = ""
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            ' Every description is a scalar subquery on procategory.PC_CODE: a code with no match
            ' yields a NULL description, and a PC_CODE present on two procategory rows makes
            ' Oracle raise a single-row subquery error, which sends the whole call to the Catch
            ' branch.
            sqpr = " SELECT ipc_vscode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_vscode = procategory.PC_CODE) "
            sqpr = sqpr & "          vscdesc, "
            sqpr = sqpr & "       ipc_chief, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_chief = procategory.PC_CODE) "
            sqpr = sqpr & "          chiefdesc, "
            sqpr = sqpr & "       ipc_1stasst, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_1stasst = procategory.PC_CODE) "
            sqpr = sqpr & "          fstasstdesc, "
            sqpr = sqpr & "       ipc_2ndasst, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_2ndasst = procategory.PC_CODE) "
            sqpr = sqpr & "          sndasstdesc, "
            sqpr = sqpr & "       ipc_3rdasst, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_3rdasst = procategory.PC_CODE) "
            sqpr = sqpr & "          trdasstdesc, "
            sqpr = sqpr & "       ipc_guest, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_guest = procategory.PC_CODE) "
            sqpr = sqpr & "          guestdesc, "
            sqpr = sqpr & "       ipc_anest, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_anest = procategory.PC_CODE) "
            sqpr = sqpr & "          anestdesc, "
            sqpr = sqpr & "       ipc_anest2, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_anest2 = procategory.PC_CODE) "
            sqpr = sqpr & "          anest2desc, "
            sqpr = sqpr & "       ipc_nucode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_nucode = procategory.PC_CODE) "
            sqpr = sqpr & "          nucodedesc, "
            sqpr = sqpr & "       ipc_medccode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_medccode = procategory.PC_CODE) "
            sqpr = sqpr & "          medcdesc, "
            sqpr = sqpr & "       ipc_pharmacy, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_pharmacy = procategory.PC_CODE) "
            sqpr = sqpr & "          pharmacydesc, "
            sqpr = sqpr & "       ipc_bill, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_bill = procategory.PC_CODE) "
            sqpr = sqpr & "          billdesc, "
            sqpr = sqpr & "       ipc_phcode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_phcode = procategory.PC_CODE) "
            sqpr = sqpr & "          phdesc, "
            sqpr = sqpr & "       ipc_blcode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_blcode = procategory.PC_CODE) "
            sqpr = sqpr & "          bldesc, "
            sqpr = sqpr & "       ipc_telephone, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_telephone = procategory.PC_CODE) "
            sqpr = sqpr & "          telephonedesc, "
            sqpr = sqpr & "       ipc_tlcode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_tlcode = procategory.PC_CODE) "
            sqpr = sqpr & "          tlcodedesc, "
            sqpr = sqpr & "       ipc_ther, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_ther = procategory.PC_CODE) "
            sqpr = sqpr & "          therdesc, "
            sqpr = sqpr & "       ipc_oper, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_oper = procategory.PC_CODE) "
            sqpr = sqpr & "          operdesc, "
            sqpr = sqpr & "       ipc_itemcode, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_itemcode = procategory.PC_CODE) "
            sqpr = sqpr & "          itemdesc, "
            ' IPN_FORWARD and IPN_BACKWARD come back without NVL, so they can be DBNull in the
            ' table.
            sqpr = sqpr & "       IPN_FORWARD, "
            sqpr = sqpr & "       IPN_BACKWARD, "
            sqpr = sqpr & "       ipc_preprbill, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_preprbill = procategory.PC_CODE) "
            sqpr = sqpr & "          preprbilldesc, "
            sqpr = sqpr & "       ipc_medicine, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_medicine = procategory.PC_CODE) "
            sqpr = sqpr & "          medicinedesc, "
            sqpr = sqpr & "       ipc_fixhead, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_fixhead = procategory.PC_CODE) "
            sqpr = sqpr & "          fixheaddesc, "
            ' Several NVL expressions here and below have no alias, so their DataTable column
            ' names are whatever the provider reports for the expression text; such columns are
            ' easiest reached by position, so inserting or moving a column in this list shifts
            ' every later ordinal.
            sqpr = sqpr & "       NVL (IPC_TMPADV, 'N'), "
            sqpr = sqpr & "       ipc_itemdetails, "
            ' A missing grace hour becomes 0 rather than DBNull, so a numeric conversion of this
            ' column does not fail on NULL.
            sqpr = sqpr & "       NVL (IPN_GRACEHOUR, 0), "
            sqpr = sqpr & "       NVL (ipc_canteen, 'N') ipc_canteen, "
            sqpr = sqpr & "       NVL (ipc_pastry, 'N') ipc_pastry, "
            sqpr = sqpr & "       (SELECT PCC_DESC "
            sqpr = sqpr & "          FROM procategory "
            sqpr = sqpr & "         WHERE ipparam.ipc_canteencode = procategory.PC_CODE) Canteendesc, "
            ' ipc_canteen is selected a second time without an alias, giving a second column with
            ' the same value as the aliased one above.
            sqpr = sqpr & "       NVL (ipc_canteen, 'N'), "
            sqpr = sqpr & "       ipc_canteencode, "
            ' Defaults differ per flag: ipc_docvisit_fee_in_bill, IPC_CASHTYPE, IPC_CREDITTYPE and
            ' IPC_COMPLITYPE default to 'Y', while IP_PASSREQ and IPC_DISPASSISSUEREQ default to
            ' 'N'.
            sqpr = sqpr & "       NVL (ipc_docvisit_fee_in_bill, 'Y'), "
            sqpr = sqpr & "       ipc_doc_vs_code, "
            sqpr = sqpr & "       ipn_billform, "
            sqpr = sqpr & "       NVL (IP_PASSREQ, 'N'), "
            sqpr = sqpr & "       NVL (IPC_CASHTYPE, 'Y'), "
            sqpr = sqpr & "       NVL (IPC_CREDITTYPE, 'Y'), "
            sqpr = sqpr & "       NVL (IPC_COMPLITYPE, 'Y'), "
            sqpr = sqpr & "       NVL (IPC_DISPASSISSUEREQ, 'N'), "
            ' IPN_NETDECROUND, IPN_CRDECROUND, Ipc_Billsep and Ipc_Rndtype have no NVL and may be
            ' DBNull, whereas Ipc_Round defaults to 0 and Ipc_Packagemode to 'O'.
            sqpr = sqpr & "       IPN_NETDECROUND,IPN_CRDECROUND, "
            sqpr = sqpr & " Nvl(Ipc_Multicreditdisbill,'N') Ipc_Multicreditdisbill,Ipc_Billsep,Nvl(Ipc_Alladvance,'N') Ipc_Alladvance,Ipc_Rndtype,Nvl(Ipc_Round,0) Ipc_Round, "
            sqpr = sqpr & "Nvl(Ipparam.Ipc_Taxwithslab,'N') Ipc_Taxwithslab,Nvl(Ipc_Splitdisbill,'N') Ipc_Splitdisbill,Nvl(Ipc_Showgrossinapprox,'N') Ipc_Showgrossinapprox, "
            sqpr = sqpr & "Nvl(Ipc_BlockEditAfterDayClose,'N') Ipc_BlockEditAfterDayClose,Nvl(Ipc_Packagemode,'O') Ipc_Packagemode "
            sqpr = sqpr & "  FROM ipparam "
            ' The single ? is the hospital code; if ipparam holds more than one row for it, all of
            ' them are returned.
            sqpr = sqpr & " WHERE MH_CODE = ? "
            cmd.CommandText = sqpr
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' DataTable.Load reads every row before the Using block closes the reader, so the
            ' table stays usable after the connection is closed and disposed.
            Using rdr1 As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr1)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception

            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the mlc column (NULL becomes 'N'), ptc_pttype and ptc_patient for one patient
    ''' number; an unknown number gives an empty table.
    ''' </summary>
    Public Function GET_PATIENTDATA(ByVal ptno As String) As DataTable

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sqpr As String = ""
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            sqpr = " select nvl ( ptc_mlc , 'N' ) mlc , ptc_pttype, ptc_patient from patient where pt_no = ?  "

            cmd.CommandText = sqpr
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Using rdr1 As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr1)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception

            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads one admission's ipadmiss row with lookups done by scalar subqueries. It runs two
    ''' statements on the same connection and command: first the OPC_PAYROLL flag for the session's
    ''' hospital code, which decides whether the second query includes the EmpName lookup, then the
    ''' admission query, whose five positional parameters mix the mhcode argument with the session's
    ''' hospital code.
    ''' </summary>
    Public Function GET_IPADMISDATA(ByVal ipno As String, ByVal mhcode As String) As DataTable

        Dim ap As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sqpr As String = ""
        Dim OPCPayroll As String = "N"
        Try
            conn.ConnectionString = ap.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            sqpr = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE= ?"

            cmd.CommandText = sqpr
            ' The hospital code for this lookup comes from the session key HoCode, not from the
            ' mhcode argument.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            ' If vw_opparam has no row for the code, ExecuteScalar returns Nothing, CStr keeps it
            ' Nothing, and the = "Y" test below is False, so the lookup is left out; NVL in the
            ' query already turns a NULL flag into 'N'.
            OPCPayroll = CStr(cmd.ExecuteScalar)
            ' The command is reused for the second query, so this parameter must be removed; left
            ' in place it would be bound to the first ? of the next statement and shift every
            ' later value by one.
            cmd.Parameters.Clear()

            sqpr = "SELECT sa_code, "
            sqpr = sqpr + "  (SELECT salutation.SAC_ALIAS "
            sqpr = sqpr + "  FROM salutation "
            sqpr = sqpr + "  WHERE salutation.sa_code=ipadmiss.sa_code "
            sqpr = sqpr + "  )salutn, "
            sqpr = sqpr + "  (SELECT patient.PTC_PATIENTIMAGENAME "
            sqpr = sqpr + "  FROM patient "
            sqpr = sqpr + "  WHERE patient.PT_NO=ipadmiss.PT_NO "
            sqpr = sqpr + "  )PtPhoto, "
            sqpr = sqpr + "  ptc_ptname, "
            sqpr = sqpr + "  ipd_date, "
            ' Doctor code and name are returned only if the admitting doctor has a doctor_multi
            ' row with DOC_STATUS 'Y' for the bound hospital code; otherwise both columns are NULL
            ' even when ipadmiss.do_code is set, and two such rows would raise a single-row
            ' subquery error.
            sqpr = sqpr + "  (SELECT doctor.do_code FROM doctor,doctor_multi WHERE doctor.do_code=ipadmiss.do_code "
            sqpr = sqpr + "  and doctor.do_code=doctor_multi.do_code "
            sqpr = sqpr + "  and doctor_multi.DOC_STATUS ='Y' "
            sqpr = sqpr + "    and doctor_multi.MH_CODE = ? "
            sqpr = sqpr + "  )do_code, "
            sqpr = sqpr + "  (SELECT doctor.doc_name FROM doctor,doctor_multi WHERE doctor.do_code=ipadmiss.do_code "
            sqpr = sqpr + "  and doctor.do_code=doctor_multi.do_code "
            sqpr = sqpr + "  and doctor_multi.DOC_STATUS ='Y' "
            sqpr = sqpr + "    and doctor_multi.MH_CODE = ? "
            sqpr = sqpr + "  )docname, "
            ' Nvl(Ipc_Currccode, Rc_Code) prefers the current room category over the admission
            ' one, and the description below uses the same expression, so code and description
            ' always refer to the same category.
            sqpr = sqpr + "  Nvl(Ipc_Currccode,Rc_Code) rc_code, "
            sqpr = sqpr + "  (SELECT roomcategory.RCC_DESC "
            sqpr = sqpr + "  FROM roomcategory "
            sqpr = sqpr + "  WHERE roomcategory.RC_CODE=Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code) "
            sqpr = sqpr + "  ) rmcatg, "
            sqpr = sqpr + "  rs_code, "
            sqpr = sqpr + "  ipd_disc, "
            sqpr = sqpr + "  bd_code, "
            sqpr = sqpr + "  (SELECT bed.BDC_NO FROM bed WHERE bed.bd_code=ipadmiss.bd_code "
            sqpr = sqpr + "  ) bedno, "
            sqpr = sqpr + "  dmc_slno, "
            ' ipd_disc appears twice in the select list, so every later column sits one position
            ' further on than the distinct columns suggest.
            sqpr = sqpr + "  ipd_disc, "
            sqpr = sqpr + "  ptc_loadd1, "
            sqpr = sqpr + "  ptc_loadd2, "
            sqpr = sqpr + "  ptc_loadd3, "
            sqpr = sqpr + "  ptc_loadd4, "
            sqpr = sqpr + "  ipd_part, "
            sqpr = sqpr + "  cu_code, "
            sqpr = sqpr + "  ptc_type, "
            sqpr = sqpr + "  INS_SLNO, "
            sqpr = sqpr + "  IPC_INSCLAIM, "
            sqpr = sqpr + "  ipc_empcode, "
            sqpr = sqpr + "  ip_curef, "
            sqpr = sqpr + "  ip_refdate, "
            sqpr = sqpr + "  ip_cardno, "
            sqpr = sqpr + "  IPC_DISBILLPROCESS_USCODE, "
            sqpr = sqpr + "  NVL (IPC_DISBILLPROS_USRTERMINAL, ' ') usrtrmnl, "
            sqpr = sqpr + "  NVL (IPC_DISBILLPROS_OSUSER, ' ') osuser, "
            sqpr = sqpr + "  ipc_inspprovalcode, "
            sqpr = sqpr + "  pk_code, "
            sqpr = sqpr + "  ipc_copayded_split, "
            sqpr = sqpr + "  IPC_ADMITTYPCODE, "
            sqpr = sqpr + "  (SELECT ADC_DESCRIPTION "
            sqpr = sqpr + "  FROM admissiontype "
            sqpr = sqpr + "  WHERE admissiontype.AD_CODE=ipadmiss.IPC_ADMITTYPCODE "
            sqpr = sqpr + "  ) admittype, "
            sqpr = sqpr + "  (SELECT ADC_TYPE "
            sqpr = sqpr + "  FROM admissiontype "
            sqpr = sqpr + "  WHERE admissiontype.AD_CODE=ipadmiss.IPC_ADMITTYPCODE "
            sqpr = sqpr + "  ) admittypecode, "
            sqpr = sqpr + "  NVL (IPC_INHOUSE, 'N') ipcinhouse, "
            ' The age text shows only the largest non-zero unit: a year age of 45 gives "45Y/", a
            ' year age of 0 with a month age of 3 gives "3M/", and both 0 falls back to the day
            ' age with "D/". The sex text is then appended, so the second case with PTC_SEX 'F'
            ' reads "3M/Female"; any code other than M, F or T prints as "Other".
            sqpr = sqpr + "  DECODE ( NVL (ipadmiss.PTN_YEARAGE, 0), 0, DECODE (NVL (ipadmiss.PTN_MONTHAGE, 0), 0, TO_CHAR (ipadmiss.PTN_DAYAGE) "
            sqpr = sqpr + "  || 'D/', TO_CHAR (ipadmiss.PTN_MONTHAGE) "
            sqpr = sqpr + "  || 'M/'), TO_CHAR (ipadmiss.PTN_YEARAGE) "
            sqpr = sqpr + "  || 'Y/') "
            sqpr = sqpr + "  || DECODE (ipadmiss.PTC_SEX, 'M','Male','F','Female','T','Transgender','O','Other','Other') age, "
            sqpr = sqpr + "  ipadmiss.PTC_SEX, "
            sqpr = sqpr + "  ipadmiss.PTN_YEARAGE, "
            sqpr = sqpr + "  ipadmiss.PTN_MONTHAGE, "
            sqpr = sqpr + "  ipadmiss.PTN_DAYAGE, "
            sqpr = sqpr + "  pt_code, "
            sqpr = sqpr + "  (select cuc_name from customer where customer.cu_code = ipadmiss.cu_code)customer, "
            sqpr = sqpr + "  (SELECT PTC_DESC FROM pattype WHERE pattype.pt_code=ipadmiss.pt_code "
            ' ipc_status defaults to 'N' under the alias ipc_staus, so code reading this column by
            ' name must use that spelling.
            sqpr = sqpr + "  ) patype,nvl(ipc_status,'N')ipc_staus,nvl(ipc_eccode_end,'') endtype,  "
            ' The end encounter description is returned only for an encountertype row with type
            ' 'E', module IP or BT and status 'Y', and is passed through initcap.
            sqpr = sqpr + "  (select initcap(encountertype.ecc_desc)ecc_desc from encountertype where encountertype.ec_code  =ipadmiss.ipc_eccode_end  "
            sqpr = sqpr + "  AND encountertype.ecc_type    = 'E'  "
            sqpr = sqpr + "  AND encountertype.ecc_module IN('IP','BT')  "
            sqpr = sqpr + "  AND encountertype.ecc_status  = 'Y')ecc_desc,NVL(IPADMISS.IPC_TAXREQ,'N') IPC_TAXREQ,IPC_CUSTAPPROVALNO,IPD_CUSTAPPROVALDT,sc_code,  "
            sqpr = sqpr + "  (select scc_desc from schememast where sc_code=ipadmiss.sc_code) scc_Desc,Nvl(Pkc_Status,'N') Pkc_Status,ipadmiss.PTC_MOBILE, "
            sqpr = sqpr + "(Select Pkc_Desc From Packagemaster Where Pk_Code = Ipadmiss.Pk_Code) Pkc_Desc,Ipc_Rtcode, "
            ' Rt_Code takes the rmall row for this admission whose release type is NULL or 'D' and
            ' whose occupier is 'P'; since Oracle treats '' as NULL, the Rm_Slno test amounts to
            ' Rm_Slno being non-null. More than one such row makes the subquery fail and the
            ' method return Nothing.
            sqpr = sqpr + "(Select Rmc_Rtcode From Rmall Where Rmall.Ip_No = Ipadmiss.Ip_No And (Rmall.Rmc_Relesetype Is Null Or Rmall.Rmc_Relesetype = 'D') And (Rmall.Rm_Slno <> '' Or Rmall.Rm_Slno Is Not Null) And Rmc_Occupby = 'P') Rt_Code,"
            sqpr = sqpr + "(Select Patient.Ptc_Empid From Patient Where Patient.Pt_No = Ipadmiss.Pt_No) Ptc_Empid,"

            ' With payroll on, EmpName is alias plus name from Payemploymast, matched on the
            ' trimmed employee id, and excludes rows with Eml_Active 'F' or a status of 'R'; a
            ' NULL status counts as 'S' and passes.
            If OPCPayroll = "Y" Then
                sqpr = sqpr + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast,Patient Where Trim(Employmast.Emc_Alias) = Trim(Patient.Ptc_Empid) "
                sqpr = sqpr + " And Patient.Pt_No = Ipadmiss.Pt_No And (Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R')) EmpName "
            Else
                ' Otherwise a constant column still named EmpName keeps the column set the same in
                ' both branches; Oracle treats '' as NULL, so its value is DBNull.
                sqpr = sqpr + "'' EmpName "
            End If

            sqpr = sqpr + " FROM ipadmiss  "
            ' When ipc_mhcode is NULL, NVL substitutes the same session code it is compared
            ' against, so an admission without a hospital code matches any session code.
            sqpr = sqpr + " WHERE ip_no = ? and nvl(ipc_mhcode,?) = ? "

            cmd.CommandText = sqpr
            ' The five values follow the ? markers in text order: mhcode for the two doctor
            ' subqueries, ipno for ip_no, then the session hoCode for both markers of the NVL
            ' test; the payroll branch adds no markers, so this order holds either way.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), ""))
            cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), ""))
            Using rdr1 As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr1)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

End Class
