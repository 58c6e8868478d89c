' Reads patient assessment records and the lookup lists used when filling in an assessment (room
' categories, admission reasons, companies, surgeries) from an Oracle-style database through OLE
' DB, and returns each result as a DataTable. Every public method follows the same sequence: take
' the connection string from a new AppSettings, open a new connection, build the SQL text, load
' the whole reader into a DataTable, and dispose the command and connection in Finally. On any
' exception the method logs through AppSettings.SaveTextToFile and returns Nothing, so callers
' must tell Nothing (failure) apart from an empty table (no matches). GetFilterConditions turns a
' Criteria object into SQL text of the kind that GetPendingAssessment accepts as its filter
' string.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PAssessmentDAL


#Region "---Public Function GetPreAssDetaisl---"
    ''' <summary>
    ''' Returns PAN_CODE and the two amount columns for one patient, newest code first. When
    ''' _assCode is given, only earlier assessments are returned: with _assCode "15" the query gets
    ''' "AND pan_code &lt; 15", so the first row is the latest assessment before code 15. NVL turns
    ''' a missing amount into '0' so callers can read the amount columns without a null check.
    ''' </summary>
    Public Function GetPreAssDetaisl(ByVal _ptno As String, Optional ByVal _assCode As String = "") As DataTable

        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try

            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            sSql = "   SELECT PAN_CODE, nvl(PAN_TOBEADVCOLLECTED,'0')PAN_TOBEADVCOLLECTED, nvl(PAN_ESTAMOUNT,'0')PAN_ESTAMOUNT "
            sSql += "    FROM patientassessment "
            sSql += "   WHERE PT_NO = ? "
            ' OLE DB binds ? placeholders by position, so parameters must be added in the same
            ' order as the ? marks appear in the text. This query has only one.
            ocmd.Parameters.AddWithValue("?", _ptno.Trim())

            If _assCode.Trim.Length > 0 Then
                ' CInt throws on text that is not a whole number, such as "A1". The catch block
                ' then logs the error and the method returns Nothing instead of a table.
                sSql += " AND pan_code < " & CInt(_assCode.Trim()) & " "
            End If
            ' Descending order puts the highest, most recent assessment code in row 0.
            sSql += " order by PAN_CODE  desc "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            ' The log message includes the raw URL of the current request, so this path expects to
            ' run inside an HTTP request.
            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function
