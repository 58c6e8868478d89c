' Reads and updates blood bank data in Oracle through OLE DB, covering blood requests, bag expiry,
' returned bags, component lot numbers and discard reasons. Each method opens its own connection
' string from AppSettings, builds SQL by concatenation with single quotes doubled, and disposes
' the command and connection in Finally. Reads load results into a DataTable or return a scalar.
' On any exception the error goes to AppSettings.SaveTextToFile and the method returns Nothing, or
' False for the update. Several methods read the hospital or user code from the ASP.NET session.
' UpdatePendingBagRemarks is the only writer and runs its statements in one transaction.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Collections.Generic
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class BloodBankDAL


#Region "Get Blood Requested Details.."
    ''' <summary>
    ''' Returns blood request rows with patient, age, bed, doctor, department and requested
    ''' components. With a RequestCode it fetches that request for hospital MHCODE; otherwise it
    ''' fetches every request for MHCODE whose BR_CrossMatch is still NULL. _Filter is appended
    ''' verbatim after the WHERE conditions and before GROUP BY, so it must begin with its own " and
    ''' ...". Because component columns are grouped on, a request with several component codes
    ''' yields one row per code.
    ''' </summary>
    Public Function GetMiddleDataBloodRequests(ByVal RequestCode As String, ByVal MHCODE As String, Optional ByVal _Filter As String = "") As DataTable
        Dim L_objAppSett As New AppSettings
        Dim L_objTable As DataTable
        Dim L_oleCon As New OleDbConnection
        Dim L_oleCmd As New OleDbCommand
        Dim Sqlstr As String = ""
        L_objTable = New DataTable
        Try
            L_oleCon.ConnectionString = L_objAppSett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon
            ' A blank or whitespace-only RequestCode selects the list branch. A Nothing
            ' RequestCode makes Trim throw, so the method logs and returns Nothing.
            If RequestCode.Trim.Length > 0 Then
                ' PatientName is wrapped in max() only to satisfy GROUP BY; it puts the salutation
                ' alias and a dot before the name. Age keeps only non-zero parts, so years 5,
                ' months 0, days 3 gives "5Y 3D ". RequstedComponents joins each detail row as
                ' name-nbsp-pints plus a comma, and SUBSTR up to the last comma drops the trailing
                ' one, so "A-nbsp-2,B-nbsp-1," becomes "A-nbsp-2,B-nbsp-1". For component code
                ' R001 the RBC type name is added in parentheses.
                Sqlstr = "select RH.BR_CODE RequestCode, RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE, " & _
                               "RH.BR_EMERGENCY, RH.BR_PATIENTID PatientID,  " & _
                               " max( initcap((select salutation.sac_alias from salutation where salutation.sa_code = P.sa_code) || '.' || P.PTC_PTNAME)) PatientName," & _
                               " decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ')  Age, " & _
                               "decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, RH.BR_IPNO IPNO, B.BDC_NO BedNo, " & _
                               "R.RSC_DESC Indication, SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , ',', -1)-1)  RequstedComponents, " & _
                               "G.BGC_ALIAS BloodGroup, decode(RH.BR_PRETRANSFUSE,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKPRETRANSFUSE)) ,'No') PreTransfuse, " & _
                               "decode(RH.BR_REASONPRETRANSFUSE ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKREASON )) ,'No') PreTransfuseReaction, " & _
                               "decode(RH.BR_PREGHO ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKSPREGHO )) ,'No') HOpregnancy, RH.BR_REQUESTEDDT RequestedAT, RH.BR_REQUIREDDT RequiredAT, " & _
                               "'Dr. ' || initcap(DR.DOC_NAME) Doctor, RH.BR_REQUESTEDDOCTOR DoctorCode,DECODE(RH.BR_GROUPTESTLAB,'I','In House','O','Outside','T','To be done') TestDone,RH.BR_UNDERPROCESS,"
                ' StatCol maps BR_UNDERPROCESS Y and N to labels; any other value, including NULL,
                ' gives NULL.
                Sqlstr = Sqlstr & "DECODE(RH.BR_UNDERPROCESS,'Y','Under Processing','N','Requested') StatCol,"
                Sqlstr = Sqlstr & "RH.BR_REMARKS,"
                Sqlstr = Sqlstr & "initcap(DP.DPC_DESC) DPC_DESC,"
                Sqlstr = Sqlstr & "decode(C.BCC_EXPTYPE,'M','Month','D','Day') ExType,"
                Sqlstr = Sqlstr & "nvl(C.BCN_EXPLIMIT,0) BCN_EXPLIMIT,"
                ' The (+) outer joins keep a request whose RBC type, blood group, admission, bed,
                ' speciality or department is missing. Patient, doctor, indication, detail and
                ' component are inner joins, so a request lacking any of them is left out.
                Sqlstr = Sqlstr & "nvl(C.BCN_DEFAULTBLOODVOLUME,0) BCN_DEFAULTBLOODVOLUME, C.BC_CODE " & _
                         "from BloodRequestHDR RH, BloodRequestDTL RD, BloodComponent C, BloodGroup G, " & _
                               "Patient P, Doctor DR, ADMNREASON R,  IPADMISS A, BED B, BloodRBCTypes T,speciality SP,department DP " & _
                               "where T.BRT_TYPECODE(+)=RD.BRD_TYPE and RH.BR_CODE=RD.BRD_BRCODE and RD.BRD_COMPONENT=C.BC_CODE and G.BG_CODE(+)=RH.BR_BLOODGROUP  and " & _
                           "P.PT_NO=RH.BR_PATIENTID and " & _
                               "DR.DO_CODE=RH.BR_REQUESTEDDOCTOR and R.RS_CODE=RH.BR_INDICATION  and A.IP_NO(+)=RH.BR_IPNO  AND B.BD_CODE(+) = A.BD_CODE" & _
                        " and DR.SP_CODE=SP.SP_CODE(+) and SP.DP_CODE=DP.DP_CODE(+)"

                ' Quotes in RequestCode and MHCODE are doubled so they stay inside the SQL string
                ' literals.
                Sqlstr = Sqlstr & " and RH.BR_CODE='" & Replace(RequestCode.Trim, "'", "''") & "' and RH.MH_CODE='" & Replace(MHCODE, "'", "''") & "'"

                ' _Filter is trimmed only for the emptiness test; the untrimmed text is what gets
                ' appended.
                If _Filter.Trim.Length > 0 Then
                    Sqlstr = Sqlstr & _Filter
                End If

            Else
                ' The SELECT list must match the single-request query above column for column,
                ' because both share the GROUP BY added below. A column added to one must also be
                ' added to the other and to the GROUP BY.
                Sqlstr = "select RH.BR_CODE RequestCode, RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE, RH.BR_EMERGENCY, RH.BR_PATIENTID PatientID,  " & _
                         " max( initcap((select salutation.sac_alias from salutation where salutation.sa_code = P.sa_code) || '.' || P.PTC_PTNAME)) PatientName," & _
                         " decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ')  Age, " & _
                         "decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, RH.BR_IPNO IPNO, B.BDC_NO BedNo, " & _
                         "R.RSC_DESC Indication, SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , ',', -1)-1)  RequstedComponents, " & _
                         "G.BGC_ALIAS BloodGroup, decode(RH.BR_PRETRANSFUSE,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKPRETRANSFUSE)) ,'No') PreTransfuse, " & _
                         "decode(RH.BR_REASONPRETRANSFUSE ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKREASON )) ,'No') PreTransfuseReaction, " & _
                         "decode(RH.BR_PREGHO ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKSPREGHO )) ,'No') HOpregnancy, RH.BR_REQUESTEDDT RequestedAT, RH.BR_REQUIREDDT RequiredAT, " & _
                         "'Dr. ' || initcap(DR.DOC_NAME) Doctor, RH.BR_REQUESTEDDOCTOR DoctorCode,DECODE(RH.BR_GROUPTESTLAB,'I','In House','O','Outside','T','To be done') TestDone,RH.BR_UNDERPROCESS,"
                Sqlstr = Sqlstr & "DECODE(RH.BR_UNDERPROCESS,'Y','Under Processing','N','Requested') StatCol,"
                Sqlstr = Sqlstr & "RH.BR_REMARKS,"
                Sqlstr = Sqlstr & "initcap(DP.DPC_DESC) DPC_DESC,"
                Sqlstr = Sqlstr & "decode(C.BCC_EXPTYPE,'M','Month','D','Day') ExType,"
                Sqlstr = Sqlstr & "nvl(C.BCN_EXPLIMIT,0) BCN_EXPLIMIT,"
                Sqlstr = Sqlstr & "nvl(C.BCN_DEFAULTBLOODVOLUME,0) BCN_DEFAULTBLOODVOLUME ,C.BC_CODE " & _
                         "from BloodRequestHDR RH, BloodRequestDTL RD, BloodComponent C, BloodGroup G, " & _
                         "Patient P, Doctor DR, ADMNREASON R,  IPADMISS A, BED B, BloodRBCTypes T,speciality SP,department DP " & _
                         "where T.BRT_TYPECODE(+)=RD.BRD_TYPE and RH.BR_CODE=RD.BRD_BRCODE and RD.BRD_COMPONENT=C.BC_CODE and G.BG_CODE(+)=RH.BR_BLOODGROUP  and " & _
                         "P.PT_NO=RH.BR_PATIENTID and " & _
                         "DR.DO_CODE=RH.BR_REQUESTEDDOCTOR and R.RS_CODE=RH.BR_INDICATION  and A.IP_NO(+)=RH.BR_IPNO and B.BD_CODE(+) = A.BD_CODE and" & _
                          " BR_CrossMatch is NULL and DR.SP_CODE=SP.SP_CODE(+) and SP.DP_CODE=DP.DP_CODE(+) and RH.MH_CODE='" & Replace(MHCODE, "'", "''") & "' "
                If _Filter.Trim.Length > 0 Then
                    Sqlstr = Sqlstr & _Filter
                End If
            End If


            ' Each non-aggregated source column in the SELECT must appear here. Otherwise Oracle
            ' rejects the query as not a GROUP BY expression, and the method returns Nothing.
            Sqlstr = Sqlstr & " group by RD.BRD_BRCODE, RH.BR_CODE, G.BGC_ALIAS, RH.BR_PRETRANSFUSE, RH.BR_REMARKPRETRANSFUSE, RH.BR_REASONPRETRANSFUSE, RH.BR_REMARKREASON, " & _
                                "RH.BR_PREGHO, RH.BR_REMARKSPREGHO, RH.BR_REQUESTEDDT, RH.BR_REQUIREDDT,RH.BR_PATIENTID,P.PTC_PTNAME,RH.BR_IPNO,DR.DOC_NAME, R.RSC_DESC, RH.BR_REQUESTEDDOCTOR, P.PTC_SEX, A.PTN_YEARAGE, A.PTN_MONTHAGE, A.PTN_DAYAGE, B.BDC_NO," & _
                                        " RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE, RH.BR_EMERGENCY,RH.BR_GROUPTESTLAB,RH.BR_UNDERPROCESS,RH.BR_REMARKS,DP.DPC_DESC,C.BCC_EXPTYPE,C.BCN_EXPLIMIT,C.BCN_DEFAULTBLOODVOLUME,C.BC_CODE"
            ' to_number needs every BR_CODE read to be numeric text; a non-numeric code raises an
            ' Oracle error, so the method logs and returns Nothing. Descending order puts the
            ' highest request number first.
            Sqlstr = Sqlstr & " order by to_number(RH.BR_CODE)  desc"
            L_oleCmd.CommandText = Sqlstr
            ' Using closes the reader before Finally disposes the command and connection.
            Using dtrLocal As OleDbDataReader = L_oleCmd.ExecuteReader
                L_objTable.Load(dtrLocal)
            End Using
            Return L_objTable

        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request.RawUrl, so it relies on a live web
            ' request. Callers tell failure from no rows by Nothing versus an empty table.
            L_objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try
    End Function
