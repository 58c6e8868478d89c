' Reads portal-related data from the hospital's Oracle database over OleDb: unpaid bills and
' payment requests for the patients linked to a portal user, the last called token for today's
' visits, and a doctor's teleconsult flag. It also updates a portal user's activation id. Each
' method opens its own connection from AppSettings.GetConnectionString and builds one SQL string
' with positional ? parameters, which must be added in the same order as they appear in the text.
' Reads are loaded into a DataTable, and the single update runs in a transaction. Errors are
' logged through AppSettings.SaveTextToFile with the current request URL and returned as Nothing
' or False, so callers run inside an HttpContext and must test for that result.
Imports FentaVo.Mediware.CAS.Core
Imports FentaVo.Mediware.CAS.CommonLayer
Imports System.Data.OleDb
Imports System
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.IO
Imports System.Linq
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Returns one list of unpaid items from four sources, joined by UNION ALL: general bills,
    ''' pharmacy bills, discharge bills and open payment requests. Each branch must keep the same
    ''' column list in the same order, and the result takes its column names from the first branch.
    ''' An empty optional filter is not added at all. Each filter that is given is added once per
    ''' branch, so one argument can bind up to four ? parameters.
    ''' </summary>
    Public Function GetPendingPayments(ByVal PortalUser As String, Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal RequestId As String = "", Optional ByVal RequestType As String = "") As DataTable
        Dim objClass As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim myCommand As New System.Data.OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim myTable As New DataTable
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            ' Selects general bills from the start of yesterday onward (trunc(sysdate)-1) in cash
            ' or credit mode, with BMC_CANCEL 'P' and a positive patient payable. PtAge joins only
            ' the non-zero parts, so year 5, month 3, day 0 gives "5Y 3M ".
            strQuery = " SELECT  'GeneralBill' PRC_REQTYPE,   BM_NO BillNo,  Decode (BMC_CACR,'C','Cash','Credit') BillMode,   BMD_DATE PRD_DATE,  " & _
                      "    BMC_SLNO PRC_KEY,   PT_NO pt_no,   initcap(salutation.sac_alias)||'. '|| initcap(PTC_NAME) PTC_PTNAME, " & _
                      "    decode(nvl(PTN_YEARAGE,0),0,'',PTN_YEARAGE ||'Y ') || decode(nvl(PTN_MONTHAGE,0),0,'',PTN_MONTHAGE || 'M ') || decode(nvl(PTN_DAYAGE,0),0,'',PTN_DAYAGE ||'D ') as PtAge,    " & _
                      "    DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Other') GENDER,    " & _
                      "    BMN_NETAMT BillAmount,  nvl(RPN_PTPAYABLE,0) PRN_REQAMOUNT,  " & _
                      "    INITCAP(USERS.USC_NAME) Username,  '' IP_NO, INITCAP(BILLCOUNTER.BCC_DESC) PRC_REMARKS,BILLMAST.MH_CODE,BILLMAST.BMC_MOBILENO MOBILENO " & _
                      "FROM BILLMAST,SALUTATION,USERS,BILLCOUNTER  " & _
                      "    WHERE  BMD_DATE     >=trunc(sysdate)-1 AND BMC_CACR     IN ( 'C','R')  AND BMC_CANCEL    = 'P' AND nvl(RPN_PTPAYABLE,0) > 0  " & _
                      "    AND BILLMAST.SA_CODE=SALUTATION.SA_CODE (+) " & _
                      "    AND BILLMAST.US_CODE=USERS.US_CODE(+)  AND BILLMAST.OU_CODE =BILLCOUNTER.OU_CODE AND BILLMAST.MH_CODE       = ?      "
            ' This ? closes the base text, so it must be the first parameter added. Its value
            ' comes from the session key "hoCode", and only this branch is always limited by it.
            myCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            ' Val reads the leading number of the text, so "12" filters on PUN_SLNO=12, and text
            ' with no leading digits gives 0. The number is written into the SQL rather than
            ' bound.
            If (PortalUser.Length > 0) Then
                strQuery = strQuery & "    AND BILLMAST.PT_NO in (Select pt_no from portalpatients where PUN_SLNO=" & Val(PortalUser) & " and pt_no is not null)   "
            End If
            If HoCode <> "" Then
                ' Quotes are removed from the value before binding in this branch; the later
                ' branches bind HoCode and Ptno as given.
                strQuery = strQuery & " AND BILLMAST.MH_CODE=?"
                myCommand.Parameters.AddWithValue("?", HoCode.Replace("'", ""))
            End If
            If Ptno.Trim <> "" Then
                strQuery = strQuery & " AND BILLMAST.PT_NO=?"
                myCommand.Parameters.AddWithValue("?", Ptno.Replace("'", ""))
            End If
            If RequestId <> "" Then
                strQuery = strQuery & " AND BILLMAST.BMC_SLNO=?"
                myCommand.Parameters.AddWithValue("?", RequestId.Replace("'", ""))
            End If
            ' The branch's own literal is compared with the argument, so for RequestType
            ' "PharmacyBill" this branch yields no rows and only the matching branch contributes.
            If RequestType <> "" Then
                strQuery = strQuery & " AND 'GeneralBill'=?"
                myCommand.Parameters.AddWithValue("?", RequestType.Replace("'", ""))
            End If

            ' Every parameter added so far belongs to the first branch; the parameters for later
            ' branches follow in text order.
            strQuery = strQuery & "union all     "

            ' Pharmacy bills use the same one-day window and cancel flag as general bills. Name
            ' and age come from the bill row itself, and the payable comes from
            ' RPN_FINALPTPAYABLE.
            strQuery = strQuery & "SELECT 'PharmacyBill'  PRC_REQTYPE,   BM_NO BillNo,   Decode (BMC_CACR,'C','Cash','Credit') BillMode,   BMD_DATE PRD_DATE ,  " & _
                                    "    BMC_SLNO PRC_KEY,   PT_NO pt_no,   initcap(salutation.sac_alias)||'. '|| initcap(HOC_PTNAME) PTC_PTNAME,  " & _
                                    "    decode(nvl(BMN_YEARAGE,0),0,'',BMN_YEARAGE ||'Y ') || decode(nvl(BMN_MONTHAGE,0),0,'',BMN_MONTHAGE || 'M ') || decode(nvl(BMN_DAYAGE,0),0,'',BMN_DAYAGE ||'D ') as PtAge, " & _
                                    "    DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Other') GENDER,  " & _
                                    "    BMN_NETAMT BillAmount,   nvl(RPN_FINALPTPAYABLE,0) PRN_REQAMOUNT,    " & _
                                    "    INITCAP(USERS.USC_NAME) Username, '' IP_NO,    INITCAP(PHARMACY.PHC_NAME) PRC_REMARKS,PBILLMAST.MH_CODE ,PBILLMAST.BMC_MOBILENO MOBILENO " & _
                                    "FROM PBILLMAST,SALUTATION,USERS,PHARMACY  " & _
                                    "    WHERE     BMD_DATE     >=trunc(sysdate)-1 " & _
                                    "    AND BMC_CACR          IN ( 'C','R')     AND BMC_CANCEL         = 'P'  " & _
                                    "    AND nvl(RPN_FINALPTPAYABLE,0) > 0     AND PBILLMAST.SA_CODE=SALUTATION.SA_CODE (+) " & _
                                    "    AND PBILLMAST.US_CODE=USERS.US_CODE (+)     AND PHARMACY.OU_CODE=PBILLMAST.OU_CODE  "
            If (PortalUser.Length > 0) Then
                strQuery = strQuery & "    AND PBILLMAST.PT_NO in (Select pt_no from portalpatients where PUN_SLNO=" & Val(PortalUser) & " and pt_no is not null)   "
            End If
            If HoCode <> "" Then
                strQuery = strQuery & " AND PBILLMAST.MH_CODE=?"
                myCommand.Parameters.AddWithValue("?", HoCode)
            End If
            If Ptno.Trim <> "" Then
                strQuery = strQuery & " AND PBILLMAST.PT_NO=?"
                myCommand.Parameters.AddWithValue("?", Ptno)
            End If
            If RequestId <> "" Then
                strQuery = strQuery & " AND PBILLMAST.BMC_SLNO=?"
                myCommand.Parameters.AddWithValue("?", RequestId.Replace("'", ""))
            End If
            If RequestType <> "" Then
                strQuery = strQuery & " AND 'PharmacyBill'=?"
                myCommand.Parameters.AddWithValue("?", RequestType.Replace("'", ""))
            End If

            strQuery = strQuery & "union all "

            ' Discharge bills look back 30 days and count only uncancelled ones (DMC_CANCEL null).
            ' The amount due is the final payable minus the cash, sales tax and cess collected. A
            ' payable of 1000 with 600 received gives 400, and the row stays because 600 is below
            ' 1000.
            strQuery = strQuery & "SELECT 'DischargeBill' PRC_REQTYPE,   DM_NO BILLNO,   DECODE (DISBILLMAST.DMC_CACR,'C','Cash','Credit') BillMode,DISBILLMAST.DMD_DATE PRD_DATE,     " & _
                                    "    DISBILLMAST.DMC_SLNO PRC_KEY,   DISBILLMAST.PT_NO ,   INITCAP(SALUTATION.SAC_ALIAS)  ||'. '  || INITCAP(PTC_PTNAME) PTC_PTNAME,  " & _
                                    "    decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge, " & _
                                    "    decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','Other') Gender,    " & _
                                    "    DISBILLMAST.DMN_NETAMT BillAmount,  " & _
                                    "    NVL(DISBILLMAST.DMN_FINALPTPAYABLE,0) - (NVL(DMN_CHRECVD,0)+ NVL(DMN_SALESTAXCHCOLL,0)+ NVL(DMN_CESSCHCOLL,0)) PRN_REQAMOUNT,    " & _
                                    "    INITCAP(USERS.USC_NAME) Username,  DISBILLMAST.IP_NO,  INITCAP(IPCOUNTER.CNC_DESC) PRC_REMARKS,DISBILLMAST.MH_CODE,PATIENT.PTC_MOBILE MOBILENO    " & _
                                    "FROM DISBILLMAST,   SALUTATION,   USERS,   PATIENT,   IPCOUNTER  " & _
                                    "    WHERE PATIENT.PT_NO     =DISBILLMAST.PT_NO AND PATIENT.SA_CODE     =SALUTATION.SA_CODE(+)  " & _
                                    "    AND DISBILLMAST.US_CODE =USERS.US_CODE (+) AND DISBILLMAST.DMD_DATE >= trunc(sysdate)-30 " & _
                                    "    AND DISBILLMAST.DMC_CACR   IN ( 'C','R')  AND DMC_CANCEL             IS NULL  " & _
                                    "    AND DISBILLMAST.CN_CODE     =IPCOUNTER.CN_CODE AND DMN_FINALPTPAYABLE      > 0  " & _
                                    "    AND ((NVL(DMN_CHRECVD,0)+ NVL(DMN_SALESTAXCHCOLL,0)+ NVL(DMN_CESSCHCOLL,0))      < abs(Dmn_Finalptpayable))  "

            If (PortalUser.Length > 0) Then
                strQuery = strQuery & "    AND DISBILLMAST.PT_NO in (Select pt_no from portalpatients where PUN_SLNO=" & Val(PortalUser) & " and pt_no is not null) "
            End If
            If HoCode <> "" Then
                strQuery = strQuery & " AND DISBILLMAST.MH_CODE=?"
                myCommand.Parameters.AddWithValue("?", HoCode)
            End If
            If Ptno.Trim <> "" Then
                strQuery = strQuery & " AND DISBILLMAST.PT_NO=?"
                myCommand.Parameters.AddWithValue("?", Ptno)
            End If
            If RequestId <> "" Then
                strQuery = strQuery & " AND DISBILLMAST.DMC_SLNO=?"
                myCommand.Parameters.AddWithValue("?", RequestId.Replace("'", ""))
            End If
            If RequestType <> "" Then
                strQuery = strQuery & " AND 'DischargeBill'=?"
                myCommand.Parameters.AddWithValue("?", RequestType.Replace("'", ""))
            End If

            strQuery = strQuery & "union all "

            ' Payment requests have no bill number or mode, so PRC_KEY fills both BillNo and
            ' PRC_KEY, and the requested amount fills both amount columns.
            strQuery = strQuery & "Select PRC_REQTYPE PRC_REQTYPE, PRC_KEY BillNo,'' BillMode,PRD_DATE PRD_DATE, " & _
                        "    PRC_KEY ,PAYMENTREQUEST.pt_no,initcap(replace(salutation.sac_alias,'.','')|| '. ' ||patient.PTC_PTNAME) PTC_PTNAME, " & _
                        "    decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge, " & _
                        "    decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','Other') Gender,   " & _
                        "    nvl(PRN_REQAMOUNT,0) BillAmount, nvl(PRN_REQAMOUNT,0) PRN_REQAMOUNT, " & _
                        "    users.USC_NAME Username,PAYMENTREQUEST.IP_NO,PRC_REMARKS, " & _
                        "    PAYMENTREQUEST.MH_CODE,PATIENT.PTC_MOBILE MOBILENO  " & _
                            "from PAYMENTREQUEST,patient,salutation,users  " & _
                            "    where PAYMENTREQUEST.pt_no=patient.pt_no and patient.sa_code=salutation.sa_code(+) and PAYMENTREQUEST.us_code=users.us_code(+) and nvl(PAYMENTREQUEST.PRC_CANCEL,'N')='N'  "
            If (PortalUser.Length > 0) Then
                strQuery = strQuery & "    AND PAYMENTREQUEST.PT_NO in (Select pt_no from portalpatients where PUN_SLNO=" & Val(PortalUser) & " and pt_no is not null) "
            End If
            ' Only requests with nothing paid count as pending. This condition has no ?, so
            ' placing it before the bound filters leaves the parameter order unchanged.
            strQuery = strQuery & "    AND nvl(PRN_PAIDAMOUNT, 0)=0    "
            If HoCode <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.MH_CODE=?"
                myCommand.Parameters.AddWithValue("?", HoCode)
            End If
            If Ptno.Trim <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.PT_NO=?"
                myCommand.Parameters.AddWithValue("?", Ptno)
            End If
            If RequestId <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.PRC_KEY=?"
                myCommand.Parameters.AddWithValue("?", RequestId.Replace("'", ""))
            End If
            ' Unlike the bill branches, this compares the stored request type, so a RequestType
            ' other than the three bill literals can match only here.
            If RequestType <> "" Then
                strQuery = strQuery & " AND PRC_REQTYPE=?"
                myCommand.Parameters.AddWithValue("?", RequestType.Replace("'", ""))
            End If
            ' ORDER BY applies to the whole union and uses the first branch's aliases.
            strQuery = strQuery & "order by PRD_DATE,PTC_PTNAME "

            myCommand.CommandText = strQuery
            ' Load reads every row through the reader before Using closes it.
            Using drData As OleDbDataReader = myCommand.ExecuteReader()
                myTable.Load(drData)
            End Using
            myConnection.Close()
            Return myTable
        Catch ex As Exception
            ' Any failure while building or running the query is logged and becomes Nothing, so
            ' callers must tell Nothing apart from an empty table.
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both paths; the earlier Close runs
            ' only on success.
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a portal user's payment requests, with patient address, email and the mail-sent flag
    ''' (defaulting to 'N'). Status "Pending", the default, keeps only unpaid requests; any other
    ''' value also returns paid ones. Cancelled requests are always left out.
    ''' </summary>
    Public Function GetPaymentRequests(ByVal PortalUser As String, Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal Status As String = "Pending", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal RequestId As String = "") As DataTable
        Dim objClass As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim myCommand As New System.Data.OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim myTable As New DataTable
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            strQuery = "Select PRC_KEY,PRD_DATE,nvl(PRN_REQAMOUNT,0) PRN_REQAMOUNT,PRC_REQTYPE,PAYMENTREQUEST.PT_NO,PAYMENTREQUEST.IP_NO,PRC_REMARKS,"
            strQuery = strQuery & " PRC_CANCEL,PRC_CANCELUSCODE,PRC_CANCELDATE,OPC_KEY,nvl(PRN_PAIDAMOUNT,0) PRN_PAIDAMOUNT ,"
            strQuery = strQuery & " initcap(replace(salutation.sac_alias,'.','')|| '. ' ||patient.PTC_PTNAME) PTC_PTNAME ,PTC_LOADD1,"
            strQuery = strQuery & " PTC_LOADD2,PTC_LOADD3,PTC_LOADD4,ptc_EMAIL,nvl(PRC_MAILSEND,'N') PRC_MAILSEND,users.USC_NAME Username,"
            ' Unlike the pending-bill query, this maps 'O' explicitly, but any other code still
            ' yields "Other".
            strQuery = strQuery & " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"
            strQuery = strQuery & " decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge, "
            strQuery = strQuery & " PAYMENTREQUEST.MH_CODE "
            strQuery = strQuery & " from PAYMENTREQUEST,patient,salutation,users "
            strQuery = strQuery & " where PAYMENTREQUEST.pt_no=patient.pt_no and patient.sa_code=salutation.sa_code(+) and PAYMENTREQUEST.us_code=users.us_code(+) and nvl(PAYMENTREQUEST.PRC_CANCEL,'N')='N' "
            ' The portal filter is always added here, even for an empty PortalUser, which Val
            ' turns into 0.
            strQuery = strQuery & " AND PAYMENTREQUEST.PT_NO in (Select pt_no from portalpatients where PUN_SLNO=" & Val(PortalUser) & " and pt_no is not null)"

            If Ptno.Trim <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.PT_NO=?"
                myCommand.Parameters.AddWithValue("?", Ptno)
            End If
            If Status = "Pending" Then strQuery = strQuery & " AND nvl(PRN_PAIDAMOUNT, 0)=0 "
            If HoCode <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.MH_CODE=?"
                myCommand.Parameters.AddWithValue("?", HoCode)
            End If
            If RequestId <> "" Then
                strQuery = strQuery & " AND PAYMENTREQUEST.PRC_KEY=?"
                myCommand.Parameters.AddWithValue("?", RequestId.Replace("'", ""))
            End If
            ' An omitted Date argument equals Nothing (DateTime.MinValue), which this test
            ' detects. When Fromdate is given, Todate should also be given, because it is
            ' formatted into the upper bound as it stands.
            If Fromdate <> Nothing Then
                ' Both dates are formatted dd/MM/yyyy with the invariant culture to match the
                ' TO_DATE mask. The range runs from 00:00:00 on Fromdate to 23:59:59 on Todate, so
                ' equal dates cover that whole day.
                strQuery = strQuery & " AND PRD_DATE BETWEEN TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                strQuery = strQuery & " AND TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            strQuery = strQuery & " order by PRD_DATE,patient.PTC_PTNAME"

            myCommand.CommandText = strQuery
            Using drData As OleDbDataReader = myCommand.ExecuteReader()
                myTable.Load(drData)
            End Using
            myConnection.Close()
            Return myTable
        Catch ex As Exception
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets PUC_ACTIVATIONID for one portal user inside a transaction. True means the statement ran
    ''' without error, even if no row has that PUN_SLNO, because the affected-row count is not read.
    ''' </summary>
    Public Function UpdateActivationID(ByVal PunCode As Long, ByVal sActivationId As String) As Boolean
        Dim objClass As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim myTrans As OleDb.OleDbTransaction = Nothing
        Dim strQuery As String = ""
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection
            myTrans = myConnection.BeginTransaction
            myCommand.Transaction = myTrans

            ' PunCode is a Long, so it is written into the text as a number; only the activation
            ' id is bound.
            strQuery = "Update PORTALUSER set PUC_ACTIVATIONID=? where PUN_SLNO=" & PunCode
            myCommand.Parameters.AddWithValue("?", sActivationId)
            myCommand.CommandText = strQuery
            myCommand.ExecuteNonQuery()
            myTrans.Commit()
            myConnection.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction returned a transaction before the failure.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reads the highest token and the latest VSD_EDDATE among today's uncancelled visits with
    ''' status C or O. As an aggregate without GROUP BY, it returns exactly one row, with null
    ''' values when nothing matches. An empty code drops its filter. A Nothing argument throws on
    ''' Length and ends in the catch, which returns Nothing.
    ''' </summary>
    Public Function GetNextCallingToken(ByVal HospitalCode As String, ByVal doctorcode As String, ByVal sessioncode As String) As System.Data.DataTable


        Dim objClass As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim myCommand As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim strQuery As String = ""
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection


            ' TRUNC on both sides compares calendar days only, so a visit at any time today
            ' matches.
            strQuery = " SELECT max(VSN_TOKEN) lastToken,max(VSD_EDDATE) currentTimestamp from visitdetl WHERE VSC_STATUS IN ( 'C','O') and NVL(VSC_CANCEL,'N')='N' and TRUNC (VSD_DATE) = TRUNC (SYSDATE) "


            ' The length is tested before trimming, so a value of only spaces still adds the
            ' filter and binds an empty string.
            If HospitalCode.Length > 0 Then
                strQuery = strQuery & "  AND  MH_CODE=?  "
                myCommand.Parameters.AddWithValue("?", HospitalCode.Trim())
            End If

            If doctorcode.Length > 0 Then
                strQuery = strQuery & " AND DO_CODE=?  "
                myCommand.Parameters.AddWithValue("?", doctorcode.Trim())
            End If

            If sessioncode.Length > 0 Then
                strQuery = strQuery & " AND CS_Code=?  "
                myCommand.Parameters.AddWithValue("?", sessioncode.Trim())
            End If

            myCommand.CommandText = strQuery
            Using drData As OleDbDataReader = myCommand.ExecuteReader()
                myTable.Load(drData)
            End Using
            myConnection.Close()
            Return myTable

        Catch ex As Exception
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads a doctor session's teleconsult flag from DOCSESSION, defaulting to 'N' when null. Each
    ''' code adds its filter only when non-empty, so with all codes empty the query returns one row
    ''' per DOCSESSION row.
    ''' </summary>
    Public Function GetTeleconsultEnabled(ByVal doctorcode As String, ByVal HospitalCode As String, ByVal sessioncode As String) As System.Data.DataTable


        Dim objClass As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim myCommand As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim strQuery As String = ""
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            ' "where 1=1" lets every optional filter start with AND.
            strQuery = " SELECT NVL(DOC_TELECONSULT,'N') DOC_TELECONSULT  from DOCSESSION  where 1=1  "

            If HospitalCode.Length > 0 Then
                ' In this table the hospital code column is SSC_MHCODE, not MH_CODE.
                strQuery = strQuery & "  AND  SSC_MHCODE=?  "
                myCommand.Parameters.AddWithValue("?", HospitalCode.Trim())
            End If

            If doctorcode.Length > 0 Then
                strQuery = strQuery & " AND DO_CODE=?  "
                myCommand.Parameters.AddWithValue("?", doctorcode.Trim())
            End If

            If sessioncode.Length > 0 Then
                strQuery = strQuery & " AND CS_Code=?  "
                myCommand.Parameters.AddWithValue("?", sessioncode.Trim())
            End If

            myCommand.CommandText = strQuery
            Using drData As OleDbDataReader = myCommand.ExecuteReader()
                myTable.Load(drData)
            End Using
            myConnection.Close()

            Return myTable


        Catch ex As Exception
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the same flag from Doctor_Multi, filtered by hospital and doctor only, with no
    ''' session. Empty arguments drop their filters, and several rows can come back.
    ''' </summary>
    Public Function GetTimeTeleconsultEnabled(ByVal doctorcode As String, ByVal HospitalCode As String) As System.Data.DataTable


        Dim objClass As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim myCommand As New System.Data.OleDb.OleDbCommand
        Dim myTable As New DataTable
        Dim strQuery As String = ""
        Try
            myConnection.ConnectionString = objClass.GetConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            ' NVL turns a null flag into 'N', so callers see only stored values or 'N'.
            strQuery = " SELECT NVL(DOC_TELECONSULT,'N') DOC_TELECONSULT  from Doctor_Multi  where 1=1  "

            If HospitalCode.Length > 0 Then
                strQuery = strQuery & "  AND  MH_CODE=?  "
                myCommand.Parameters.AddWithValue("?", HospitalCode.Trim())
            End If

            If doctorcode.Length > 0 Then
                strQuery = strQuery & " AND DO_CODE=?  "
                myCommand.Parameters.AddWithValue("?", doctorcode.Trim())
            End If

            myCommand.CommandText = strQuery
            Using drData As OleDbDataReader = myCommand.ExecuteReader()
                myTable.Load(drData)
            End Using
            myConnection.Close()

            Return myTable


        Catch ex As Exception
            ' Logged and returned as Nothing, like the other readers in this class.
            objClass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

End Class
