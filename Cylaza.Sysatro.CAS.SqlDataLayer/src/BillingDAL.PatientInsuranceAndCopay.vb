' Reads billing lookup data from an Oracle-dialect database over OleDb: required screen fields, a
' patient's visit insurance, the latest admission number, patient header details, open bill refund
' requests, scheme copay settings and room-category rates. Each function opens its own connection
' from AppSettings.GetConnectionString, builds SQL with positional "?" placeholders, loads a
' DataTable or scalar, and disposes the command and connection in Finally. OleDb binds "?" by
' position, so every function adds its values in the order the placeholders appear in the text.
' Failures are logged through SaveTextToFile; GetMandatoryFieldList rethrows, while the others
' return Nothing, so callers must tell Nothing (failure) apart from an empty table (no rows).
' Several queries read Session("HoCode") and the log reads Request.RawUrl, so they need a current
' web request.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.Utility

Partial Public Class BillingDAL


    ''' <summary>
    ''' Returns the Mdc_Field, Fielddesc and MDC_SCREEN rows for module 'BL' on the given screen and
    ''' the session's HoCode. It is the only function here that does not swallow errors: after
    ''' logging, the failure is rethrown with the original exception as InnerException.
    ''' </summary>
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim oConn As OleDbConnection
        Dim objDT As DataTable
        Dim oCmd As OleDbCommand

        Dim strSQL As String = ""
        oConn = New OleDbConnection
        oCmd = New OleDbCommand
        objDT = New DataTable


        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString

            oConn.Open()

            oCmd.Connection = oConn

            ' Nvl(Mdc_Req,'N') = 'Y' treats a NULL flag like 'N', so only rows explicitly marked
            ' 'Y' come back; Initcap changes only the casing of the description.
            strSQL = "Select Mdc_Field,Initcap(Mdc_Fielddesc) Fielddesc,MDC_SCREEN From Mandatoryfields Where Nvl(Mdc_Req,'N') = 'Y' And Mdc_Module = 'BL' And MDC_SCREEN = ? And  MDC_MHCODE= ? "

            oCmd.CommandText = strSQL
            ' Appending "" turns a Nothing screen into an empty string, so a value is always
            ' bound; screen must be added before HoCode to match the placeholder order.
            oCmd.Parameters.AddWithValue("?", screen & "")
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

            ' DataTable.Load takes column names from the reader, so aliases such as Fielddesc
            ' become the names callers index by.
            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDT.Load(objReader)
            End Using
            oConn.Close()
            Return objDT

        Catch ex As Exception
            ' The log line is built from the declaring type and method names via reflection,
            ' ex.Message and the request's RawUrl.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()


        End Try


    End Function

    ''' <summary>
    ''' Lists insurance rows attached to a patient's visits on or before the bill date for one
    ''' hospital code, joining VISITKEY to SCHEMEMAST and PATINSURANCE. The optional sccode and
    ''' insslno narrow the result to one scheme or one insurance serial.
    ''' </summary>
    Public Function BL_InsuranceDetails(ByVal ptno As String, ByVal billdate As String, ByVal mhcode As String, Optional ByVal sccode As String = "", Optional ByVal insslno As String = "") As DataTable
        Dim objDt As New DataTable
        Dim sSql As String = ""


        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDbfunction As New ClassDbFunctions

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            Dim dtString As New DateTime
            ' billdate is passed to ConvertToDate with the dd/MM/yyyy pattern, and dtString is
            ' what the date cutoff below is rendered from.
            oDbfunction.ConvertToDate(billdate, dtString, "dd/MM/yyyy")


            ' Only INS_SLNO, SC_CODE and scc_desc have plain column names; the copay and deduction
            ' expressions carry no alias, so their DataTable column names are the
            ' provider-generated expression text.
            sSql = " select VISITKEY.INS_SLNO , VISITKEY.SC_CODE,scc_desc , "
            sSql &= "OP_COPAYMENTPER , nvl ( Op_COPERBASEDON , 'N' ) ,  "
            sSql &= "nvl ( OPN_PRODEDUCTPER , 0 ) , nvl ( OPN_PRODEDUCTAMT , 0 ) "
            sSql = sSql + " from VISITKEY,schememast ,patinsurance "
            sSql = sSql + " where SCHEMEMAST.SC_CODE =VISITKEY.SC_CODE   "
            sSql = sSql + " and PATINSURANCE.INS_SLNO =VISITKEY.INS_SLNO   "

            ' The optional filters come before the ptno and mhcode placeholders, and their values
            ' are added in the same If order below, so positions stay aligned; with only insslno
            ' given, the bound list is insslno, ptno, mhcode.
            If sccode <> "" Then
                sSql = sSql & "AND VISITKEY.SC_CODE= ? "
            End If
            If insslno <> "" Then
                sSql = sSql & "AND VISITKEY.ins_slno= ? "
            End If


            ' The cutoff is written into the SQL as a literal rather than a placeholder, so it
            ' does not shift parameter positions. InvariantCulture keeps the dd/MM/yyyy text
            ' stable, and the 23:59:59 suffix includes visits at any time on the bill date itself.
            sSql = sSql & " and VISITKEY.VSD_DATE <= TO_DATE('" & dtString.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')    "


            ' Only rows whose scheme has scc_status 'Y' are returned.
            sSql = sSql & " and VISITKEY.pt_no = ? and vsc_mhcode = ? and scc_status ='Y'  "

            oCmd.CommandText = sSql
            If sccode <> "" Then
                oCmd.Parameters.AddWithValue("?", sccode & "")
            End If
            If insslno <> "" Then
                oCmd.Parameters.AddWithValue("?", insslno & "")
            End If
            ' ptno and mhcode are always the last two values, matching the last two placeholders.
            oCmd.Parameters.AddWithValue("?", ptno & "")
            oCmd.Parameters.AddWithValue("?", mhcode & "")


            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDt.Load(objReader)
            End Using
            oConn.Close()
            Return objDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing here, instead of rethrowing, is what lets callers tell a failed
            ' query apart from a patient with no matching rows.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    '' call procedure and find the recent admission


    Public Function BL_FindIpNo(ByVal ptno As String) As String
        ' Calls the database function FIND_ADMIT_IPNO with ptno and the session HoCode and returns
        ' its single result as a string.
        Dim objDt As String = ""
        Dim sSql As String = ""
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDbfunction As New ClassDbFunctions

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn


            ' DUAL has one row, so this select yields exactly one value.
            sSql = " select FIND_ADMIT_IPNO( ? , ? ) from dual "

            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", ptno & "")
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            ' ExecuteScalar may return Nothing or DBNull; concatenating "" turns both into "", so
            ' "" means no admission was found and Nothing means an exception was logged.
            objDt = oCmd.ExecuteScalar & ""
            Return objDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds patient header data in one of two query shapes. With no ipno it returns the patient
    ''' joined to every VISITKEY row. With an ipno it returns the single admission with its scheme,
    ''' room, bed and copay fields.
    ''' </summary>
    Public Function BL_PatientinfoBilling(ByVal ptno As String, ByVal billdate As DateTime, Optional ByVal ipno As String = "") As DataTable
        Dim objDt As New DataTable
        Dim sSql As String = ""
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDbfunction As New ClassDbFunctions

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Both branches alias the visit or admission date as VSD_DATE (dd/mm/yyyy text) and
            ' the doctor as DO_CODE, so callers can read the same names whichever branch ran.
            If ipno = "" Then


                sSql = " SELECT patient.ptc_ptname, "
                sSql &= "       patient.pt_code, "
                sSql &= "       patient.cu_code, "
                sSql &= "       patient.sa_code, "
                sSql &= "       patient.ptc_loadd1, "
                sSql &= "       patient.ptc_loadd2, "
                sSql &= "       patient.ptc_mobile, "
                sSql &= "       patient.ptn_yearage, "
                sSql &= "       patient.ptn_monthage, "
                sSql &= "       patient.ptn_dayage, "
                sSql &= "       patient.ptc_sex, "
                sSql &= "       patient.ptc_ladocode, "
                sSql &= "       patient.ptn_deposit, "
                sSql &= "       patient.ptc_nationality, "
                sSql &= "       patient.or_code,PATIENT.ptc_ladocode, "
                sSql &= "       patient.PTC_TYPE, "
                sSql &= "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                sSql &= "       visitkey.SC_CODE,visitkey.vsc_pkcode,visitkey.ins_slno, "
                sSql &= "       salutation.SAC_ALIAS, "
                sSql &= "       pattype.PTC_DESC, "
                sSql &= "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,PATIENT.ptc_ladocode DO_CODE,to_char(visitkey.VSD_DATE,'dd/mm/yyyy')VSD_DATE "
                sSql &= "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,visitkey "
                ' SALUTATION is inner-joined in both branches, so a patient whose SA_CODE has no
                ' salutation row returns no rows at all.
                sSql &= " WHERE SALUTATION.SA_CODE =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE "
                ' visitkey.PT_NO(+) keeps the patient even with no visits; in that case the single
                ' row has NULL visit columns.
                sSql &= "  and SCHEMEMAST.SC_CODE(+) =visitkey.SC_CODE  and PATTYPE.PTC_STATUS ='Y' and visitkey.PT_NO(+)=PATIENT.pt_no "
                sSql &= "  AND  DOCTOR.DO_CODE (+)=PATIENT.ptc_ladocode  and patient.PT_NO = ? "
                ' Newest visit first, so row 0 holds the latest visit's scheme, package and
                ' insurance serial.
                sSql &= " order by visitkey.VSD_DATE desc"
                ' Each branch has exactly one placeholder, so its value is added inside the
                ' branch; OleDb binds values at execution, so setting CommandText afterwards is
                ' fine.
                oCmd.Parameters.AddWithValue("?", ptno & "")

            Else
                ' The literal 'IP' patientType column exists only in this branch, so callers can
                ' test for it to know an admission row was returned.
                sSql = " SELECT       patient.ptc_ptname,'IP' patientType, "
                sSql &= "       patient.pt_code, "
                sSql &= "       patient.cu_code, "
                sSql &= "       patient.sa_code, "
                sSql &= "       patient.ptc_loadd1, "
                sSql &= "       patient.ptc_loadd2, "
                sSql &= "       patient.ptc_mobile, "
                sSql &= "       patient.ptn_yearage, "
                sSql &= "       patient.ptn_monthage, "
                sSql &= "       patient.ptn_dayage, "
                sSql &= "       patient.ptc_sex, "
                sSql &= "       patient.ptc_ladocode, "
                sSql &= "       patient.ptn_deposit, "
                sSql &= "       patient.ptc_nationality, "
                sSql &= "       patient.or_code,PATIENT.ptc_ladocode, "
                sSql &= "       patient.PTC_TYPE, "
                sSql &= "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                sSql &= "       ipadmiss.SC_CODE,ipadmiss.PK_CODE, ipadmiss.ins_slno,ipadmiss.rc_code, ipadmiss.bd_code, "
                sSql &= "       salutation.SAC_ALIAS, "
                sSql &= "       pattype.PTC_DESC, "
                sSql &= "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,ipadmiss.DO_CODE DO_CODE,patient.rpc_slno, "
                ' Copay basis and percentage come from PATINSURANCE through an outer join, so they
                ' are NULL when the admission has no matching insurance serial.
                sSql &= "       nvl(PATINSURANCE.IP_COPERBASEDON,'') COPAY_BASEDON, nvl(IP_COPAYMENTPER,'') COPAYMENTPER, to_char(ipadmiss.IPD_DATE,'dd/mm/yyyy') VSD_DATE "
                sSql &= "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,ipadmiss,PATINSURANCE "
                sSql &= " WHERE SALUTATION.SA_CODE =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE "
                sSql &= "  and SCHEMEMAST.SC_CODE(+) =ipadmiss.SC_CODE  and PATTYPE.PTC_STATUS ='Y' AND patient.PT_NO= ipadmiss.PT_NO"
                sSql &= "  AND  DOCTOR.DO_CODE (+)=ipadmiss.DO_CODE  and ipadmiss.INS_SLNO=PATINSURANCE.INS_SLNO(+) and IPADMISS.IP_NO  = ?  "
                oCmd.Parameters.AddWithValue("?", ipno & "")

            End If

            oCmd.CommandText = sSql

            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDt.Load(objReader)
            End Using
            oConn.Close()
            Return objDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns refund requests of type 'BIL' for one outlet that are neither cancelled nor closed,
    ''' newest RFD_DATE first.
    ''' </summary>
    Public Function GetPendingBillRefund(ByVal OutletCode As String, ByVal filter As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim objDT As DataTable
        Dim strSQL As String = ""
        oConn = New OleDbConnection
        objDT = New DataTable
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn


            strSQL = " SELECT REFUNDREQMAST.OU_CODE , "
            strSQL &= "  REFUNDREQMAST.RRC_SLNO, "
            strSQL &= "  TO_CHAR( REFUNDREQMAST.RFD_DATE , 'dd/MM/yyyy') RFD_DATE, "
            strSQL &= "  REFUNDREQMAST.PT_NO, "
            strSQL &= "  REFUNDREQMAST.IP_NO , "
            strSQL &= "  REFUNDREQMAST.US_CODE, "
            strSQL &= "  REFUNDREQMAST.RFC_REMARKS, "
            strSQL &= "  salutation.SAC_ALIAS "
            strSQL &= "  || ' ' "
            ' When the outer-joined patient row is missing or unnamed, the bill's PTC_NAME is used
            ' instead; if SAC_ALIAS is NULL too, the || concatenation yields the name with a
            ' leading space.
            strSQL &= "  ||nvl(PATIENT.PTC_PTNAME,BILLMAST.PTC_NAME) PTC_PTNAME, "
            strSQL &= "  REFUNDREQMAST.RFC_CANCEL, "
            strSQL &= "  REFUNDREQMAST.RFC_CLOSE, "
            strSQL &= "  REFUNDREQMAST.RFC_TYPE, "
            strSQL &= "  initcap(outlet.OUC_DESC) OUC_DESC, "
            strSQL &= "   patient.PTC_PATIENTIMAGENAME as PtPhoto, "
            strSQL &= "   BILLMAST.BM_NO  , BILLMAST.BMD_DATE ,  "
            strSQL &= "   REFUNDREQMAST.RFC_REFPAYMODE  ,  BILLMAST.BMC_CACR , INITCAP(USERS.USC_NAME) USC_NAME ,REFUNDREQMAST.MH_CODE "
            strSQL &= "FROM REFUNDREQMAST , BILLMAST , "
            strSQL &= "  SALUTATION, "
            strSQL &= "  PATIENT, "
            strSQL &= "  OUTLET, "
            strSQL &= "  IPADMISS , USERS "
            ' NVL makes a NULL cancel or close flag count as 'N', so such requests are still
            ' listed as pending.
            strSQL &= "WHERE NVL( REFUNDREQMAST.RFC_CANCEL , 'N' ) <> 'Y' "
            strSQL &= "AND NVL( REFUNDREQMAST.RFC_CLOSE , 'N')     <> 'Y' "
            strSQL &= "AND REFUNDREQMAST.RRC_SLNO                  IS NOT NULL "
            strSQL &= "AND REFUNDREQMAST.ip_NO                      =ipadmiss.ip_no(+) "
            strSQL &= "AND REFUNDREQMAST.pt_no                      =patient.pt_no(+) "
            strSQL &= "AND REFUNDREQMAST.ou_code                    =outlet.ou_code(+) "
            strSQL &= "AND patient.sa_code                          =salutation.sa_code(+) "

            ' This is the only placeholder in the query, so OutletCode is the only value bound.
            strSQL = strSQL & " and OUTLET.OU_CODE = ? "
            oCmd.Parameters.AddWithValue("?", OutletCode & "")

            ' Links each request to its bill through RFC_MODULESLNO = BMC_SLNO.
            strSQL = strSQL & " AND REFUNDREQMAST.RFC_MODULESLNO(+) =  BILLMAST.BMC_SLNO "

            strSQL = strSQL & " AND REFUNDREQMAST.RFC_TYPE = 'BIL'   "

            ' USERS is inner-joined, so a request whose US_CODE has no USERS row is not listed.
            strSQL = strSQL & " AND REFUNDREQMAST.US_CODE = USERS.US_CODE "

            ' filter is appended as raw SQL text before ORDER BY, so it must begin with its own
            ' AND and must not contain "?", because no extra values are bound. A Nothing filter
            ' fails on Length, and the Catch then returns Nothing.
            If filter.Length > 0 Then
                strSQL &= filter
            End If
            strSQL &= " ORDER BY REFUNDREQMAST.RFD_DATE DESC "

            oCmd.CommandText = strSQL

            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDT.Load(objReader)
            End Using
            Return objDT
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Get Copay Details with its scheme name
    ''' </summary>
    ''' <param name="sccode">scheme code</param>
    ''' <param name="billtype">bill type</param>
    ''' <param name="rccode">room code</param>
    ''' <param name="pdcode">bed code</param>
    ''' <param name="mhcode">hospital code</param>
    ''' <returns>datatable</returns>
    ''' <remarks>table  SCHEME</remarks>
    Public Function GetCopayWithScheme(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String, Optional ipop As String = "") As DataTable

        ' Reads copay, rate, discount and approval settings from SCHEMEIP or SCHEMEOP, with the
        ' scheme, discount authority and discount category descriptions outer-joined.
        Dim objDt As New DataTable
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDbfunction As New ClassDbFunctions
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn


            ' billtype "I" reads SCHEMEIP and its SCN_IPRATE column; any other value, including
            ' "", reads SCHEMEOP and SCN_OPRATE, so the rate column's name depends on the branch.
            If billtype = "I" Then
                sSql = "     SELECT nvl(SCN_COPAYPER,'0') SCN_COPAYPER , nvl(SCN_IPRATE,'0')SCN_IPRATE, "
                sSql &= "  nvl(SCN_DISCOUNTPER,'0')SCN_DISCOUNTPER,nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ, "
                sSql &= "  NVL(SCHEMEMAST.SCC_DESC,'')SCC_DESC,  "
                sSql &= "  NVL(SCHEMEIP.SCC_DACODE,' ') SCC_DACODE, "
                sSql &= "  NVL(SCHEMEIP.SCC_DCCODE,' ') SCC_DCCODE, "
                sSql &= "  NVL(DISCOUNTAUTHORITY.DAC_DESC,'')DAC_DESC, "
                sSql &= "  NVL(DISCOUNTCATEGORY.DCC_DESC,'')DCC_DESC "

                ' Without sccode, SC_CODE, SC_STATUS and insured are returned as constants ('' and
                ' 'N'), so the columns exist in every case. With sccode, decode sets insured to
                ' 'Y' whenever the row has a PD_CODE, and 'N' otherwise.
                If sccode = "" Then
                    sSql &= ",'' SC_CODE,''SC_STATUS, 'N' insured"
                Else
                    sSql &= ",nvl(SCHEMEIP.SC_CODE,'')SC_CODE,nvl(SC_STATUS,'N') SC_STATUS,decode(nvl(SCHEMEIP.PD_CODE,'N'),'N','N','Y')insured "
                End If
                sSql &= "  FROM SCHEMEIP,SCHEMEMAST,DISCOUNTAUTHORITY,DISCOUNTCATEGORY WHERE "

                ' Each optional fragment ends in "AND ", and the fixed clause that follows always
                ' closes it, so the WHERE text never ends on a dangling AND.
                If sccode <> "" Then
                    sSql = sSql & "  SCHEMEIP.SC_CODE = ? AND "
                    ' In VB, Nothing <> "" is False, so sccode is bound only when it has text, and
                    ' the missing & "" does no harm here.
                    oCmd.Parameters.AddWithValue("?", sccode)
                End If

                If rccode <> "" Then
                    sSql = sSql & "   RC_CODE = ? AND "
                    oCmd.Parameters.AddWithValue("?", rccode)
                End If

                ' In the IP branch PD_CODE is always filtered, even when pdcode is empty. The
                ' bound order is sccode, rccode, pdcode, mhcode, minus any skipped optional
                ' values: with only rccode set, it is rccode, pdcode, mhcode.
                sSql = sSql & "  PD_CODE = ?  AND SCC_MHCODE = ? AND SCHEMEIP.SC_CODE=SCHEMEMAST.SC_CODE(+) "
                oCmd.Parameters.AddWithValue("?", pdcode & "")
                oCmd.Parameters.AddWithValue("?", mhcode & "")
                sSql &= " AND SCHEMEIP.SCC_DACODE=DISCOUNTAUTHORITY.DA_CODE(+) "
                sSql &= " AND SCHEMEIP.SCC_DCCODE=DISCOUNTCATEGORY.DC_CODE(+) "
            Else

                sSql = "     SELECT  nvl(SCN_COPAYPER,'0') SCN_COPAYPER,  nvl(SCN_OPRATE,'0')SCN_OPRATE, "
                sSql &= "  nvl(SCN_DISCOUNTPER,'0')SCN_DISCOUNTPER ,nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ,  "
                sSql &= "  NVL(SCHEMEMAST.SCC_DESC,'')SCC_DESC,  "
                sSql &= "  NVL(SCHEMEOP.SCC_DACODE,' ') SCC_DACODE, "
                sSql &= "  NVL(SCHEMEOP.SCC_DCCODE,' ') SCC_DCCODE, "
                sSql &= "  NVL(DISCOUNTAUTHORITY.DAC_DESC,'')DAC_DESC, "
                sSql &= "  NVL(DISCOUNTCATEGORY.DCC_DESC,'')DCC_DESC "

                If sccode = "" Then
                    sSql &= ",'' SC_CODE,''SC_STATUS, 'N' insured"
                Else
                    sSql &= ",nvl(SCHEMEOP.SC_CODE,'')SC_CODE,nvl(SC_STATUS,'N') SC_STATUS,decode(nvl(SCHEMEOP.PD_CODE,'N'),'N','N','Y')insured "
                End If
                sSql &= " FROM SCHEMEOP,SCHEMEMAST,DISCOUNTAUTHORITY,DISCOUNTCATEGORY WHERE "


                If sccode <> "" Then
                    sSql = sSql & " SCHEMEOP.SC_CODE = ? AND "
                    oCmd.Parameters.AddWithValue("?", sccode)
                End If

                ' In the OP branch pdcode is optional and rccode is never used; the order is
                ' sccode, pdcode, mhcode, minus any skipped values.
                If pdcode <> "" Then
                    sSql = sSql & "  PD_CODE = ? and  "
                    oCmd.Parameters.AddWithValue("?", pdcode)
                End If

                sSql = sSql & "  SCC_MHCODE = ? AND SCHEMEOP.SC_CODE=SCHEMEMAST.SC_CODE(+) "
                oCmd.Parameters.AddWithValue("?", mhcode & "")
                sSql &= " AND SCHEMEOP.SCC_DACODE=DISCOUNTAUTHORITY.DA_CODE(+) "
                sSql &= " AND SCHEMEOP.SCC_DCCODE=DISCOUNTCATEGORY.DC_CODE(+) "

            End If

            oCmd.CommandText = sSql

            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDt.Load(objReader)
            End Using
            oConn.Close()
            Return objDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up the PRDESCDETL amount and discount amount for a room category, a code and a
    ''' hospital code; the table is empty when no row matches.
    ''' </summary>
    Public Function GetRateByRoomCategory(ByVal rccode As String, ByVal pdcode As String, Optional ByVal mhcode As String = "") As DataTable

        Dim objDt As New DataTable
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oDbfunction As New ClassDbFunctions
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' NVL makes both amounts 0 instead of DBNull, so callers can convert them to numbers
            ' directly.
            sSql = " select nvl(pdn_amount,0) pdn_amount, nvl ( PDN_DISCAMOUNT , 0 ) PDN_DISCAMOUNT from PRDESCDETL where rc_Code = ? "
            sSql = sSql & " and pd_Code = ? and PDC_MHCODE = ?  "


            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", rccode & "")
            oCmd.Parameters.AddWithValue("?", pdcode & "")
            ' When mhcode is omitted, its "" default is still bound as the third value, so the
            ' query always runs with three parameters.
            oCmd.Parameters.AddWithValue("?", mhcode & "")

            Using objReader As OleDbDataReader = oCmd.ExecuteReader
                objDt.Load(objReader)
            End Using
            oConn.Close()
            Return objDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function


End Class
