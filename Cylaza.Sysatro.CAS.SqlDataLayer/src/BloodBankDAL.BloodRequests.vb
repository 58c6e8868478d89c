' Reads blood-request, requested-component, stock-bag and pint-count data for the blood bank from
' an Oracle database through OleDb. Each function opens its own connection from
' AppSettings.GetConnectionString, builds its SQL text piece by piece, and binds values as
' positional '?' parameters. Because the placeholders are positional, the order of the
' AddWithValue calls must follow the order of the placeholders in the text. Results come back as a
' DataTable filled from a data reader, or as one integer from ExecuteScalar. On any exception the
' error is logged through AppSettings.SaveTextToFile, the caller gets Nothing or 0, and Finally
' disposes the command and connection on every path.
#Region "Namespaces"
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class BloodBankDAL

#Region "Doctor blood request"

#Region "To get all Blood request information "
    ''' <summary>
    ''' Returns one request when RequestCode is not blank, otherwise every request of the given
    ''' MH_CODE that is still waiting for cross-matching. Each result row stands for one request
    ''' header, with its detail rows folded into a component summary and a pint total by the shared
    ''' GROUP BY. Returns Nothing on failure, so callers must check for it before reading rows.
    ''' </summary>
    Public Function GetBloodRequests(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dsStudies As DataTable
        Dim cmdStudies As OleDbCommand = New OleDbCommand()
        Dim cnEN As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dsStudies = New DataTable
        Try
            cnEN.ConnectionString = ObjAppSettings.GetConnectionString()
            cnEN.Open()
            cmdStudies.Connection = cnEN
            ' RequestCode must not be Nothing, since Trim is called on it; a blank or all-space
            ' code selects the pending-list query instead of a single request.
            If RequestCode.Trim.Length > 0 Then
                sSQL = "select RH.BR_CODE RequestCode, RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE, RH.BR_EMERGENCY, RH.BR_PATIENTID PatientID,initcap(RH.BR_COMMONREMARKS) REMARKS,"
                ' The salutation subquery is not in the GROUP BY, so the name is wrapped in MAX;
                ' for one patient per request every row carries the same value.
                sSQL = sSQL & "  max ( initcap((select salutation.sac_alias from salutation where salutation.sa_code = p.sa_code) || '.' || P.PTC_PTNAME)) PatientName,"
                ' Zero or null age parts are dropped, so 5 years, 0 months and 3 days becomes "5Y
                ' 3D " with its trailing space.
                sSQL = sSQL & "  decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ')  Age,"
                ' Any sex code other than M, F or T falls through to the default 'Other'.
                sSQL = sSQL & "  decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, RH.BR_IPNO IPNO,"
                sSQL = sSQL & "  B.BDC_NO BedNo,initcap( R.RSC_DESC) Indication,"
                ' XMLAGG adds a comma after each detail row, giving text like
                ' "A-nbsp-2,B-nbsp-1,". SUBSTR then cuts up to the last comma found by INSTR with
                ' -1, leaving "A-nbsp-2,B-nbsp-1". Component R001 also carries its RBC type name
                ' in parentheses.
                sSQL = sSQL & "  SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  "
                sSQL = sSQL & " '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',"
                sSQL = sSQL & " C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , ',', -1)-1)  RequstedComponents,"
                sSQL = sSQL & "  G.BGC_ALIAS BloodGroup, decode(RH.BR_PRETRANSFUSE,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKPRETRANSFUSE)) ,'No') PreTransfuse,"
                sSQL = sSQL & "  decode(RH.BR_REASONPRETRANSFUSE ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKREASON )) ,'No') PreTransfuseReaction, decode(RH.BR_PREGHO ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKSPREGHO )) ,'No') HOpregnancy, "
                sSQL = sSQL & "  RH.BR_REQUESTEDDT  RequestedAT,   RH.BR_REQUIREDDT RequiredAT, 'Dr. ' || initcap(DR.DOC_NAME) Doctor, RH.BR_REQUESTEDDOCTOR DoctorCode,"
                sSQL = sSQL & " DECODE(RH.BR_GROUPTESTLAB,'I','In House','O','Outside','T','To be done') TestDone,"
                sSQL = sSQL & " RH.BR_UNDERPROCESS,DECODE(RH.BR_UNDERPROCESS,'Y','Under Processing','N','Requested') StatCol,"
                ' CNT is the sum of pints over all detail rows of the request, for example 2 + 1 =
                ' 3 for the two rows above.
                sSQL = sSQL & " RH.BR_REMARKS,initcap(DP.DPC_DESC) DPC_DESC,SUM(RD.BRD_PINTS) CNT ,NVL(RH.BRC_CROSSMATCHCOMPLETE,'N')BRC_CROSSMATCHCOMPLETE, "
                sSQL = sSQL & "  RH.BRC_DIAGNOSIS, RH.BRC_BLOODBORN, RH.BRC_BLOODBORNREM, RH.BRC_HB,"
                sSQL = sSQL & "  RH.BRC_REQUIRED, RH.BRC_HDNB, RH.BRC_STILLBIRTH,P.PTC_LOADD1,P.PTC_LOADD2,P.PTC_LOADD3,P.PTC_LOADD4, "
                sSQL = sSQL & "  nvl(RH.BRC_WHOLEBLOOD,'N') BRC_WHOLEBLOOD, nvl(RH.BRC_PACKEDRED,'N') BRC_PACKEDRED, nvl(RH.BRC_FRESHFROZEN,'N') BRC_FRESHFROZEN,"
                sSQL = sSQL & "  nvl(RH.BRC_PLATELET,'N') BRC_PLATELET, nvl(RH.BRC_CRYOPRECIPITATE,'N') BRC_CRYOPRECIPITATE, RH.BRC_REQOTHERS,NVL(R.RSC_COLOR,'N') RSC_COLOR "
                ' Joins marked (+) are outer, so a request still appears without a blood group,
                ' RBC type, admission, bed, speciality or department. Patient, doctor, indication
                ' and component must exist, or the detail row is dropped.
                sSQL = sSQL & "   from BloodRequestHDR RH, BloodRequestDTL RD, BloodComponent C, BloodGroup G, Patient P, Doctor DR, ADMNREASON R,"
                sSQL = sSQL & "   IPADMISS A, BED B, BloodRBCTypes T,speciality SP,department DP where T.BRT_TYPECODE(+)=RD.BRD_TYPE and"
                sSQL = sSQL & "  RH.BR_CODE=RD.BRD_BRCODE and RD.BRD_COMPONENT=C.BC_CODE and G.BG_CODE(+)=RH.BR_BLOODGROUP  and P.PT_NO=RH.BR_PATIENTID and "
                sSQL = sSQL & " DR.DO_CODE=RH.BR_REQUESTEDDOCTOR and R.RS_CODE=RH.BR_INDICATION  and A.IP_NO(+)=RH.BR_IPNO  AND B.BD_CODE(+) = A.BD_CODE and "
                sSQL = sSQL & " DR.SP_CODE=SP.SP_CODE(+) and SP.DP_CODE=DP.DP_CODE(+)"
                ' BR_CODE comes before MH_CODE in the text, so the two parameters are added in
                ' that order.
                sSQL = sSQL + " and RH.BR_CODE=? and RH.MH_CODE=?"
                cmdStudies.Parameters.AddWithValue("?", RequestCode.Trim)
                ' A Nothing MHCODE is bound as an empty string rather than left unbound, so the
                ' placeholder count still matches the parameter count.
                cmdStudies.Parameters.AddWithValue("?", If(MHCODE, ""))
            Else
                sSQL = "select RH.BR_CODE RequestCode, RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE, RH.BR_EMERGENCY, RH.BR_PATIENTID PatientID,initcap(RH.BR_COMMONREMARKS) REMARKS,"
                sSQL = sSQL & "  max ( initcap((select salutation.sac_alias from salutation where salutation.sa_code = p.sa_code) || '.' || P.PTC_PTNAME)) PatientName, decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ')  Age,"
                sSQL = sSQL & "  decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, RH.BR_IPNO IPNO, B.BDC_NO BedNo,"
                sSQL = sSQL & "  initcap(R.RSC_DESC) Indication, SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',"
                sSQL = sSQL & " C.BCC_COMPONENTNAME) ||  '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , 1,"
                sSQL = sSQL & "  INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ||"
                sSQL = sSQL & " '-nbsp-' || RD.BRD_PINTS),',').EXTRACT('//text()'))) , ',', -1)-1)  RequstedComponents, G.BGC_ALIAS BloodGroup,"
                sSQL = sSQL & "  decode(RH.BR_PRETRANSFUSE,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKPRETRANSFUSE)) ,'No') PreTransfuse,"
                sSQL = sSQL & "  decode(RH.BR_REASONPRETRANSFUSE ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKREASON )) ,'No') PreTransfuseReaction,"
                sSQL = sSQL & "  decode(RH.BR_PREGHO ,'Y','Yes' || ', '||trim(initcap(RH.BR_REMARKSPREGHO )) ,'No') HOpregnancy,  RH.BR_REQUESTEDDT  RequestedAT,"
                sSQL = sSQL & "   RH.BR_REQUIREDDT  RequiredAT, 'Dr. ' || initcap(DR.DOC_NAME) Doctor, RH.BR_REQUESTEDDOCTOR DoctorCode,"
                sSQL = sSQL & " DECODE(RH.BR_GROUPTESTLAB,'I','In House','O','Outside','T','To be done') TestDone,RH.BR_UNDERPROCESS,"
                sSQL = sSQL & " DECODE(RH.BR_UNDERPROCESS,'Y','Under Processing','N','Requested') StatCol,RH.BR_REMARKS,initcap(DP.DPC_DESC) DPC_DESC,"
                sSQL = sSQL & "  RH.BRC_DIAGNOSIS, RH.BRC_BLOODBORN, RH.BRC_BLOODBORNREM, RH.BRC_HB,"
                sSQL = sSQL & "  RH.BRC_REQUIRED, RH.BRC_HDNB, RH.BRC_STILLBIRTH,P.PTC_LOADD1,P.PTC_LOADD2,P.PTC_LOADD3,P.PTC_LOADD4, "
                sSQL = sSQL & "  nvl(RH.BRC_WHOLEBLOOD,'N') BRC_WHOLEBLOOD, nvl(RH.BRC_PACKEDRED,'N') BRC_PACKEDRED, nvl(RH.BRC_FRESHFROZEN,'N') BRC_FRESHFROZEN,"
                sSQL = sSQL & "  nvl(RH.BRC_PLATELET,'N') BRC_PLATELET, nvl(RH.BRC_CRYOPRECIPITATE,'N') BRC_CRYOPRECIPITATE, RH.BRC_REQOTHERS, "
                sSQL = sSQL & " SUM(RD.BRD_PINTS) CNT,NVL(R.RSC_COLOR,'N') RSC_COLOR from BloodRequestHDR RH, BloodRequestDTL RD, BloodComponent C, BloodGroup G, Patient P, Doctor DR,"
                sSQL = sSQL & "  ADMNREASON R,  IPADMISS A, BED B, BloodRBCTypes T,speciality SP,department DP where T.BRT_TYPECODE(+)=RD.BRD_TYPE and "
                sSQL = sSQL & " RH.BR_CODE=RD.BRD_BRCODE and RD.BRD_COMPONENT=C.BC_CODE and G.BG_CODE(+)=RH.BR_BLOODGROUP  and P.PT_NO=RH.BR_PATIENTID and "
                sSQL = sSQL & " DR.DO_CODE=RH.BR_REQUESTEDDOCTOR and R.RS_CODE=RH.BR_INDICATION  and A.IP_NO(+)=RH.BR_IPNO and B.BD_CODE(+) = A.BD_CODE "
                ' The list mode keeps only requests with no BR_CrossMatch value and, via the
                ' clause appended below, a cross-match-complete flag that is 'N' or null.
                sSQL = sSQL & " and BR_CrossMatch is NULL and DR.SP_CODE=SP.SP_CODE(+) and SP.DP_CODE=DP.DP_CODE(+) and RH.MH_CODE=? "
                cmdStudies.Parameters.AddWithValue("?", If(MHCODE, ""))
                ' This clause holds no placeholder, so appending it after the parameter was bound
                ' leaves the binding order intact.
                sSQL = sSQL & " AND NVL(RH.BRC_CROSSMATCHCOMPLETE,'N')='N'"
            End If

            ' Both branches share this GROUP BY, so any non-aggregated column added to either
            ' SELECT list must also be added here, or Oracle rejects the query.
            sSQL = sSQL & " group by RD.BRD_BRCODE, RH.BR_CODE, G.BGC_ALIAS, RH.BR_PRETRANSFUSE, RH.BR_REMARKPRETRANSFUSE, RH.BR_REASONPRETRANSFUSE, RH.BR_REMARKREASON,"
            sSQL = sSQL & "  RH.BR_PREGHO, RH.BR_REMARKSPREGHO, RH.BR_REQUESTEDDT, RH.BR_REQUIREDDT,RH.BR_PATIENTID,P.PTC_PTNAME,RH.BR_IPNO,DR.DOC_NAME, R.RSC_DESC,"
            sSQL = sSQL & "  RH.BR_REQUESTEDDOCTOR, P.PTC_SEX, A.PTN_YEARAGE, A.PTN_MONTHAGE, A.PTN_DAYAGE, B.BDC_NO, RH.BR_GROUPTESTLAB, RH.BR_REQUESTTYPE,"
            sSQL = sSQL & "  RH.BR_EMERGENCY,RH.BR_GROUPTESTLAB,RH.BR_UNDERPROCESS,RH.BR_REMARKS,RH.BR_COMMONREMARKS,DP.DPC_DESC,BRC_CROSSMATCHCOMPLETE, "
            sSQL = sSQL & "  RH.BRC_DIAGNOSIS, RH.BRC_BLOODBORN, RH.BRC_BLOODBORNREM, RH.BRC_HB,"
            sSQL = sSQL & "  RH.BRC_REQUIRED, RH.BRC_HDNB, RH.BRC_STILLBIRTH,P.PTC_LOADD1,P.PTC_LOADD2,P.PTC_LOADD3,P.PTC_LOADD4, "
            sSQL = sSQL & "  nvl(RH.BRC_WHOLEBLOOD,'N') , nvl(RH.BRC_PACKEDRED,'N') , nvl(RH.BRC_FRESHFROZEN,'N') ,"
            sSQL = sSQL & "  nvl(RH.BRC_PLATELET,'N') , nvl(RH.BRC_CRYOPRECIPITATE,'N') , RH.BRC_REQOTHERS,NVL(R.RSC_COLOR,'N')  "
            ' Sorting converts BR_CODE to a number, newest (highest) code first. A code that is
            ' not numeric makes the query fail, which is logged and returns Nothing.
            sSQL = sSQL & " order by to_number(RH.BR_CODE)  desc"
            cmdStudies.CommandText = sSQL
            ' Load reads the whole result into the table before the reader is closed by Using, so
            ' the table stays usable after the connection is disposed.
            Using drStudies As OleDbDataReader = cmdStudies.ExecuteReader
                dsStudies.Load(drStudies)
            End Using
            Return dsStudies
        Catch cn As Exception
            ' The message records class name, method name, exception text and the current request
            ' URL, and relies on HttpContext.Current being set.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + cn.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            cmdStudies.Dispose()
            cnEN.Dispose()
        End Try
    End Function
#End Region

#Region "To get Blood Components"
    ''' <summary>
    ''' Lists the detail lines of requests as components, with a display name, an RBC type code and
    ''' the requested pints as MaxPints, sorted by component name. Every filter is optional and is
    ''' added only when its argument is non-empty; sWord and RequestCode must not be Nothing.
    ''' </summary>
    Public Function GetRequestedBloodComponents(ByVal sWord As String, ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dsStudies As DataTable
        Dim cmdStudies As OleDbCommand = New OleDbCommand()
        Dim cnEN As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dsStudies = New DataTable
        Try
            cnEN.ConnectionString = ObjAppSettings.GetConnectionString()
            cnEN.Open()
            cmdStudies.Connection = cnEN
            ' Component R001 is shown with its RBC type name in parentheses; a line with no RBC
            ' type gets TypeCode 'NA', the same default the bag and pint queries use for
            ' comparison.
            sSQL = "select BC.BC_CODE ComponentCode, decode(BC.BC_CODE,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) ComponentName,"
            sSQL = sSQL & " trim(nvl(T.BRT_TYPECODE,'NA')) TypeCode ,RC.BRD_PINTS MaxPints from bloodcomponent BC, BloodRequestDTL RC, BloodRBCTypes T"
            sSQL = sSQL & " where BC.BC_CODE=RC.BRD_COMPONENT and T.BRT_TYPECODE(+)=RC.BRD_TYPE"
            ' Without a request code, the detail lines of every request that pass the other
            ' filters are returned.
            If RequestCode.Trim.Length > 0 Then
                sSQL = sSQL + " and RC.BRD_BRCODE=?"
                cmdStudies.Parameters.AddWithValue("?", RequestCode.Trim)
            End If
            ' The search word is a case-insensitive prefix, so "pla" becomes "PLA%". Any % or _
            ' typed by the user also acts as a LIKE wildcard.
            If sWord.Length > 0 Then
                sSQL = sSQL + " and upper(decode(BC.BC_CODE,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME)) like ? "
                cmdStudies.Parameters.AddWithValue("?", sWord.ToUpper + "%")
            End If
            ' Len returns 0 for Nothing, so a missing MHCODE simply skips the filter instead of
            ' throwing.
            If Len(MHCODE) > 0 Then
                sSQL = sSQL + " and upper(RC.MH_CODE) = ? "
                cmdStudies.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If
            sSQL = sSQL & " order by BC.BCC_COMPONENTNAME"
            cmdStudies.CommandText = sSQL
            Using drStudies As OleDbDataReader = cmdStudies.ExecuteReader
                dsStudies.Load(drStudies)
            End Using
            Return dsStudies
        Catch cn As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + cn.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            cmdStudies.Dispose()
            cnEN.Dispose()
        End Try
    End Function
#End Region

#Region "To get Component Bag No"
    ''' <summary>
    ''' Lists stock bags that have not expired, earliest expiry first, narrowed by component, RBC
    ''' type, bag-number prefix, blood group, MH_CODE and issue status according to the flags
    ''' passed. RightStatus, ComponentRight, assignedComponent, CrossMatchRights and
    ''' RackRequiredOrNot are compared to exact literal values, so any other value turns the related
    ''' filter off.
    ''' </summary>
    Public Function GetComponentBloodBagNos(ByVal sWord As String, ByVal ComponentCode As String, ByVal TypeCode As String, ByVal BloodGroup As String, ByVal CrossMatchRights As String, Optional ByVal ComponentRight As String = "", Optional ByVal MHCODE As String = "", Optional ByVal RightStatus As String = "", Optional ByVal RequestCode As String = "", Optional ByVal assignedComponent As String = "", Optional ByVal RackRequiredOrNot As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dsStudies As DataTable
        Dim cmdStudies As OleDbCommand = New OleDbCommand()
        Dim cnEN As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dsStudies = New DataTable
        Try
            cnEN.ConnectionString = ObjAppSettings.GetConnectionString()
            cnEN.Open()
            cmdStudies.Connection = cnEN
            ' BloodGroupName joins alias and volume, so O+ with volume 350 reads "O+ [Volume : 350
            ' ML]".
            sSQL = "select D.BCSD_FINALBAGNO BagNo, G.BGC_ALIAS||' [Volume : '||trim(initcap(D.BCSD_BLOODVOLUME))||' ML]'  BloodGroupName, D.BCSH_BG_CODE BloodGroupCode,  "
            sSQL = sSQL & "trunc(D.BCSH_EXPIRYDATE) BagExpiry, R.BBRC_RACKNAME RackName, D.BCSD_RACKID RackCode,D.BCSD_SEGMENTNO AS SegmentNo,D.BCSD_BLOODVOLUME from BloodComponentStockDetail D, BloodGroup G, BLOODBANKRACKS R where "
            sSQL = sSQL & "D.BCSH_BG_CODE=G.BG_CODE "
            ' Only "Y" forces an inner join that drops bags without a rack; any other value keeps
            ' unracked bags with an empty rack name.
            If RackRequiredOrNot.Trim = "Y" Then
                sSQL = sSQL & " and D.BCSD_RACKID=R.BBRC_RACKID  "
            Else
                sSQL = sSQL & " and D.BCSD_RACKID=R.BBRC_RACKID(+)  "
            End If

            ' With RightStatus "N" the bags are limited to this component and to unissued status.
            ' With "Y" only unissued status is required, so bags of every component are offered.
            ' Both cases apply only when ComponentRight is empty or "ISSUEALTERNATECOMPONENT".
            If ComponentCode.Trim.Length > 0 Then
                If RightStatus = "N" AndAlso (ComponentRight = "ISSUEALTERNATECOMPONENT" Or ComponentRight = "") Then
                    sSQL = sSQL + " and upper(D.BCSD_COMPONENT)=? and nvl(D.BCSD_ISSUEDSTATUS,'N')='N' "
                    cmdStudies.Parameters.AddWithValue("?", ComponentCode.Trim.ToUpper)
                End If
                If RightStatus = "Y" AndAlso (ComponentRight = "ISSUEALTERNATECOMPONENT" Or ComponentRight = "") Then
                    sSQL = sSQL + " and nvl(D.BCSD_ISSUEDSTATUS,'N')='N' "
                End If
            End If
            ' For bags already assigned, the unissued condition is stripped by exact text match,
            ' which holds no placeholder, so parameter order is unaffected. Bags must then have
            ' status 'A' and be reserved, unprocessed, against this request code.
            If assignedComponent = "Y" Then
                ' Replace only works while this string matches the text appended above character
                ' for character, so edits to either copy must keep them identical.
                sSQL = sSQL.Replace("and nvl(D.BCSD_ISSUEDSTATUS,'N')='N'", "")
                sSQL = sSQL & " and nvl(D.BCSD_ISSUEDSTATUS,'N')='A' and upper(D.BCSD_FINALBAGNO) in (select upper(BLOODCRSMATCHRESERVATION.BSC_BAGNO) BSC_BAGNO "
                sSQL = sSQL & " from BLOODCRSMATCHRESERVATION where BLOODCRSMATCHRESERVATION.BRC_PROCESSED='N' and BLOODCRSMATCHRESERVATION.BR_CODE=?)"
                cmdStudies.Parameters.AddWithValue("?", UCase(Trim(RequestCode)))
            End If
            If TypeCode.Trim.Length > 0 Then
                sSQL = sSQL & " and upper(trim(nvl(D.BCSD_TYPE,'NA')))=?"
                cmdStudies.Parameters.AddWithValue("?", TypeCode.Trim.ToUpper)
            End If
            If sWord.Length > 0 Then
                sSQL = sSQL + " and upper(D.BCSD_FINALBAGNO) like ? "
                cmdStudies.Parameters.AddWithValue("?", sWord.ToUpper + "%")
            End If
            ' Unless the caller holds the "CROSSMATCHOTHERGROUP" right, bags are limited to group
            ' aliases starting with the given group, so "O+" becomes "O+%".
            If CrossMatchRights <> "CROSSMATCHOTHERGROUP" Then
                sSQL = sSQL + " and upper(G.BGC_ALIAS) like ? "
                cmdStudies.Parameters.AddWithValue("?", BloodGroup.ToUpper + "%")
            End If
            If Len(MHCODE) > 0 Then
                sSQL = sSQL & "and upper(D.MH_CODE) = ? "
                cmdStudies.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If
            ' Dates are truncated to the day, so a bag expiring today is still listed.
            sSQL = sSQL & " AND TRUNC (D.BCSH_EXPIRYDATE) >= TRUNC (SYSDATE) "
            sSQL = sSQL & " order by D.BCSH_EXPIRYDATE ASC"
            cmdStudies.CommandText = sSQL
            Using drStudies As OleDbDataReader = cmdStudies.ExecuteReader
                dsStudies.Load(drStudies)
            End Using
            Return dsStudies
        Catch cn As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + cn.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            cmdStudies.Dispose()
            cnEN.Dispose()
        End Try
    End Function
#End Region

#Region "To get maximum number of pint number"
    ''' <summary>
    ''' Returns the next pint number to use for a cross-match, that is the count of matching
    ''' BloodBankCrossMatch rows plus one. It returns 0 on failure, a value the query itself never
    ''' produces, since its smallest result is 1.
    ''' </summary>
    Public Function GetMaxPintNo(ByVal ComponentCode As String, ByVal TypeCode As String, ByVal RequestCode As String, ByVal MHCODE As String) As Integer
        Dim ObjAppSettings As New AppSettings
        Dim cmdStudies As OleDbCommand = New OleDbCommand()
        Dim cnEN As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        Dim IntMaxPintNo As Integer = 0
        Try
            cnEN.ConnectionString = ObjAppSettings.GetConnectionString()
            cnEN.Open()
            cmdStudies.Connection = cnEN
            ' With no matching rows COUNT gives 0, so the first pint is 1; two existing rows give
            ' 3. The "1=1" lets every optional filter start with "and".
            sSQL = "select (NVL(count(BBCM_PintNo),0)+1) PintNo from BloodBankCrossMatch where 1=1"
            If ComponentCode.Trim.Length > 0 Then
                sSQL = sSQL + " and upper(BBCM_ComponentCode)=?"
                cmdStudies.Parameters.AddWithValue("?", ComponentCode.Trim.ToUpper)
            End If
            If RequestCode.Trim.Length > 0 Then
                sSQL = sSQL + " and upper(BBCM_RequestCode)=?"
                cmdStudies.Parameters.AddWithValue("?", RequestCode.Trim.ToUpper)
            End If
            If TypeCode.Trim.Length > 0 Then
                sSQL = sSQL & " and upper(trim(nvl(BBCM_ComponentType,'NA')))=?"
                cmdStudies.Parameters.AddWithValue("?", TypeCode.Trim.ToUpper)
            End If
            If Len(MHCODE) > 0 Then
                sSQL = sSQL + "and upper(MH_CODE) = ? "
                cmdStudies.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If

            cmdStudies.CommandText = sSQL
            ' ExecuteScalar reads the single aggregate value, which Oracle returns as a number and
            ' CInt narrows to Integer.
            IntMaxPintNo = CInt(cmdStudies.ExecuteScalar)
            Return IntMaxPintNo
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmdStudies.Dispose()
            cnEN.Dispose()
        End Try
    End Function
#End Region

#End Region

End Class
