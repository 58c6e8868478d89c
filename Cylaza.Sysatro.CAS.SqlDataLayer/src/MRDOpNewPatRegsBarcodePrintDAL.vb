' Reads patient registration, visit and insurance data from an Oracle database over OLE DB for
' barcode and card printing at medical-records registration, and flags patients once their barcode
' or card has printed. Each public function opens its own connection from the AppSettings
' connection string, builds SQL text by concatenation, binds values through positional ?
' placeholders, and loads the results into a DataTable or a single value. The session value HoCode
' supplies the hospital code for several filters, so these functions expect to run inside a web
' request with session state. On any exception a function hands a message to SaveTextToFile and
' returns Nothing or False instead of throwing. Its Finally block then disposes the command and
' connection. The barcode flag set by UpdateBarcodeFlag is what GetNewRegisteredPatientList
' reports back as barcode_printed.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web.UI.WebControls
Imports System
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web


''' <summary>
''' Holds no fields. Every function creates and disposes its own AppSettings, connection and
''' command, so the functions can be called in any order and share no state.
''' </summary>
Public Class MRDOpNewPatRegsBarcodePrintDAL

    ''' <summary>
    ''' Returns the rows needed to print a patient's barcode label. With _type "O" it reads
    ''' visit-based rows and falls back to a patient-only row when the patient has no open visit
    ''' master entry. Any other _type reads the patient record with the insurance chosen by
    ''' _insslno. Returns Nothing if the query fails.
    ''' </summary>
    Public Function GetPatientDetlBarcode(ByVal _PtNo As String, Optional ByVal _vscslno As String = "", Optional ByVal _docode As String = "", Optional ByVal _mhCode As String = "", Optional ByVal _type As String = "", Optional ByVal _insslno As String = "") As DataTable

        ' AppSettings supplies both the connection string and the error writer used in the Catch
        ' block.
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim objDtPatientDetlBarcode As New DataTable
        Dim strSQL As String = ""
        Dim strHospCode As String = ""
        Try
            strHospCode = objAppSettings.GetClinicalUser
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' Outpatient path: two SELECTs joined by UNION ALL with the same column list in the
            ' same order, so callers get one row shape whether or not the patient has a visit.
            If _type = "O" Then
                ' The name is the salutation alias plus a dot, when an alias exists, followed by
                ' the patient name, all upper-cased; NVL2 yields '' for a null alias. Sex codes M,
                ' F, T and O map to words, and any other value, including null, becomes Other.
                ' Null age parts become 0. SchemevalidDate is empty when there is no scheme or its
                ' validity days are 0 or null. Otherwise it is the registration date plus those
                ' days, e.g. a registration on the 1st with 30 validity days gives the 31st,
                ' formatted dd/MM/yyyy.
                strSQL = "   SELECT patient.pt_no, " + _
                            "         UPPER(Nvl2(sac_alias,sac_alias||'.','')||Ptc_ptname) ptc_ptname, " + _
                            "         patient.ptd_date,PTC_DESC, " + _
                            "         decode(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, " + _
                            "         NVL (PTN_DAYAGE, 0) PTN_DAYAGE, " + _
                            "         NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, " + _
                            "         NVL (PTN_YEARAGE, 0) PTN_YEARAGE, " + _
                            "         PTD_DOB, " + _
                            "         PTC_LOADD1, " + _
                            "         PTC_LOADD2, " + _
                            "         PTC_LOADD3, " + _
                            "         PTC_LOADD4, " + _
                            "         PTC_LOPIN, " + _
                            "         PTC_LOPHONE, " + _
                            "         PTC_PRADD1, " + _
                            "         PTC_PRADD2, " + _
                            "         PTC_PRADD3, " + _
                            "         PTC_PRADD4, " + _
                            "         PTC_PRPIN, " + _
                            "         PTC_PRPHONE, " + _
                            "         ptc_nationality, " + _
                            "         doctor.doc_name, " + _
                            "         REC_DESC, " + _
                            "         PTC_RELATION, " + _
                            "         CFC_PASSPORTNO, " + _
                            "         ptc_civilcardno, " + _
                            "         INSURANCEMASTER.INC_DESC, " + _
                            "         ins_policyno ," + _
                            "         PTC_MOBILE, " + _
                            "         VISITMAST.PTC_MRDSERNO,PATIENT.FIRSTNAME,PATIENT.MIDDLENAME,PATIENT.LASTNAME,Nvl2(sac_alias,sac_alias||'.','') sac_alias," + _
                             "         schememast.SCC_DESC,decode(schememast.scc_desc,null,'', decode(NVL(schememast.SCN_VALIDITYDAYS,0),0,'',TO_CHAR(PTD_DATE+ NVL(schememast.SCN_VALIDITYDAYS,0),'dd/MM/yyyy'))) SchemevalidDate," + _
                            "        patient.sc_code "

                ' Doctor, salutation and visit master are inner joins, so a visit lacking any of
                ' them is dropped. The (+) marks make patient type, relation, scheme, C-form and
                ' insurance optional. Only visit detail rows with VSC_ENT = 'N' qualify.
                strSQL += "    FROM VISITDETL, " + _
                            "         PATIENT, " + _
                            "         DOCTOR, " + _
                            "         SALUTATION, " + _
                            "         VISITMAST, " + _
                            "         PATTYPE, " + _
                            "         RELATION, " + _
                            "         CFORM, " + _
                            "         PATINSURANCE, " + _
                            "         INSURANCEMASTER,schememast " + _
                            "   WHERE     PATIENT.PT_NO = VISITDETL.PT_NO " + _
                            "         AND visitdetl.vsc_slno = visitmast.vsc_slno " + _
                            "         AND DOCTOR.DO_CODE = VISITDETL.DO_CODE " + _
                            "         AND SALUTATION.SA_CODE = PATIENT.SA_CODE " + _
                            "         AND patient.pt_code = pattype.pt_code(+) " + _
                            "         AND patient.Re_code = relation.Re_code(+) " + _
                              "         AND patient.sc_code = schememast.sc_code(+) " + _
                            "         AND patient.PT_NO = cform.PT_NO(+) " + _
                            "         AND visitmast.ins_slno=PATINSURANCE.ins_slno(+) " + _
                            "         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE(+) " + _
                            "         AND VISITDETL.VSC_ENT = 'N' "

                ' OleDb binds ? placeholders by position, not by name, so each AddWithValue must
                ' follow the order its ? appears in the final text. Here the order is the patient
                ' number, then whichever of visit serial, doctor and hospital code are non-empty,
                ' then the two patient-number values of the second SELECT.
                strSQL = strSQL + "         AND patient.pt_no=? "
                ' If(_PtNo, "") binds an empty string instead of Nothing when no patient number is
                ' passed.
                objOleDbCommand.Parameters.AddWithValue("?", If(_PtNo, ""))

                ' Each optional filter is appended only when non-empty, so passing "" widens the
                ' search rather than matching empty values.
                If _vscslno <> "" Then
                    strSQL = strSQL + "         AND visitdetl.vsc_slno=? "
                    objOleDbCommand.Parameters.AddWithValue("?", _vscslno)
                End If
                If _docode <> "" Then
                    strSQL = strSQL + "         AND VISITDETL.DO_CODE=? "
                    objOleDbCommand.Parameters.AddWithValue("?", _docode)
                End If
                If _mhCode <> "" Then
                    strSQL = strSQL + "         AND VISITDETL.mh_code = ? "
                    objOleDbCommand.Parameters.AddWithValue("?", _mhCode)
                End If
                ' Both insurance date columns carry (+), so Oracle treats this condition as part
                ' of the outer join. A policy whose from/to window does not contain sysdate counts
                ' as no match and its insurance columns come back null, rather than the whole
                ' visit row being removed.
                strSQL = strSQL + " AND sysdate between IND_PFDATE(+) and IND_PTO(+) "

                ' The second SELECT covers a patient with no visit. Doctor name, insurance
                ' description and policy number are empty literals, and the MRD serial number
                ' comes from PATIENT. Unlike the first branch, SchemevalidDate is computed for
                ' every row here, so with no scheme or no validity days it equals the registration
                ' date itself.
                strSQL = strSQL + " UNION ALL  " + _
                           "   SELECT patient.pt_no, " + _
                           "         UPPER(Nvl2(sac_alias,sac_alias||'.','')||Ptc_ptname) ptc_ptname, " + _
                           "         patient.ptd_date,PTC_DESC, " + _
                           "         decode(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, " + _
                           "         NVL (PTN_DAYAGE, 0) PTN_DAYAGE, " + _
                           "         NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, " + _
                           "         NVL (PTN_YEARAGE, 0) PTN_YEARAGE, " + _
                           "         PTD_DOB, " + _
                           "         PTC_LOADD1, " + _
                           "         PTC_LOADD2, " + _
                           "         PTC_LOADD3, " + _
                           "         PTC_LOADD4, " + _
                           "         PTC_LOPIN, " + _
                           "         PTC_LOPHONE, " + _
                           "         PTC_PRADD1, " + _
                           "         PTC_PRADD2, " + _
                           "         PTC_PRADD3, " + _
                           "         PTC_PRADD4, " + _
                           "         PTC_PRPIN, " + _
                           "         PTC_PRPHONE, " + _
                           "         ptc_nationality, " + _
                           "         '' doc_name, " + _
                           "         REC_DESC, " + _
                           "         PTC_RELATION, " + _
                           "         CFC_PASSPORTNO, " + _
                           "         ptc_civilcardno, " + _
                           "         '' INC_DESC, " + _
                           "         '' ins_policyno, " + _
                           "         PTC_MOBILE, " + _
                           "         PATIENT.PTC_MRDSERNO PTC_MRDSERNO,PATIENT.FIRSTNAME,PATIENT.MIDDLENAME,PATIENT.LASTNAME,Nvl2(sac_alias,sac_alias||'.','') sac_alias," + _
                           "         schememast.scc_desc ,to_char(PTD_DATE+ NVL(schememast.SCN_VALIDITYDAYS,0),'dd/MM/yyyy') SchemevalidDate," + _
                           "        patient.sc_code "
                ' Salutation is the only inner join in this branch, so a patient without a
                ' matching salutation returns no fallback row.
                strSQL = strSQL + "    FROM  " + _
                           "         PATIENT, " + _
                           "         SALUTATION, " + _
                           "         PATTYPE, " + _
                           "         RELATION, " + _
                           "         CFORM,schememast " + _
                           "   WHERE  " + _
                           "          SALUTATION.SA_CODE = PATIENT.SA_CODE " + _
                           "         AND patient.pt_code = pattype.pt_code(+) " + _
                           "         AND patient.Re_code = relation.Re_code(+) " + _
                             "         AND patient.sc_code = schememast.sc_code(+) " + _
                           "         AND patient.PT_NO = cform.PT_NO(+) "
                ' The same patient number fills this ? and the one in the NOT IN subquery, so it
                ' is bound twice in a row.
                strSQL = strSQL + "         AND patient.pt_no=?"
                objOleDbCommand.Parameters.AddWithValue("?", If(_PtNo, ""))
                ' This branch yields a row only when the patient has no visit master row with
                ' VSC_ENT = 'N', so the union returns either visit rows or one fallback row.
                strSQL = strSQL + "  AND patient.pt_no not in (select pt_no from visitmast where pt_no =? AND VSC_ENT='N' ) "
                objOleDbCommand.Parameters.AddWithValue("?", If(_PtNo, ""))
            Else
                ' For any other _type there is one SELECT over the patient record alone. Doctor
                ' name is empty, and insurance comes from a derived table restricted to the policy
                ' serial _insslno.
                strSQL += "SELECT patient.pt_no, " +
                "       UPPER(NVL2 (sac_alias, sac_alias || '.', '') || Ptc_ptname) " +
                "          ptc_ptname, " +
                "       patient.ptd_date, " +
                "       PTC_DESC, " +
                "       decode(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, " +
                "       NVL (PTN_DAYAGE, 0) PTN_DAYAGE, " +
                "       NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, " +
                "       NVL (PTN_YEARAGE, 0) PTN_YEARAGE, " +
                "       PTD_DOB, " +
                "       PTC_LOADD1, " +
                "       PTC_LOADD2, " +
                "       PTC_LOADD3, " +
                "       PTC_LOADD4, " +
                "       PTC_LOPIN, " +
                "       PTC_LOPHONE, " +
                "       PTC_PRADD1, " +
                "       PTC_PRADD2, " +
                "       PTC_PRADD3, " +
                "       PTC_PRADD4, " +
                "       PTC_PRPIN, " +
                "       PTC_PRPHONE, " +
                "       ptc_nationality, " +
                "       '' doc_name, " +
                "       REC_DESC, " +
                "       PTC_RELATION, " +
                "       CFC_PASSPORTNO, " +
                "       ptc_civilcardno, " +
                "       insurance.INC_DESC, " +
                "       insurance.ins_policyno ," +
                "         PTC_MOBILE, " +
                "         PATIENT.PTC_MRDSERNO PTC_MRDSERNO,PATIENT.FIRSTNAME,PATIENT.MIDDLENAME,PATIENT.LASTNAME,Nvl2(sac_alias,sac_alias||'.','') sac_alias," +
                "        schememast.scc_desc,decode(schememast.scc_desc,null,'', decode(NVL(schememast.SCN_VALIDITYDAYS,0),0,'',TO_CHAR(PTD_DATE+ NVL(schememast.SCN_VALIDITYDAYS,0),'dd/MM/yyyy'))) SchemevalidDate," +
                "        patient.sc_code "

                ' The inline view lists insurance rows for the one policy serial. It is outer
                ' joined on pt_no below, so a patient with no matching policy is still returned
                ' with null INC_DESC and ins_policyno.
                strSQL += "  FROM PATIENT, " +
                                   "       SALUTATION, " +
                                   "       PATTYPE, " +
                                   "       RELATION, " +
                                   "       CFORM,schememast, " +
                                   "       (SELECT INSURANCEMASTER.INC_DESC, " +
                                   "               ins_policyno, " +
                                   "               PATINSURANCE.ins_slno, " +
                                   "               pt_no " +
                                   "          FROM PATINSURANCE, INSURANCEMASTER " +
                                   "         WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "

                ' This ? comes before the patient-number ? in the text, so _insslno must be bound
                ' first.
                strSQL = strSQL + "               AND PATINSURANCE.ins_slno = ? ) insurance "
                objOleDbCommand.Parameters.AddWithValue("?", If(_insslno, ""))
                strSQL += " WHERE     SALUTATION.SA_CODE = PATIENT.SA_CODE " +
                "       AND patient.pt_code = pattype.pt_code(+) " +
                "       AND patient.Re_code = relation.Re_code(+) " +
                  "       AND patient.sc_code = schememast.sc_code(+) " +
                "       AND patient.PT_NO = cform.PT_NO(+) " +
                "       AND patient.pt_no = insurance.pt_no(+) "
                strSQL = strSQL + "       AND patient.pt_no = ? "
                objOleDbCommand.Parameters.AddWithValue("?", If(_PtNo, ""))

            End If

            ' The text is assigned only after every parameter has been added. The Using block
            ' closes the reader before the connection is closed, and Load takes its column names
            ' from whichever query ran.
            objOleDbCommand.CommandText = strSQL
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDtPatientDetlBarcode.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return objDtPatientDetlBarcode
        Catch ex As Exception
            ' The message combines class name, method name, exception text and the current request
            ' URL, so HttpContext.Current must exist. The caller receives Nothing and must check
            ' for it before using the table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Finally runs after either Return, disposing the command and connection even when
            ' Open or the query threw.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists patients for the barcode screen: rows for open visits plus rows for registrations
    ''' without a visit, in one column shape. type "N" restricts both parts to today. Any other type
    ''' applies the optional patient number and date range. Leaving Fromdate at its default skips
    ''' the date filters, and Todate is read only when Fromdate is given.
    ''' </summary>
    Public Function GetNewRegisteredPatientList(Optional ByVal _mhCode As String = "", Optional ByVal Fromdate As DateTime = Nothing, Optional ByVal Todate As DateTime = Nothing, Optional ByVal ptno As String = "", Optional ByVal type As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim objDTNewRegsPtList As New DataTable
        Dim strSQL As String = ""
        Dim strHospCode As String = ""
        Try
            strHospCode = objAppSettings.GetClinicalUser
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' A dot is appended to the salutation alias only when it has none, e.g. 'Mr' becomes
            ' 'Mr.' and 'Dr.' stays; INITCAP then capitalises each word. Age is built from the
            ' non-zero parts only, so 4 years, 0 months and 10 days gives '4Y 10D '. Sex codes
            ' other than M, F and T, including O and null, become Others.
            strSQL = "   SELECT patient.pt_no,VISITDETL.VSD_DATE, " + _
                   "         INITCAP ( " + _
                   "            DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) " + _
                   "            || Ptc_ptname) " + _
                   "            ptName, " + _
                   "         DECODE (PTC_SEX, 'M', 'Male', 'F', 'Female','T','Transgender','Others') ptSex, " + _
                   "            DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') " + _
                   "         || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') " + _
                   "         || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') " + _
                   "            AS ptAge, " + _
                    "         patient.ptd_date, " + _
                    "         nvl(PTN_YEARAGE,0) PTN_YEARAGE,PTD_DOB,"

            ' barcode_printed reads 'N' until UpdateBarcodeFlag sets it to 'Y'. ptc_recordprint
            ' shows No for null or 'N' and Yes for any other value. Counter and session
            ' descriptions come from scalar subqueries keyed on the visit's counter and session
            ' codes.
            strSQL += "         nvl(patient.barcode_printed,'N') barcode_printed , " + _
                  "         INITCAP(doctor.doc_name) doc_name, " + _
                  "         cs.csc_alias, " + _
                  "         doctor.do_code, " + _
                  "         cs.cs_code, " + _
                  "         visitdetl.VSN_TOKEN, " + _
                  "         visitdetl.vsc_slno, " + _
                  "         vsm.CN_CODE, " + _
                  "         Decode(NVL(ptc_recordprint, 'N'),'N','No','Yes') ptc_recordprint, " + _
                  "          INITCAP( (SELECT OPCOUNTER.CNC_DESC " + _
                  "    FROM OPCOUNTER " + _
                  "    WHERE OPCOUNTER.CN_CODE=vsm.cn_code " + _
                  ")) as CounterDesc, " + _
                  "         " + _
                  " (SELECT INITCAP (CSESSION.CSC_DESC) CSC_DESC FROM CSESSION WHERE CSESSION.cs_code=cs.cs_code  ) as SessionDesc, visitdetl.vsn_order "
            ' All joins in this part are inner, so a visit lacking a doctor, session, salutation
            ' or visit master row is left out.
            strSQL += "    FROM VISITDETL, " + _
                  "         PATIENT, " + _
                  "         DOCTOR, " + _
                  "         SALUTATION, " + _
                  "         Csession cs, " + _
                  "         visitmast vsm " + _
                  "   WHERE     (PATIENT.PT_NO = VISITDETL.PT_NO) " + _
                  "         AND (visitdetl.vsc_slno = vsm.vsc_slno) " + _
                  "         AND (DOCTOR.DO_CODE = VISITDETL.DO_CODE) " + _
                  "         AND (cs.cs_CODE = VISITDETL.cs_CODE) " + _
                  "         AND (SALUTATION.SA_CODE = PATIENT.SA_CODE) " + _
                  "         AND (VISITDETL.VSC_ENT = 'N') "
            ' For type "N", visits are limited to trunc(sysdate), and the equality matches only
            ' VSD_DATE values at midnight of the current day.
            If type = "N" Then
                strSQL += "  AND VISITDETL.VSD_DATE=trunc(sysdate) "
            Else
                If ptno <> "" Then
                    strSQL = strSQL + " AND VISITDETL.pt_no=? "
                    objOleDbCommand.Parameters.AddWithValue("?", ptno)
                End If
                ' Comparing a DateTime with Nothing tests for DateTime.MinValue, which is the
                ' default of the optional parameter.
                If Fromdate <> Nothing Then
                    ' Dates are written into the SQL as dd/MM/yyyy text with invariant culture and
                    ' parsed back by to_date with the same mask, so the two formats must stay
                    ' identical. For example, day 5 of month 3 becomes '05/03/' followed by the
                    ' four-digit year.
                    strSQL = strSQL + "  AND VISITDETL.VSD_DATE>=to_date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                    strSQL += "  AND VISITDETL.VSD_DATE<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                End If
            End If

            ' This filter is added before UNION ALL, so _mhCode restricts only the visit rows. The
            ' registration rows below are filtered by the session HoCode instead.
            If _mhCode <> "" Then
                strSQL = strSQL + "  AND (VISITDETL.mh_code = ?) "
                objOleDbCommand.Parameters.AddWithValue("?", _mhCode)
            End If

            ' The second SELECT lists registrations. VSD_DATE is taken from PTD_DATE, and the
            ' visit columns are filled with '' or 0 so the column count and order match the first
            ' SELECT. CounterDesc is the literal 'Old Registration'.
            strSQL = strSQL + " UNION ALL  " + _
            "   SELECT patient.pt_no,PATIENT.PTD_DATE VSD_DATE, " + _
                 "         INITCAP ( " + _
                 "            DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) " + _
                 "            || Ptc_ptname) " + _
                 "            ptName, " + _
                 "         DECODE (PTC_SEX, 'M', 'Male', 'F', 'Female','T','Transgender','Others') ptSex, " + _
                 "            DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') " + _
                 "         || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') " + _
                 "         || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') " + _
                 "            AS ptAge, " + _
                 "         patient.ptd_date, " + _
                 "         nvl(PTN_YEARAGE,0) PTN_YEARAGE,PTD_DOB," + _
                "         nvl(patient.barcode_printed,'N') barcode_printed , " + _
                "         '' doc_name, " + _
                "         '' csc_alias, " + _
                "         '' do_code, " + _
                "         '' cs_code, " + _
                "         0 VSN_TOKEN, " + _
                "         '' vsc_slno, " + _
                "        '' CN_CODE, " + _
                 "         Decode(NVL(ptc_recordprint, 'N'),'N','No','Yes') ptc_recordprint, " + _
                 "        'Old Registration'  CounterDesc, " + _
                 "         " + _
                 "        '' SessionDesc, 0 vsn_order " + _
                 "    FROM  " + _
                 "         PATIENT, " + _
                 "         SALUTATION " + _
                 "   WHERE     (SALUTATION.SA_CODE = PATIENT.SA_CODE) "
            ' The range from 00:00:00 to 23:59:59 of the current date matches any time of day held
            ' in PTD_DATE.
            If type = "N" Then
                strSQL = strSQL + "  AND PATIENT.PTD_DATE between to_date(to_char(sysdate,'dd/MM/yyyy') || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL + " and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                strSQL += " AND PATIENT.PTC_MHCODE=? "
                ' If(CStr(...), "") binds an empty string when the session holds no HoCode.
                objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            Else
                strSQL += " AND PATIENT.PTC_MHCODE=? "
                objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                If ptno <> "" Then
                    strSQL = strSQL + " AND PATIENT.pt_no=? "
                    objOleDbCommand.Parameters.AddWithValue("?", ptno)
                End If
                If Fromdate <> Nothing Then
                    strSQL = strSQL + "  AND PATIENT.PTD_DATE between to_date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL = strSQL + "  AND to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    ' Keeps only patients with no visit detail row at the session hospital. The
                    ' subquery returns one pt_no or null, NVL turns null into 'N', and the
                    ' comparison with 'N' then holds. This check is added only when a date range
                    ' is given.
                    strSQL += "  AND nvl( (SELECT PT_NO FROM VISITDETL where visitdetl.pt_no=patient.pt_no and rownum=1 and VISITDETL.mh_code=?),'N')= 'N' "
                    objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                End If
            End If
            ' ORDER BY applies to the whole union. In Oracle '' is null and nulls sort last in
            ' ascending order, so registration rows follow the visit rows.
            strSQL += " ORDER BY vsc_slno, vsn_order "
            objOleDbCommand.CommandText = strSQL
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDTNewRegsPtList.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return objDTNewRegsPtList
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the display name for one patient: the salutation alias with a dot ensured, then the
    ''' name, with INITCAP applied. The salutation join is outer, so a patient without one still
    ''' matches; the null alias makes the prefix null, and Oracle's || drops it, leaving just the
    ''' name. Returns "" when no row matches and Nothing on error.
    ''' </summary>
    Public Function GetPatName(ByVal _ptno As String) As String

        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim strSQL As String = ""
        Dim patietname As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strSQL = " select  INITCAP(decode(instr(SAC_ALIAS,'.'),0,sac_alias||'.',sac_alias)||Ptc_ptname)PatientName from patient,salutation where  patient.sa_code = salutation.sa_code(+) "
            strSQL = strSQL + " AND patient.pt_no = ?   "
            objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))
            objOleDbCommand.CommandText = strSQL
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                ' Each row read overwrites the value, so the result is the last row returned.
                While objOleDbDataReader.Read()
                    patietname = objOleDbDataReader.Item(0)
                End While
            End Using
            Return patietname
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's insurance policies active today, sorted by insurance serial number.
    ''' The appSettings key Multi selects between two queries whose result columns differ in name
    ''' and count, e.g. PT_NO versus PATIENTNO and sc_code versus SCHEMECODE, so callers must read
    ''' the columns of the mode in use.
    ''' </summary>
    Public Function GetPatInsurance(ByVal _ptno As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim objDtPatInsurance As New DataTable
        Dim strSQL As String = ""
        Dim strCentralhospital As String = ""
        Dim strHospCode As String = ""
        Dim strMultiPolicy As String = ""

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' A missing Multi key is treated as "N"; any other value takes the second query.
            strMultiPolicy = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(strMultiPolicy) = True Then
                strMultiPolicy = "N"
            End If

            If strMultiPolicy = "N" Then
                ' Single-query mode: the policy master is an inner join on insurer and policy
                ' code, the TPA is optional via (+), and only policies whose from/to window
                ' contains sysdate are returned.
                strSQL = " select PATINSURANCE.PT_NO,TPAMASTER.TPA_NAME TPANAME, INSURANCEMASTER.INC_DESC,policymaster.POC_NAME,INS_POLICYNO POLICYNUMBER,IND_PFDATE FROMDATE,IND_PTO TODATE,INS_SLNO INSURANCESERIALNO, "
                strSQL = strSQL & "policymaster.sc_code,op_deductamt,OP_COPAYMENTPER, PH_COPAYMENTPER,OP_CONCOPAYMENTPER,OP_COPAYFORALL,OP_COPERBASEDON "
                strSQL = strSQL & "from PATINSURANCE,INSURANCEMASTER,policymaster,TPAMASTER "
                strSQL = strSQL & "where  PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and "
                strSQL = strSQL & "PATINSURANCE.IN_CODE = policymaster.IN_CODE and "
                strSQL = strSQL & "PATINSURANCE.PO_CODE = policymaster.PO_CODE and "
                strSQL = strSQL & "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND "
                strSQL = strSQL & "PATINSURANCE.pt_no =?   "
                strSQL = strSQL & "and sysdate between IND_PFDATE and IND_PTO "

                ' HOC_CENTRALHOSPITAL is read first through the same command, before any parameter
                ' is added, because that query has no placeholders. ExecuteScalar returns the
                ' first column of the first row, and Convert.ToString turns a missing or null
                ' result into an empty string.
                strCentralhospital = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
                objOleDbCommand.CommandText = strCentralhospital
                Dim CentralHOS As Object = Convert.ToString(objOleDbCommand.ExecuteScalar)
                ' The patient number is bound after the scalar query and before the hospital
                ' codes. This matches the order of ? in strSQL: patient number, policy hospital,
                ' then patient insurance hospital.
                objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))
                ' When the hospital table flags "Y", results are narrowed to the session hospital
                ' on both the policy master and the patient insurance row. Otherwise no hospital
                ' filter applies.
                If CentralHOS = "Y" Then
                    strSQL = strSQL & "AND POLICYMASTER.MH_CODE = ? "
                    ' Session("HoCode") must be set here. ToString on a missing value throws, and
                    ' the function then returns Nothing.
                    objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                    strSQL = strSQL & "AND PATINSURANCE.PTC_MHCODE=? "
                    objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                strSQL = strSQL & "  order by INS_SLNO asc "

            Else
                ' Multi mode is a UNION ALL of two sets. The first holds policies without a TPA:
                ' TP_CODE is null, and TPANAME and TPARECEIVERID are empty. The second holds
                ' policies with a TPA, with TP_CODE matched in both the policy master and the TPA
                ' master. The scheme master is an inner join in both, so a policy without a scheme
                ' is not listed.
                strSQL += "SELECT PT_NO PATIENTNO, " + _
                    "  '' TPANAME, " + _
                    "  INSURANCEMASTER.INC_DESC , " + _
                    "  POLICYMASTER.POC_NAME, " + _
                    "  POLICYMASTER.PO_CODE PO_CODE, " + _
                    "  INS_POLICYNO POLICYNUMBER, " + _
                    "  IND_PFDATE FROMDATE , " + _
                    "  IND_PTO TODATE, " + _
                    "  INS_SLNO INSURANCESERIALNO, " + _
                    "  POLICYMASTER.SC_CODE SCHEMECODE, " + _
                    "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, " + _
                    "  OP_DEDUCTAMT OPDEDUCTAMT, " + _
                    "  OP_COPAYMENTPER OPCOPAYMENTPER, " + _
                    "  OPN_DEDUCTPER DEDUCTPER, " + _
                    "  PH_COPAYMENTPER PHCOPAYMENTPER, " + _
                    "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, " + _
                    "  OP_COPAYFORALL OPCOPAYFORALL, " + _
                    "  OP_COPERBASEDON OPCOPERBASEDON, " + _
                    "  '' TPARECEIVERID, " + _
                    "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, " + _
                    "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, " + _
                    "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, " + _
                    "  POLICYMASTER.POC_PAYERID POLICYPAYERID, " + _
                    "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, " + _
                    "  INS_CARDFILENAME, " + _
                    "  PATINSURANCE.IN_CODE " + _
                    "FROM PATINSURANCE, " + _
                    "  INSURANCEMASTER, " + _
                    "  POLICYMASTER, " + _
                    "  SCHEMEMAST " + _
                    "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE " + _
                    "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE " + _
                    "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE " + _
                    "AND PATINSURANCE.TP_CODE   IS NULL " + _
                    "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                ' Each half binds three values in the same order: patient number, patient
                ' insurance hospital, then policy hospital, six in total.
                strSQL = strSQL & "AND PATINSURANCE.PT_NO      =? "
                objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))
                strSQL = strSQL & "AND PATINSURANCE.PTC_MHCODE = ? "
                objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL = strSQL & "AND POLICYMASTER.MH_CODE    = ? "
                objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL = strSQL & "and sysdate between IND_PFDATE and IND_PTO "
                strSQL += "UNION ALL " + _
                        "SELECT PT_NO PATIENTNO, " + _
                        "  TPAMASTER.TPA_NAME TPANAME, " + _
                        "  INSURANCEMASTER.INC_DESC , " + _
                        "  POLICYMASTER.POC_NAME, " + _
                        "  POLICYMASTER.PO_CODE PO_CODE, " + _
                        "  INS_POLICYNO POLICYNUMBER, " + _
                        "  IND_PFDATE FROMDATE , " + _
                        "  IND_PTO TODATE, " + _
                        "  INS_SLNO INSURANCESERIALNO, " + _
                        "  POLICYMASTER.SC_CODE SCHEMECODE, " + _
                        "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, " + _
                        "  OP_DEDUCTAMT OPDEDUCTAMT, " + _
                        "  OP_COPAYMENTPER OPCOPAYMENTPER, " + _
                        "  OPN_DEDUCTPER DEDUCTPER, " + _
                        "  PH_COPAYMENTPER PHCOPAYMENTPER, " + _
                        "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, " + _
                        "  OP_COPAYFORALL OPCOPAYFORALL, " + _
                        "  OP_COPERBASEDON OPCOPERBASEDON, " + _
                        "  TPAMASTER.TPC_RECEIVERID TPARECEIVERID, " + _
                        "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, " + _
                        "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, " + _
                        "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, " + _
                        "  POLICYMASTER.POC_PAYERID POLICYPAYERID, " + _
                        "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, " + _
                        "  INS_CARDFILENAME, " + _
                        "  PATINSURANCE.IN_CODE " + _
                        "FROM PATINSURANCE, " + _
                        "  INSURANCEMASTER, " + _
                        "  POLICYMASTER, " + _
                        "  SCHEMEMAST , " + _
                        "  TPAMASTER " + _
                        "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE " + _
                        "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE " + _
                        "AND PATINSURANCE.TP_CODE    = POLICYMASTER.TP_CODE " + _
                        "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE " + _
                        "AND PATINSURANCE.TP_CODE   IS NOT NULL " + _
                        "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                strSQL = strSQL & "AND PATINSURANCE.PT_NO      =? "
                objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))
                strSQL = strSQL & "AND PATINSURANCE.PTC_MHCODE = ? "
                objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL = strSQL & "AND POLICYMASTER.MH_CODE    = ? "
                objOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL = strSQL & "and sysdate between IND_PFDATE and IND_PTO "
                ' ORDER BY uses a column alias from the first SELECT and sorts the combined rows
                ' of both halves.
                strSQL = strSQL & "ORDER BY INSURANCESERIALNO ASC"
            End If
            objOleDbCommand.CommandText = strSQL
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDtPatInsurance.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return objDtPatInsurance
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets BARCODE_PRINTED to 'Y' for one patient inside a transaction, and
    ''' GetNewRegisteredPatientList then reports it as barcode_printed. Returns True whenever the
    ''' UPDATE runs without error, whether it changed one row or none. On error the transaction is
    ''' rolled back and False is returned.
    ''' </summary>
    Public Function UpdateBarcodeFlag(ByVal _ptno As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim val As Integer = 0
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' The command's Transaction property must be set, because OLE DB refuses to run a
            ' command on a connection with a pending transaction unless it is enlisted in it.
            objOleDbTransaction = objOleDbConnection.BeginTransaction
            objOleDbCommand.Transaction = objOleDbTransaction

            strSQL = "  UPDATE PATIENT SET BARCODE_PRINTED='Y' WHERE PT_NO=?"
            objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))

            objOleDbCommand.CommandText = strSQL
            val = objOleDbCommand.ExecuteNonQuery()

            ' Commit has to come before the connection closes; otherwise the pending change is
            ' rolled back.
            objOleDbTransaction.Commit()
            objOleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' The IsNot Nothing check covers a failure in Open or BeginTransaction, before any
            ' transaction exists.
            If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as UpdateBarcodeFlag but sets CARD_PRINTED to 'Y'. True means the
    ''' UPDATE ran without error, not that a row changed.
    ''' </summary>
    Public Function UpdateCardPrintFlag(ByVal _ptno As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim val As Integer = 0
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            objOleDbTransaction = objOleDbConnection.BeginTransaction
            objOleDbCommand.Transaction = objOleDbTransaction

            strSQL = "  UPDATE PATIENT SET CARD_PRINTED='Y' WHERE PT_NO=?"
            objOleDbCommand.Parameters.AddWithValue("?", If(_ptno, ""))

            objOleDbCommand.CommandText = strSQL
            val = objOleDbCommand.ExecuteNonQuery()

            objOleDbTransaction.Commit()
            objOleDbConnection.Close()

            Return True
        Catch ex As Exception
            If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
