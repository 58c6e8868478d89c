' Reads pharmacy lookup data (pharmacies, hospital settings, OPD links, outlets, counters) and the
' list of drug requests still waiting to be issued, from what the SQL functions used show to be an
' Oracle database reached through OleDb. Every method works alone: it opens its own connection
' from the AppSettings connection string, runs one query, copies the reader into a new DataTable
' and disposes the command and connection in Finally. No state is kept between calls, so they can
' be made in any order. Any exception is logged through AppSettings.SaveTextToFile and the method
' returns Nothing instead of a table.
Imports System.Data.OleDb

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Lists active pharmacies for the hospital code held in the web session under "HoCode", so it
    ''' only works inside an ASP.NET request that has that session value set.
    ''' </summary>
    Public Function GetPharmacy() As DataTable
        Dim objSettings As New AppSettings
        Dim objCon As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            ' A fresh connection is opened on every call and closed by the Finally block, so no
            ' connection is shared between methods.
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon

            strSql = " Select PH_CODE PharmacyCode," +
                     " PHC_NAME PharmacyName," +
                     " OU_CODE OutletCode" +
                     " from pharmacy where nvl(PHC_STATUS,'Y')='Y' "
            ' Both placeholders get the same session value, so a pharmacy with a null PRC_MHCODE
            ' compares the session code with itself and is included along with the pharmacies of
            ' that hospital.
            strSql += " AND nvl(PRC_MHCODE,?) = ?"
            strSql += " order by PHC_NAME "
            cmd.CommandText = strSql
            ' OleDb parameters are positional, so the order of these AddWithValue calls must match
            ' the order of the question marks. Convert.ToString turns a missing session value into
            ' an empty string.
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            ' The Using block closes the reader after DataTable.Load has copied every row, so the
            ' returned table stays usable after the connection is gone.
            Using dw As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dw)
            End Using
            objCon.Close()
            Return dt
        Catch ex As Exception
            ' A failure is logged with the class name, method name, message and request URL.
            ' Returning Nothing rather than an empty table lets callers tell a failed query from
            ' one with no rows.
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on success and on failure, so the command and connection are always
            ' disposed, even when the Close above was skipped by an exception.
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active pharmacies of one outlet, sorted by name. A null PHC_STATUS counts as
    ''' active here, as in GetPharmacy. PH_CODE and PHC_NAME keep their column names while OU_CODE
    ''' is aliased OutLetCode, so callers must bind to these exact names.
    ''' </summary>
    Function GetPharmacyByOuCode(ByVal OuCode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim objCon As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon
            strSql = "SELECT PHARMACY.PH_CODE,"
            strSql += "  PHARMACY.PHC_NAME,"
            strSql += "PHARMACY.OU_CODE OutLetCode"
            strSql += "  FROM PHARMACY "
            strSql += " WHERE nvl(PHC_STATUS,'Y')='Y' and OU_CODE=?"
            strSql += "  ORDER BY  PHARMACY.PHC_NAME ASC "
            cmd.CommandText = strSql
            ' A Nothing outlet code is sent as an empty string instead of failing when the
            ' parameter is added.
            cmd.Parameters.AddWithValue("?", If(OuCode, ""))

            Using dw As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dw)
            End Using
            objCon.Close()
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the settings row of one hospital from MULTIHOSPITAL.
    ''' </summary>
    Public Function GetHospital(ByVal HoCode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon
            ' The flag columns default to 'N' and Mhc_Gst defaults to a single space, so callers
            ' get a value rather than DBNull for these columns.
            strSql = " select MH_CODE ,MHC_DESC,nvl(Multihospital.MHC_PHTAXCALCINPATIENTMODE,'N') MHC_PHTAXCALCINPATIENTMODE" +
                     " ,MHC_NILTXCODE, Nvl(Mhc_Ipmrpcalcbasedon,'N') Mhc_Ipmrpcalcbasedon" +
                     ",Nvl(Mhc_Allowprofitrlessprate,'N')Mhc_Allowprofitrlessprate, Nvl(Multihospital.Mhc_Gst,' ') Mhc_Gst" +
                     " from MULTIHOSPITAL where MH_CODE=? " +
                     "  order by MHC_DESC"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Using dwHospital As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dwHospital)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the OPD code, OPD description and PTC_CODE linked to the active pharmacies of one
    ''' outlet.
    ''' </summary>
    Public Function GetOPD(ByVal oucode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon
            ' The inner join on PHC_OPDCODE = OPDC_CODE drops pharmacies whose OPD code has no
            ' OPDMASTER row. PHC_STATUS must be exactly 'Y' here, so a null status is excluded,
            ' unlike in GetPharmacy.
            strSql = " select nvl(pharmacy.PHC_OPDCODE,'N') PHC_OPDCODE,OPDMASTER.OPDC_DESC OPDC_DESC,opdmaster.PTC_CODE  from pharmacy,opdmaster  "
            strSql += "where (PHARMACY.PHC_OPDCODE =OPDMASTER.OPDC_CODE ) and  PHC_STATUS ='Y' and OU_CODE=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            Using dwHospital As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dwHospital)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the outlet code and name of every pharmacy of one hospital whose status is exactly
    ''' 'Y', ordered by name.
    ''' </summary>
    Public Function GetOutlets(ByVal MHoCode As String, Optional ByVal Type As String = "O") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon
            strSql = "select OU_CODE,PHC_NAME" +
                     " from pharmacy" +
                     " where   PHARMACY.PHC_STATUS ='Y'" +
                     " and PHARMACY.PRC_MHCODE =? " +
                     " order by  PHC_NAME"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(MHoCode, ""))
            Using dwHospital As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dwHospital)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the active counters (status 'Y') of one hospital as code and description, ordered by
    ''' description.
    ''' </summary>
    Public Function GetCounter(ByVal MHoCode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As New DataTable
        Dim strSql = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon
            strSql = " select PC_CNTRCODE,PCC_DESC from phcounter "
            strSql += " where pcc_status='Y' and pcc_mhcode=? order by  PCC_DESC"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(MHoCode, ""))
            Using dwCounter As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dwCounter)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one query of three UNION ALL branches (outpatient requests, inpatient requests,
    ''' discharge-advice requests) that lists drug requests with quantity still left to issue. chk
    ''' picks which branches can return rows, and sFilterConditions is SQL text from the caller that
    ''' is placed inside the WHERE clause of each branch.
    ''' </summary>
    Public Function GetPendingRequest(ByVal sFilterConditions As String, ByVal chk As String) As DataTable

        Dim objSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As New DataTable
        Dim strSql = ""
        Dim strOPQry = ""
        Dim strIPQry = ""
        Dim strADQry = ""
        Dim strALQry = ""
        Dim Notcheck As Boolean

        Try
            ' If chk is Nothing, the ToString call throws, the Catch block logs it and the method
            ' returns Nothing.
            Notcheck = chk.ToString() <> ""


            ' Each Case expression is a Boolean, and the first one equal to Notcheck wins. With
            ' chk = "IP", Notcheck is True and the second case is the first that is True. With chk
            ' empty, Notcheck is False, and chk = "OP" is already False, so the "OP" branch is
            ' chosen. Any other non-empty value matches no case and leaves all four strings empty,
            ' so every branch runs unfiltered.
            Select Case Notcheck
                Case chk = "OP"
                    ' Each string adds a constant predicate that switches a branch on or off. In
                    ' Oracle an empty string is NULL, so comparing with '' is never true. For
                    ' "OP", only the outpatient branch can return rows.
                    strOPQry = " AND 'O'='O' " '' Outpaty
                    strIPQry = " AND 'I'='O' "
                    strADQry = " AND 'A'='' "
                    strALQry = " AND 'D'='' "
                ' For "IP", only the inpatient branch is on. 'O'='' turns off outpatients and
                ' 'D'='I' turns off the discharge-advice branch.
                Case chk = "IP"
                    strOPQry = " AND 'O'='' " '' Outpaty
                    strIPQry = " AND 'I'='I' "
                    strADQry = " AND 'A'='' "
                    strALQry = " AND 'D'='I' "
                ' For "ad", only the discharge-advice branch can return rows.
                Case chk = "ad"
                    strOPQry = " AND 'O'='' " '' Outpaty
                    strIPQry = " AND 'I'='D' "
                    strADQry = " AND 'A'='' "
                    strALQry = " AND 'D'='D' "
                ' For "all", the outpatient and inpatient branches are on, and the separate
                ' discharge-advice branch stays off.
                Case chk = "all"
                    strOPQry = " AND 'O'='O' " '' Outpaty
                    strIPQry = " AND 'I'='I' "
                    strADQry = " AND 'A'='' "
                    strALQry = " AND 'D'='I' "
            End Select
            ' A filter ending in " AND" loses its last four characters. For example, "OU_CODE='01'
            ' AND" becomes "OU_CODE='01'", which avoids a doubled AND before the flag string that
            ' starts with " AND".
            If (Right(sFilterConditions.ToUpper(), 4) = " AND") Then
                sFilterConditions = sFilterConditions.Substring(0, (sFilterConditions.Length - 4))
            End If


            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            cmd.Connection = objCon

            ' The three SELECT lists must keep the same number, order and types of columns for
            ' UNION ALL to work. PATTIENTTYPE carries a literal that tells each row's branch.
            strSql += "SELECT distinct patient.PTC_PATIENTIMAGENAME as PtPhoto,PATDRGREQMST.ou_CODE,INITCAP(OUTLET.OUC_DESC) OUC_DESC,patient.PT_NO PT_NO,to_char(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM') DRD_DATE,PATDRGREQMST.DRD_DATE RDATE, "
            strSql += "       PATDRGREQMST.DR_SLNO DR_SLNO,PATDRGREQMST.DR_SLNO RSLNO, initcap(patient.PTC_PTNAME) PTC_PTNAME,SALUTATION.SAC_ALIAS SAC_ALIAS,'','N',initcap ((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME, "
            strSql += "       initcap(SPC_DESC)SPC_DESC, print, "
            strSql += "        nvl(drc_priority,'L') drc_priority, "
            strSql += " nvl(DRC_DISCHARGEADVICE,'N')DRC_DISCHARGEADVICE,'N' sel,PATDRGREQMST.DR_SLNO,PATDRGREQMST.do_code, "
            strSql += "  case   when PATIENT.PTC_PTTYPE ='VI' then 'VIP' when PATIENT.PTC_PTTYPE  ='VV'  then 'VVIP'      "
            strSql += "     when PATIENT.PTC_PTTYPE    ='NO' then 'NIL' end as ptc_pttype,nvl(PATDRGREQMST.IP_NO,'')IP_NO, nvl(patient.ptc_inhouse,'N')ptc_inhouse,'OP' PATTIENTTYPE, "
            ' Outpatient rows have no admission, so insslno and paytype are NULL. crtype is 'A'
            ' when INS_SLNO is null and 'R' otherwise.
            strSql += "  NULL insslno,NULL paytype,DECODE(NVL(PATDRGREQMST.INS_SLNO,'A'),'A','A','R') crtype,NVL(DRC_BILLPAYMODE,'N') DRC_BILLPAYMODE,NVL(PATIENT.PTC_PTTYPE,'NO')PATIENTSTATUS "
            strSql += "  FROM PATDRGREQMST, patient,PATDRGREQDET,doctor,SPECIALITY,outlet,salutation "
            strSql += " WHERE ( PATDRGREQMST.PT_NO = patient.PT_NO) and  ( PATDRGREQMST.OU_CODE =OUTLET.OU_CODE ) and "
            strSql += "      (PATIENT.SA_CODE =SALUTATION.SA_CODE ) and  PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO AND  "
            strSql += "        SPECIALITY.SP_CODE = doctor.sp_code and "
            strSql += "        doctor.do_code=PATDRGREQMST.do_code and "
            strSql += "        nvl( PATDRGREQDET.DRC_MARK, 'N')='N' AND  "
            ' An outpatient request is one whose IP_NO is null, or the literal 'N', that is not
            ' cancelled and whose detail line is not marked.
            strSql += "        PATDRGREQMST.DRC_CANCEL IS NULL AND NVL(PATDRGREQMST.IP_NO,'N')='N' "
            ' A line is pending while the ordered quantity is more than the sold quantity plus the
            ' cancelled quantity plus, for breakable items, loose units sold divided by the break
            ' quantity. For example, 10 > 6 + 1 + 5/10 = 7.5 is pending. A null or zero
            ' Itn_Breakqty is decoded to 1 to avoid dividing by zero. A line also stays pending
            ' while loose quantity exceeds cancelled plus sold loose quantity.
            strSql += "   AND (Nvl(PATDRGREQDET.drn_qty,0) > (Nvl(PATDRGREQDET.drn_saleqty,0) + Nvl(PATDRGREQDET.DRN_CANCELQTY,0)+ Nvl((Select Nvl(Drn_Saleloose,0) / Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty) From Meddesc Where Meddesc.It_Code = Patdrgreqdet.It_Code And Nvl(Itc_Breakable,0) = 'Y'),0)) Or "
            strSql += " Nvl(Drn_Loose,0) > Nvl(Drn_Cancelloose,0) + Nvl(Drn_Saleloose,0)) AND "
            ' The caller's filter is pasted in as SQL text, so it must be a valid predicate over
            ' these tables. It also must not be empty, because it follows a literal AND.
            strSql += sFilterConditions + strOPQry + "  "
            strSql += "UNION ALL "
            ' The inpatient branch reaches the patient through IPADMISS by IP_NO and takes the
            ' name from the admission record.
            strSql += "SELECT distinct patient.PTC_PATIENTIMAGENAME as PtPhoto,PATDRGREQMST.ou_CODE,INITCAP(OUTLET.OUC_DESC) OUC_DESC,ipadmiss.PT_NO PT_NO,to_char(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM') DRD_DATE,PATDRGREQMST.DRD_DATE RDATE , "
            strSql += "         PATDRGREQMST.DR_SLNO DR_SLNO,PATDRGREQMST.DR_SLNO RSLNO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME,SALUTATION.SAC_ALIAS SAC_ALIAS,'','N',initcap ((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME, "
            strSql += "         initcap(SPC_DESC)SPC_DESC,print, "
            strSql += "         nvl(drc_priority,'L') drc_priority, "
            strSql += "nvl(DRC_DISCHARGEADVICE,'N')DRC_DISCHARGEADVICE,'N' sel,PATDRGREQMST.DR_SLNO,PATDRGREQMST.do_code, "
            strSql += "  case   when PATIENT.PTC_PTTYPE ='VI' then 'VIP' when PATIENT.PTC_PTTYPE  ='VV'  then 'VVIP'      "
            strSql += "     when PATIENT.PTC_PTTYPE    ='NO' then 'NIL' end as ptc_pttype,nvl(PATDRGREQMST.IP_NO,'')IP_NO, nvl(patient.ptc_inhouse,'N')ptc_inhouse,'IP' PATTIENTTYPE, "
            strSql += "  IPADMISS.ins_slno insslno,IPADMISS.ptc_type paytype,DECODE( NVL(PATDRGREQMST.INS_SLNO,'A'),'A','A','R') crtype,NVL(DRC_BILLPAYMODE,'N') DRC_BILLPAYMODE,nvl(patient.ptc_pttype,'NO')PATIENTSTATUS "
            strSql += "  FROM PATDRGREQMST, IPADMISS,PATDRGREQDET,doctor,SPECIALITY,patient ,outlet,salutation  "
            strSql += " WHERE ( PATDRGREQMST.IP_NO = IPADMISS.IP_NO) and  ( PATDRGREQMST.OU_CODE =OUTLET.OU_CODE ) and (patient.pt_no=ipadmiss.pt_no) and  "
            strSql += "    (PATIENT.SA_CODE =SALUTATION.SA_CODE ) and     PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO AND  "
            strSql += "        SPECIALITY.SP_CODE = doctor.sp_code and "
            strSql += "        doctor.do_code=PATDRGREQMST.do_code and "
            strSql += "        nvl( PATDRGREQDET.DRC_MARK, 'N')='N' AND  "
            ' The same filter text is reused here, so any column it names must exist in every
            ' branch's FROM list.
            strSql += "        PATDRGREQMST.DRC_CANCEL IS NULL  AND " + sFilterConditions + strIPQry + " "
            ' Only admissions not yet discharged (ipd_disc null) are listed.
            strSql += "      and ipadmiss.ipd_disc is null "
            strSql += "   AND (Nvl(PATDRGREQDET.drn_qty,0) > (Nvl(PATDRGREQDET.drn_saleqty,0) + Nvl(PATDRGREQDET.DRN_CANCELQTY,0)+ Nvl((Select Nvl(Drn_Saleloose,0) / Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty) From Meddesc Where Meddesc.It_Code = Patdrgreqdet.It_Code And Nvl(Itc_Breakable,0) = 'Y'),0)) Or "
            strSql += " Nvl(Drn_Loose,0) > Nvl(Drn_Cancelloose,0) + Nvl(Drn_Saleloose,0)) "

            '''' advice on discharge block addition added
            strSql += "  UNION ALL  "
            ' The discharge-advice branch repeats the inpatient joins but keeps only requests
            ' flagged DRC_DISCHARGEADVICE = 'Y' and labels them 'Advice On Discharge'.
            strSql += "              SELECT distinct patient.PTC_PATIENTIMAGENAME as PtPhoto, PATDRGREQMST.ou_CODE,INITCAP(OUTLET.OUC_DESC) OUC_DESC,IPADMISS.PT_NO PT_NO, "
            strSql += "               to_char(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM') DRD_DATE,PATDRGREQMST.DRD_DATE RDATE "
            strSql += "             , PATDRGREQMST.DR_SLNO DR_SLNO,PATDRGREQMST.DR_SLNO RSLNO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME, SALUTATION.SAC_ALIAS SAC_ALIAS,'','N',initcap ((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME,           "
            strSql += "                  initcap(SPC_DESC)SPC_DESC,print,        "
            strSql += "                     nvl(drc_priority,'L') drc_priority, nvl(DRC_DISCHARGEADVICE,'N')DRC_DISCHARGEADVICE,'N' sel,PATDRGREQMST.DR_SLNO,PATDRGREQMST.do_code,  "
            strSql += "  case   when PATIENT.PTC_PTTYPE ='VI' then 'VIP' when PATIENT.PTC_PTTYPE  ='VV'  then 'VVIP'      "
            strSql += "     when PATIENT.PTC_PTTYPE    ='NO' then 'NIL' end as ptc_pttype,nvl(PATDRGREQMST.IP_NO,'')IP_NO , nvl(patient.ptc_inhouse,'N')ptc_inhouse,'Advice On Discharge' PATTIENTTYPE, "
            strSql += "  IPADMISS.ins_slno insslno,IPADMISS.ptc_type paytype,DECODE( NVL(PATDRGREQMST.INS_SLNO,'A'),'A','A','R') crtype,NVL(DRC_BILLPAYMODE,'N') DRC_BILLPAYMODE,nvl(patient.ptc_pttype,'NO')PATIENTSTATUS "
            strSql += "    FROM PATDRGREQMST, IPADMISS,PATDRGREQDET,doctor,SPECIALITY,patient,outlet,salutation  "
            strSql += "                     WHERE ( PATDRGREQMST.IP_NO = IPADMISS.IP_NO) and  ( PATDRGREQMST.OU_CODE =OUTLET.OU_CODE ) and  (patient.pt_no=ipadmiss.pt_no) and           "
            strSql += "                      PATDRGREQMST.DR_SLNO=PATDRGREQDET.DR_SLNO AND       (PATIENT.SA_CODE = SALUTATION.SA_CODE)      AND    SPECIALITY.SP_CODE = doctor.sp_code and         "
            strSql += "                       doctor.do_code=PATDRGREQMST.do_code and         nvl( PATDRGREQDET.DRC_MARK, 'N')='N' AND         nvl(DRC_DISCHARGEADVICE,'N')='Y' and          "
            strSql += "                       PATDRGREQMST.DRC_CANCEL IS NULL AND  " + sFilterConditions + strALQry + " "
            strSql += "                        and ipadmiss.ipd_disc is null "
            strSql += "   AND (Nvl(PATDRGREQDET.drn_qty,0) > (Nvl(PATDRGREQDET.drn_saleqty,0) + Nvl(PATDRGREQDET.DRN_CANCELQTY,0)+ Nvl((Select Nvl(Drn_Saleloose,0) / Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty) From Meddesc Where Meddesc.It_Code = Patdrgreqdet.It_Code And Nvl(Itc_Breakable,0) = 'Y'),0)) Or "
            strSql += " Nvl(Drn_Loose,0) > Nvl(Drn_Cancelloose,0) + Nvl(Drn_Saleloose,0))  "

            ' The ORDER BY applies to the whole union and uses the first branch's aliases. Rows
            ' sort by priority (null counts as 'L'), then request date, then serial number.
            strSql += "                        order by  drc_priority ASC,RDATE ASC,RSLNO ASC "


            ' This command has no bound parameters, because every value arrives inside the SQL
            ' text built above.
            cmd.CommandText = strSql
            Using dwPatient As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dwPatient)
            End Using
            objCon.Close()
            Return dt
        Catch ex As Exception
            ' As in the other methods, any failure while building or running the query is logged
            ' and Nothing is returned.
            objSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

End Class
