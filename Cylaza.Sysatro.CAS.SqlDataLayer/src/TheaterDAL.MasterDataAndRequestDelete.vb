' Reads surgery requests for a patient, cancels a request together with its dependent rows, and
' lists doctors and nurses who can be picked for theatre, all against an Oracle schema. Each
' public method opens its own connection from AppSettings and builds the SQL text step by step. It
' then either loads a DataTable or runs several statements inside one transaction. Errors are
' logged through SaveTextToFile and turned into a Nothing or False return instead of being thrown.
' GetMasterData uses OracleClient with named parameters, while the other methods use OleDb with
' positional "?" markers. For those, AddQuoteCommaInListParameters must be called exactly where
' its placeholders fall among the other markers.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Data.OracleClient

Partial Public Class TheaterDAL

#Region "Public Methods"

    ''' <summary>
    ''' Returns one row per combination of request, resource-detail row, diagnosis and booking, so a
    ''' request with two resource doctors and two diagnoses appears four times; callers group by
    ''' ReqNo. IpNo takes precedence over Pt_no, srcSlno switches from primary requests to the
    ''' children of one request, and vscSlno and dpcode only narrow further. Returns Nothing on any
    ''' error.
    ''' </summary>
    Public Function GetMasterData(ByVal IpNo As String, Optional ByVal Pt_no As String = "", Optional ByVal vscSlno As String = "", Optional ByVal dpcode As String = "", Optional ByVal srcSlno As String = "") As DataTable

        Dim dt As New DataTable
        Dim appsetting As New AppSettings
        ' The OracleClient connection uses GetConnectionStringForFunc, whereas the OleDb methods
        ' below use GetConnectionString.
        Dim oraConnection As New OracleConnection
        Dim OraCommand As New OracleCommand
        Dim strsql As String = ""

        Try
            oraConnection.ConnectionString = appsetting.GetConnectionStringForFunc()
            oraConnection.Open()
            OraCommand.Connection = oraConnection

            ' The serial number is computed over all joined rows in descending SR_SLNO order
            ' before the final ORDER BY; for requests 105 and 101, every row of 105 gets a lower
            ' Slno than any row of 101.
            strsql = " SELECT to_number(ROW_NUMBER () OVER (ORDER BY PATSURREQMAST.SR_SLNO DESC)) AS Slno, "
            strsql = strsql & "         PATSURREQMAST.RQ_DATE as rq_date, "
            strsql = strsql & "       PATSURREQMAST.SRC_TYPE AS SurgeryTypeCode, "
            strsql = strsql & "       (SELECT SURTYPE.STC_DESC " & _
                            "          FROM SURTYPE " & _
                            "         WHERE SURTYPE.ST_CODE = PATSURREQMAST.SRC_TYPE) " & _
                            "          AS SURGERYTYPE, "

            ' The surgery name falls back to the free-text PRC_SURGERYNAME when SR_CODE has no
            ' SURMAST match.
            strsql = strsql & "       PATSURREQMAST.SR_CODE AS SurgeryCode, " & _
                            "       nvl((SELECT SURMAST.SRC_DESC " & _
                            "          FROM SURMAST " & _
                            "         WHERE SURMAST.SR_CODE = PATSURREQMAST.SR_CODE),PATSURREQMAST.PRC_SURGERYNAME) " & _
                            "          AS SurgeryName, "
            strsql = strsql & "       RQ_SURDATE SurgeryDate, " & _
                            "       RQ_DOCODE AS DoctorCode, " & _
                            "       (SELECT DOC_NAME " & _
                            "          FROM DOCTOR " & _
                            "         WHERE DO_CODE = PATSURREQMAST.RQ_DOCODE) " & _
                            "          AS DoctorName, "
            strsql = strsql & "       PATSURREQMAST.SR_SLNO AS ReqNo, " & _
                             "      PATSURREQMAST.th_code Theatrecode,(SELECT THC_DESC FROM  THEATRE WHERE TH_CODE = PATSURREQMAST.th_code ) AS  Theatrename,"

            ' The anaesthesia type comes from the booking when THEATBOOK.AN_CODE is present and
            ' not 'N', otherwise from the request; the description lookup repeats the same DECODE
            ' so the code and the text always agree.
            strsql = strsql & "       DECODE(NVL(THEATBOOK.AN_CODE,'N'),'N',PATSURREQMAST.AN_CODE,THEATBOOK.AN_CODE) AS AnsTypeCode, " & _
                            "       (SELECT ANESTYPE.ANC_DESC " & _
                            "          FROM ANESTYPE " & _
                            "         WHERE ANESTYPE.AN_CODE =  DECODE(NVL(THEATBOOK.AN_CODE,'N'),'N',PATSURREQMAST.AN_CODE,THEATBOOK.AN_CODE)) " & _
                            "          AS AnsType, "
            ' A non-null booking TB_CANCEL replaces RQ_STATUS for both the code and its label, and
            ' a value with no WHEN arm gives a null label. Saved and Removed are constant columns.
            ' cnt counts requests whose SR_SLNOUQ points at this request, and bookcnt counts its
            ' non-cancelled bookings. Each Y/N flag is turned into the text 'True' or 'False',
            ' with null treated as 'N'.
            strsql = strsql & "       PATSURREQMAST.SRC_PRIORITY AS Priority, " & _
                            "       PATSURREQMAST.SRC_REMARKS AS Remarks, " & _
                            "       1 AS Saved, " & _
                            "       0 AS Removed, " & _
                            "       nvl(TB_CANCEL,RQ_STATUS) RQ_STATUS, " & _
                            "       (CASE nvl(TB_CANCEL,RQ_STATUS) " & _
                            "           WHEN 'R' THEN 'Requested' " & _
                            "           WHEN 'S' THEN 'Scheduled' " & _
                            "           WHEN 'Y' THEN 'Schedule Cancelled' " & _
                            "           WHEN 'P' THEN 'Completed' " & _
                            "           WHEN 'A' THEN 'Acknowledged' " & _
                            "           WHEN 'C' THEN 'Cancelled' " & _
                            "        END) " & _
                            "          Requeststatus, SRC_ASSESSTATUS, " & _
                            "       (CASE SRC_ASSESSTATUS " & _
                            "           WHEN 'P' THEN 'Pending' " & _
                            "           WHEN 'C' THEN 'Completed' " & _
                            "           WHEN 'X' THEN 'Cancelled' " & _
                            "        END) " & _
                            "          Assessmentstatus, " & _
                            "       DOCTOR.DOC_NAME, " & _
                            "       PATSURREQRESOURCEDETL.DO_CODE, " & _
                            "       PATSURREQRESOURCEDETL.SRC_TYPE, " & _
                            "       PATSURREQRESOURCEDETL.SRN_ORDER, " & _
                            "       PATSURREQRESOURCEDETL.SRC_RESOURCETYPE, " & _
                            "       PATSURREQMAST.SW_CODE WoundLevel, " & _
                            "       PATSURREQMAST.SP_PTCODE PaymentType, " & _
                            "       NVL (PATSURREQMAST.SRN_HOURS, 0) SurgeryDuration, " & _
                            "       SURGDIAGNOSIS.IC_CODE DiagnosisCode, " & _
                            "       SURGDIAGNOSIS.ICC_VERSION DiagnosisVersion, " & _
                            "       SURGDIAGNOSIS.SDN_PRIMARY DiagnosisLevel, " & _
                            "       SURGDIAGNOSIS.SDN_REPORT DiagnosisType, " & _
                            "       ICDSCODES.ICC_DESC DiagnosisName,SURMAST.SRC_ECLAIMCODE SurgeryCptCode,SURMAST.SRC_ALIAS SurgeryAliasName,CASE WHEN NVL(SRC_RESCHEDULE,'N')='Y' THEN 'True' ELSE 'False' END Reschedule, " & _
                            "       CASE WHEN NVL(SRC_MEDICAL ,'N')='Y' THEN 'True' ELSE 'False' END Medical,CASE WHEN NVL(SRC_SURGICAL  ,'N')='Y' THEN 'True' ELSE 'False' END Surgical,CASE WHEN NVL(SRC_OBS  ,'N')='Y' THEN 'True' ELSE 'False' END Obs, " & _
                            "       CASE WHEN NVL(SRC_OTHER ,'N')='Y' THEN 'True' ELSE 'False' END AdmsnOthers,NVL(SRC_OTHERDETAILS,'') AdmsnOthersDetails, NVL(SRC_ACCOMODATIONTYPE,'') SRC_ACCOMODATIONTYPE,NVL(SRC_SITE,'') Site, " & _
                            "       NVL(SRC_SIDE,'') Side,CASE WHEN NVL(SRC_ASSTREQUIRED ,'N')='Y' THEN 'True' ELSE 'False' END SurgicalAssistant,CASE WHEN NVL(SRC_ISOLATIONROOM ,'N')='Y' THEN 'True' ELSE 'False' END IsolationRoom, " & _
                            "       CASE WHEN NVL(SRC_PREANAESTHAPP ,'N')='Y' THEN 'True' ELSE 'False' END PreAnaesthesiaApp,CASE WHEN NVL(SRC_BLOODREQUIRED ,'N')='Y' THEN 'True' ELSE 'False' END BloodRequired,NVL(SRN_BLOODREQUNITS,'') NoofUnits, " & _
                            "       NVL(SRC_BLOODREQTYPE,'') Type,CASE WHEN NVL(SRC_BLOODINVESTIGATION ,'N')='Y' THEN 'True' ELSE 'False' END BloodInvestigation,NVL(SRC_SIGMEDICALPROB ,'') SignificantMedical,SS_CODE," & _
                            "       PATSURREQMAST.PRC_OTHERDIAG OtherDiagnosis,PATSURREQMAST.PRN_PRIORITYSLNO PrioritySlno,Prn_Stopmedicinedays,Prc_Anticoagmedication,Prc_Medicines,nvl(THEATBOOK.TBD_DATE,RQ_SURDATE) TBD_DATE, " & _
                            "      PATSURREQMAST.PRC_SURGERYNAME SurgeryFreeText,nvl(PATSURREQMAST.PRC_PRIMARY,'Y') PrimarySurgery, " & _
                            "     (select count(sr_slno) from PATSURREQMAST mast where  mast.SR_SLNOUQ=PATSURREQMAST.SR_SLNO) cnt, " & _
                            "     (select count(sr_slno) from theatbook mast where  mast.SR_SLNO=PATSURREQMAST.SR_SLNO and nvl(mast.tb_cancel,'N')='N') bookcnt, " & _
                            "       (SELECT REPLACE(RTRIM (XMLAGG (XMLELEMENT (e, 'Dr.' " & _
                                  "        ||initcap(DOCTOR.DOC_NAME)||'('||initcap(PATSURREQRESOURCEDETL.SRC_RESOURCETYPE)||')' " & _
                                  "        || ',')).EXTRACT ('//text()'), ','),'(None)','') DOC_NAME" & _
                                  "       FROM PATSURREQRESOURCEDETL, doctor " & _
                                  "       WHERE (PATSURREQRESOURCEDETL.SR_SLNO = PATSURREQMAST.SR_SLNO)" & _
                                  "               AND SRC_TYPE = 'SR' " & _
                                  "               AND DOCTOR.DO_CODE = PATSURREQRESOURCEDETL.DO_CODE " & _
                                  "        GROUP BY SR_SLNO) SurgeonName,"
            ' Both name columns concatenate each matching resource row as "Dr.Name(Type)," through
            ' XMLAGG, then strip the trailing comma and remove any "(None)" text. Two surgeon rows
            ' yield, for example, "Dr.Ab(Main),Dr.Cd(Assist)". SurgeonName uses type 'SR' and this
            ' column uses 'AN'.
            strsql = strsql & "        (SELECT REPLACE(RTRIM (XMLAGG (XMLELEMENT (e, 'Dr.' " & _
                               "        ||initcap(DOCTOR.DOC_NAME) " & _
                               "        ||'(' " & _
                               "        ||initcap(PATSURREQRESOURCEDETL.SRC_RESOURCETYPE) " & _
                               "        ||')' " & _
                               "        || ',')).EXTRACT ('//text()'), ','),'(None)','') DOC_NAME" & _
                               "       FROM  PATSURREQRESOURCEDETL, doctor " & _
                               "       WHERE(PATSURREQRESOURCEDETL.SR_SLNO = PATSURREQMAST.SR_SLNO)" & _
                               "               AND SRC_TYPE = 'AN' " & _
                               "               AND DOCTOR.DO_CODE = PATSURREQRESOURCEDETL.DO_CODE " & _
                               "        GROUP BY SR_SLNO) Anaesthesiologist,PATSURREQMAST.PRC_PREOPINSTRUCT PreOperativeInstruct "
            ' Old-style comma joins: PATSURREQRESOURCEDETL is an inner join, so a request with no
            ' resource rows is not returned.
            strsql = strsql & "  FROM PATSURREQMAST, " & _
                            "       PATSURREQRESOURCEDETL, " & _
                            "       DOCTOR, " & _
                            "       SURGDIAGNOSIS, " & _
                            "       ICDSCODES,SURMAST,THEATBOOK,SPECIALITY "
            ' The SPECIALITY join has no (+), so only rows whose resource doctor resolves to a
            ' speciality survive; this is also what lets the dpcode filter below work on the
            ' resource doctor's department.
            strsql = strsql & " WHERE     PATSURREQMAST.SR_SLNO = PATSURREQRESOURCEDETL.SR_SLNO " & _
                            "       AND PATSURREQRESOURCEDETL.DO_CODE = DOCTOR.DO_CODE(+) " & _
                            "       AND SURGDIAGNOSIS.SR_SLNO(+) = PATSURREQMAST.SR_SLNO " & _
                            "       AND SURGDIAGNOSIS.IC_CODE = ICDSCODES.IC_CODE(+) " & _
                            "       AND PATSURREQMAST.SR_CODE =SURMAST.SR_CODE(+) " & _
                            "       AND DOCTOR.SP_CODE =SPECIALITY.SP_CODE " & _
                              "       AND PATSURREQMAST.SR_SLNO =THEATBOOK.SR_SLNO(+) "


            ' With IpNo empty and Pt_no empty, PtNo is bound as DBNull, and "PT_NO = NULL" matches
            ' nothing, so the method returns an empty table.
            If IpNo <> "" Then
                strsql = strsql & "   AND PATSURREQMAST.IP_NO=:IpNo "
                OraCommand.Parameters.AddWithValue("IpNo", IpNo)
            Else
                strsql = strsql & "   AND PATSURREQMAST.PT_NO=:PtNo "
                OraCommand.Parameters.AddWithValue("PtNo", If(String.IsNullOrEmpty(Pt_no), CObj(DBNull.Value), Pt_no))
            End If
            If vscSlno <> "" Then
                strsql = strsql & "   AND PATSURREQMAST.SRC_VSC_SLNOUNIQ=:VscSlno "
                OraCommand.Parameters.AddWithValue("VscSlno", vscSlno)
            End If
            ' With srcSlno given, the child requests of that request are returned whatever their
            ' primary flag. Otherwise only primary rows are kept. The flag comes from the
            ' booking's TBC_PRIMARY when the request is scheduled ('S') and from PRC_PRIMARY
            ' otherwise, and null counts as 'Y'.
            If srcSlno <> "" Then
                strsql = strsql & "   AND PATSURREQMAST.SR_SLNOUQ =:SrcSlno "
                OraCommand.Parameters.AddWithValue("SrcSlno", srcSlno)
            Else
                strsql = strsql & "   AND  ( NVL(decode(PATSURREQMAST.rq_status,'S',THEATBOOK.TBC_PRIMARY,PATSURREQMAST.prc_primary),'Y')='Y') "
            End If
            If dpcode <> "" Then
                strsql = strsql & "   AND SPECIALITY.DP_CODE=:DpCode "
                OraCommand.Parameters.AddWithValue("DpCode", dpcode)
            End If
            ' Sorting the same primary expression descending puts 'Y' rows before 'N' rows, then
            ' Slno keeps newest requests first within each group.
            strsql = strsql & " order by NVL(decode(PATSURREQMAST.rq_status,'S',THEATBOOK.TBC_PRIMARY,PATSURREQMAST.prc_primary),'Y') desc,SLNO "

            OraCommand.CommandText = strsql
            ' The reader is closed by Using before the Finally block disposes the command and
            ' connection.
            Using dataReader As OracleDataReader = OraCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            GetMasterData = dt


        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this handler expects to run
            ' inside a web request.
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetMasterData = Nothing
        Finally
            OraCommand.Dispose()
            oraConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Cancels rather than deletes: it marks the request 'C', flags its resource rows, deletes its
    ''' diagnoses and cancels a linked patient assessment, all in one transaction. ReqNo is first
    ''' treated as a parent key (SR_SLNOUQ) and each child found is cancelled. Only when none exist
    ''' is ReqNo used directly as an SR_SLNO. Returns True after commit, or False after rollback.
    ''' </summary>
    Public Function DeleteSurgeryRequest(ByVal ReqNo As String) As Boolean

        Dim appsetting As New AppSettings
        Dim OraConnection As New OleDbConnection
        Dim Oracommand As New OleDbCommand
        Dim Oratransaction As OleDbTransaction = Nothing
        Dim Sqlstr As String = ""
        Try
            OraConnection.ConnectionString = appsetting.GetConnectionString
            OraConnection.Open()
            Oracommand.Connection = OraConnection
            ' Every statement below is attached to this transaction, so either all cancellations
            ' take effect or none do.
            Oratransaction = OraConnection.BeginTransaction
            Oracommand.Transaction = Oratransaction

            Dim dttab As New DataTable
            Sqlstr = "select SR_SLNO from PATSURREQMAST where SR_SLNOUQ =?"
            Oracommand.CommandText = Sqlstr
            Oracommand.Parameters.Clear()
            ' A Nothing ReqNo is bound as an empty string.
            Oracommand.Parameters.AddWithValue("?", If(ReqNo, ""))
            Using dataReader As OleDbDataReader = Oracommand.ExecuteReader
                dttab.Load(dataReader)
            End Using
            If dttab.Rows.Count > 0 Then
                Dim i As Integer
                Dim SrSlno As Object
                ' Only the SR_SLNO values returned by the lookup are updated in this branch.
                For i = 0 To dttab.Rows.Count - 1
                    SrSlno = dttab.Rows(i)("SR_SLNO")


                    Sqlstr = "UPDATE PATSURREQMAST SET RQ_STATUS='C' WHERE SR_SLNO=?"
                    Oracommand.CommandText = Sqlstr
                    Oracommand.Parameters.Clear()
                    ' This single positional parameter is deliberately left in place and reused by
                    ' the next three statements, which each have one "?"; clearing it earlier
                    ' would leave them unbound.
                    Oracommand.Parameters.AddWithValue("?", SrSlno)
                    Oracommand.ExecuteNonQuery()

                    Sqlstr = ""
                    Sqlstr = "UPDATE PATSURREQRESOURCEDETL SET SRC_CANCEL='Y' WHERE SR_SLNO=?"
                    Oracommand.CommandText = Sqlstr
                    Oracommand.ExecuteNonQuery()

                    Sqlstr = ""
                    Sqlstr = "DELETE FROM SURGDIAGNOSIS WHERE SR_SLNO=?"
                    Oracommand.CommandText = Sqlstr
                    Oracommand.ExecuteNonQuery()

                    Dim strPaNCode As String = ""
                    Sqlstr = ""
                    Sqlstr = "select PATSURREQMAST.PAN_CODE from patsurreqmast where PATSURREQMAST.SR_SLNO=? "
                    Oracommand.CommandText = Sqlstr
                    ' ExecuteScalar runs twice, first to test for a null PAN_CODE and then to read
                    ' it; a null code leaves strPaNCode empty and skips the assessment update.
                    If Not IsDBNull(Oracommand.ExecuteScalar) Then
                        strPaNCode = Oracommand.ExecuteScalar
                    End If
                    If strPaNCode.Trim.Length > 0 Then
                        Sqlstr = ""
                        Sqlstr = "update  PATIENTASSESSMENT set PAC_CANCEL='Y' ,PAC_CANCELREMARKS='Due to surgery cancelation' where PATIENTASSESSMENT.PAN_CODE=?"
                        Oracommand.CommandText = Sqlstr
                        ' The parameter collection is replaced here, which is why the loop clears
                        ' and re-adds SR_SLNO at the top of each pass.
                        Oracommand.Parameters.Clear()
                        Oracommand.Parameters.AddWithValue("?", strPaNCode.Trim)
                        Oracommand.ExecuteNonQuery()
                    End If

                Next

            Else
                ' Same sequence as the loop body, applied to ReqNo itself as the SR_SLNO.
                Sqlstr = "UPDATE PATSURREQMAST SET RQ_STATUS='C' WHERE SR_SLNO=?"
                Oracommand.CommandText = Sqlstr
                Oracommand.Parameters.Clear()
                Oracommand.Parameters.AddWithValue("?", If(ReqNo, ""))
                Oracommand.ExecuteNonQuery()

                Sqlstr = ""
                Sqlstr = "UPDATE PATSURREQRESOURCEDETL SET SRC_CANCEL='Y' WHERE SR_SLNO=?"
                Oracommand.CommandText = Sqlstr
                Oracommand.ExecuteNonQuery()

                Sqlstr = ""
                Sqlstr = "DELETE FROM SURGDIAGNOSIS WHERE SR_SLNO=?"
                Oracommand.CommandText = Sqlstr
                Oracommand.ExecuteNonQuery()

                Dim strPaNCode As String = ""
                Sqlstr = ""
                Sqlstr = "select PATSURREQMAST.PAN_CODE from patsurreqmast where PATSURREQMAST.SR_SLNO=? "
                Oracommand.CommandText = Sqlstr
                If Not IsDBNull(Oracommand.ExecuteScalar) Then
                    strPaNCode = Oracommand.ExecuteScalar
                End If
                If strPaNCode.Trim.Length > 0 Then
                    Sqlstr = ""
                    Sqlstr = "update  PATIENTASSESSMENT set PAC_CANCEL='Y' ,PAC_CANCELREMARKS='Due to surgery cancelation' where PATIENTASSESSMENT.PAN_CODE=?"
                    Oracommand.CommandText = Sqlstr
                    Oracommand.Parameters.Clear()
                    Oracommand.Parameters.AddWithValue("?", strPaNCode.Trim)
                    Oracommand.ExecuteNonQuery()
                End If

            End If



            ' Commit comes before Close; the Finally block then disposes the already closed
            ' connection.
            Oratransaction.Commit()
            OraConnection.Close()
            DeleteSurgeryRequest = True

        Catch ex As Exception
            ' Rollback undoes every update and the diagnosis delete from whichever branch ran.
            If Oratransaction IsNot Nothing Then
                If Oratransaction IsNot Nothing Then Oratransaction.Rollback()
            End If
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            DeleteSurgeryRequest = False
        Finally
            Oracommand.Dispose()
            OraConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns at most 50 active doctors, ordered by name, with a salutation prefix defaulting to
    ''' 'Dr.'. The result is filtered by speciality type, excludes already selected codes, and
    ''' matches SearchVal anywhere in the name. OleDb binds "?" by position, so parameters are added
    ''' in placeholder order: HoCode (central branch only), then the excluded codes, then SearchVal.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim dt As New DataTable
        Dim appsetting As New AppSettings
        Dim oraConnection As New OleDbConnection
        Dim OraCommand As New OleDbCommand
        Dim strsql As String = ""
        Try
            oraConnection.ConnectionString = appsetting.GetConnectionString()
            oraConnection.Open()
            OraCommand.Connection = oraConnection
            strsql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            OraCommand.CommandText = strsql
            Dim RetVal As Object
            ' Convert.ToString turns a null or DBNull result into an empty string, which takes the
            ' non-central branch.
            RetVal = Convert.ToString(OraCommand.ExecuteScalar)
            If RetVal = "Y" Then
                ' Central-hospital mode: doctors qualify through DOCTOR_MULTI for hospital HoCode,
                ' and DOC_STATUS is checked on that link row.
                strsql = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY,DOCTOR.DOC_MOBILE "
                strsql = strsql & "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI ,SALUTATION "
                strsql = strsql & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                strsql = strsql & "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                strsql = strsql & "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                strsql = strsql & "          AND DOCTOR_MULTI.MH_CODE=? "
                OraCommand.Parameters.AddWithValue("?", If(HoCode, ""))
                ' 'S' also admits type 'G'; any DocType not listed adds no speciality filter at
                ' all.
                Select Case DocType
                    Case "S"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE IN('S','G') "
                    Case "A"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='" & DocType & "' "
                    Case "H"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='H' "
                    Case "M"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='M' "

                End Select
                strsql = strsql & "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                If SelDocCode <> "" Then
                    ' SelDocCode must use "','" between codes, for example "D1','D2", which
                    ' becomes two parameters; they are added here so they sit after HoCode and
                    ' before SearchVal.
                    strsql = strsql & "AND DOCTOR.DO_CODE  NOT IN (" & AddQuoteCommaInListParameters(OraCommand, SelDocCode) & ") "
                End If
                ' The LIKE is not case-folded, so SearchVal must match DOC_NAME's stored case; an
                ' empty SearchVal gives '%%', which matches every non-null name.
                strsql = strsql & "          AND (DOC_NAME LIKE '%' || ? || '%')"
                OraCommand.Parameters.AddWithValue("?", If(SearchVal, ""))

                strsql = strsql & "  ORDER BY  DOC_NAME ASC "

            Else
                ' Non-central mode ignores HoCode and uses DOCTOR.DOC_STATUS directly, so only the
                ' exclusion and search parameters are bound.
                strsql = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY,DOCTOR.DOC_MOBILE "
                strsql = strsql & "  FROM  DOCTOR,SPECIALITY,SALUTATION  "
                strsql = strsql & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                strsql = strsql & "  AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                Select Case DocType
                    Case "S"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE IN('S','G') "
                    Case "A"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='" & DocType & "' "
                    Case "H"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='H' "
                    Case "M"
                        strsql = strsql & "  AND SPECIALITY.SPC_TYPE='M' "
                End Select
                strsql = strsql & "  AND  DOC_STATUS='Y' "
                If SelDocCode <> "" Then
                    strsql = strsql & "AND DOCTOR.DO_CODE  NOT IN (" & AddQuoteCommaInListParameters(OraCommand, SelDocCode) & ") "
                End If
                strsql = strsql & " AND (DOC_NAME LIKE '%' || ? || '%')"
                OraCommand.Parameters.AddWithValue("?", If(SearchVal, ""))

                strsql = strsql & "  ORDER BY  DOC_NAME ASC "
            End If
            ' Wrapping the ordered query before applying ROWNUM makes the limit keep the first 50
            ' names alphabetically rather than 50 arbitrary rows.
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 50"
            OraCommand.CommandText = strsql
            Using dataReader As OleDbDataReader = OraCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            GetDoctorsListByType = dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetDoctorsListByType = Nothing
        Finally
            OraCommand.Dispose()
            oraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active nurses, ordered by name, excluding the IDs in SelNurseID ("','"-separated)
    ''' and matching SearchVal anywhere in the upper-cased name. Because the name is upper-cased but
    ''' SearchVal is not, only upper-case search text can match letters. Returns Nothing on error.
    ''' </summary>
    Public Function GetNursesForTheatre(Optional ByVal SearchVal As String = "", Optional ByVal SelNurseID As String = "") As DataTable
        Dim dt As New DataTable
        Dim appsetting As New AppSettings
        Dim oraConnection As New OleDbConnection
        Dim OraCommand As New OleDbCommand
        Dim strsql As String = ""
        Try
            oraConnection.ConnectionString = appsetting.GetConnectionString()
            oraConnection.Open()
            OraCommand.Connection = oraConnection
            ' The exclusion list is always built, even for an empty SelNurseID, which yields one
            ' placeholder bound to an empty string; its parameters are added before SearchVal to
            ' match placeholder order.
            strsql = "SELECT INITCAP(nr_name) nr_name,nr_slno from nurse WHERE nr_STATUS='Y' and nr_slno Not in (" & AddQuoteCommaInListParameters(OraCommand, If(SelNurseID, "")) & ") "
            strsql = strsql & "AND UPPER(nr_name) LIKE '%' || ? || '%'  ORDER BY nr_name ASC "
            OraCommand.Parameters.AddWithValue("?", If(SearchVal, ""))
            OraCommand.CommandText = strsql
            Using dataReader As OleDbDataReader = OraCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            GetNursesForTheatre = dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetNursesForTheatre = Nothing
        Finally
            OraCommand.Dispose()
            oraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits values on the three-character separator "','", adds one positional parameter per
    ''' piece to cmd, and returns the matching markers for an IN list. For example, "N1','N2','N3"
    ''' adds three parameters and returns "?,?,?". An empty string still yields one empty parameter
    ''' and "?". Nothing throws on Split, so callers pass "" instead.
    ''' </summary>
    Private Shared Function AddQuoteCommaInListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim parts As String() = values.Split(New String() {"','"}, StringSplitOptions.None)
        Dim marks(parts.Length - 1) As String
        For i As Integer = 0 To parts.Length - 1
            marks(i) = "?"
            cmd.Parameters.AddWithValue("?", parts(i))
        Next
        Return String.Join(",", marks)
    End Function


#End Region


End Class
