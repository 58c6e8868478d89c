' Reads blood-request cross-match status and bag lookups through OleDb, using Oracle SQL, for the
' blood bank data layer. The two query methods build one long SELECT that collapses each request's
' detail rows into one display row with patient, doctor and department details. They then split
' requests by comparing the pints asked for against the cross-match rows recorded. A third method
' maps a final bag number to its bleed code. Every method opens its own connection from
' AppSettings and binds positional ? parameters in the order they appear in the SQL. On any
' exception each one logs through AppSettings and returns Nothing or an empty string instead of
' throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection

Imports Cylaza.Sysatro.CAS.CoreBusinessLayer

Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Returns requests for the given MHCODE that have started cross-matching but not finished.
    ''' Such a request is flagged 'P', has at least one cross-match row, and has fewer of those rows
    ''' than the total pints requested. The table has one row per request, with the outer SELECT's
    ''' aliases as columns and the newest request code first. Returns Nothing when the query fails,
    ''' so callers must check before using the table.
    ''' </summary>
    Public Function PartiallyCompletedCrossMatches(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable

        ' Each call creates its own AppSettings, which supplies the connection string and also
        ' does the error logging below.
        Dim oAppSetting As New AppSettings
        Dim dtPartialCrossMatch As DataTable
        Dim oDBConnection As OleDbConnection
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        oDBConnection = New OleDbConnection
        Dim sSQL As String = ""
        dtPartialCrossMatch = New DataTable

        Try
            oDBConnection.ConnectionString = oAppSetting.GetConnectionString()
            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection
            ' The query is built only when RequestCode is blank or whitespace; a non-blank code
            ' leaves sSQL empty. A Nothing RequestCode throws at Trim, which the Catch below turns
            ' into a Nothing result.
            If RequestCode.Trim.Length <= 0 Then
                ' The outer SELECT only re-lists the inner aliases, so that the ORDER BY at the
                ' end can sort on the RequestCode alias after grouping.
                sSQL = " select RequestCode,PatientID,PatientName,Age,Gender,IPNO,BedNo,Indication,RequstedComponents,"
                sSQL = sSQL & " BloodGroup,PreTransfuse,PreTransfuseReaction,HOpregnancy,RequestedAT,RequiredAT,REMARKS,DoctorCode,Doctor,"
                sSQL = sSQL & " DPC_DESC,RequestedBagCount,CrossMatchBagsCount from ( "
                sSQL = sSQL & "select BLOODREQUESTHDR.BR_CODE RequestCode, BLOODREQUESTHDR.BR_PATIENTID PatientID,  " '2
                sSQL = sSQL & "upper(PATIENT.PTC_PTNAME) PatientName,  " '3
                ' Age text joins the three stored parts: 34, 2 and 5 give '34 Y 2 M 5 D'.
                sSQL = sSQL & "(PATIENT.PTN_YEARAGE||' Y '||PATIENT.PTN_MONTHAGE||' M '||PATIENT.PTN_DAYAGE||' D') Age, " '4
                ' DECODE has no default here, so codes other than 'M' and 'F', null included, give
                ' a null Gender.
                sSQL = sSQL & "upper(DECODE (PATIENT.PTC_SEX,  'M', 'Male',  'F', 'Female')) Gender, " '5
                sSQL = sSQL & "BLOODREQUESTHDR.BR_IPNO IPNO, " '6
                sSQL = sSQL & "(select BED.BDC_NO from BED where BED.BD_CODE=BLOODREQUESTHDR.BR_BEDNO) BedNo, " '7
                sSQL = sSQL & "(select ADMNREASON.RSC_DESC from ADMNREASON where ADMNREASON.RS_CODE=BLOODREQUESTHDR.BR_INDICATION) Indication,  " '8
                ' Builds one comma-separated component list per request from its grouped detail
                ' rows. Each row becomes an XML element holding the component name plus ', ', and
                ' xmlagg concatenates them. extract('//text()') strips the tags, and rtrim with ',
                ' ' removes the trailing separator: rows A and B give 'A, B, ', trimmed and
                ' upper-cased to 'A, B'.
                sSQL = sSQL & "upper(rtrim (xmlagg ( "
                sSQL = sSQL & "   case when BLOODREQUESTDTL.BRD_COMPONENT is not null then "
                ' Only component code 'R001' gets its RBC type name appended in parentheses,
                ' looked up by trimmed type code; any other code shows the bare component name.
                sSQL = sSQL & "     xmlelement (e, decode( BLOODREQUESTDTL.BRD_COMPONENT,'R001', "
                sSQL = sSQL & "    BLOODCOMPONENT.BCC_COMPONENTNAME ||'('|| "
                sSQL = sSQL & "    (select BLOODRBCTYPES.BRT_TYPENAME from BloodRBCTypes where trim(BLOODRBCTYPES.BRT_TYPECODE)= trim(BLOODREQUESTDTL.BRD_TYPE)) "
                sSQL = sSQL & "    ||')', BLOODCOMPONENT.BCC_COMPONENTNAME) || ', ') "
                sSQL = sSQL & "   end "
                sSQL = sSQL & " ).extract ('//text()') "
                sSQL = sSQL & ", ', ' "
                sSQL = sSQL & ")) RequstedComponents, " '9
                sSQL = sSQL & "(select BGC_ALIAS from bloodgroup where BLOODGROUP.BG_CODE= BLOODREQUESTHDR.BR_BLOODGROUP) BloodGroup, " '10
                ' Each of the three Y/N flags maps 'Y' to 'Yes, ' plus its trimmed, initcapped
                ' remark, and maps anything else, null included, to 'No'. A 'Y' with a null remark
                ' still gives 'Yes, ', because Oracle concatenation treats null as empty.
                sSQL = sSQL & "DECODE ( "
                sSQL = sSQL & "    BLOODREQUESTHDR.BR_PRETRANSFUSE, "
                sSQL = sSQL & "    'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE)), "
                sSQL = sSQL & "    'No') "
                sSQL = sSQL & "    PreTransfuse, " '11
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKREASON)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    PreTransfuseReaction, " '12
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_PREGHO, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKSPREGHO)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    HOpregnancy, " '13
                ' Dates come back as text in a 12-hour day/month/year form with AM/PM, so callers
                ' receive strings, not DateTime values.
                sSQL = sSQL & " TO_CHAR( BLOODREQUESTHDR.BR_REQUESTEDDT , 'dd/MM/yyyy hh:mi:ss AM') RequestedAT, "
                sSQL = sSQL & "  TO_CHAR( BLOODREQUESTHDR.BR_REQUIREDDT , 'dd/MM/yyyy hh:mi:ss AM') RequiredAT, "
                sSQL = sSQL & " initcap(BLOODREQUESTHDR.BR_COMMONREMARKS) REMARKS, "
                sSQL = sSQL & " BLOODREQUESTHDR.BR_REQUESTEDDOCTOR DoctorCode, "
                sSQL = sSQL & " (select upper('Dr. '||DOCTOR.DOC_NAME) from Doctor where DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR) Doctor, "
                ' The department is reached through the requesting doctor's speciality with outer
                ' joins. A doctor without a speciality or department therefore yields a null
                ' department instead of removing the request.
                sSQL = sSQL & "(SELECT initcap(department.DPC_DESC) FROM department,speciality,Doctor WHERE DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR and Doctor.SP_CODE=speciality.SP_CODE(+) and speciality.DP_CODE=department.DP_CODE(+)) DPC_DESC, "
                ' RequestedBagCount counts detail rows, not pints, so it can differ from the pint
                ' total used in HAVING. Two detail rows of 2 pints each give 2 here but 4 in that
                ' comparison.
                sSQL = sSQL & "(select count(*) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE) RequestedBagCount, "
                ' CrossMatchBagsCount counts every cross-match row for the request code, and it is
                ' the same count the HAVING clause compares.
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE) CrossMatchBagsCount "
                ' These are inner joins. A request with no detail rows or no matching patient is
                ' left out, and a detail row whose component is missing from bloodcomponent adds
                ' nothing.
                sSQL = sSQL & "from BLOODREQUESTHDR, BLOODREQUESTDTL, bloodcomponent, PATIENT "
                sSQL = sSQL & "where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE "
                sSQL = sSQL & "and PATIENT.PT_NO= BLOODREQUESTHDR.BR_PATIENTID  "
                sSQL = sSQL & "and BLOODCOMPONENT.BC_CODE=BLOODREQUESTDTL.BRD_COMPONENT "
                ' OleDb binds ? placeholders by position, not by name, so each AddWithValue must
                ' stay in the same order as its ? in the text. A Nothing MHCODE is sent as an
                ' empty string.
                sSQL = sSQL & "and BLOODREQUESTHDR.MH_CODE=? "
                oDBCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                ' A null completion flag is read as 'N', so only requests explicitly marked 'P'
                ' pass.
                sSQL = sSQL & "AND NVL(BLOODREQUESTHDR.BRC_CROSSMATCHCOMPLETE,'N')='P'"
                ' Grouping by every header and patient column used above collapses the detail rows
                ' to one row per request. Any column added to the SELECT outside an aggregate or
                ' subquery must also be added here.
                sSQL = sSQL & "group by BLOODREQUESTHDR.BR_CODE, BLOODREQUESTHDR.BR_PATIENTID, PATIENT.PTC_PTNAME, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE, PATIENT.PTN_DAYAGE,  "
                sSQL = sSQL & "PATIENT.PTC_SEX, BLOODREQUESTHDR.BR_IPNO, BLOODREQUESTHDR.BR_BEDNO, BLOODREQUESTHDR.BR_INDICATION, BLOODREQUESTHDR.BR_BLOODGROUP, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_PRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE, BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKREASON,BLOODREQUESTHDR.BR_COMMONREMARKS,  "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REMARKSPREGHO, BLOODREQUESTHDR.BR_PREGHO, BLOODREQUESTHDR.BR_REQUESTEDDT, BLOODREQUESTHDR.BR_REQUIREDDT, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REQUESTEDDOCTOR  "
                ' Keeps requests whose pint total exceeds the cross-match count and whose
                ' cross-match count is non-zero. With 3 pints requested, 1 or 2 cross-matches keep
                ' the request, while 0 or 3 drop it. A null pint total fails the comparison and
                ' drops the request.
                sSQL = sSQL & "having( (select sum (BLOODREQUESTDTL.BRD_PINTS) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE)> "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE) and "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE) <>0)  "
                ' Sorting by to_number expects every request code to be numeric text; a
                ' non-numeric code makes the query fail, which returns Nothing.
                sSQL = sSQL & ") order by to_number(RequestCode) desc"
            End If

            oDBCommand.CommandText = sSQL
            ' Load reads the whole result before Return. Leaving the Using closes the reader
            ' before the Finally disposes the command and connection.
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader()
                dtPartialCrossMatch.Load(oDataReader)
                Return dtPartialCrossMatch

            End Using
        Catch ex As Exception
            ' Errors are logged with the class name, method name, message and the current
            ' request's raw URL, and are not rethrown.
            With oAppSetting
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' Nothing, not an empty table, is what signals failure to the caller.
            Return Nothing
        Finally
            ' Disposal runs on success and failure alike, so each call releases its own
            ' connection.
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns requests for the given MHCODE whose cross-matching counts as complete, with the same
    ''' columns and order as PartiallyCompletedCrossMatches. A request qualifies when its
    ''' cross-match row count equals its pint total, whatever its flag. It also qualifies when it is
    ''' flagged 'F' even though the counts differ.
    ''' </summary>
    Public Function FullyCompletedCrossMatches(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable

        Dim oAppSetting As New AppSettings
        Dim dtFullyCompletedCrossMatch As DataTable
        Dim oDBConnection As OleDbConnection
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        oDBConnection = New OleDbConnection
        Dim sSQL As String = ""
        dtFullyCompletedCrossMatch = New DataTable

        Try
            oDBConnection.ConnectionString = oAppSetting.GetConnectionString()
            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection
            ' Same blank-RequestCode guard as the partial method. The SELECT list below copies
            ' that method's list, so a column change must be made in both branches here and in the
            ' partial query.
            If RequestCode.Trim.Length <= 0 Then
                sSQL = " select RequestCode,PatientID,PatientName,Age,Gender,IPNO,BedNo,Indication,RequstedComponents,"
                sSQL = sSQL & " BloodGroup,PreTransfuse,PreTransfuseReaction,HOpregnancy,RequestedAT,RequiredAT,REMARKS,DoctorCode,Doctor,"
                sSQL = sSQL & " DPC_DESC,RequestedBagCount,CrossMatchBagsCount from ( "
                sSQL = sSQL & "select BLOODREQUESTHDR.BR_CODE RequestCode, BLOODREQUESTHDR.BR_PATIENTID PatientID,  " '2
                sSQL = sSQL & "upper(PATIENT.PTC_PTNAME) PatientName,  " '3
                sSQL = sSQL & "(PATIENT.PTN_YEARAGE||' Y '||PATIENT.PTN_MONTHAGE||' M '||PATIENT.PTN_DAYAGE||' D') Age, " '4
                sSQL = sSQL & "upper(DECODE (PATIENT.PTC_SEX,  'M', 'Male',  'F', 'Female')) Gender, " '5
                sSQL = sSQL & "BLOODREQUESTHDR.BR_IPNO IPNO, " '6
                sSQL = sSQL & "(select BED.BDC_NO from BED where BED.BD_CODE=BLOODREQUESTHDR.BR_BEDNO) BedNo, " '7
                sSQL = sSQL & "(select ADMNREASON.RSC_DESC from ADMNREASON where ADMNREASON.RS_CODE=BLOODREQUESTHDR.BR_INDICATION) Indication,  " '8
                sSQL = sSQL & "upper(rtrim (xmlagg ( "
                sSQL = sSQL & "   case when BLOODREQUESTDTL.BRD_COMPONENT is not null then "
                sSQL = sSQL & "     xmlelement (e, decode( BLOODREQUESTDTL.BRD_COMPONENT,'R001', "
                sSQL = sSQL & "    BLOODCOMPONENT.BCC_COMPONENTNAME ||'('|| "
                sSQL = sSQL & "    (select BLOODRBCTYPES.BRT_TYPENAME from BloodRBCTypes where trim(BLOODRBCTYPES.BRT_TYPECODE)= trim(BLOODREQUESTDTL.BRD_TYPE)) "
                sSQL = sSQL & "    ||')', BLOODCOMPONENT.BCC_COMPONENTNAME) || ', ') "
                sSQL = sSQL & "   end "
                sSQL = sSQL & " ).extract ('//text()') "
                sSQL = sSQL & ", ', ' "
                sSQL = sSQL & ")) RequstedComponents, " '9
                sSQL = sSQL & "(select BGC_ALIAS from bloodgroup where BLOODGROUP.BG_CODE= BLOODREQUESTHDR.BR_BLOODGROUP) BloodGroup, " '10
                sSQL = sSQL & "DECODE ( "
                sSQL = sSQL & "    BLOODREQUESTHDR.BR_PRETRANSFUSE, "
                sSQL = sSQL & "    'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE)), "
                sSQL = sSQL & "    'No') "
                sSQL = sSQL & "    PreTransfuse, " '11
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKREASON)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    PreTransfuseReaction, " '12
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_PREGHO, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKSPREGHO)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    HOpregnancy, " '13
                sSQL = sSQL & " TO_CHAR( BLOODREQUESTHDR.BR_REQUESTEDDT , 'dd/MM/yyyy hh:mi:ss AM') RequestedAT, "
                sSQL = sSQL & " TO_CHAR( BLOODREQUESTHDR.BR_REQUIREDDT , 'dd/MM/yyyy hh:mi:ss AM') RequiredAT, "
                sSQL = sSQL & " initcap(BLOODREQUESTHDR.BR_COMMONREMARKS) REMARKS, "
                sSQL = sSQL & " BLOODREQUESTHDR.BR_REQUESTEDDOCTOR DoctorCode, "
                sSQL = sSQL & " (select upper('Dr. '||DOCTOR.DOC_NAME) from Doctor where DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR) Doctor, "
                sSQL = sSQL & "(SELECT initcap(department.DPC_DESC) FROM department,speciality,Doctor WHERE DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR and Doctor.SP_CODE=speciality.SP_CODE(+) and speciality.DP_CODE=department.DP_CODE(+)) DPC_DESC, "
                sSQL = sSQL & "(select count(*) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE) RequestedBagCount, "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE) CrossMatchBagsCount "
                sSQL = sSQL & "from BLOODREQUESTHDR, BLOODREQUESTDTL, bloodcomponent, PATIENT "
                sSQL = sSQL & "where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE "
                sSQL = sSQL & "and PATIENT.PT_NO= BLOODREQUESTHDR.BR_PATIENTID  "
                sSQL = sSQL & "and BLOODCOMPONENT.BC_CODE=BLOODREQUESTDTL.BRD_COMPONENT "
                sSQL = sSQL & "and BLOODREQUESTHDR.MH_CODE=? "
                ' First of the two positional parameters, bound to the ? in the first UNION
                ' branch; its name plays no part in binding.
                oDBCommand.Parameters.AddWithValue("MHCODE1", If(MHCODE, ""))
                ' This first branch has no completion-flag filter, so the counts alone decide.
                sSQL = sSQL & "group by BLOODREQUESTHDR.BR_CODE, BLOODREQUESTHDR.BR_PATIENTID, PATIENT.PTC_PTNAME, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE, PATIENT.PTN_DAYAGE,  "
                sSQL = sSQL & "PATIENT.PTC_SEX, BLOODREQUESTHDR.BR_IPNO, BLOODREQUESTHDR.BR_BEDNO, BLOODREQUESTHDR.BR_INDICATION, BLOODREQUESTHDR.BR_BLOODGROUP, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_PRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE, BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKREASON,BLOODREQUESTHDR.BR_COMMONREMARKS,  "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REMARKSPREGHO, BLOODREQUESTHDR.BR_PREGHO, BLOODREQUESTHDR.BR_REQUESTEDDT, BLOODREQUESTHDR.BR_REQUIREDDT, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REQUESTEDDOCTOR  "
                ' Equal counts select the request, regardless of BRC_CROSSMATCHCOMPLETE. For
                ' example, 3 pints with 3 cross-match rows qualifies, and so does 0 pints with 0
                ' cross-matches.
                sSQL = sSQL & "having( (select sum (BLOODREQUESTDTL.BRD_PINTS) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE)= "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE))  "
                ' The branches cannot overlap, since one needs equal counts and the other unequal,
                ' so UNION ALL never lists a request twice. A null pint total fails both tests,
                ' and that request appears in neither branch.
                sSQL = sSQL & " Union All "
                sSQL = sSQL & "select BLOODREQUESTHDR.BR_CODE RequestCode, BLOODREQUESTHDR.BR_PATIENTID PatientID,  " '2
                sSQL = sSQL & "upper(PATIENT.PTC_PTNAME) PatientName,  " '3
                sSQL = sSQL & "(PATIENT.PTN_YEARAGE||' Y '||PATIENT.PTN_MONTHAGE||' M '||PATIENT.PTN_DAYAGE||' D') Age, " '4
                sSQL = sSQL & "upper(DECODE (PATIENT.PTC_SEX,  'M', 'Male',  'F', 'Female')) Gender, " '5
                sSQL = sSQL & "BLOODREQUESTHDR.BR_IPNO IPNO, " '6
                sSQL = sSQL & "(select BED.BDC_NO from BED where BED.BD_CODE=BLOODREQUESTHDR.BR_BEDNO) BedNo, " '7
                sSQL = sSQL & "(select ADMNREASON.RSC_DESC from ADMNREASON where ADMNREASON.RS_CODE=BLOODREQUESTHDR.BR_INDICATION) Indication,  " '8
                sSQL = sSQL & "upper(rtrim (xmlagg ( "
                sSQL = sSQL & "   case when BLOODREQUESTDTL.BRD_COMPONENT is not null then "
                sSQL = sSQL & "     xmlelement (e, decode( BLOODREQUESTDTL.BRD_COMPONENT,'R001', "
                sSQL = sSQL & "    BLOODCOMPONENT.BCC_COMPONENTNAME ||'('|| "
                sSQL = sSQL & "    (select BLOODRBCTYPES.BRT_TYPENAME from BloodRBCTypes where trim(BLOODRBCTYPES.BRT_TYPECODE)= trim(BLOODREQUESTDTL.BRD_TYPE)) "
                sSQL = sSQL & "    ||')', BLOODCOMPONENT.BCC_COMPONENTNAME) || ', ') "
                sSQL = sSQL & "   end "
                sSQL = sSQL & " ).extract ('//text()') "
                sSQL = sSQL & ", ', ' "
                sSQL = sSQL & ")) RequstedComponents, " '9
                sSQL = sSQL & "(select BGC_ALIAS from bloodgroup where BLOODGROUP.BG_CODE= BLOODREQUESTHDR.BR_BLOODGROUP) BloodGroup, " '10
                sSQL = sSQL & "DECODE ( "
                sSQL = sSQL & "    BLOODREQUESTHDR.BR_PRETRANSFUSE, "
                sSQL = sSQL & "    'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE)), "
                sSQL = sSQL & "    'No') "
                sSQL = sSQL & "    PreTransfuse, " '11
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKREASON)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    PreTransfuseReaction, " '12
                sSQL = sSQL & " DECODE (BLOODREQUESTHDR.BR_PREGHO, "
                sSQL = sSQL & "         'Y', 'Yes' || ', ' || TRIM (INITCAP (BLOODREQUESTHDR.BR_REMARKSPREGHO)), "
                sSQL = sSQL & "         'No') "
                sSQL = sSQL & "    HOpregnancy, " '13
                sSQL = sSQL & " TO_CHAR( BLOODREQUESTHDR.BR_REQUESTEDDT , 'dd/MM/yyyy hh:mi:ss AM') RequestedAT, "
                sSQL = sSQL & " TO_CHAR( BLOODREQUESTHDR.BR_REQUIREDDT , 'dd/MM/yyyy hh:mi:ss AM') RequiredAT, "
                sSQL = sSQL & " initcap(BLOODREQUESTHDR.BR_COMMONREMARKS) REMARKS, "
                sSQL = sSQL & " BLOODREQUESTHDR.BR_REQUESTEDDOCTOR DoctorCode, "
                sSQL = sSQL & " (select upper('Dr. '||DOCTOR.DOC_NAME) from Doctor where DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR) Doctor, "
                sSQL = sSQL & "(SELECT initcap(department.DPC_DESC) FROM department,speciality,Doctor WHERE DOCTOR.DO_CODE =BLOODREQUESTHDR.BR_REQUESTEDDOCTOR and Doctor.SP_CODE=speciality.SP_CODE(+) and speciality.DP_CODE=department.DP_CODE(+)) DPC_DESC, "
                sSQL = sSQL & "(select count(*) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE) RequestedBagCount, "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE) CrossMatchBagsCount "
                sSQL = sSQL & "from BLOODREQUESTHDR, BLOODREQUESTDTL, bloodcomponent, PATIENT "
                sSQL = sSQL & "where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE "
                sSQL = sSQL & "and PATIENT.PT_NO= BLOODREQUESTHDR.BR_PATIENTID  "
                sSQL = sSQL & "and BLOODCOMPONENT.BC_CODE=BLOODREQUESTDTL.BRD_COMPONENT "
                sSQL = sSQL & "and BLOODREQUESTHDR.MH_CODE=? "
                ' Binds the second branch's ?, so it must be added after MHCODE1.
                oDBCommand.Parameters.AddWithValue("MHCODE2", If(MHCODE, ""))
                ' Only requests explicitly flagged 'F' pass here; a null flag counts as 'N'.
                sSQL = sSQL & "AND NVL( BLOODREQUESTHDR.BRC_CROSSMATCHCOMPLETE,'N')='F' "
                sSQL = sSQL & "group by BLOODREQUESTHDR.BR_CODE, BLOODREQUESTHDR.BR_PATIENTID, PATIENT.PTC_PTNAME, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGE, PATIENT.PTN_DAYAGE,  "
                sSQL = sSQL & "PATIENT.PTC_SEX, BLOODREQUESTHDR.BR_IPNO, BLOODREQUESTHDR.BR_BEDNO, BLOODREQUESTHDR.BR_INDICATION, BLOODREQUESTHDR.BR_BLOODGROUP, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_PRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKPRETRANSFUSE, BLOODREQUESTHDR.BR_REASONPRETRANSFUSE, BLOODREQUESTHDR.BR_REMARKREASON,BLOODREQUESTHDR.BR_COMMONREMARKS,  "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REMARKSPREGHO, BLOODREQUESTHDR.BR_PREGHO, BLOODREQUESTHDR.BR_REQUESTEDDT, BLOODREQUESTHDR.BR_REQUIREDDT, "
                sSQL = sSQL & "BLOODREQUESTHDR.BR_REQUESTEDDOCTOR  "
                ' Picks up requests marked 'F' whose counts do not match. For example, 3 pints
                ' with 2 cross-matches flagged 'F' is listed here, while the same counts flagged
                ' 'P' appear only in the partial list.
                sSQL = sSQL & "having( (select sum (BLOODREQUESTDTL.BRD_PINTS) from BLOODREQUESTDTL  where BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE)<> "
                sSQL = sSQL & "(select count(*) from BLOODBANKCROSSMATCH where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE))  "
                ' The closing parenthesis ends the derived table holding both branches, so the
                ' ORDER BY sorts the combined rows.
                sSQL = sSQL & ") order by to_number(RequestCode) desc"
            End If

            oDBCommand.CommandText = sSQL
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader()
                dtFullyCompletedCrossMatch.Load(oDataReader)
                Return dtFullyCompletedCrossMatch

            End Using
        Catch ex As Exception
            With oAppSetting
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' Failure returns Nothing, as in the partial method.
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' check the bagNo to see if it is in preperation of BLOOD COMPONENT STOCK
    ''' </summary>
    Public Function GetBleedCodeFRMbagNo(ByVal bagNo As String, ByVal MHCODE As String) As String
        ' Looks up the bleed code of the stock header that owns the detail row with this final bag
        ' number in the given MHCODE. It returns an empty string both when no row matches and when
        ' the query fails, so callers cannot tell the two apart.
        Dim oAppSetting As New AppSettings
        Dim oDBConnection As OleDbConnection
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        oDBConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim bleedCode As String = ""
        Try
            oDBConnection.ConnectionString = oAppSetting.GetConnectionString()
            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection
            ' Header and detail are joined on the header's process code. If several rows match,
            ' ExecuteScalar takes the first column of the first row, and with no ORDER BY that row
            ' is not fixed.
            sSQL = "select H.BCSH_BLEEDCODE from BloodComponentStockDetail D, BloodComponentStockHeader H where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and  D.BCSD_FINALBAGNO=? and H.MH_CODE=?"
            ' Parameters follow the order of the two ? placeholders: bag number first, then
            ' MHCODE. The bag number is trimmed, and a Nothing bagNo throws here and is caught,
            ' giving an empty string.
            oDBCommand.Parameters.AddWithValue("bagNo", bagNo.Trim())
            oDBCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
            oDBCommand.CommandText = sSQL
            ' ExecuteScalar returns Nothing when no row matches, and its Object result is
            ' converted implicitly to String on assignment.
            bleedCode = oDBCommand.ExecuteScalar()
            ' Len of Nothing is 0, so a missing row becomes an empty string.
            If Len(bleedCode) = 0 Then
                bleedCode = ""
            End If
            Return bleedCode
        Catch ex As Exception
            With oAppSetting
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' The empty string is the failure value, the same as for a bag with no match.
            Return ""
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
End Class