#End Region



    ''' <summary>
    ''' Returns a bag's expiry date as dd/MM/yyyy text for the donor behind screening record
    ''' screeningCode. The date is the current database date plus BLC_NEGDAYS when the donor's group
    ''' has Rh type N, and plus BLC_POSDAYS otherwise. The parameter and result are untyped Object,
    ''' and the result is Nothing when no screening row matches or the query fails.
    ''' </summary>
    Public Function getExpairyDateForBag(screeningCode)
        Dim L_objAppSett As New AppSettings
        Dim L_objTable As DataTable
        Dim L_oleCon As New OleDbConnection
        Dim L_oleCmd As New OleDbCommand
        Dim Sqlstr As String = ""
        L_objTable = New DataTable
        Dim expairyDate
        Try
            L_oleCon.ConnectionString = L_objAppSett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon

            ' The inner SELECT reads bloodbankparameter without a WHERE clause. More than one
            ' parameter row makes the scalar subquery raise an error, and zero rows gives a NULL
            ' date. With BLC_POSDAYS 35 and a positive group, the result is the date 35 days after
            ' sysdate, with the time dropped by to_char.
            Sqlstr = Sqlstr & " SELECT to_char((Sysdate + (SELECT DECODE (BLOODGROUP.BGC_RHTYPE,'N', BLOODBANKPARAMETER.BLC_NEGDAYS,BLOODBANKPARAMETER.BLC_POSDAYS) "

            Sqlstr = Sqlstr & " FROM bloodbankparameter)),'dd/MM/yyyy') "
            Sqlstr = Sqlstr & " ExpiryDate "
            Sqlstr = Sqlstr & " FROM BLOODSCREENINGTESTS, Donorlist, Bloodgroup "
            Sqlstr = Sqlstr & " WHERE BLOODSCREENINGTESTS.BST_DONORID = DONORLIST.DNC_CODE "
            ' Because Bloodgroup is outer-joined, a donor with no matching group has a NULL Rh
            ' type, and DECODE sends that to BLC_POSDAYS.
            Sqlstr = Sqlstr & " AND DONORLIST.DNC_GROUP = BLOODGROUP.BG_CODE(+)"
            Sqlstr = Sqlstr & " and BLOODSCREENINGTESTS.BST_CODE='" & Replace(CStr(screeningCode), "'", "''") & "'"

            L_oleCmd.CommandText = Sqlstr
            ' ExecuteScalar returns the first column of the first row, or Nothing when the
            ' screening code matches no row.
            expairyDate = L_oleCmd.ExecuteScalar
            Return expairyDate

        Catch ex As Exception
            L_objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try
    End Function