#End Region
#Region "--PATIENT ASSESSMENT---"
    ''' <summary>
    ''' Returns every non-cancelled assessment with its doctor, room category, admission reason,
    ''' TPA, insurance, company, occupation, organisation, salutation and patient details, latest
    ''' assessment date first. _sFilter narrows the rows and is appended unchanged.
    ''' </summary>
    Public Function GetPatientAssessmentView(Optional ByVal _sFilter As String = "") As System.Data.DataTable
        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try
            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            sSql = " SELECT  "
            sSql += "       A. PAN_CODE, "
            sSql += "       A. PT_NO, "
            sSql += "       A. PAC_ASSMENTNO, "
            sSql += "      A. IP_NO, "
            sSql += "       A. PAC_ASSMENTNO, "
            sSql += "       A.PAD_ADDDATE, "
            sSql += "      A. PAC_DOCODE, "
            sSql += "       A.PAC_ASSREASONCODE, "
            sSql += "       A.PAD_EXADMDATE, "
            sSql += "       A.PAC_ADMREASONCODE, "
            sSql += "       A.PAC_SPECIALIMPLANTS, "
            sSql += "       A.PAN_ESTIMPLANTSCOST, "
            sSql += "       A.PAC_SPECIALDISPOSABLES, "
            sSql += "       A.PAN_ESTDISPOSABLESCOST, "
            sSql += "       A.PAC_VENTILATOR, "
            sSql += "       A.PAC_SPECIALINVESTIGATION, "
            sSql += "       A.PAN_BLOODTRANSUNITS, "
            sSql += "       A.PAN_PNROOMDAYS, "
            sSql += "       A.PAN_ICUROOMDAYS, "
            sSql += "       A.PAC_MEDICASHLESS, "
            sSql += "       A.PAC_TPAINSCODE, "
            sSql += "       A.PAC_INSTYPE, "
            sSql += "       A.PAC_DOCTORREMARKS, "
            sSql += "       A.PAC_ASSESSMENTPENDING, "
            ' TRUNC removes the time part, so assessments made on the same day carry equal dates.
            sSql += "       TRUNC(A.PAD_ASMTDATE) PAD_ASMTDATE, "
            sSql += "       A.PAC_PATIENTTYPE, "
            sSql += "       A.PAC_RINAME, "
            sSql += "       A.PAC_RELATION, "
            sSql += "       A.PAC_PROCCUPATIONCODE, "
            sSql += "       A.PAC_PRORGANISATIONCODE, "
            sSql += "       A.PAC_PAYCORPCR, "
            sSql += "       A.PAC_PAYCOMPANY, "
            sSql += "       A.PAC_PAYINSURANCE, "
            sSql += "       A.PAC_ASSTPAINSCODE, "
            sSql += "       A.PAC_ASSINSTYPE, "
            sSql += "       A.PAC_PAYCASH, "
            sSql += "       A.PAC_ROOMCATCODE, "
            sSql += "       A.PAN_IMPLANT, "
            sSql += "       A.PAN_SPECIALDISPOSABLES, "
            sSql += "       A.PAN_SURGERY, "
            sSql += "       A.PAN_SPECIALINVESTIGATION, "
            sSql += "       A.PAN_ROOM, "
            sSql += "       A.PAN_TOTAL, "
            sSql += "       A.PAN_ESTAMOUNT, "
            sSql += "       A.PAN_TOBEADVCOLLECTED, "
            sSql += "       A.PAN_PREVESTAMOUNT, "
            sSql += "       A.PAN_PREVADVCOLLECTED, "
            sSql += "       A.PAC_REMARKS, "
            sSql += "       B.DOC_NAME, "
            sSql += "       C.RCC_DESC,"

            sSql += "       D.RSC_DESC, "
            ' E and G both read TPAmaster, but E is joined on PAC_TPAINSCODE and G on
            ' PAC_ASSTPAINSCODE, giving two separate TPA names per row.
            sSql += "       E.TPA_NAME TPADESC, "
            sSql += "       F.INC_DESC INCDESC, "
            sSql += "       G.TPA_NAME ASSTPA, "
            ' INCDESC and ASSINCDESC both come from F, which is joined on PAC_ASSTPAINSCODE, so
            ' these two columns hold the same value.
            sSql += "        F.INC_DESC ASSINCDESC, "
            sSql += "       I.CUC_NAME, "
            sSql += "       J.OCC_DESC, "
            sSql += "       K.ORC_DESC  ,"
            sSql += "       P.PTC_PTNAME PTC_PTNAME, "
            sSql += "       P.SA_CODE, "
            sSql += "       M.SAC_ALIAS SAC_DESC, "
            sSql += "       P.PTC_LOADD1 PTC_LOADD1, "
            sSql += "       P.PTC_LOPHONE PTC_LOPHONE, "
            sSql += "       P.PTC_MOBILE PTC_MOBILE, "
            ' DECODE maps 'Y' to Pending and 'N' to Completed. Any other value, including NULL,
            ' gives NULL. FinalAss works the same way.
            sSql += "       DECODE(A.PAC_ASSESSMENTPENDING,'Y','Pending','N','Completed') as Pstatus,"
            sSql += "       DECODE(A.PAC_FINALASSESSMENT,'Y','Final','N','Not') as FinalAss"

            sSql += "  FROM PATIENTASSESSMENT A,DOCTOR B,roomcategory C,  "
            sSql += "  ADMNREASON D,TPAmaster E,insurancemaster F,TPAmaster G,"
            sSql += "    CUSTOMER I,"
            sSql += "  OCCUPATION J ,ORGANISATION K, "

            sSql += "       ipadmiss l, "
            sSql += "     SALUTATION m, Patient P "


            ' The (+) marks are Oracle outer joins. An assessment whose doctor, room, reason, TPA,
            ' company, occupation or organisation code has no match is still returned, with NULL
            ' lookup columns.
            sSql += " where  A. PAC_DOCODE=B.DO_CODE(+) AND A.PAC_ROOMCATCODE=C.RC_CODE(+) "
            sSql += "     AND A.PAC_ADMREASONCODE = D.RS_CODE (+) "
            sSql += "       AND A.PAC_TPAINSCODE = E.TP_CODE  (+) "
            sSql += "       AND A.PAC_ASSTPAINSCODE = F.IN_CODE  (+) "
            sSql += "       AND A.PAC_ASSTPAINSCODE = G.TP_CODE  (+) "
            sSql += "       AND A.PAC_PAYCOMPANY = I.CU_CODE  (+) "
            sSql += "       AND A.PAC_CANCEL = 'N' "
            sSql += "       AND A.PAC_PROCCUPATIONCODE = J.OC_CODE  (+) "
            sSql += "       AND A.PAC_PRORGANISATIONCODE = K.OR_CODE  (+) "
            sSql += "   and A.IP_NO=L.IP_NO(+) "
            ' Patient is joined without (+), so an assessment whose PT_NO has no patient row is
            ' left out.
            sSql += "   And A.PT_NO=P.PT_NO "
            sSql += "   AND P.SA_CODE = M.SA_CODE(+) "
            ' The filter is appended straight after the last join condition with nothing in
            ' between, so it must start with its own connector, for example " AND
            ' A.PAC_ASSESSMENTPENDING = 'Y'".
            If (_sFilter.Length > 0) Then
                sSql += _sFilter
            End If


            sSql += "   ORDER BY PAD_ASMTDATE DESC"

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

#Region "--Pending Assessment--"

    ''' <summary>
    ''' Builds a WHERE fragment from the criteria items. For each item it maps Field to a column,
    ''' then adds the operator, the value and the item's LinkOperators. Example: Field "PtNo",
    ''' Operators "=", a String FieldValue of "X", LinkOperators "AND" gives "PT_NO = 'X' AND". The
    ''' last item's LinkOperators is also appended, so it must be empty for the fragment to end
    ''' cleanly.
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim _Query As String = ""
        Dim _where As String = ""
        For Each _Item As CriteriaItem In _Criteria.GetCriteria()

            ' A Field not listed here leaves the column part empty, but the operator and value are
            ' still added below.
            Select Case _Item.Field
                Case "AssessmentCode" : _where = "PAN_CODE"
                Case "PtNo" : _where = "PT_NO"
                Case "DOCODE" : _where = "PAC_DOCODE"
                Case "ASSESSMENTPENDING" : _where = "PAC_ASSESSMENTPENDING"
                ' This mapping carries its own leading " and " plus the A. alias, so it only fits
                ' a query where PATIENTASSESSMENT is aliased A.
                Case "MHCODE" : _where = " and A.MH_CODE"
            End Select

            Select Case _Item.Operators.ToUpper
                ' For LIKE, the value is wrapped in % on both sides and its single quotes are
                ' doubled. "ab" becomes LIKE '%ab%', a contains-match.
                Case "LIKE" : _where = _where & " " & _Item.Operators & " '%" & Convert.ToString(_Item.FieldValue).Replace("'", "''") & "%'"
                Case Else
                    ' The operator and value are chosen by the runtime type name of FieldValue.
                    ' Strings are quoted and numbers are inlined as they are. A value of a type
                    ' not listed adds nothing, so _where keeps only the column name.
                    Select Case _Item.FieldValue.GetType().ToString
                        Case "System.String" : _where = _where & " " & _Item.Operators & " '" & Convert.ToString(_Item.FieldValue).Replace("'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32" : _where = _where & " " & _Item.Operators & " " & _Item.FieldValue & ""
                        Case "System.Datetime" : _where = _where & " " & _Item.Operators & " " & _Item.FieldValue & ""
                    End Select
            End Select
            ' _where is cleared after each item so the next field does not inherit the previous
            ' column.
            If _where.Length > 0 Then
                _Query = _Query & _where & " " & _Item.LinkOperators
                _where = ""
            End If
        Next
        Return _Query
    End Function

    ''' <summary>
    ''' Lists assessments by status. Mode "Y" returns pending assessments and any other Mode returns
    ''' completed ones, oldest added first. sFilterConditions is joined with " AND ", so it must not
    ''' start with a connector of its own.
    ''' </summary>
    Public Function GetPendingAssessment(Optional ByVal sFilterConditions As String = "", Optional ByVal Mode As String = "Y") As System.Data.DataTable

        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim arrUGMList As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try
            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn


            sSql = " SELECT PATIENTASSESSMENT.PAN_CODE, "
            sSql += "       PATIENTASSESSMENT.PT_NO, "
            sSql += "       PATIENTASSESSMENT.PAC_ASSMENTNO, "
            sSql += "       PATIENTASSESSMENT.IP_NO, "
            ' Oracle treats NULL as empty in ||, so a patient without a salutation still gets a
            ' name, with a leading space that INITCAP leaves in place.
            sSql += "       INITCAP(SALUTATION.SAC_ALIAS||' '|| PATIENT.PTC_PTNAME) PATIENTNAME, "
            sSql += "         patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSql += "       PATIENT.PTC_MOBILE PTC_MOBILE, "
            sSql += "       PATIENTASSESSMENT.PAD_ADDDATE, "
            ' to_char returns text in dd/MM/yyyy, so AssessmentDate and EXP_ADMISSIONDATE reach
            ' callers as strings, not dates.
            sSql += "       to_char(PATIENTASSESSMENT.PAD_ASMTDATE,'dd/MM/yyyy') AssessmentDate, "
            sSql += "       PATIENTASSESSMENT.PAC_DOCODE, "
            sSql += "       'Dr. ' || INITCAP(DOCTOR.DOC_NAME) AS DOCTORNAME, "
            ' Maps the two-letter reason codes to readable labels. A code that is not listed falls
            ' through to the last argument.
            sSql += "       DECODE (PAC_ASSREASONCODE, "
            sSql += "               'AD', 'Admission', "
            sSql += "               'RC', 'Room Change', "
            sSql += "               'LI', 'Limit Increased', "
            sSql += "               'SI', 'Stay Increased', "
            sSql += "               'SR', 'Surgery Requisition', "
            sSql += "               '') "
            sSql += "          AS AssessmentReason, "
            sSql += "        PATIENTASSESSMENT.PAN_CODE as assesscode, "
            sSql += "        to_char(PATIENTASSESSMENT.PAD_EXADMDATE,'dd/MM/yyyy') EXP_ADMISSIONDATE, "
            sSql += "       PATIENTASSESSMENT.PAC_ADMREASONCODE, "

            ' NVL reports a missing final-assessment flag as 'N'.
            sSql += "      DECODE(PATIENTASSESSMENT.PAC_ASSESSMENTPENDING,'Y','Pending','N','Completed') as Pstatus,nvl(PAC_FINALASSESSMENT,'N') PAC_FINALASSESSMENT"

            sSql += "  FROM PATIENTASSESSMENT, DOCTOR, PATIENT, SALUTATION "
            sSql += "  WHERE "
            ' The comparison is exact, so "y" or "" selects completed assessments. NVL counts a
            ' NULL pending flag as 'N', so such rows appear only under the completed list.
            If Mode = "Y" Then
                sSql += " NVL(PATIENTASSESSMENT.PAC_ASSESSMENTPENDING,'N') = 'Y' "
            Else
                sSql += " NVL(PATIENTASSESSMENT.PAC_ASSESSMENTPENDING,'N') = 'N' "
            End If
            sSql += "       AND PATIENTASSESSMENT.PAC_DOCODE = DOCTOR.DO_CODE(+) "
            sSql += "       AND PATIENTASSESSMENT.PT_NO = PATIENT.PT_NO "
            sSql += "       AND PATIENTASSESSMENT.PAC_CANCEL ='N'"
            sSql += "       AND PATIENT.SA_CODE=SALUTATION.SA_CODE(+) "
            If sFilterConditions.Length > 0 Then
                sSql += " AND " & sFilterConditions
            End If
            sSql += "  ORDER BY PATIENTASSESSMENT.PAD_ADDDATE "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()


            Return dt

        Catch ex As Exception

            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try

    End Function

