' Builds and runs one Oracle query over OleDb that lists insurance pre-requests together with
' patient, insurer, policy, doctor, bed and latest-query details, and returns them as a DataTable.
' Two SELECTs with the same column layout are combined with UNION ALL. The first covers
' pre-requests without a TPA code and fills TpaName with ''. The second covers those with a TPA
' code and joins the TPA master. Each half gets the same optional filters in the same order:
' hospital code, date range, the caller's raw filter text, status, and policy hospital code. The
' union is wrapped in an outer SELECT so the whole result can be sorted by request date.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Globalization
Imports System.Web


Partial Public Class InsuranceDAL

#Region "To get the PreRequest for Patient"

    ''' <summary>
    ''' Returns an empty table when nothing matches and Nothing when any step throws, because the
    ''' catch block swallows the exception. Callers must therefore check for Nothing separately from
    ''' Rows.Count.
    ''' </summary>
    Public Function GetInsurancePreRequestList(ByVal dFromDate As Date, ByVal dToDate As Date, ByVal Status As String, Optional ByVal sFilter As String = "") As DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim oleDbConnection As New System.Data.OleDb.OleDbConnection
        ' Supplies the connection string here and the error logger used in the catch block.
        Dim ClsAppSetting As New AppSettings
        Dim str As String = ""
        Dim dtPreRequestList As New DataTable

        Try

            oleDbConnection.ConnectionString = ClsAppSetting.GetConnectionString()
            oleDbConnection.Open()
            cmd.Connection = oleDbConnection

            ' CentralHospital is read as a late-bound Object. A missing session value compares
            ' equal to "", so it fails the "Y" tests below and no hospital-code filter is added.
            Dim vstrCh As Object = Web.HttpContext.Current.Session("CentralHospital")
            ' A missing "Multi" app setting is treated as "N", which suppresses the POLICYMASTER
            ' hospital-code filter.
            Dim strMulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")

            If IsNothing(strMulti) Then
                strMulti = "N"
            End If

            ' The outer SELECT * wrapper lets the final ORDER BY refer to the PreReqDate alias
            ' across both halves of the union.
            str = " SELECT * FROM ( SELECT "
            str = str + "   IPM.INSPRE_SLNO PreReqSlNo,"
            str = str + "   IPM.PRE_NO PreReqNo,"
            ' INSPRE_EXTSTATUS chooses which set of values a row shows: 'N' gives the original
            ' request date, amount, days and approval fields, and 'E' gives the extension ones.
            ' Any other value, including NULL, makes these DECODE columns NULL, even though
            ' ExtendStatus itself reports NULL as 'N'.
            str = str + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSPRE_DATE,'E',IPM.INS_EXTDATE), 'dd/mm/yyyy') PreReqDate,"
            str = str + "   IPM.PT_NO PatientNo,"
            str = str + "   IPM.TP_CODE TpaCode,"
            str = str + "   IPM.IN_CODE InsCode,"
            str = str + "   IPM.PO_CODE PolicyCode,"
            str = str + "   IPM.PO_TYPE PolicyType,"
            str = str + "   IPM.INS_POLICYNO PolicyNo,"
            str = str + "   InitCap(Da.Doc_Name) DoctorName,"
            ' This exact comparison is not trimmed. Status "P" drops BedNo, and the second half
            ' uses the same test so both column lists keep the same count. "P" matches none of the
            ' status branches below, so it adds no status filter.
            If Status <> "P" Then
                str = str + "   B.BDC_NO BedNo,"
            End If

            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSPRE_AMT,'E',IPM.INSPRE_EXTAMT) PreReqAmnt,"

            str = str + "   IPM.INSPRE_REQ_USER PreReqUser,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_STAYDAY,'E',IPM.INS_EXTSTAYDAY)  NoOfDays,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSAPPROVCODE,'E',IPM.EXTAPPROVCODE)  ApproveCode,"
            str = str + "   IPM.INSPRE_REMARK PreReqRemarks,"
            str = str + "   NVL(IPM.INSPRE_STATUS,'N') PreReqStatus,"
            str = str + "   NVL(IPM.INSPRE_EXTSTATUS,'N') ExtendStatus,"
            str = str + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVDATE,'E',IPM.INS_EXTAPPROVDATE), 'dd/mm/yyyy') ApprDate,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVAMT,'E',IPM.INS_EXTAPPROVAMT) ApprAmnt,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPOVENTED_USER,'E',IPM.INS_EXTAPPOVENTED_USER) ApprUser,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROV_REMARK,'E',IPM.INS_EXTAPPROV_REMARK) ApprRemarks,"
            str = str + "   TO_CHAR (IPM.EDIT_DATE, 'dd/mm/yyyy') EditDate,"
            str = str + "   IPM.EDIT_USER EditUser,"
            str = str + "   TO_CHAR (IPM.CANCEL_DTE, 'dd/mm/yyyy') CancelDate,"
            str = str + "   IPM.CANCEL_USER CancelUser,"
            str = str + "   IPM.INS_CANCEL CancelStatus,"
            str = str + "   IPM.CANCEL_REMARK CancelRemarks,"
            str = str + "   IM.INC_DESC InsDesc,"
            str = str + "   IM.INC_CONTACTNO InsContactNo,"
            str = str + "   IM.INC_PERSON InsContactPerson,"
            str = str + "   IM.IND_GRACEPERIOD InsGracePeriod,"
            str = str + "   IM.INC_BILLMODE InsBillMode,"
            ' This empty placeholder keeps TpaName in the same position as TPM.TPA_NAME in the
            ' second half, so the union's columns line up.
            str = str + "   '' TpaName,"
            str = str + "   POM.POC_NAME PolicyName,"
            str = str + "   PM.PTC_PTNAME PatientName,"
            str = str + "   PM.PTC_TYPE PatientType,"
            str = str + "   PM.PTC_PTTYPE PType,"
            str = str + "   PM.PTC_SEX Sex,"
            str = str + "   PM.PTD_DOB Dob,"
            str = str + "   PM.PTN_DAYAGE DayAge,"
            str = str + "   PM.PTN_MONTHAGE MonthAge,PM.PTC_PATIENTIMAGENAME PatientPhoto,"
            str = str + "   PM.PTN_YEARAGE YearAge,"
            str = str + "   PM.PTC_MOBILE PatientMob,IPM.INSPRE_EXTAMT,IPM.INS_EXTSTAYDAY,TO_CHAR (IPM.INS_EXTDATE, 'dd/mm/yyyy') INS_EXTDATE,IPM.INS_EXTREASON, "
            str = str + "   SA.SAC_DESC SalDesc,"
            ' Takes IQC_QUERYASKTO from the query row with the highest IQN_SEQUENCE for this
            ' pre-request. The column is NULL when the pre-request has no query rows.
            str = str + " (select IQC_QUERYASKTO from (select ROWNUM,INS_QUERY.IQC_QUERYASKTO,INS_QUERY.IQC_SLNO from ins_query,INSPREREQMST"
            str = str + " where INS_QUERY.IQC_SLNO=INSPREREQMST.INSPRE_SLNO  order by  ins_query.IQN_SEQUENCE desc ) where ROWNUM   = 1 and IQC_SLNO=IPM.INSPRE_SLNO)  IQC_QUERYASKTO "
            str = str + " FROM "
            str = str + "   INSPREREQMST IPM,"
            str = str + "   INSURANCEMASTER IM,"
            str = str + "   POLICYMASTER POM,"
            str = str + "   PATIENT PM,"
            str = str + "   SALUTATION SA,"
            str = str + "   BED B,"
            str = str + "   Doctor Da "
            str = str + " WHERE "
            str = str + "   IPM.IN_CODE =IM.IN_CODE (+) AND"
            ' The (+) marks an Oracle outer join, so a pre-request with no bed is still listed,
            ' with a NULL BedNo.
            str = str + "   IPM.BD_CODE=B.BD_CODE (+) AND IPM.PO_CODE =POM.PO_CODE AND "
            str = str + "   IM.IN_CODE =POM.IN_CODE  AND "
            ' TP_CODE IS NULL here and IS NOT NULL in the second half split the rows between the
            ' halves. Because of that split, UNION ALL returns no pre-request twice.
            str = str + "   IPM.PT_NO=PM.PT_NO AND IPM.TP_CODE IS NULL AND "
            str = str + "   PM.SA_CODE=SA.SA_CODE AND"
            str = str + "   IPM.INS_DOCODE= Da.DO_CODE(+)"
            If vstrCh = "Y" Then
                str = str + "  AND IPM.MH_CODE    =? "
                ' OleDb binds "?" markers by position, and the "HoCode" name is ignored.
                ' AddWithValue calls must run in the same order as their markers appear in the
                ' text: first-half MH_CODE, first-half POM.mh_code, second-half MH_CODE,
                ' second-half POM.mh_code. If HoCode is missing from the session, ToString throws
                ' and the method returns Nothing.
                cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' An omitted date equals Nothing, which is Date.MinValue, so the date filter is
            ' skipped. Only dFromDate is tested, so a set from-date with a default to-date gives a
            ' range ending in year 0001 and no rows. For example, 5 Mar 2021 to 7 Mar 2021 becomes
            ' 05/03/2021 00:00:00 through 07/03/2021 23:59:59. INSPRE_DATE is matched for 'N' rows
            ' and INS_EXTDATE for 'E' rows, and rows with any other extension status are excluded.
            If (dFromDate <> Nothing) Then
                str = str + " and ((IPM.INSPRE_DATE BETWEEN to_date('" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                str = str + " and  to_date('" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='N' ) "
                str = str + " or"
                str = str + "  (IPM.INS_EXTDATE BETWEEN to_date('" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                str = str + " and  to_date('" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='E' )) "
            End If

            ' sFilter is appended verbatim to both halves, so it must start with its own " AND".
            ' It may only use aliases present in both halves; TPM exists only in the second. A
            ' Nothing sFilter throws on Trim, and the method then returns Nothing.
            If sFilter.Trim.Length > 0 Then
                str = str + sFilter
            End If

            ' Status is matched after trimming. A value that fits no branch adds no status
            ' restriction.
            If Status <> "" Then
                If Status.Trim = "Sent" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('S')"
                ElseIf Status.Trim = "Approved" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('A')"
                ElseIf Status.Trim = "Rejected" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('R')"
                ElseIf Status.Trim = "Pending" Then
                    ' Oracle treats '' as NULL, so "= ''" is never true. "Pending", "PSent",
                    ' "PApproved" and "PRejected" therefore return no rows.
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PSent" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PApproved" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PRejected" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PPending" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('N')"
                ElseIf Status.Trim = "PAll" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('N','I','E')"
                ElseIf Status.Trim = "All" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('S','A','R','Q','D','W')"
                End If
            End If

            ' The policy hospital filter needs both the session flag and the Multi setting to be
            ' "Y". "And" evaluates both comparisons, which is harmless here.
            If vstrCh = "Y" And strMulti = "Y" Then
                str = str + " AND POM.mh_code=? "
                cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            ' Everything appended from here must mirror the first half clause for clause, so that
            ' the column order and the positional parameter order stay aligned.
            str = str + " UNION ALL "

            str = str + " SELECT "
            str = str + "   IPM.INSPRE_SLNO PreReqSlNo,"
            str = str + "   IPM.PRE_NO PreReqNo,"
            str = str + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSPRE_DATE,'E',IPM.INS_EXTDATE), 'dd/mm/yyyy') PreReqDate,"
            str = str + "   IPM.PT_NO PatientNo,"
            str = str + "   IPM.TP_CODE TpaCode,"
            str = str + "   IPM.IN_CODE InsCode,"
            str = str + "   IPM.PO_CODE PolicyCode,"
            str = str + "   IPM.PO_TYPE PolicyType,"
            str = str + "   IPM.INS_POLICYNO PolicyNo,"
            str = str + "   InitCap(Da.Doc_Name) DoctorName,"
            If Status <> "P" Then
                str = str + "   B.BDC_NO BedNo,"
            End If
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSPRE_AMT,'E',IPM.INSPRE_EXTAMT) PreReqAmnt,"
            str = str + "   IPM.INSPRE_REQ_USER PreReqUser,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_STAYDAY,'E',IPM.INS_EXTSTAYDAY)  NoOfDays,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSAPPROVCODE,'E',IPM.EXTAPPROVCODE)  ApproveCode,"
            str = str + "   IPM.INSPRE_REMARK PreReqRemarks,"
            str = str + "   NVL(IPM.INSPRE_STATUS,'N') PreReqStatus,"
            str = str + "   NVL(IPM.INSPRE_EXTSTATUS,'N') ExtendStatus,"
            str = str + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVDATE,'E',IPM.INS_EXTAPPROVDATE), 'dd/mm/yyyy') ApprDate,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVAMT,'E',IPM.INS_EXTAPPROVAMT) ApprAmnt,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPOVENTED_USER,'E',IPM.INS_EXTAPPOVENTED_USER) ApprUser,"
            str = str + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROV_REMARK,'E',IPM.INS_EXTAPPROV_REMARK) ApprRemarks,"
            str = str + "   TO_CHAR (IPM.EDIT_DATE, 'dd/mm/yyyy') EditDate,"
            str = str + "   IPM.EDIT_USER EditUser,"
            str = str + "   TO_CHAR (IPM.CANCEL_DTE, 'dd/mm/yyyy') CancelDate,"
            str = str + "   IPM.CANCEL_USER CancelUser,"
            str = str + "   IPM.INS_CANCEL CancelStatus,"
            str = str + "   IPM.CANCEL_REMARK CancelRemarks,"
            str = str + "   IM.INC_DESC InsDesc,"
            str = str + "   IM.INC_CONTACTNO InsContactNo,"
            str = str + "   IM.INC_PERSON InsContactPerson,"
            str = str + "   IM.IND_GRACEPERIOD InsGracePeriod,"
            str = str + "   IM.INC_BILLMODE InsBillMode,"
            str = str + "   TPM.TPA_NAME TpaName,"
            str = str + "   POM.POC_NAME PolicyName,"
            str = str + "   PM.PTC_PTNAME PatientName,"
            str = str + "   PM.PTC_TYPE PatientType,"
            str = str + "   PM.PTC_PTTYPE PType,"
            str = str + "   PM.PTC_SEX Sex,"
            str = str + "   PM.PTD_DOB Dob,"
            str = str + "   PM.PTN_DAYAGE DayAge,"
            str = str + "   PM.PTN_MONTHAGE MonthAge,PM.PTC_PATIENTIMAGENAME PatientPhoto,"
            str = str + "   PM.PTN_YEARAGE YearAge,"
            str = str + "   PM.PTC_MOBILE PatientMob,IPM.INSPRE_EXTAMT,IPM.INS_EXTSTAYDAY,TO_CHAR (IPM.INS_EXTDATE, 'dd/mm/yyyy') INS_EXTDATE,IPM.INS_EXTREASON, "
            str = str + "   SA.SAC_DESC SalDesc,"
            str = str + " (select IQC_QUERYASKTO from (select ROWNUM,INS_QUERY.IQC_QUERYASKTO,INS_QUERY.IQC_SLNO from ins_query,INSPREREQMST"
            str = str + " where INS_QUERY.IQC_SLNO=INSPREREQMST.INSPRE_SLNO  order by  ins_query.IQN_SEQUENCE desc ) where ROWNUM   = 1 and IQC_SLNO=IPM.INSPRE_SLNO)  IQC_QUERYASKTO "
            str = str + " FROM "
            str = str + "   INSPREREQMST IPM,"
            str = str + "   INSURANCEMASTER IM,"
            ' TPAMASTER is joined only in this half, which is why sFilter cannot refer to TPM
            ' safely.
            str = str + "   TPAMASTER TPM,"
            str = str + "   POLICYMASTER POM,"
            str = str + "   PATIENT PM,"
            str = str + "   SALUTATION SA,"
            str = str + "   BED B,"
            str = str + "   Doctor Da "
            str = str + " WHERE "
            str = str + "   IPM.IN_CODE =IM.IN_CODE (+) AND"
            str = str + "   IPM.TP_CODE=TPM.TP_CODE (+) AND"
            str = str + "   IPM.TP_CODE=POM.TP_CODE (+) AND"
            str = str + "   IPM.TP_CODE IS NOT NULL AND"
            str = str + "   IPM.BD_CODE=B.BD_CODE (+) AND"
            str = str + "   IPM.PO_CODE = POM.PO_CODE AND "
            str = str + "   IPM.PT_NO=PM.PT_NO AND"
            str = str + "   PM.SA_CODE=SA.SA_CODE AND"
            str = str + "   IPM.INS_DOCODE= Da.DO_CODE(+)"
            ' This block repeats the first half's filters in the same order, so each "?" here gets
            ' its own value appended after the first half's values.
            If vstrCh = "Y" Then
                str = str + "  AND IPM.MH_CODE    =? "
                cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            If (dFromDate <> Nothing) Then
                str = str + " and ((IPM.INSPRE_DATE BETWEEN to_date('" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                str = str + " and  to_date('" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='N' ) "
                str = str + " or"
                str = str + "  (IPM.INS_EXTDATE BETWEEN to_date('" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                str = str + " and  to_date('" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='E' )) "
            End If
            If sFilter.Trim.Length > 0 Then
                str = str + sFilter
            End If
            If Status <> "" Then
                If Status.Trim = "Sent" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('S')"
                ElseIf Status.Trim = "Approved" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('A')"
                ElseIf Status.Trim = "Rejected" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('R')"
                ElseIf Status.Trim = "Pending" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PSent" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PApproved" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PRejected" Then
                    str = str + "AND  IPM.INSPRE_SLNO  =''"
                ElseIf Status.Trim = "PPending" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('N')"
                ElseIf Status.Trim = "PAll" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('N','I','E')"
                ElseIf Status.Trim = "All" Then
                    str = str + " and NVL(IPM.INSPRE_STATUS,'N') in('S','A','R','Q','D','W')"
                End If
            End If

            If vstrCh = "Y" And strMulti = "Y" Then
                str = str + " AND POM.mh_code=? "
                cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            ' PreReqDate is a dd/mm/yyyy string, and sorting it as text would put "02/01/2021"
            ' before "10/12/2020". Converting it back with TO_DATE sorts chronologically,
            ' ascending, and Oracle places NULL dates last.
            str = str + " ) Order BY TO_DATE(PreReqDate,'dd/mm/yyyy')"
            cmd.CommandText = str

            ' Load reads the reader to the end before Using disposes it, so the table is complete
            ' before the connection is released.
            Using oleDbDataReader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtPreRequestList.Load(oleDbDataReader)
            End Using


        Catch ex As Exception
            ' The log call reads HttpContext.Current.Request, so this method needs a live request
            ' even when it fails.
            ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Setting the table to Nothing is what signals failure to the caller, since the
            ' exception is not rethrown.
            dtPreRequestList = Nothing
        Finally
            ' The Finally block disposes the command and connection on every path. The connection
            ' is never closed explicitly, so disposing it here is what closes it.
            cmd.Dispose()
            oleDbConnection.Dispose()

        End Try
        Return dtPreRequestList
    End Function

#End Region


End Class