#Region "GetBloodBagRetDetl"
    ''' <summary>
    ''' Lists returned-bag detail rows whose stock bag still has BCSD_ISSUEDSTATUS 'R', for the
    ''' hospital code in session key hoCode. UpdatePendingBagRemarks overwrites that status from its
    ''' DTO, so a bag stays listed here only while the new value is still 'R'.
    ''' </summary>
    Public Function GetBloodBagRetDetl() As DataTable

        Dim L_objAppSett As New AppSettings
        Dim L_objTable As DataTable
        Dim L_oleCon As New OleDbConnection
        Dim L_oleCmd As New OleDbCommand
        Dim Sqlstr As String = ""
        L_objTable = New DataTable
        Try
            L_oleCon.ConnectionString = L_objAppSett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon
            Sqlstr = " SELECT bloodbagretdetl.BCSD_FINALBAGNO, "
            Sqlstr = Sqlstr & "       bloodbagretdetl.BRC_REMARKS, "
            Sqlstr = Sqlstr & "       bloodbagretdetl.BRC_SLNO, "
            ' BRC_STATUS holds the readable label and Status keeps the raw code. A code outside
            ' OB, UB, WB, CB and SC gives a NULL label, but the raw code still appears.
            Sqlstr = Sqlstr & "       DECODE (bloodbagretdetl.BRC_STATUS, "
            Sqlstr = Sqlstr & "               'OB', 'Opened Bags', "
            Sqlstr = Sqlstr & "               'UB', 'Unopened Bags', "
            Sqlstr = Sqlstr & "               'WB', 'Warmed Bags', "
            Sqlstr = Sqlstr & "               'CB', 'Cold Bags', "
            Sqlstr = Sqlstr & "               'SC', 'Wastage Bags') BRC_STATUS, "
            Sqlstr = Sqlstr & "       bloodbagretdetl.BRC_STATUS Status, "
            ' A missing wastage quantity is reported as 0. The FFP thawing hours and minutes pass
            ' through unchanged and may be NULL.
            Sqlstr = Sqlstr & "       NVL(bloodbagretdetl.BRN_WASTAGEQTY,0)BRN_WASTAGEQTY, "
            Sqlstr = Sqlstr & "       bloodbagretdetl.BRN_FFPTHAWINGHR, "
            Sqlstr = Sqlstr & "       bloodbagretdetl.BRN_FFPTHAWINGMIN "
            Sqlstr = Sqlstr & "  FROM bloodbagretdetl,bloodcomponentstockdetail "
            Sqlstr = Sqlstr & "   WHERE BLOODBAGRETDETL.BCSD_FINALBAGNO=BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO"
            Sqlstr = Sqlstr & "   and BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'R'"


            ' The hospital filter comes from the hoCode entry of the current request's session.
            Sqlstr = Sqlstr & "  and  MH_CODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("hoCode")), "'", "''") & "'"
            L_oleCmd.CommandText = Sqlstr

            Using dtrLocal As OleDbDataReader = L_oleCmd.ExecuteReader
                L_objTable.Load(dtrLocal)
            End Using
            Return L_objTable
        Catch ex As Exception
            L_objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try
    End Function
#End Region


#Region "UpdatePendingBagRemarks"
    ''' <summary>
    ''' Records the blood bank's receipt of a returned bag. It updates the return detail row, the
    ''' cross-match flags and the stock issued status, and when BloodBagStatus is SC it also inserts
    ''' a BLOODBAGWASTAGE row. All statements share one transaction, so every change is committed,
    ''' or on any exception all are rolled back. Returns True after commit; the Catch has no Return,
    ''' so a failure yields the Boolean default False.
    ''' </summary>
    Public Function UpdatePendingBagRemarks(ByVal _BloodbankDTO As BloodBankPendinReturnedBagDTO) As Boolean

        Dim L_objAppsett As New AppSettings
        Dim L_objDbFuctions As New ClassDbFunctions
        Dim L_objOleDbTransaction As OleDbTransaction
        Dim L_objTable As DataTable
        Dim L_oleCmd As New OleDbCommand
        Dim L_oleCon As New OleDbConnection
        Dim l_sqlQry As String = ""
        L_objTable = New DataTable
        Try
            L_oleCon.ConnectionString = L_objAppsett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon
            ' The command is enlisted in the transaction before any statement runs. OLE DB refuses
            ' to execute a command on a connection with a pending local transaction unless the
            ' command carries that transaction.
            L_objOleDbTransaction = L_oleCon.BeginTransaction()
            L_oleCmd.Transaction = L_objOleDbTransaction


            With _BloodbankDTO
                ' Stamps the return detail row picked by BRC_SLNO with the lab code, marking user,
                ' database time, received remarks and received bag status. If no row has that
                ' serial number nothing changes, and the method still goes on.
                l_sqlQry = "UPDATE BLOODBAGRETDETL SET LT_CODE='" & Replace(.LT_CODE, "'", "''") & "'," _
                         & "BRC_MARKUSCODE='" & Replace(.BRC_MARKUSCODE, "'", "''") & "'," _
                         & "BRC_RECVDON=sysdate ," _
                         & "BRC_RECVDREMARKS='" & Replace(.BRC_RECVDREMARKS, "'", "''") & "'," _
                         & "BRC_RECVDBAGSTATUS='" & Replace(.BRC_RECVDBAGSTATUS, "'", "''") & "'" _
                         & "WHERE BRC_SLNO='" & Replace(.BRC_SLNO, "'", "''") & "' "

                L_oleCmd.CommandText = l_sqlQry
                L_oleCmd.ExecuteNonQuery()

                ' Sets the cross-match flags for the bag within the DTO's hospital.
                ' BCSD_FINALBAGNO is matched against BBCM_BAGNO, so both tables must use the same
                ' bag number.
                l_sqlQry = "UPDATE bloodbankcrossmatch SET BBCM_ISSUE='" & Replace(.BBCM_ISSUE, "'", "''") & "'," _
                           & "BBCM_RETURN='" & Replace(.BBCM_RETURN, "'", "''") & "'," _
                           & "BBCM_UNUSEFUL='" & Replace(.BBCM_UNUSEFUL, "'", "''") & "'" _
                           & "   WHERE BBCM_BAGNO='" & Replace(.BCSD_FINALBAGNO, "'", "''") & "'" _
                           & "    AND MH_CODE='" & Replace(.MH_CODE, "'", "''") & "' "

                L_oleCmd.CommandText = l_sqlQry
                L_oleCmd.ExecuteNonQuery()

                ' Sets the stock row's issued status from the DTO, which decides whether the bag
                ' still shows in GetBloodBagRetDetl.
                l_sqlQry = "UPDATE bloodcomponentstockdetail SET BCSD_ISSUEDSTATUS='" & Replace(.BCSD_ISSUEDSTATUS, "'", "''") & "'" _
                            & "    WHERE BCSD_FINALBAGNO='" & Replace(.BCSD_FINALBAGNO, "'", "''") & "'" _
                            & "     AND MH_CODE='" & Replace(.MH_CODE, "'", "''") & "' "

                L_oleCmd.CommandText = l_sqlQry
                L_oleCmd.ExecuteNonQuery()

                ' Only an exact SC, the code GetBloodBagRetDetl labels as wastage, writes a
                ' wastage record.
                If .BloodBagStatus = "SC" Then

                    ' Gathers what the wastage row needs from other tables: the request code via
                    ' BLOODBAGRETMAST, the nursing remarks and wastage quantity from the return
                    ' detail, and the nursing station reached through the request's bed. Bed and
                    ' station are outer joins, so NS_CODE may be NULL.
                    l_sqlQry = "SELECT BLOODBAGRETMAST.BR_CODE, " _
                                & "  BLOODBAGRETDETL.BRC_REMARKS NSRemarks, " _
                                & "  NURSTATION.NS_CODE ,BRN_WASTAGEQTY      " _
                            & "  FROM BLOODBAGRETMAST, " _
                            & "  BLOODBAGRETDETL, " _
                            & "  BLOODREQUESTHDR, " _
                            & "  BED, " _
                            & "  NURSTATION " _
                            & "WHERE BLOODBAGRETMAST.BRC_SLNO=BLOODBAGRETDETL.BRC_SLNO " _
                            & "AND BLOODBAGRETMAST.BR_CODE   =BLOODREQUESTHDR.BR_CODE " _
                            & "AND BLOODREQUESTHDR.BR_BEDNO  =BED.BD_CODE(+) " _
                            & "AND NURSTATION.NS_CODE(+)     =BED.NS_CODE "

                    l_sqlQry = l_sqlQry & "AND BLOODBAGRETMAST.BRC_SLNO  ='" & Replace(.BRC_SLNO, "'", "''") & "'"
                    L_oleCmd.CommandText = l_sqlQry
                    ' This read runs on the same command inside the open transaction, so it sees
                    ' the updates just made.
                    Using dtrLocal As OleDbDataReader = L_oleCmd.ExecuteReader
                        L_objTable.Load(dtrLocal)
                    End Using
                    ' With no matching BLOODBAGRETMAST row the insert is skipped, yet the updates
                    ' are still committed. With several rows only the first is used.
                    If Not IsNothing(L_objTable) And L_objTable.Rows.Count > 0 Then

                        l_sqlQry = " INSERT INTO BLOODBAGWASTAGE( " _
                                    & " BRC_SLNO, " _
                                    & "  BR_CODE   , " _
                                    & "  BCSD_FINALBAGNO , " _
                                    & "  LT_CODE     , " _
                                    & "  NS_CODE      , " _
                                    & "  US_CODE    , " _
                                    & "  BWC_BBREMARKS    , " _
                                    & "  BWC_NSREMARKS   , " _
                                    & "  BWD_EDDATE   , " _
                                    & "  BRN_WASTAGEQTY ) VALUES("
                        l_sqlQry = l_sqlQry & " '" & Replace(.BRC_SLNO, "'", "''") & "', "
                        l_sqlQry = l_sqlQry & "  '" & L_objTable.Rows(0).Item("BR_CODE").ToString.Trim.Replace("'", "''") & "'   , "
                        l_sqlQry = l_sqlQry & "  '" & Replace(.BCSD_FINALBAGNO, "'", "''") & "' , "
                        l_sqlQry = l_sqlQry & "  '" & Replace(.LT_CODE, "'", "''") & "'     , "

                        ' A NULL nursing station code is written as an empty quoted literal rather
                        ' than as the text of DBNull.
                        If Not IsDBNull(L_objTable.Rows(0).Item("NS_CODE")) Then
                            l_sqlQry = l_sqlQry & "  '" & L_objTable.Rows(0).Item("NS_CODE").ToString.Trim.Replace("'", "''") & "' , "
                        Else
                            l_sqlQry = l_sqlQry & " '' , "
                        End If

                        ' US_CODE comes from session key UserCode, not from the DTO, so the call
                        ' has to run within the user's session.
                        l_sqlQry = l_sqlQry & "  '" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "'    , "
                        ' BWC_BBREMARKS takes the blood bank's received remarks, while
                        ' BWC_NSREMARKS takes the remarks already stored on the return detail.
                        l_sqlQry = l_sqlQry & "  '" & Replace(.BRC_RECVDREMARKS, "'", "''") & "'    , "
                        l_sqlQry = l_sqlQry & "  '" & L_objTable.Rows(0).Item("NSRemarks").ToString.Replace("'", "''") & "'   , "

                        l_sqlQry = l_sqlQry & "  SYSDATE   , "
                        ' The quantity is inserted as an unquoted number from the looked-up row,
                        ' so 150 gives "150 )". A NULL quantity becomes SQL NULL so the statement
                        ' stays valid.
                        If Not IsDBNull(L_objTable.Rows(0).Item("BRN_WASTAGEQTY")) Then
                            l_sqlQry = l_sqlQry & "  " & L_objTable.Rows(0).Item("BRN_WASTAGEQTY") & " ) "
                        Else
                            l_sqlQry = l_sqlQry & "  NULL ) "
                        End If


                        L_oleCmd.CommandText = l_sqlQry
                        L_oleCmd.ExecuteNonQuery()
                    End If
                End If

            End With

            ' Commit happens only after every statement has run. Close here is followed by Dispose
            ' in Finally.
            L_objOleDbTransaction.Commit()
            L_oleCon.Close()
            Return True

        Catch ex As Exception
            ' The transaction is Nothing when the failure comes before BeginTransaction, such as a
            ' failed Open, so no rollback is attempted then.
            If L_objOleDbTransaction IsNot Nothing Then
                If L_objOleDbTransaction IsNot Nothing Then L_objOleDbTransaction.Rollback()
            End If
            L_objAppsett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try

    End Function