#End Region


#End Region

#Region "--AUTOSUGGEST--"


    ''' <summary>
    ''' Autosuggest for active room categories whose description contains sFilterConditions,
    ''' ignoring case. When PtcCode is given, only categories mapped to that code in
    ''' PATTYPE_ROOMCATGMAPPING are returned.
    ''' </summary>
    Public Function GetRoomType(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "", Optional ByVal PtcCode As String = "") As System.Data.DataTable

        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try

            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            If PtcCode.Trim.Length > 0 Then
                sSql = " SELECT A.RC_CODE, A.RCC_DESC "
                sSql += "    FROM roomcategory A, PATTYPE_ROOMCATGMAPPING "
                sSql += "   WHERE     PATTYPE_ROOMCATGMAPPING.RC_CODE = A.RC_CODE "
                sSql += "             AND A.RCC_STATUS = 'Y' "
                sSql += "             AND PATTYPE_ROOMCATGMAPPING.PT_CODE = ? "
                ocmd.Parameters.AddWithValue("?", PtcCode.Trim())
            Else
                sSql = " Select A.RC_CODE,A.RCC_DESC from  "
                sSql += " roomcategory A "
                sSql += " where A.RCC_STATUS='Y' "
            End If

            ' Both branches end inside a WHERE clause, so this AND joins correctly either way. An
            ' empty search text gives LIKE '%%', which matches every non-null description.
            sSql += " AND Upper(A.RCC_DESC) LIKE '%" & sFilterConditions.Trim.ToUpper.Replace("'", "''") & "%' "
            ' _filter is appended unchanged before ORDER BY, so it must begin with a connector
            ' such as AND.
            If _filter.Trim.Length > 0 Then
                sSql = sSql & _filter.Trim
            End If
            sSql += " ORDER BY RCC_DESC "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()

            Return dt

        Catch ex As Exception

            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Autosuggest for active admission reasons whose description contains the search text,
    ''' ignoring case, returned with alias and colour. _filter is appended unchanged and must begin
    ''' with a connector.
    ''' </summary>
    Public Function GetAdmissionReason(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "") As System.Data.DataTable

        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try

            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            sSql = " SELECT RS_CODE,initcap(RSC_DESC) RSC_DESC, "
            sSql += "RSC_ALIAS,RSC_COLOR "
            sSql += "FROM ADMNREASON "
            sSql += "WHERE  "
            sSql += "RSC_STATUS='Y' AND Upper(RSC_DESC) LIKE '%" & sFilterConditions.Trim.ToUpper.Replace("'", "''") & "%' "
            If _filter.Trim.Length > 0 Then
                sSql = sSql & _filter.Trim
            End If
            sSql += " ORDER BY RSC_DESC "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()

            Return dt

        Catch ex As Exception

            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Autosuggest for active customers with CUC_INSURANCE = 'N' whose name contains the search
    ''' text, ignoring case, ordered by name.
    ''' </summary>
    Public Function GetCompanyName(Optional ByVal sFilterConditions As String = "") As DataTable


        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try

            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            sSql = " SELECT CU_CODE, CUC_NAME, CUC_ALIAS "
            sSql += "  FROM CUSTOMER "
            sSql += " WHERE CUC_INSURANCE = 'N' AND CUC_STATUS = 'Y' "
            sSql += "  AND  Upper(CUC_NAME) LIKE '%" & sFilterConditions.Trim.ToUpper.Replace("'", "''") & "%' "
            sSql += " ORDER BY CUC_NAME "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()


            Return dt

        Catch ex As Exception

            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active surgeries, with _filter appended unchanged (it must start with a connector),
    ''' ordered by description and capped in size.
    ''' </summary>
    Public Function GetAllSurgerysDT(Optional ByVal _filter As String = "") As System.Data.DataTable
        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""

        Try
            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn
            sSql = "   SELECT initcap(A.SRC_DESC) SRC_DESC, A.SR_CODE"
            sSql += "        FROM SURMAST A"
            sSql += "       WHERE A.SRC_STATUS = 'Y'"

            If _filter.Trim.Length > 0 Then
                sSql = sSql & _filter.Trim
            End If
            sSql += "    ORDER BY A.SRC_DESC"
            ' Wrapping the ordered query lets ROWNUM apply after sorting, so the result is the
            ' first 49 surgeries alphabetically (ROWNUM < 50), not an arbitrary 49.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM < 50"
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct active surgery and room category pairs linked through SUROPERATION whose
    ''' surgery description contains the search text. Unlike the other lookups, the text is not
    ''' trimmed, so a trailing space in it must also appear in the description.
    ''' </summary>
    Public Function GetSurgery(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCatCode As String = "") As DataTable

        Dim ConAcc As New AppSettings
        Dim ocn As OleDbConnection = New OleDb.OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try

            ocn.ConnectionString = ConAcc.GetConnectionString
            ocn.Open()
            ocmd.Connection = ocn

            sSql = "  SELECT DISTINCT A.SRC_DESC , "
            sSql += "         B.RCC_DESC ROOMCATEGORY, "
            sSql += "         A.SR_CODE , "
            sSql += "         B.RC_CODE "
            sSql += "    FROM SURMAST A, ROOMCATEGORY B, SUROPERATION C "
            sSql += "   WHERE     A.SR_CODE = C.SR_CODE "
            sSql += "         AND B.RC_CODE = C.RC_CODE "
            sSql += "         AND A.SRC_STATUS = 'Y' "
            sSql += "         AND B.RCC_STATUS = 'Y' "
            sSql += "         AND UPPER(A.SRC_DESC ) LIKE '%" & sFilterConditions.ToUpper.Replace("'", "''") & "%' "

            If sRoomCatCode.Trim.Length > 0 Then
                ' The room code is bound as the only ? parameter, because the search text is
                ' inlined above and adds no placeholder.
                sSql += "         AND B.RC_CODE = ? "
                ocmd.Parameters.AddWithValue("?", sRoomCatCode)
            End If

            sSql += "ORDER BY A.SRC_DESC, B.RCC_DESC "
            ' The outer ROWNUM < 50 keeps the first 49 pairs after sorting by surgery and then
            ' room category.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM < 50"

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            ConAcc.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try

    End Function


#End Region


End Class
