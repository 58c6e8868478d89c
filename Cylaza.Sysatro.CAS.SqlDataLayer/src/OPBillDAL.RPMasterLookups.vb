' Reads lookup lists and patient records for outpatient billing from the database through OLE DB,
' each call opening its own connection. Every method follows the same path: it builds a query,
' binds any values to positional "?" marks, loads the rows into a DataTable, logs any exception
' and returns Nothing. The list readers take an extra Sql fragment that is pasted into the query
' after the built-in filters. Callers must therefore supply valid SQL text and handle a Nothing
' result. No state is shared between calls, and the methods can be called in any order.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.IO
Imports System.Web
Imports System.Reflection
Imports System.DateTime

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns the active patient types, sorted by description. Sql is appended after the status
    ''' filter, so it must start with a connector such as " AND ", or be empty.
    ''' </summary>
    Public Function GetRPPattype(ByVal Sql As String) As DataTable
        ' AppSettings supplies the connection string and also writes the error log in the Catch
        ' block.
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            Sqlstr = " SELECT  PATTYPE.PTC_DESC ,PATTYPE.PT_CODE ,PATTYPE.PTC_ALIAS,pattype.ptc_type,pattype.ptc_feetype,pattype.ptc_addregfee  "

            ' The trailing spaces separate this filter from whatever Sql adds.
            Sqlstr = Sqlstr + "     FROM PATTYPE  WHERE ( PATTYPE.PTC_STATUS = 'Y' )     "


            Sqlstr = Sqlstr + Sql

            ' This text has no leading space, so a non-empty Sql has to end with a space to keep
            ' it apart from ORDER BY.
            Sqlstr = Sqlstr + "ORDER BY PATTYPE.PTC_DESC ASC  "
            Cmd.CommandText = Sqlstr
            ' Load drains the reader before the Using block closes it, so the returned table stays
            ' usable after the connection is disposed.
            Dim sqldr As OleDb.OleDbDataReader = Cmd.ExecuteReader
            Using sqldr
                oDs.Load(sqldr)
            End Using
            Return oDs
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this Catch block expects to run
            ' inside a web request. The caller sees only Nothing, not the exception.
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs on both the success and the failure path, so the connection
            ' is released even after the early Return.
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the active discount authorities, sorted by description. Sql is inserted between the
    ''' status filter and ORDER BY.
    ''' </summary>
    Public Function GetRPDiscountAuthority(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = " SELECT DISCOUNTAUTHORITY.DA_CODE,DISCOUNTAUTHORITY.DAC_DESC,DISCOUNTAUTHORITY.DAC_ALIAS  FROM DISCOUNTAUTHORITY"
            Sqlstr = Sqlstr + " WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y'      "
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + " ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC   "
            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                ' Returning inside Using still closes the reader, and the Finally block then
                ' disposes the command and the connection.
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Returns the active visa types as code and description, sorted by description. Sql must begin
    ''' with a connector because it follows the status filter directly.
    ''' </summary>
    Public Function GetVisaStat(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = "Select vt_code,vtc_desc "
            Sqlstr = Sqlstr + "From visatypes  "
            Sqlstr = Sqlstr + "Where vtc_status = 'Y' "
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + " Order By vtc_desc Asc "

            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the countries marked active that have a non-null name, sorted by name.
    ''' </summary>
    Public Function GetCOR(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = "Select nc_code,NCC_COUNTRY "
            ' NVL maps a null active flag to 'N', so countries with no flag are left out.
            Sqlstr = Sqlstr + "From nationality Where NVL(NCC_ACTIVE,'N')  = 'Y'  "
            Sqlstr = Sqlstr + "And ncc_country Is Not Null "
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + " Order By NCC_COUNTRY Asc   "

            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns encounter types of kind 'T' for the OP module, including the ER column.
    ''' </summary>
    Public Function GetEnctrtype(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = "Select EC_CODE,ECC_DESC,ECC_ER "
            Sqlstr = Sqlstr + "From encountertype Where ecc_type = 'T'  "
            ' NVL here defaults a null status to 'Y', so rows with no status are included.
            ' GetEnctrStrtType instead compares the status directly and leaves those rows out.
            Sqlstr = Sqlstr + "and ecc_module in('OP') and NVL(ecc_status,'Y') = 'Y'  "
            Sqlstr = Sqlstr + Sql

            ' There is no ORDER BY, so the row order is whatever the database returns unless Sql
            ' supplies one.
            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns encounter types of kind 'S' for the OP module, sorted by description.
    ''' </summary>
    Public Function GetEnctrStrtType(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = "Select ec_code,ecc_desc,ECC_ER "
            Sqlstr = Sqlstr + "From encountertype Where ecc_type = 'S'  "
            Sqlstr = Sqlstr + "and ecc_module in('OP') and ecc_status = 'Y' "
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + " Order By ecc_desc Asc "
            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active discount categories, sorted by description, with Sql inserted before
    ''' ORDER BY.
    ''' </summary>
    Public Function GetRPDiscountCategory(ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sqlstr = " SELECT DISCOUNTCATEGORY.DC_CODE, DISCOUNTCATEGORY.DCC_DESC, DISCOUNTCATEGORY.DCC_ALIAS     FROM DISCOUNTCATEGORY  "
            Sqlstr = Sqlstr + " WHERE DISCOUNTCATEGORY.DCC_STATUS = 'Y'  "
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + " ORDER BY DISCOUNTCATEGORY.DCC_DESC ASC "

            Cmd.CommandText = Sqlstr
            Dim ODdR As OleDbDataReader = Cmd.ExecuteReader()
            Using (ODdR)
                oDs.Load(ODdR)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the insurance serial and scheme for a patient's visits on one calendar day. A visit
    ''' serial can optionally narrow the result to a single visit.
    ''' </summary>
    Public Function GetRPInsslno(ByVal visitdate As Date, ByVal ptno As String, ByVal mhcode As String, Optional ByVal vscSlno As String = "") As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            Sqlstr = " select INS_SLNO , VISITKEY.SC_CODE,schememast.scc_desc from VISITKEY ,schememast "
            ' The visit date is written in invariant dd/MM/yyyy form so that Oracle's to_date mask
            ' matches it whatever the server culture is. The range runs from midnight to 23:59:59
            ' of that day, so any time of day is matched.
            Sqlstr = Sqlstr + "where schememast.sc_code= VISITKEY.SC_CODE and VISITKEY.VSD_DATE Between to_date( '" + visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
            Sqlstr = Sqlstr + " And To_Date('" + visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss') and VISITKEY.pt_no =? and vsc_mhcode =?  "
            ' OLE DB binds these by position. ptno fills the first "?" and mhcode the second, and
            ' a Nothing value is bound as an empty string.
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The third "?" and its parameter are added together, so the text and the bindings
            ' stay in step when vscSlno is empty and the filter is skipped.
            If vscSlno <> "" Then
                Sqlstr = Sqlstr + " And Vsc_Slno = ?"
                Cmd.Parameters.AddWithValue("?", vscSlno)
            End If
            Cmd.CommandText = Sqlstr
            Using drReader As OleDbDataReader = Cmd.ExecuteReader()

                oDs.Load(drReader)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active procedures of a hospital and unit, together with the scheme pricing,
    ''' discount and co-pay data for the given scheme code where it exists.
    ''' </summary>
    Public Function GetRPProcedure(ByVal sccode As String, ByVal mhcode As String, ByVal oucode As String, ByVal Sql As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' The decode uses the scheme's own description when SCHEMEDETL has one and falls back
            ' to the procedure description otherwise. A null description reads as '0' and takes
            ' the fallback.
            Sqlstr = " SELECT VW_PRODESCRIPTION.PD_CODE PD_CODE,decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC)PDC_DESC,VW_PRODESCRIPTION.CPT_CODE,   "
            Sqlstr = Sqlstr + "NVL(Scn_Oprate,0) Scn_Oprate,NVL(Scn_Discountper,0) Scn_Discountper,NVL(Scn_Copayper,0) Scn_Copayper,NVL(Schemeop.Sc_Status,'N') Sc_Status,NVL(Schemeop.Scc_Dacode,' ') Scc_Dacode,NVL(Schemeop.Scc_Dccode,' ') Scc_Dccode,NVL(Discountauthority.Dac_Desc,'')Dac_Desc,NVL(Discountcategory.Dcc_Desc,'')Dcc_Desc,procategory.pc_code, "
            ' The insured column is 'Y' only when the outer join finds a SCHEMEOP row for the
            ' procedure; otherwise the NVL leaves 'N'.
            Sqlstr = Sqlstr + "VW_PRODESCRIPTION.PDC_ALIAS,VW_PRODESCRIPTION.PDN_RATE PDN_RATE, PROCATEGORY.BL_CODE ,PROGROUP.PG_CODE,decode(nvl(SCHEMEOP.PD_CODE,'N'),'N','N','Y')insured, "
            Sqlstr = Sqlstr + "nvl(SC_APPROVALREQ,'N') SC_APPROVALREQ,Nvl(PDC_RATEDIT,'N') PDC_RATEDIT,Nvl(Pdc_Dedcons,'N') Pdc_Dedcons,NVL(VW_PRODESCRIPTION.PDC_ALLOWZERORATE,'N')PDC_ALLOWZERORATE FROM VW_PRODESCRIPTION ,procategory,progroup,SCHEMEDETL,SCHEMEOP,Discountauthority,Discountcategory  WHERE procategory.pc_code =progroup.pc_code  "
            ' The (+) marks make the scheme tables outer joins, so procedures with no scheme row
            ' still appear, with rate, discount and co-pay shown as 0.
            Sqlstr = Sqlstr + "and progroup.pg_code =VW_PRODESCRIPTION.pg_code  and VW_PRODESCRIPTION.PDC_STATUS = 'Y' and  SCHEMEDETl.PD_CODE(+)= VW_PRODESCRIPTION.PD_CODE   "
            Sqlstr = Sqlstr + "and SCHEMEDETl.SC_CODE(+) = ? and SCHEMEOP.PD_CODE(+)=VW_PRODESCRIPTION.PD_CODE and SCHEMEOP.SC_CODE (+)=?   "
            Sqlstr = Sqlstr + "and VW_PRODESCRIPTION.mh_code = ? AND SCHEMEOP.SCC_MHCODE(+) = ?  and VW_prodescription.ou_code =  ? "
            ' These five bindings follow the order of the "?" marks in the two lines above: the
            ' scheme code twice, the hospital code twice, then the unit code. Reordering the text
            ' means reordering these calls as well.
            Cmd.Parameters.AddWithValue("?", If(sccode, ""))
            Cmd.Parameters.AddWithValue("?", If(sccode, ""))
            Cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Cmd.Parameters.AddWithValue("?", If(oucode, ""))
            ' The discount authority and category joins are also outer joins, so a blank code from
            ' NVL still keeps the row.
            Sqlstr = Sqlstr + "AND Schemeop.Scc_Dacode=Discountauthority.Da_Code(+) AND Schemeop.Scc_Dccode=Discountcategory.Dc_Code(+) "
            ' Sql is added after the parameters are bound. Any "?" it contained would have no
            ' value bound to it.
            Sqlstr = Sqlstr + Sql
            Sqlstr = Sqlstr + "ORDER BY decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC) ASC "


            Cmd.CommandText = Sqlstr
            Using drReader As OleDbDataReader = Cmd.ExecuteReader()

                oDs.Load(drReader)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the header details of one patient. An employee name column is added only when the
    ''' outpatient parameters enable payroll.
    ''' </summary>
    Public Function GetRPPatient(ByVal ptno As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Dim empSts As String = "N"
        Dim sqlquery As String
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' The first query reads the payroll flag for the hospital code held in the web
            ' session. It therefore needs HttpContext.Current.Session to be available.
            sqlquery = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            Cmd.CommandText = sqlquery
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' If no parameter row exists, ExecuteScalar gives Nothing, empSts is then not "Y", and
            ' EmpName comes back empty.
            empSts = Cmd.ExecuteScalar()

            Sqlstr = " SELECT ptc_ptname, "
            Sqlstr = Sqlstr + "       ptc_patient, "
            Sqlstr = Sqlstr + "       patient.pt_code, "
            Sqlstr = Sqlstr + "       PATTYPE.PTC_DESC, "
            Sqlstr = Sqlstr + "       PATIENT.cu_code, "
            Sqlstr = Sqlstr + "       CUSTOMER.CUC_NAME, "
            Sqlstr = Sqlstr + "       patient.sa_code, "
            Sqlstr = Sqlstr + "       SALUTATION.SAC_DESC, "
            Sqlstr = Sqlstr + "       ptc_ladocode docode, "
            Sqlstr = Sqlstr + "       PATIENT.ptc_type, "
            ' These NVL columns have no alias, so callers see the column names exactly as the
            ' database reports the expressions.
            Sqlstr = Sqlstr + "       NVL (ptc_inhouse, 'N'), "
            Sqlstr = Sqlstr + "       or_code, "
            Sqlstr = Sqlstr + "       NVL (ptc_mlc, 'N'), "
            ' Uses the credit-limit patient number when one is set, and otherwise the patient's
            ' own number.
            Sqlstr = Sqlstr + "       NVL (PTC_CRLIMITPTNO, pt_no), "

            Sqlstr = Sqlstr + "       DOCTOR.DOC_NAME,"
            Sqlstr = Sqlstr + "       PTC_EMPID EmployeeID,"

            If empSts = "Y" Then
                ' The subquery must find at most one matching employee. It skips rows flagged 'F'
                ' in Eml_Active and rows whose status is 'R', and a null status counts as 'S'.
                Sqlstr = Sqlstr + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid) "
                Sqlstr = Sqlstr + "And Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R') EmpName "
            Else
                ' The column is still returned when payroll is off, so callers can always read
                ' EmpName.
                Sqlstr = Sqlstr + "'' EmpName "
            End If

            Sqlstr = Sqlstr + "  FROM patient, "
            Sqlstr = Sqlstr + "       salutation, "
            Sqlstr = Sqlstr + "       pattype, "
            Sqlstr = Sqlstr + "       customer, "
            Sqlstr = Sqlstr + "       doctor "
            ' The outer joins keep the patient row even when the doctor, salutation, type or
            ' customer code has no match.
            Sqlstr = Sqlstr + " WHERE     DOCTOR.DO_CODE(+) = patient.ptc_ladocode "
            Sqlstr = Sqlstr + "       AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE "
            Sqlstr = Sqlstr + "       AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
            Sqlstr = Sqlstr + "       AND CUSTOMER.CU_CODE(+) = PATIENT.CU_CODE "
            Sqlstr = Sqlstr + "       AND pt_no = ? "

            ' The command is reused from the payroll lookup, so clearing drops the hospital-code
            ' binding before the single patient-number "?" is bound.
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))
            Cmd.CommandText = Sqlstr
            Using drReader As OleDbDataReader = Cmd.ExecuteReader()
                oDs.Load(drReader)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the block entries for a patient. Each entry has a message made of the block text and
    ''' the user name, and a stop flag.
    ''' </summary>
    Public Function GetRPBlockPatient(ByVal ptno As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim oDs As New DataTable
        Try
            Con.ConnectionString = objAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' Line feeds in the block text become <br /> tags for HTML display. The users join is
            ' an inner join, so a block whose user code has no user row is not returned.
            Sqlstr = " select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name msg , ptc_stop from blockpatient , users where users.us_code =blockpatient.us_code and pt_no =?  "
            Cmd.Parameters.AddWithValue("?", If(ptno, ""))

            Cmd.CommandText = Sqlstr
            Using drReader As OleDbDataReader = Cmd.ExecuteReader()

                oDs.Load(drReader)
                Return oDs
            End Using
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function


End Class