#End Region

#Region "getComponentHeaderLotNo"
    ''' <summary>
    ''' Returns the BCSH_LOTNO values of the component stock headers for bleedCode at the session's
    ''' hoCode hospital. The table may hold zero, one or several rows.
    ''' </summary>
    Function getComponentHeaderLotNo(bleedCode As String) As DataTable

        Dim L_objAppSett As New AppSettings
        Dim L_objTable As DataTable
        Dim L_oleCon As New OleDbConnection
        Dim L_oleCmd As New OleDbCommand
        Dim Sqlstr As String = ""
        L_objTable = New DataTable
        Try
            L_oleCon.ConnectionString = L_objAppSett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon
            Sqlstr = " SELECT  BCSH_LOTNO"
            Sqlstr = Sqlstr & " FROM BLOODCOMPONENTSTOCKHEADER  where BCSH_BLEEDCODE ='" & Replace(bleedCode, "'", "''") & "'"

            Sqlstr = Sqlstr & "  and  MH_CODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("hoCode")), "'", "''") & "'"
            L_oleCmd.CommandText = Sqlstr

            Using dtrLocal As OleDbDataReader = L_oleCmd.ExecuteReader
                L_objTable.Load(dtrLocal)
            End Using
            Return L_objTable
        Catch ex As Exception
            L_objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try
    End Function
