' Reads a patient's clinical history from an Oracle database over OLE DB: visits and admissions,
' outpatient diagnoses, prescriptions, surgeries and billed procedures, nursing vitals with their
' normal and panic ranges, and investigation requests. Every public method follows the same
' pattern. It fetches the table prefix and connection string from AppSettings, opens its own
' connection and builds the SQL text piece by piece, binding each value through AddParam. It then
' loads the reader into a DataTable and disposes the command and connection in Finally.
' Placeholders are positional, so AddParam calls must run in exactly the order their ? markers
' appear in the final text. RetrieveVitals first calls getAgeGroupandGenderbyPatientNo to choose
' its norm rows, and several queries read values such as DoCode and HoCode from the current
' ASP.NET session.
Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Instances keep one piece of state, sClinicalUser, between calls. Every public method reloads it
''' before building SQL, so a call never relies on what an earlier call left behind.
''' </summary>
Public Class TreatmentBoardDAL
    ''' <summary>
    ''' Prefix pasted directly in front of clinical table names such as oppatientconsult. No
    ''' separator is added, so whatever AppSettings.GetClinicalUser returns must already carry one.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Appends a positional OLE DB parameter. The "?" name is ignored by the provider, and only the
    ''' order of calls matters. A Nothing value becomes DBNull.Value so the database receives SQL
    ''' NULL.
    ''' </summary>
    Private Sub AddParam(cmd As OleDbCommand, value As Object)
        cmd.Parameters.AddWithValue("?", If(value Is Nothing, DBNull.Value, value))
    End Sub

    ''' <summary>
    ''' Returns the patient's outpatient visits and inpatient admissions in one table, newest first,
    ''' limited to rowCount rows (default 5, 0 means no limit). Visit rows carry OPIP 'OP' and
    ''' admission rows carry 'IP', and each row has the matching consult key as opnkey. On any error
    ''' it logs the exception and returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GetVisits(_PtNo As String, Optional dpCode As String = "", Optional distinctData As Boolean = False, Optional rowCount As Integer = 5) As DataTable
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable, objTab1 As New DataTable
        Dim objDs As New DataSet
        Try
            ' Reloaded here because it is embedded into table names further down while the text is
            ' built.
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The whole union is wrapped in an outer select so the rownum limit added at the end
            ' applies after sorting. Without it, rownum would cut rows before the ORDER BY.
            SqlStr += "    select * from ("
            ' Distinct mode collapses outpatient visits to one row per doctor. In this branch the
            ' department filter and the hidden-doctor filter are not added; the admission half
            ' below still applies both.
            If distinctData = True Then
                SqlStr += "select  max(A.vsc_slno) visitno, A.do_code ,max(D.doc_name) DocName,"
                SqlStr += " max(S.SPC_desc) speciality,max(A.VSD_DATE) Visitdate,'OP' OPIP,max(C.VSD_DATE) VisitTime, "
                ' Correlated scalar subquery. It finds the consult key for this doctor's highest
                ' visit serial in the group, so opnkey belongs to the doctor's latest visit.
                SqlStr += "(select  opn_key from " + sClinicalUser + "oppatientconsult where pt_no=max(A.pt_no) and do_code=A.do_code and vsc_slno=max(A.vsc_slno)) opnkey "
                SqlStr += " from visitdetl A,Doctor D,Speciality S,VISITMAST C  "
                SqlStr += " where "
                SqlStr += " A.do_code = D.do_code"
                SqlStr += " and D.sp_code=S.sp_code"
                ' Visits whose cancel flag is null count as not cancelled, so only rows with 'N'
                ' or no flag remain.
                SqlStr += " and C.VSC_slno=A.vsc_slno and nvl(A.VSC_CANCEL,'N')='N' "

                SqlStr += " and A.Pt_No=? "
                ' First bound parameter in this branch, matching the first ? in the text.
                AddParam(cmd, _PtNo)
                ' Each aggregated column is taken independently per doctor. For example, visitno
                ' is the largest serial and Visitdate is the latest date, even if they come from
                ' different rows.
                SqlStr += " group by A.DO_CODE "
            Else
                ' Non-distinct mode returns every non-cancelled visit line, joined to doctor,
                ' speciality and visit master.
                SqlStr += "select  A.vsc_slno visitno,D.do_code ,D.doc_name DocName,S.SPC_desc speciality,A.VSD_DATE Visitdate,'OP' OPIP,C.VSD_DATE VisitTime, "
                SqlStr += "(select  opn_key from " + sClinicalUser + "oppatientconsult where pt_no=A.pt_no and do_code=A.do_code and vsc_slno=A.vsc_slno) opnkey "
                SqlStr += "     from visitdetl A,Doctor D,Speciality S,VISITMAST C  "
                SqlStr += "     where  "
                SqlStr += "     A.do_code = D.do_code"
                SqlStr += "     and D.sp_code=S.sp_code"
                SqlStr += "     and C.VSC_slno=A.vsc_slno and nvl(A.VSC_CANCEL,'N')='N' "
                SqlStr += "      and A.Pt_No=? "
                AddParam(cmd, _PtNo)
                ' The department filter adds both a ? and its parameter only when dpCode is
                ' non-empty, which keeps the placeholder and parameter counts equal.
                If dpCode <> "" Then
                    SqlStr += "     and S.DP_CODE=? "
                    AddParam(cmd, dpCode)
                End If

                ' Excludes doctors listed in the hide-settings table, except the doctor in the
                ' current session, whose own visits stay visible.
                SqlStr += "  and  A.do_code not in "
                SqlStr += "(select do_code from " + sClinicalUser + "doctorHideSettings  where do_code<>? ) "
                ' Requires a live HTTP request with session state. If the session has no DoCode,
                ' AddParam binds NULL. A comparison with NULL is never true, so the subquery
                ' returns nothing and no doctor is hidden.
                AddParam(cmd, HttpContext.Current.Session("DoCode"))
            End If


            ' Admissions are appended with the same column list and order as the visit half, which
            ' UNION ALL requires. Duplicates are kept.
            SqlStr += "     union all"
            SqlStr += "     select  A.IP_NO visitno,D.do_code ,D.doc_name DocName,S.SPC_desc speciality,A.IPD_DATE Visitdate,'IP' OPIP,IPD_DATE VisitTime, "
            ' max() reduces several inpatient consults for the same admission and doctor to a
            ' single key, so the scalar subquery yields one value.
            SqlStr += "     (select  max(opn_key) from " + sClinicalUser + "ippatientconsult where pt_no=A.pt_no and do_code=A.do_code and vsc_slno=A.ip_no) opnkey "
            SqlStr += "     from ipadmiss A,Doctor D,Speciality S "
            SqlStr += "          where"
            SqlStr += "    A.do_code = D.do_code"
            SqlStr += "     and D.sp_code=S.sp_code"
            SqlStr += "     and A.Pt_No=? "
            ' The admission half binds its own patient number. Its parameters follow all
            ' parameters of the visit half because its ? markers come later in the text.
            AddParam(cmd, _PtNo)
            If dpCode <> "" Then
                SqlStr += "     and S.DP_CODE=? "
                AddParam(cmd, dpCode)
            End If
            SqlStr += "  and  A.do_code not in "
            SqlStr += "(select do_code from " + sClinicalUser + "doctorHideSettings where do_code<>?) "
            AddParam(cmd, HttpContext.Current.Session("DoCode"))

            ' This ORDER BY sorts the combined union, newest VisitTime first, before the outer
            ' rownum filter picks the top rows.
            SqlStr += "  order by VisitTime desc"
            SqlStr += "     )   "
            ' The count is appended as a literal. For rowCount 5 the text ends with "where rownum
            ' <=5". A value of 0 leaves the outer select unfiltered, and a negative value returns
            ' no rows.
            If rowCount <> 0 Then
                SqlStr += "    where "
                SqlStr += "  rownum <=" & rowCount
            End If
            cmd.CommandText = SqlStr
            ' The Using block closes the reader before the connection is closed on the next lines.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            conn.Close()
            Return ObjTab
        Catch ex As Exception
            ' Errors are logged with the method name and the exception's message and source. The
            ' caller then receives Nothing, not the exception.
            AppSettingsLocal.SaveTextToFile("TreatmentBoardDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure, so the connection is released even when Return
            ' Nothing is taken.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a DataSet with one table of the patient's outpatient diagnoses, both coded and
    ''' free-text, sorted by visit date newest first and then by diagnosis level. It returns Nothing
    ''' after logging on error.
    ''' </summary>
    Public Function GetOpDiagnosis(_PtNo As String, Optional dpCode As String = "", Optional distinctData As Boolean = False, Optional rowCount As Integer = 5) As DataSet
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable, objTab1 As New DataTable
        Dim objDs As New DataSet
        Try
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' Distinct mode returns one row per ICD code, with every other column reduced by
            ' max(). The department filter is applied only when distinctData is False.
            If distinctData = True Then
                ' ROW_NUMBER over (order by null) gives a running 1-based SLNO with no ordering
                ' key of its own.
                SqlStr = " select * from (SELECT  ROW_NUMBER() over(order by null) SLNO,max(ICC_DESC) ICC_DESC,OPDIAGNOSIS.ICD_CODE,"
                ' A missing PRIMARY becomes level 2, and the same default applies to ODN_REPORT
                ' below. For example, an uncoded free-text consult sorts with ICD_LEVEL 2.
                SqlStr += " max(OPPATIENTCONSULT.OPN_KEY) OPN_KEY,max(OPPATIENTCONSULT.VSD_DATE) Visitdate,nvl(max(OPDIAGNOSIS.PRIMARY),2) ICD_LEVEL,"
                SqlStr += " max(OPPATIENTCONSULT.OPC_DIAGN) OPC_DIAGN ,nvl(max(OPDIAGNOSIS.ODN_REPORT),2) ICD_TYPE,max(visitmast.VSD_DATE) VSD_DATE "
                SqlStr += " FROM " + sClinicalUser + "OPDIAGNOSIS,"
                SqlStr += " ICDSCODES," + sClinicalUser + "OPPATIENTCONSULT,visitmast "
                ' The (+) markers make OPDIAGNOSIS and ICDSCODES the optional side. Consult rows
                ' without any coded diagnosis are therefore kept with null ICD columns.
                SqlStr += " WHERE OPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE (+)"
                SqlStr += " AND OPDIAGNOSIS.PT_NO(+)     =OPPATIENTCONSULT.PT_NO"
                SqlStr += " AND OPDIAGNOSIS.DO_CODE (+)    =OPPATIENTCONSULT.DO_CODE"
                SqlStr += "  AND OPDIAGNOSIS.VSC_SLNO(+)=OPPATIENTCONSULT.VSC_SLNO"
                SqlStr += "  AND OPPATIENTCONSULT.VSC_SLNO=visitmast.vsc_slno"
                ' Coded rows whose PRIMARY is 3 or 4 are dropped. Because of (+), a consult that
                ' has only such rows still appears with null code columns.
                SqlStr += " AND OPDIAGNOSIS.PRIMARY(+) not in(3,4) "
                ' Keeps a consult only if it has either free-text diagnosis or an ICD code, so
                ' empty consults drop out.
                SqlStr += " AND OPPATIENTCONSULT.PT_NO=? and (OPPATIENTCONSULT.OPC_DIAGN is not null or OPDIAGNOSIS.ICD_CODE is not null) "
                AddParam(cmd, _PtNo)
                ' All rows with a null ICD code fall into one group. For example, three
                ' free-text-only consults become a single row holding the maximum OPC_DIAGN text.
                SqlStr += " GROUP BY OPDIAGNOSIS.ICD_CODE "
                ' VSD_DATE here is the visit-master date from the select list. ICD_LEVEL ascending
                ' puts lower level values first within the same date.
                SqlStr += " ORDER BY VSD_DATE DESC,ICD_LEVEL ASC"
                SqlStr += "     )   "
            Else
                SqlStr = " select * from (SELECT  ROW_NUMBER() over(order by null) SLNO,ICC_DESC,OPDIAGNOSIS.ICD_CODE,"
                SqlStr += " OPPATIENTCONSULT.OPN_KEY OPN_KEY,OPPATIENTCONSULT.VSD_DATE Visitdate,nvl(OPDIAGNOSIS.PRIMARY,2) ICD_LEVEL,OPPATIENTCONSULT.OPC_DIAGN,nvl(OPDIAGNOSIS.ODN_REPORT,2) ICD_TYPE,visitmast.VSD_DATE "
                SqlStr += " FROM " + sClinicalUser + "OPDIAGNOSIS,"
                SqlStr += " ICDSCODES," + sClinicalUser + "OPPATIENTCONSULT,visitmast "
                SqlStr += " WHERE OPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE(+) "
                SqlStr += " AND OPDIAGNOSIS.PT_NO (+)    =OPPATIENTCONSULT.PT_NO"
                SqlStr += " AND OPDIAGNOSIS.DO_CODE (+)    =OPPATIENTCONSULT.DO_CODE"
                SqlStr += " AND OPDIAGNOSIS.VSC_SLNO(+)=OPPATIENTCONSULT.VSC_SLNO"
                SqlStr += "  AND OPPATIENTCONSULT.VSC_SLNO=visitmast.vsc_slno"
                SqlStr += " AND OPDIAGNOSIS.PRIMARY(+) not in(3,4) "
                SqlStr += " AND OPPATIENTCONSULT.PT_NO=? and (OPPATIENTCONSULT.OPC_DIAGN is not null or OPDIAGNOSIS.ICD_CODE is not null) "
                AddParam(cmd, _PtNo)
                ' Restricts consults to doctors whose speciality belongs to the given department,
                ' through an IN subquery.
                If dpCode <> "" Then
                    SqlStr += "  AND OPPATIENTCONSULT.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                    AddParam(cmd, dpCode)
                End If

                SqlStr += " ORDER BY VSD_DATE DESC,ICD_LEVEL ASC"
                SqlStr += "     )   "

            End If

            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            ' Wrapped in a DataSet so the return type matches GetOpDiagnosisData, although only
            ' one table is added here.
            objDs.Tables.Add(ObjTab)
            conn.Close()
            Return objDs
        Catch ex As Exception
            AppSettingsLocal.SaveTextToFile("TreatmentBoardDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns prescription lines and advice for the patient's outpatient consults, newest consult
    ''' first, with display-ready columns. Doctor and department filters are optional. It returns
    ''' Nothing after logging on error.
    ''' </summary>
    Public Function GetPrescriptionDetails(_PtNo As String, Optional DoCode As String = "", Optional dpcode As String = "") As DataTable
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable
        Try
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            SqlStr += "SELECT Row_Number() Over(Order By NULL) Slno, "
            SqlStr += "  A.OPN_KEY, "
            SqlStr += "  O.VSD_DATE , "
            SqlStr += "  O.OTHERADV , "
            SqlStr += "  A.VSN_ORDER Slno, "
            SqlStr += "  A.DO_CODE, "
            SqlStr += "  A.VSC_MEDICINE GenericName, "
            SqlStr += "  A.CM_CODE GenericCode, "
            SqlStr += "  A.BRAND_NAME MedicineName, "
            SqlStr += "  A.IT_CODE ItemCode, "
            SqlStr += "  A.VSC_STRENGTH Strength, "
            SqlStr += "  A.VSN_QTY Dosage, "
            SqlStr += "  A.OMN_MULTIDOSQTY multidosageqty, "
            ' A missing multi-dose mark reads as 'N'.
            SqlStr += "  NVL(A.OMC_MULTIDOSMARK,'N') FlagMultiFreq, "
            SqlStr += "  A.OMC_MULTIDOSAGE MultiFrequency, "
            SqlStr += "  C.UNC_ALIAS UOM, "
            SqlStr += "  C.UN_CODE UOMCode, "
            ' Uses the dosage master's alias when a dosage code matches. Otherwise it falls back
            ' to the insulin dosage text.
            SqlStr += "  NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
            SqlStr += "  A.REMARKS Remarks, "
            SqlStr += "  A.DS_CODE FrequencyCode, "
            SqlStr += "  D.MR_DESC Route, "
            SqlStr += "  A.mr_code RouteCode, "
            SqlStr += "  A.VSN_NUMBER Total_Qty, "
            SqlStr += "  A.VSN_DAYS "
            SqlStr += "  || ' ' "
            ' Builds the duration text from the day count and period code. For example, VSN_DAYS 5
            ' with PERIOD_TYPE 'W' gives "5 Weeks", and any unlisted code is labelled 'Days'.
            SqlStr += "  || DECODE (A.PERIOD_TYPE, 'H', 'Hours', 'D', 'Days', 'W', 'Weeks', 'M', 'Months', 'Y', 'Years', 'T', 'To be continued', 'Days') PeriodTypeDesc, "
            SqlStr += "  O.VSC_SLNO, "
            SqlStr += "  B.QTY DosageQty, "
            SqlStr += "  A.VSC_MEDICINE "
            SqlStr += "  || ' (' "
            SqlStr += "  || A.BRAND_NAME "
            ' For example, generic "Paracetamol" with brand "X" becomes "Paracetamol (X)". With a
            ' null brand, Oracle concatenation yields "Paracetamol ()".
            SqlStr += "  || ')' FullMedicineName, "
            SqlStr += "  NVL(A.ITN_MRP,0) MRP, "
            SqlStr += "  A.PH_CODE, "
            SqlStr += "  P.PHC_NAME, "
            SqlStr += "  NVL(A.ONLINEYESNO,'N') SendRequest, "
            ' 'Y' whenever an external medicine code is present, otherwise 'N'.
            SqlStr += "  DECODE(A.EMN_CODE,NULL,'N','Y') ExternalMedicine, "
            SqlStr += "  A.EMN_CODE ExternalMedicineCode, "
            ' A doctor without a salutation alias gets 'Dr', so the result reads "Dr.Name".
            SqlStr += " nvl(SALUTATION.SAC_ALIAS,'Dr') "
            SqlStr += "  ||'.'||DOCTOR.DOC_NAME Doctor , "
            SqlStr += "  A.RM_CODE RemarkCode, "
            SqlStr += "  E.ITC_CAT_TYPE CATAGORY, "
            SqlStr += "  NVL(A.OMC_DISCMEDICINE,'N') DISCMEDICINE, "
            SqlStr += " O.CONSULT_START_DATE CONSULTTIME ,V.VSD_DATE VisitTime,nvl(A.OMC_DRAFT,'N') OMC_DRAFT  "
            SqlStr += " FROM " & sClinicalUser & " opmedicinepresc A, "
            SqlStr += "" & sClinicalUser & "DosageMast B, "
            SqlStr += "" & sClinicalUser & "REMARKS, "
            SqlStr += "" & sClinicalUser & "OPPATIENTCONSULT O,VISITMAST V,"
            SqlStr += "  uom C, "
            SqlStr += "  MedRoute D, "
            SqlStr += "  meddesc E, "
            SqlStr += "  EXTMEDICINE F, "
            SqlStr += "  PHARMACY P, "
            SqlStr += "  DOCTOR, "
            SqlStr += "  salutation "
            SqlStr += "WHERE A.CM_CODE   = E.CM_CODE(+) "
            SqlStr += "AND A.IT_CODE     = E.IT_CODE(+) "
            SqlStr += "AND A.DS_CODE     = B.DS_CODE(+) "
            SqlStr += "AND A.UN_CODE     = C.UN_CODE(+) "
            SqlStr += "AND A.MR_CODE     = D.MR_CODE(+) "
            SqlStr += "AND A.EMN_CODE    = F.EMN_CODE(+) "
            SqlStr += "AND O.DO_CODE     =DOCTOR.DO_CODE(+) "
            SqlStr += "AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) "
            SqlStr += "AND A.RM_CODE     =REMARKS.RM_CODE(+) "
            SqlStr += "AND A.PH_CODE     =P.PH_CODE(+) "
            ' The prescription table is the optional side here, so consults without medicine lines
            ' still come back. The final filter decides whether they stay.
            SqlStr += "AND A.OPN_KEY (+)    =O.OPN_KEY "
            SqlStr += "AND O.VSC_SLNO    =V.VSC_SLNO "
            SqlStr += "AND O.pt_no       =?"
            ' First parameter; the optional doctor and department parameters follow in the order
            ' their conditions are appended.
            AddParam(cmd, _PtNo)
            If (DoCode <> "") Then
                SqlStr += "  AND O.DO_CODE =?"
                AddParam(cmd, DoCode)

            End If
            ' Both filters can apply together. The consult's doctor must then equal DoCode and
            ' also belong to the department.
            If (dpcode <> "") Then
                SqlStr += " AND O.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)
            End If

            ' Keeps rows that have other advice, a stocked item or an external medicine. Consults
            ' with none of these are discarded.
            SqlStr += " and (O.OTHERADV is not null or  A.IT_CODE is not null or A.EMN_CODE is not null) "
            ' Newest consult key first; lines within one consult follow their entry order
            ' VSN_ORDER.
            SqlStr += " ORDER BY O.OPN_KEY DESC, "
            SqlStr += "  A.VSN_ORDER "

            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            conn.Close()
            Return ObjTab
        Catch ex As Exception
            AppSettingsLocal.SaveTextToFile("TreatmentBoardDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet of two tables for the patient. Table 0 holds coded diagnoses grouped by
    ''' description, doctor and visit date. Table 1 holds free-text diagnoses per consult. Both
    ''' reuse one open connection and command, and the method returns Nothing after logging on
    ''' error.
    ''' </summary>
    Public Function GetOpDiagnosisData(_PtNo As String) As DataSet
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable, objTab1 As New DataTable
        Dim objDs As New DataSet
        Try
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            SqlStr += "SELECT Row_Number() Over(Order By NULL) Slno, "
            SqlStr += "  Icc_Desc, "
            SqlStr += "  MAX(Opn_Key) Opn_Key , "
            SqlStr += "  Opdiagnosis.Do_Code, "
            SqlStr += "  Doctor.Doc_Name, "
            ' Dates are returned as text in day/month/year form, for example "05/03/2021", not as
            ' date values.
            SqlStr += "  TO_CHAR(Vsd_Date,'dd/MM/yyyy') Visitdate "
            SqlStr += "FROM " & sClinicalUser & "Opdiagnosis, "
            SqlStr += "  Icdscodes, "
            SqlStr += "  Doctor, "
            SqlStr += "  Visitmast "
            ' A plain equality, not an outer join, so diagnosis codes missing from ICDSCODES are
            ' left out of table 0.
            SqlStr += "WHERE Opdiagnosis.Icd_Code = Icdscodes.Ic_Code "
            SqlStr += "AND Opdiagnosis.Pt_No      =? "
            AddParam(cmd, _PtNo)
            SqlStr += "AND Opdiagnosis.Do_Code    =Doctor.Do_Code(+) "
            SqlStr += "AND Opdiagnosis.Vsc_Slno   =Visitmast.Vsc_Slno(+) "
            ' One row per distinct description, doctor, doctor name and visit date, carrying the
            ' highest consult key of that group. That key drives the descending sort.
            SqlStr += "GROUP BY Icc_Desc, "
            SqlStr += "  Opdiagnosis.Do_Code, "
            SqlStr += "  Doctor.Doc_Name, "
            SqlStr += "  Vsd_Date "
            SqlStr += "ORDER BY Opn_Key DESC"
            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            objDs.Tables.Add(ObjTab)

            ' The command is reused, so the first query's parameter must be removed. Otherwise the
            ' old value would bind to the new ? and the fresh patient number would be left over.
            cmd.Parameters.Clear()
            ' The second query lists each consult's free-text diagnosis under the column name
            ' Icc_Desc, so both tables share that column name.
            SqlStr = " SELECT ROW_NUMBER() over(order by NULL)SLNO , "
            SqlStr += "  OPC_DIAGN As Icc_Desc, "
            SqlStr += "  OPPATIENTCONSULT.DO_CODE, "
            SqlStr += "  doctor.doc_name, "
            SqlStr += "  TO_CHAR(vsd_date,'dd/MM/yyyy') visitDate "
            SqlStr += "FROM " & sClinicalUser & "OPPATIENTCONSULT, "
            SqlStr += "  DOCTOR "
            SqlStr += "WHERE OPPATIENTCONSULT.PT_NO =? "
            AddParam(cmd, _PtNo)
            SqlStr += "AND OPC_DIAGN               IS NOT NULL "
            SqlStr += "AND OPPATIENTCONSULT.do_code =doctor.do_code(+) "
            SqlStr += "ORDER BY OPN_KEY DESC"
            cmd.CommandText = SqlStr

            Using reader As OleDbDataReader = cmd.ExecuteReader
                objTab1.Load(reader)
            End Using

            conn.Close()
            ' The table order is fixed: index 0 is coded diagnoses and index 1 is free-text
            ' diagnoses.
            objDs.Tables.Add(objTab1)
            Return objDs
        Catch ex As Exception
            AppSettingsLocal.SaveTextToFile("TreatmentBoardDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet with two tables for the patient. Table 0 lists procedures on non-cancelled
    ''' bills, and table 1 lists non-cancelled surgery records. Neither query sorts, so rows come
    ''' back in whatever order the database produces. It returns Nothing after logging on error.
    ''' </summary>
    Public Function GetSurgeryDetails(_PtNo As String) As DataSet
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable, objTab1 As New DataTable
        Dim objDs As New DataSet
        Try
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            SqlStr = " SELECT ROW_NUMBER() over(order by NULL)SLNO , "
            SqlStr += "prodescription.pdc_desc, "
            SqlStr += "  billmast.bmd_date, "
            SqlStr += "  doctor.doc_name "
            SqlStr += "FROM billmast, "
            SqlStr += "  billdetl, "
            SqlStr += "  prodescription, "
            SqlStr += "  doctor "
            ' All joins are inner joins. A bill line whose procedure or billing doctor is missing
            ' from the master tables is dropped.
            SqlStr += "WHERE billmast.bmc_slno          = billdetl.bmc_slno "
            SqlStr += "AND billdetl.pd_code             = prodescription.pd_code "
            SqlStr += "AND billmast.do_code             = doctor.do_code "
            SqlStr += "AND billmast.pt_no            =? "
            AddParam(cmd, _PtNo)
            ' A null cancel flag counts as not cancelled.
            SqlStr += "AND NVL(billmast.bmc_cancel,'N') = 'N' "
            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            objDs.Tables.Add(ObjTab)

            ' Clears the patient parameter of the bill query so the surgery query binds its own
            ' single parameter.
            cmd.Parameters.Clear()
            SqlStr = " SELECT ROW_NUMBER() over(order by NULL)SLNO , "
            SqlStr += " surmast.src_desc, "
            SqlStr += "  patsurgery.srd_date, "
            SqlStr += "  doctor.doc_name "
            SqlStr += "FROM patsurgery, "
            SqlStr += "  surmast, "
            SqlStr += "  doctor "
            SqlStr += "WHERE patsurgery.sr_code           = surmast.sr_code "
            SqlStr += "AND patsurgery.pt_no            =? "
            AddParam(cmd, _PtNo)
            SqlStr += "AND NVL(patsurgery.src_cancel,'N') = 'N' "
            ' The doctor is matched through src_chdocode. Surgeries without a matching doctor row
            ' are excluded.
            SqlStr += "AND patsurgery.src_chdocode        = doctor.do_code "
            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                objTab1.Load(reader)
            End Using

            conn.Close()
            objDs.Tables.Add(objTab1)
            Return objDs
        Catch ex As Exception
            AppSettingsLocal.SaveTextToFile("TreatmentBoardDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the vital-norm rows that fit the patient's age in days and sex. It returns columns
    ''' gender and AG_CODE. PtNoIPNo is a patient number when OPIP is "OP" and an admission number
    ''' when OPIP is "IP". Any other OPIP, a patient with no row, or an error yields Nothing.
    ''' </summary>
    Public Function getAgeGroupandGenderbyPatientNo(ByVal PtNoIPNo As String, Optional OPIP As String = "") As DataTable
        Dim Settings As New AppSettings
        Dim _AgeGroupData As New DataTable
        Dim _PatientData As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlStr As String = ""
        ' Assigning Nothing gives Date's default value. It is overwritten only when a birth date
        ' exists.
        Dim DOB As Date = Nothing
        Dim dAge As Integer = 0
        Dim mAge As Integer = 0
        Dim yAge As Integer = 0
        Dim totalAge As Integer = 0
        Dim patLib1 As New PatientDAL
        Dim gender As String = ""
        Dim patno As String = ""

        Try
            sClinicalUser = Settings.GetClinicalUser()
            conn.ConnectionString = Settings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' The patient record comes from PatientDAL.GetPatientById. The date of birth, age
            ' parts and sex columns read below must exist in the table it returns.
            If OPIP = "OP" Then
                _PatientData = patLib1.GetPatientById(PtNoIPNo, OPIP, "", "", "")

            ElseIf OPIP = "IP" Then
                ' Resolves the admission number to its patient number, which is then passed to
                ' GetPatientById together with the admission number.
                sqlStr = "SELECT PT_NO "
                sqlStr += "FROM PATIENT "
                sqlStr += "WHERE PT_NO IN "
                sqlStr += "  (SELECT PT_NO FROM IPADMISS WHERE IP_NO=? "
                AddParam(cmd, PtNoIPNo)
                sqlStr += "  ) "
                cmd.CommandText = sqlStr
                ' ExecuteScalar returns the first column of the first row, or Nothing when the
                ' admission number matches no row.
                patno = cmd.ExecuteScalar()
                _PatientData = patLib1.GetPatientById(patno, OPIP, PtNoIPNo, "", "")
            End If
            ' If the lookup returned Nothing, neither branch runs and the function ends without a
            ' Return. A VB function then returns Nothing.
            If (Not IsNothing(_PatientData)) Then
                If _PatientData.Rows.Count > 0 Then
                    If (Not IsDBNull(_PatientData.Rows(0)("PTD_DOB"))) Then
                        DOB = CType(_PatientData.Rows(0)("PTD_DOB"), Date)
                        ' Age is measured in days. The Double from TotalDays is converted to
                        ' Integer by rounding, so 3652.6 days becomes 3653.
                        totalAge = (DateTime.Now - DOB).TotalDays
                    Else
                        If (Not IsDBNull(_PatientData.Rows(0)("PTN_DAYAGE"))) Then
                            dAge = CType(_PatientData.Rows(0)("PTN_DAYAGE"), Integer)
                        End If
                        If (Not IsDBNull(_PatientData.Rows(0)("PTN_MONTHAGE"))) Then
                            mAge = CType(_PatientData.Rows(0)("PTN_MONTHAGE"), Integer)
                        End If
                        If (Not IsDBNull(_PatientData.Rows(0)("PTN_YEARAGE"))) Then
                            yAge = CType(_PatientData.Rows(0)("PTN_YEARAGE"), Integer)
                        End If
                        ' Without a birth date, months count as 30 days and years as 365. For
                        ' example, 2 years, 3 months and 10 days give 10 + 90 + 730 = 830 days.
                        totalAge = dAge + mAge * 30 + yAge * 365
                    End If
                    If (Not IsDBNull(_PatientData.Rows(0)("PTC_SEX"))) Then
                        gender = CType(_PatientData.Rows(0)("PTC_SEX"), String)
                    End If

                    ' Drops any admission-number parameter from the IP branch so only the gender
                    ' parameter below is bound.
                    cmd.Parameters.Clear()
                    sqlStr = " SELECT vnc_gender As gender, AG_CODE"
                    sqlStr += "   FROM vital_normvalue"
                    sqlStr += " WHERE AG_CODE IN"
                    sqlStr += " (SELECT AG_CODE"
                    sqlStr += "  FROM pat_agegroup"
                    ' The day count is compared against both limits, so an age group matches when
                    ' AGN_LLIMIT ≤ days ≤ AGN_ULIMIT. For example, 830 falls in a group with
                    ' limits 365 and 1825.
                    sqlStr += " WHERE AGN_LLIMIT <=" & totalAge
                    sqlStr += "  AND AGN_ULIMIT   >=" & totalAge
                    sqlStr += "  )"
                    ' Rows marked 'B' apply to both sexes and are returned together with rows for
                    ' the patient's own sex. An empty gender still returns the 'B' rows.
                    sqlStr += " AND (vnc_gender=? OR vnc_gender  ='B')"
                    AddParam(cmd, gender)
                    cmd.CommandText = sqlStr
                    Using reader As OleDbDataReader = cmd.ExecuteReader
                        _AgeGroupData.Load(reader)
                    End Using
                    conn.Close()
                    Return _AgeGroupData
                Else
                    ' The patient query returned no rows.
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            ' The exception is logged and swallowed. RetrieveVitals treats the Nothing result the
            ' same as having no age group.
            Settings.SaveTextToFile("Failed to getAgeGroupandGenderbyPatientNo  :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's nursing vital-sign entries, each joined to normal and panic ranges
    ''' from VITAL_NORMVALUE for the patient's age group and sex. The entries are limited to the
    ''' session's HoCode and to entries without a consult key. It returns Nothing after logging on
    ''' error.
    ''' </summary>
    Public Function RetrieveVitals(ByVal PatientNo As String, Optional ByVal DoCode As String = "", Optional VisitNo As String = "", Optional ByVal MultiVitals As String = "", Optional dpcode As String = "") As DataTable
        Dim _RetrievedData As New DataTable
        Dim Settings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim sqlStr As String = ""
        Dim vitalsOldMethod As Boolean = True
        Dim _TableAgeGroupinfo As New DataTable
        Try
            sClinicalUser = Settings.GetClinicalUser()
            ' The settings flag chooses between raw stored temperatures and temperatures converted
            ' according to the unit configured in CLINICALPARAM.
            vitalsOldMethod = Settings.GetVitalsOldMethod()
            ' Runs on its own connection before this method opens one. Only the first returned row
            ' is used below.
            _TableAgeGroupinfo = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")

            conn.ConnectionString = Settings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The outer query takes every column of the inner vitals query (A) and adds the range
            ' columns from the norm table (B).
            sqlStr = " Select A.*, "
            If Not vitalsOldMethod Then
                ' Norm temperatures are treated as Fahrenheit and converted whenever the unit is
                ' not 'F'. For example, 100.4 becomes ROUND((100.4-32)/1.8,2) = 38.
                sqlStr += "  DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MIN,ROUND((B.TEMP_PANIC_MIN-32)/1.8,2)) TEMP_PANIC_MIN ,  "
                sqlStr += "  DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MAX,ROUND((B.TEMP_PANIC_MAX-32)/1.8,2)) TEMP_PANIC_MAX, "
                sqlStr += "   DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MIN,ROUND((B.TEMP_NORM_MIN-32)/1.8,2)) TEMP_NORM_MIN, "
                sqlStr += "   DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MAX, ROUND((B.TEMP_NORM_MAX-32)/1.8,2)) TEMP_NORM_MAX, "
            Else
                sqlStr += " B.TEMP_PANIC_MIN,  "
                sqlStr += " B.TEMP_PANIC_MAX, "
                sqlStr += "  B.TEMP_NORM_MIN, "
                sqlStr += " B.TEMP_NORM_MAX, "

            End If

            sqlStr += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sqlStr += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sqlStr += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sqlStr += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sqlStr += "  B.WEIGHT_MIN, B.WEIGHT_MAX, B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sqlStr += "  B.HEIGHT_MIN, B.HEIGHT_MAX, B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX,"
            sqlStr += "  B.HR_MIN, B.HR_MAX,B.HR_PANIC_MIN,B.HR_PANIC_MAX, "
            sqlStr += "  B.HEADC_MIN, B.HEADC_MAX,B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX,"
            sqlStr += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX,B.BIRTHWEIGHT_PANIC_MIN,B.BIRTHWEIGHT_PANIC_MAX,  "
            sqlStr += "  B.WAISTC_MIN, B.WAISTC_MAX,B.WAISTC_PANIC_MIN,B.WAISTC_PANIC_MAX, "
            sqlStr += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX,B.VNN_EWSPANIC_MIN,B.VNN_EWSPANIC_MAX, "
            sqlStr += "  B.HIPC_MIN, B.HIPC_MAX,B.HIPC_PANIC_MIN,B.HIPC_PANIC_MAX, "
            sqlStr += "  B.MIDARM_MIN, B.MIDARM_MAX,B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX,"
            sqlStr += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX,B.HEADNECKC_PANIC_MIN,B.HEADNECKC_PANIC_MAX, "
            sqlStr += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sqlStr += "  B.CRT_MIN, B.CRT_MAX,B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sqlStr += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX,B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sqlStr += "  B.VNN_APGAR_PANIC_MIN,"
            sqlStr += "  B.VNN_APGAR_PANIC_MAX,"
            sqlStr += "  B.VNN_ABDOMGIRTH_PANIC_MIN,"
            sqlStr += "  B.VNN_ABDOMGIRTH_PANIC_MAX,"
            sqlStr += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX,B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX "
            sqlStr += "  from (  "
            ' A missing temperature unit defaults to 'F'.
            sqlStr += " Select NA_CODE,NA_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            If Not vitalsOldMethod Then
                ' A recorded temperature of 0 or null stays 0. 'F' keeps the stored value and 'C'
                ' converts it; for example, 98.6 becomes 37. Any other unit yields null.
                sqlStr += "DECODE(nvl(OPN_TEMPRATURE,0),0,0,DECODE(NVL(h.UNIT_TEMP,'F'),'F',OPN_TEMPRATURE,'C',ROUND((OPN_TEMPRATURE-32)/1.8,2))) Temperature,"
            Else
                sqlStr += " nvl(OPN_TEMPRATURE,0) Temperature,"
            End If
            ' Missing measurements are reported as 0 rather than null, so a reading of 0 means not
            ' recorded.
            sqlStr += " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,  "
            sqlStr += "nvl(OPN_HEIGHT,0) Height,nvl(BMI,0) BMI,nvl(NAN_BSA,0) BSA,nvl(HR,0) HR,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, nvl(NAC_EWS,0)  EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC,  "
            ' entdate is text with a 12-hour clock, such as "05/03/2021 09:15 AM". ENT_DATE is
            ' kept as a date for sorting.
            sqlStr += " nvl(SPO2,0) SPO2,nvl(CRT,0) CRT,nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE, VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,ENT_DATE, U.USC_NAME UserName,TO_CHAR (ENT_DATE, 'dd/MM/yyyy hh:mi AM') entdate   "
            ' Parameter order is patient number, then session hoCode, then the optional doctor and
            ' department codes, then the age-group pair added after the subquery.
            sqlStr += " from " & sClinicalUser & "nurse_assessment N, users U," & sClinicalUser & "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null and h.MH_CODE=n.nac_mhcode AND n.nac_mhcode=?"
            AddParam(cmd, PatientNo)
            AddParam(cmd, HttpContext.Current.Session("hoCode"))
            ' Only entries not yet tied to a consult key are returned.
            sqlStr += " AND OPN_KEY IS NULL "
            If DoCode <> "" Then
                sqlStr += "  AND N.DO_CODE =?"
                AddParam(cmd, DoCode)
            End If
            If (dpcode <> "") Then
                sqlStr += "  AND N.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)
            End If
            sqlStr += " order by ENT_DATE desc "
            ' A is joined to B with no join key, so each vitals row is paired with every norm row
            ' that passes the filters below. The 1=1 lets each following filter start with AND.
            sqlStr += "  ) A,  VITAL_NORMVALUE B where 1=1"
            If (Not IsNothing(_TableAgeGroupinfo)) AndAlso _TableAgeGroupinfo.Rows.Count > 0 Then
                sqlStr += " AND B.AG_CODE=?  "
                ' AG_CODE and gender come from the first row of the age-group lookup. If several
                ' norm rows matched there, only this first pair is used.
                AddParam(cmd, _TableAgeGroupinfo.Rows(0)("AG_CODE"))
                sqlStr += " AND B.VNC_gender=?"
                AddParam(cmd, _TableAgeGroupinfo.Rows(0)("gender"))
            Else
                ' Without an age group, the general norm row is used: no age group and applicable
                ' to both sexes. If no such row exists, the join returns no rows at all.
                sqlStr += " AND B.AG_CODE is null  "
                sqlStr += " AND B.VNC_gender='B'"
            End If
            cmd.CommandText = sqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                _RetrievedData.Load(reader)
            End Using
            conn.Close()
            Return _RetrievedData

        Catch ex As Exception
            Settings.SaveTextToFile("Failed to RetrieveVitals  :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns investigation lines for the patient as one table. Current requests (FUTUREREQUEST
    ''' 'false') are combined with future requests ('true'), each row is flagged with whether an
    ''' active scheme covers it, and rows are sorted by visit time newest first. The return type is
    ''' not declared, so callers receive Object holding a DataTable. Unlike the other methods, a
    ''' failure is logged and rethrown.
    ''' </summary>
    Public Function LoadInvestigations(ByVal PtNo As String, Optional DoCode As String = "", Optional dpcode As String = "")
        Dim SqlStr As String = "", conn As New OleDbConnection, cmd As New OleDbCommand
        Dim AppSettingsLocal As New AppSettings, ObjTab As New DataTable, objTab1 As New DataTable
        Dim objDs As New DataSet
        Try
            sClinicalUser = AppSettingsLocal.GetClinicalUser()
            conn.ConnectionString = AppSettingsLocal.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The combined rows (G) are outer-joined to schemeop (F). Covered is 'Y' when a
            ' matching active scheme row exists, and a missing approval flag or status reads as
            ' 'N'.
            SqlStr = " Select G.*,     decode(F.PD_CODE,null,'N','Y') Covered,NVL(F.SC_APPROVALREQ,'N') MasterApprReqd ,NVL(F.SC_STATUS,'N') AS SchemeStatus from "
            SqlStr += "schemeop F , "
            SqlStr += " (( SELECT A.VSC_SLNO, "
            SqlStr += "         A.PT_NO, "
            ' With a doctor code, the description depends on that doctor's pharmacy setting for
            ' the session HOCODE: 'Y' shows the CPT description, anything else the standard one.
            ' This adds two parameters that come before the patient number.
            If DoCode <> "" Then
                SqlStr += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=? "
                AddParam(cmd, DoCode)
                SqlStr += "    AND PHC_MHCODE   =?),'Y',B.pdc_cptdesc,B.PDC_DESC) PDC_DESC,"
                AddParam(cmd, HttpContext.Current.Session("HOCODE"))
            Else
                SqlStr += "         B.PDC_DESC, "
            End If
            SqlStr += "         A.OU_CODE, "
            SqlStr += "         NVL (A.OPN_QTY, 1) Qty, "
            SqlStr += "          A.OPC_toothno Tooth, "
            SqlStr += "         Nvl(A.RATE,0) RATE, "
            SqlStr += "         A.VSD_DATE, "
            SqlStr += "         A.DO_CODE, "
            SqlStr += "         A.PD_CODE, "
            SqlStr += "         A.VSN_ORDER, "
            SqlStr += "         B.CPT_CODE, "
            SqlStr += "         A.OUCODE1, "

            SqlStr += "         NVL(A.REMARKS, Exam.PE_REMARKS) REMARKS,"
            SqlStr += "         E.INS_SLNO, "
            SqlStr += "         E.SC_CODE, "
            SqlStr += "         E.VSC_SLNOUNIQ, "
            SqlStr += "         NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ, "
            SqlStr += "         C.PGC_DESC, "
            ' Maps the process name to a number: LAB 1, RADIOLOGY 2, PROCEDURE 3, TREATMENT 4,
            ' GRAPHICAL 5. Any other name gives null.
            SqlStr += "         DECODE (A.PROCNAME, "
            SqlStr += "                 'LAB', 1, "
            SqlStr += "                 'RADIOLOGY', 2, "
            SqlStr += "                 'TREATMENT', 4, "
            SqlStr += "                 'PROCEDURE', 3, "
            SqlStr += "                 'GRAPHICAL', 5) "
            SqlStr += "            TYPE, "
            ' Current requests have no future date or requested date. These placeholder columns
            ' keep both halves of the UNION ALL at the same column count.
            SqlStr += " 'false' FUTUREREQUEST,NULL  FUTURE_DATE,"
            SqlStr += "  '' RequestedDate,DOCTOR.DOC_NAME,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,B.MH_CODE, "
            ' If the line's flag is 'N' or missing, the exam detail's flag is used, defaulting to
            ' 'N'. 'Y' and 'C' pass through, and other values become null.
            SqlStr += " B.PDC_REPTYPE REPORTTYPE,DECODE(NVL(A.OPC_APPReqRequest,'N'),'N',NVL(Exam.PEC_APPReqRequest,'N'),'Y','Y','C','C') OPC_APPReqRequest "
            SqlStr += ", nvl(A.OPC_PRIORITY,'L') PRO_PRIORITY "
            SqlStr += " ,Exam.PE_CODE PECODE,"
            SqlStr += " Exam.po_code POCODE,"
            SqlStr += " B.ou_code OuCode,"
            SqlStr += " Exam.PR_SLNO GPrSlNO,"
            SqlStr += " Exam.INC_SLNO GIncSlNo,"
            SqlStr += " Exam.PRC_CODE GPrcCode,"
            SqlStr += " Exam.PEC_instructions GInstrns,"
            SqlStr += " Exam.PEC_Desc GPecDesc,"
            SqlStr += " Exam.PPC_LEFTRIGHT GDirection,"
            SqlStr += " Exam.PE_REMARKS GClinicalInfo, "
            SqlStr += " '' PO_SLNO,"
            SqlStr += " '' ToothNo,"
            SqlStr += " '' ToothSlno,"
            SqlStr += " '' DETCOORDS,"
            SqlStr += " '' Surface,"
            ' Empty-string placeholders here and in the second half keep the column lists aligned
            ' for the union.
            SqlStr += " '' DPocPdCode,NVL(B.pdc_dentalprocd,'N') PDC_DENTALPROCD,E.VSD_DATE Visittime,O.CONSULT_START_DATE CONSULTTIME,nvl(A.OPC_DRAFT,'N') OPC_DRAFT "
            SqlStr += "    FROM " + sClinicalUser + "OPPATIENTINVGST A, "
            SqlStr += "   " + sClinicalUser + "OPPATIENTCONSULT O, "
            SqlStr += "         VW_PRODESCRIPTION B, "
            SqlStr += "         PROGROUP C, "
            SqlStr += "         PROCATEGORY D, "
            SqlStr += "         VISITMAST E,DOCTOR,USERS,SALUTATION "
            SqlStr += "   ,PatProcdReqExamdetl Exam"
            SqlStr += "   WHERE     A.PD_CODE = B.PD_CODE "
            SqlStr += "         AND B.PG_CODE = C.pg_code "
            SqlStr += "         AND C.PC_CODE = D.PC_CODE "
            SqlStr += "         AND A.VSC_SLNO = E.VSC_SLNO "
            SqlStr += "         AND E.VSC_SLNO = O.VSC_SLNO "
            SqlStr += "         AND A.PT_NO = ?"
            AddParam(cmd, PtNo)
            ' In this half the patient number is bound before the doctor and department codes,
            ' because its ? appears first in the text.
            If DoCode <> "" Then
                SqlStr += " AND A.DO_CODE=?"
                AddParam(cmd, DoCode)
            End If

            If (dpcode <> "") Then
                SqlStr += " AND O.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)

            End If
            SqlStr += " AND A.DO_CODE=DOCTOR.DO_CODE(+)"
            SqlStr += " AND A.US_CODE=USERS.US_CODE(+)"
            SqlStr += " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
            ' Exam details are optional. They attach only when patient, visit, doctor, code and
            ' procedure all match, and otherwise the G-prefixed columns are null.
            SqlStr += " AND Exam.pt_no(+)     =A.pt_no"
            SqlStr += " AND Exam.vsc_slno(+)=A.VSC_SLNO"
            SqlStr += " AND Exam.do_code (+)  =A.do_code"
            SqlStr += " AND Exam.PEC_MHCODE(+)=A.OPC_MHCODE"
            SqlStr += " AND Exam.PD_CODE(+)=A.PD_CODE"
            ' The second half reads future requests. Its columns are listed in the same order as
            ' the first half so the union lines up.
            SqlStr += " )union all (SELECT A.VSC_SLNO,"
            SqlStr += "          A.PT_NO,  "
            ' VB compares a String with Nothing as if it were "", so this test behaves like the
            ' DoCode <> "" tests elsewhere.
            If DoCode <> Nothing Then
                SqlStr += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=? "
                AddParam(cmd, DoCode)
                SqlStr += "    AND PHC_MHCODE   =?),'Y',B.pdc_cptdesc,B.PDC_DESC) PDC_DESC,"
                AddParam(cmd, HttpContext.Current.Session("HOCODE"))
            Else
                SqlStr += "         B.PDC_DESC, "
            End If
            SqlStr += " A.OU_CODE,   NVL (A.FIN_QTY, 1) Qty,A.FIC_toothno Tooth, Nvl(A.RATE,0) RATE, A.VSD_DATE,A.DO_CODE,A.PD_CODE,"
            SqlStr += "   FIN_ORDER VSN_ORDER,"
            SqlStr += "          B.CPT_CODE,"
            SqlStr += "  LB_CODE OUCODE1,"
            SqlStr += "  NVL(A.FIC_REMARKS, Exam.PE_REMARKS) REMARKS,"
            SqlStr += "          E.INS_SLNO,"
            SqlStr += "          E.SC_CODE,"
            SqlStr += "          E.VSC_SLNOUNIQ, "
            SqlStr += "          NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ,"
            SqlStr += "          C.PGC_DESC,"
            SqlStr += "          DECODE (A.PROCNAME,'LAB', 1,'RADIOLOGY', 2,'TREATMENT', 4, 'PROCEDURE', 3,'GRAPHICAL',5) Type,"
            ' The future date is returned as day/month/year text without an alias, under the
            ' column name FUTURE_DATE taken from the first half.
            SqlStr += " 'true' FUTUREREQUEST,to_char(A.FUTURE_DATE,'dd/MM/yyyy'),"
            SqlStr += " to_char(requested_date,'dd/MM/yyyy hh:mi:ss AM') RequestedDate"
            SqlStr += " ,DOCTOR.DOC_NAME,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,B.MH_CODE,"
            SqlStr += " B.PDC_REPTYPE REPORTTYPE,DECODE(NVL(A.FIC_APPReqRequest,'N'),'N',NVL(Exam.PEC_APPReqRequest,'N'),'Y','Y','C','C') OPC_APPReqRequest "
            SqlStr += ", nvl(A.FIC_PRIORITY,'L') PRO_PRIORITY "
            SqlStr += " ,Exam.PE_CODE PECODE,"
            SqlStr += " Exam.po_code POCODE,"
            SqlStr += " B.ou_code OuCode,"
            SqlStr += " Exam.PR_SLNO GPrSlNO,"
            SqlStr += " Exam.INC_SLNO GIncSlNo,"
            SqlStr += " Exam.PRC_CODE GPrcCode,"
            SqlStr += " Exam.PEC_instructions GInstrns,"
            SqlStr += " Exam.PEC_Desc GPecDesc,"
            SqlStr += " Exam.PPC_LEFTRIGHT GDirection,"
            SqlStr += " Exam.PE_REMARKS GClinicalInfo, "
            SqlStr += " '' PO_SLNO,"
            SqlStr += " '' ToothNo,"
            SqlStr += " '' ToothSlno,"
            SqlStr += " '' DETCOORDS,"
            SqlStr += " '' Surface,"
            SqlStr += " '' DPocPdCode,NVL(B.pdc_dentalprocd,'N') PDC_DENTALPROCD,E.VSD_DATE Visittime,O.CONSULT_START_DATE CONSULTTIME,'N' OPC_DRAFT  "
            SqlStr += "            FROM " + sClinicalUser + "FUTUREINVGSTREQ A,"
            SqlStr += "   " + sClinicalUser + "OPPATIENTCONSULT O, "
            SqlStr += "                  VW_PRODESCRIPTION B,"
            SqlStr += "                  PROGROUP C,"
            SqlStr += "                  PROCATEGORY D,"
            SqlStr += "         VISITMAST E,DOCTOR,USERS,SALUTATION "
            SqlStr += "   ,PatProcdReqExamdetl Exam"
            SqlStr += "           WHERE A.PD_CODE = B.PD_CODE"
            SqlStr += "                 AND B.PG_CODE = C.pg_code"
            SqlStr += "                 AND C.PC_CODE = D.PC_CODE"
            SqlStr += "                  AND A.VSC_SLNO = E.VSC_SLNO "
            SqlStr += "         AND E.VSC_SLNO = O.VSC_SLNO "

            SqlStr += "    AND A.DO_CODE=DOCTOR.DO_CODE(+)"
            SqlStr += "    AND A.US_CODE=USERS.US_CODE(+)"
            SqlStr += " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
            SqlStr += " AND Exam.pt_no(+)     =A.pt_no"
            SqlStr += " AND Exam.vsc_slno(+)=A.VSC_SLNO"
            SqlStr += " AND Exam.do_code (+)  =A.do_code"
            SqlStr += " AND Exam.PEC_MHCODE(+)=A.FIC_MHCODE"
            SqlStr += " AND Exam.PD_CODE(+)=A.PD_CODE"
            ' In this half the doctor and department filters come before the patient number. The
            ' AddParam calls follow the same text order, which is what positional binding needs.
            If DoCode <> "" Then
                SqlStr += " AND A.DO_CODE=?"
                AddParam(cmd, DoCode)

            End If
            If (dpcode <> "") Then
                SqlStr += " AND O.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)

            End If

            ' The closing parenthesis ends the second half, and the ")G " after it closes the
            ' combined derived table.
            SqlStr += "                  AND A.PT_NO = ?)"
            AddParam(cmd, PtNo)
            SqlStr += ")G "
            ' The (+) conditions make the scheme match optional. Only an active ('Y') scheme row
            ' with the same procedure, scheme code and mh code counts.
            SqlStr += " WHERE  F.PD_CODE(+)=G.PD_CODE "
            SqlStr += "         AND F.SC_CODE(+)=  G.SC_CODE "
            SqlStr += "   and F.SC_STATUS(+)='Y' "
            ' This condition has no (+), so only rows whose mh_code equals the session HoCode are
            ' kept. This is the final parameter bound.
            SqlStr += " AND F.SCC_MHCODE(+)  = G.mh_code And G.mh_code=? "
            AddParam(cmd, HttpContext.Current.Session("HoCode"))

            SqlStr += " order by Visittime desc "

            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ObjTab.Load(reader)
            End Using
            conn.Close()
            Return ObjTab
        Catch ex As Exception
            AppSettingsLocal.SaveTextToFile("Failed to Load Investigations:" & ex.Message, Nothing, "", "")
            ' The original exception is kept as InnerException, so callers see the underlying
            ' error and must handle it.
            Throw New System.Exception("Failed to Load Investigations", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists procedure requests for a patient that are linked either to current investigation lines
    ''' or to future requests, newest visit first and then by item order. Doctor, visit and
    ''' department filters are optional. The return type is Object holding a DataTable, and Nothing
    ''' is returned after logging on error.
    ''' </summary>
    Public Function GetInvestigationRequestsHistory(Optional DoCode As String = Nothing, Optional PatientNo As String = "", Optional VisitNo As String = "", Optional dpcode As String = "")
        Dim Settings As New AppSettings
        Dim _resultsTable As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim SqlStr As String = ""
        Dim mrnumber As String = ""

        Try
            conn.ConnectionString = Settings.GetConnectionString()
            conn.Open()
            sClinicalUser = Settings.GetClinicalUser()
            cmd.Connection = conn

            ' tsc_checked is 'Y' when at least one test result for this procedure, patient and
            ' bill serial is marked 'Y', otherwise 'N'. Its patient ? is the first parameter
            ' bound.
            SqlStr = " SELECT patprocdreqmst.pr_slno,patprocdreqdet.bmc_slno,patprocdreqmst.pt_no,prodescription.pdc_desc,(select  decode(count(tsc_checked),0,'N','Y') from testresult where pd_code=patprocdreqdet.pd_code AND pt_no=? and bmc_slno=patprocdreqdet.bmc_slno  and nvl(tsc_checked,'N')='Y') tsc_checked, "
            AddParam(cmd, PatientNo)
            SqlStr += " nvl(oppatientinvgst.opn_qty,1)Qty,oppatientinvgst.OPC_toothno Tooth,prodescription.cpt_code CPT,oppatientinvgst.remarks,NULL FutureDate,  "
            SqlStr += " VISITMAST.VSD_DATE Visittime,OPPATIENTCONSULT.CONSULT_START_DATE CONSULTTIME ,DOCTOR.DOC_NAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,OPPATIENTCONSULT.vsc_slno,oppatientinvgst.VSN_ORDER procorder "
            SqlStr += " from patprocdreqmst, patprocdreqdet, prodescription, billmast, "
            SqlStr += "" & sClinicalUser & "oppatientinvgst,"
            SqlStr += "" & sClinicalUser & "OPPATIENTCONSULT, "
            SqlStr += " VISITMAST,DOCTOR,SALUTATION "
            ' A request detail is tied to an investigation line by patient, doctor, visit,
            ' procedure code and item serial (vsn_order = PRN_ITEMSLNO).
            SqlStr += " where(patprocdreqmst.pr_slno = patprocdreqdet.pr_slno)"
            SqlStr += " and patprocdreqdet.pd_code = prodescription.pd_code"
            SqlStr += " and oppatientinvgst.pt_no = patprocdreqmst.pt_no"
            SqlStr += " and oppatientinvgst.do_code = patprocdreqmst.do_code"
            SqlStr += " and oppatientinvgst.vsc_slno = patprocdreqmst.visit_slno"
            SqlStr += " and oppatientinvgst.pd_code = patprocdreqdet.pd_code"
            SqlStr += " and oppatientinvgst.vsn_order  = patprocdreqdet.PRN_ITEMSLNO"
            SqlStr += " and patprocdreqmst.bmc_slno = billmast.bmc_slno(+)  "
            SqlStr += " and patprocdreqmst.pt_no =billmast.pt_no(+)"
            ' Only requests with a null pk_code are listed.
            SqlStr += " and patprocdreqmst.pk_code is null "
            SqlStr += " and patprocdreqmst.pt_no =?  "
            AddParam(cmd, PatientNo)
            ' DoCode defaults to Nothing. VB treats Nothing as equal to "", so the doctor filter
            ' is skipped when no code is given.
            If DoCode <> "" Then
                SqlStr += " and patprocdreqmst.do_code=? "
                AddParam(cmd, DoCode)
            End If
            If (dpcode <> "") Then
                SqlStr += " AND oppatientinvgst.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)

            End If
            SqlStr += " and oppatientinvgst.opn_key = OPPATIENTCONSULT.opn_key "
            SqlStr += " and VISITMAST.vsc_slno = OPPATIENTCONSULT.vsc_slno "
            SqlStr += " and DOCTOR.DO_CODE = OPPATIENTCONSULT.DO_CODE "
            SqlStr += " and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "

            ' Restricts both halves to one visit serial when given. It is the last parameter of
            ' each half.
            If VisitNo <> "" Then
                SqlStr += " and patprocdreqmst.visit_slno=?"
                AddParam(cmd, VisitNo)
            End If
            ' The second half repeats the first against future requests and binds its own full set
            ' of parameters in the same order: patient (subquery), patient, doctor, department,
            ' visit.
            SqlStr += " Union All "
            SqlStr += " SELECT patprocdreqmst.pr_slno,patprocdreqdet.bmc_slno,patprocdreqmst.pt_no,prodescription.pdc_desc,(select  decode(count(tsc_checked),0,'N','Y') from testresult where pd_code=patprocdreqdet.pd_code AND pt_no=? and bmc_slno=patprocdreqdet.bmc_slno  and nvl(tsc_checked,'N')='Y') tsc_checked, "
            AddParam(cmd, PatientNo)
            SqlStr += " nvl(FUTUREINVGSTREQ.FIN_QTY,1)Qty,FUTUREINVGSTREQ.FIC_TOOTHNO Tooth,prodescription.cpt_code CPT,FUTUREINVGSTREQ.FIC_REMARKS,FUTURE_DATE FutureDate,  "
            SqlStr += " VISITMAST.VSD_DATE Visittime,OPPATIENTCONSULT.CONSULT_START_DATE CONSULTTIME ,DOCTOR.DOC_NAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,OPPATIENTCONSULT.vsc_slno,FUTUREINVGSTREQ.FIN_ORDER procorder "
            SqlStr += " from patprocdreqmst, patprocdreqdet, prodescription, billmast, "
            SqlStr += "" & sClinicalUser & "FUTUREINVGSTREQ,"
            SqlStr += "" & sClinicalUser & "OPPATIENTCONSULT, "
            SqlStr += " VISITMAST,DOCTOR,SALUTATION "
            SqlStr += " where(patprocdreqmst.pr_slno = patprocdreqdet.pr_slno)"
            SqlStr += " and patprocdreqdet.pd_code = prodescription.pd_code"
            SqlStr += " and FUTUREINVGSTREQ.pt_no = patprocdreqmst.pt_no"
            SqlStr += " and FUTUREINVGSTREQ.do_code = patprocdreqmst.do_code"
            SqlStr += " and FUTUREINVGSTREQ.vsc_slno = patprocdreqmst.visit_slno"
            SqlStr += " and FUTUREINVGSTREQ.pd_code = patprocdreqdet.pd_code"
            SqlStr += " and FUTUREINVGSTREQ.Fin_order  = patprocdreqdet.PRN_ITEMSLNO"
            SqlStr += " and patprocdreqmst.bmc_slno = billmast.bmc_slno(+)  "
            SqlStr += " and patprocdreqmst.pt_no =billmast.pt_no(+)"
            SqlStr += " and patprocdreqmst.pk_code is null "
            SqlStr += " and patprocdreqmst.pt_no =?  "
            AddParam(cmd, PatientNo)
            If DoCode <> "" Then
                SqlStr += " and patprocdreqmst.do_code=? "
                AddParam(cmd, DoCode)
            End If
            If (dpcode <> "") Then
                SqlStr += " AND OPPATIENTCONSULT.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code=?)"
                AddParam(cmd, dpcode)


            End If
            SqlStr += " and FUTUREINVGSTREQ.opn_key = OPPATIENTCONSULT.opn_key "
            SqlStr += " and VISITMAST.vsc_slno = OPPATIENTCONSULT.vsc_slno "
            SqlStr += " and DOCTOR.DO_CODE = OPPATIENTCONSULT.DO_CODE "
            SqlStr += " and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "

            If VisitNo <> "" Then
                SqlStr += " and patprocdreqmst.visit_slno=?"
                AddParam(cmd, VisitNo)
            End If

            ' Sorts the whole union; procorder comes from VSN_ORDER in the first half and
            ' FIN_ORDER in the second.
            SqlStr += " order by VISITTIME desc,procorder "
            cmd.CommandText = SqlStr
            Using reader As OleDbDataReader = cmd.ExecuteReader
                _resultsTable.Load(reader)
            End Using
            conn.Close()

            Return _resultsTable
        Catch ex As Exception
            ' The log line includes the declaring type, method name, message and the current
            ' request's raw URL, and passes the exception object itself to SaveTextToFile.
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