#End Region
    'Function to get List of Discard Reasons
    Public Function GetDiscardReason(ByVal sWord As String) As DataTable
        ' Returns active (RSC_STATUS Y) cancel reasons of type B as RS_CODE and RSC_DESC, sorted
        ' by description. A non-empty sWord is trimmed, upper-cased and matched anywhere in
        ' RSC_DESC with LIKE. Under Oracle's default binary comparison this matches only
        ' descriptions containing the upper-case text. Nothing or an empty sWord returns every
        ' active reason.
        Dim L_objAppSett As New AppSettings
        Dim L_objTable As DataTable
        Dim L_oleCon As New OleDbConnection
        Dim L_oleCmd As New OleDbCommand
        Dim Sqlstr As String = ""
        L_objTable = New DataTable
        Try

            L_oleCon.ConnectionString = L_objAppSett.GetConnectionString
            L_oleCon.Open()
            L_oleCmd.Connection = L_oleCon
            Sqlstr = Sqlstr & "SELECT RS_CODE, "
            Sqlstr = Sqlstr & "  RSC_DESC "
            Sqlstr = Sqlstr & "FROM CANCELREASON "
            Sqlstr = Sqlstr & "WHERE RSC_TYPE='B' "
            ' Length is tested before Trim, so a whitespace-only sWord adds LIKE '%%', which
            ' matches every non-NULL description.
            If Not IsNothing(sWord) AndAlso sWord.Length > 0 Then
                Sqlstr = Sqlstr & "AND RSC_DESC LIKE '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            Sqlstr = Sqlstr & "AND RSC_STATUS='Y'"

            Sqlstr = Sqlstr & " ORDER BY RSC_DESC "
            L_oleCmd.CommandText = Sqlstr
            Using dtrLocal As OleDbDataReader = L_oleCmd.ExecuteReader
                L_objTable.Load(dtrLocal)
            End Using
            Return L_objTable

        Catch ex As Exception
            L_objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            L_oleCmd.Dispose()
            L_oleCon.Dispose()
        End Try
    End Function


End Class
