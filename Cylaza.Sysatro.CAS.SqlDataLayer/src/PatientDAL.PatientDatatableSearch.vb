' Runs Oracle SQL text for patient searches and for the introduction-source lookup, loads each
' result into a DataTable, and turns a typed patient number into its stored form. Each method
' opens its own connection, reads everything before closing it, and disposes the command and
' connection in Finally. On any exception it logs through SaveTextToFile with the request URL and
' returns Nothing. The two patient searches share a column set: the caller's filter text is placed
' in the WHERE clause as raw SQL over aliases A, B and C, and a doctor code adds a Visitdetl join,
' a hide-settings exclusion and a GROUP BY. PatientNumberConvert reads numbering settings for a
' hospital code and a hospital-group flag before it reshapes the number.
Imports System.Linq
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PatientDAL

    ''' <summary>
    ''' Get the data table in  Pagination.
    ''' </summary>
    ''' <param name="sFilterConditions">The s filter conditions.</param>
    ''' <param name="DoctorCode">The doctor code.</param>
    ''' <param name="pageIndex">Index of the page.</param>
    ''' <param name="pageSize">Size of the page.</param>
    ''' <returns>System.Data.DataTable.</returns>
    Public Function GetDatatablePagination(Optional ByVal sFilterConditions As String = "", Optional ByVal DoctorCode As String = "", Optional ByVal pageIndex As Integer = 1, Optional ByVal pageSize As Integer = 25) As DataTable
        Dim setting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dTable As New DataTable
        Dim sql As String = ""
        Try
            ' sClinicalUser is set before the SQL is built because the doctor branch puts it
            ' directly in front of doctorHideSettings, with no separator added here.
            sClinicalUser = setting.GetClinicalUser()
            cn.ConnectionString = setting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Three nested levels page the rows the usual Oracle way. The innermost query sorts by
            ' PTNO, the middle one numbers the sorted rows with ROWNUM as r__ and cuts at the
            ' upper bound, and the outer one drops rows below the lower bound. The sort has to
            ' stay innermost so that ROWNUM follows PTNO order.
            sql = " SELECT *"
            sql = sql & " FROM (SELECT a.*, ROWNUM r__        "
            sql = sql & "      FROM ( SELECT  "
            ' The HOSPITAL scalar subquery must return at most one row, or Oracle raises an error
            ' for every search.
            sql = sql & "   A.PT_NO as PtNo,  PTD_DATE as PtDate, (SELECT HO_CODE  FROM HOSPITAL) as HospitalCode ,B.SA_CODE as SalutationCode,InitCap(B.SAC_ALIAS) as Salutation,   "
            sql = sql & "   InitCap(PTC_PTNAME) as PtFullName, FIRSTNAME as PtFirstName,  MIDDLENAME as PtMiddleName, LASTNAME as PtLastName , PTC_SEX as PtGender, PTD_DOB as PtDOB,    "
            ' Each age part is left out when it is null or zero. For example, year 5, month 0 and
            ' day 3 give '5Y 3D ', trailing space included.
            sql = sql & "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            sql = sql & "   PTC_LOADD1 as PtAddress1, PTC_LOADD2 as PtAddress2, PTC_LOADD3 as PtAddress3, PTC_LOADD4 as PtAddress4, PTC_LOPIN as PtPinCode,     "
            sql = sql & "   PTC_LOPHONE as PtPhone, PTC_MOBILE as PtMobile, PTC_EMAIL as PtEmail, PTC_SERVNO as PtServiceNo,  "
            sql = sql & "   PTC_CIVILCARDNO as PtCivilCardNo, PTC_PATIENTIMAGENAME as PtPhoto,  A.PTD_EDDATE as EditDate , InitCap(PTC_NATIONALITY) as PtNationality, IS_CODE SourceInfoCode, "
            sql = sql & "   NVL(Ptc_alert,'N') PtAlert, NVL(ptc_alertrem, '') PtAlertRemarks, NVL(ptc_relation,'') ptc_relation,A.PT_CODE as PTCODE"
            If DoctorCode.Length > 0 Then
                sql = sql & " , C.Do_Code DoCode "
            Else
            End If
            ' The (+) on the salutation join makes it an outer join, so a patient with no
            ' salutation row still appears, with null salutation columns.
            sql = sql & "  FROM PATIENT A,salutation B "
            If DoctorCode.Length > 0 Then
                sql = sql & " , Visitdetl C "
            Else
            End If
            ' The caller's filter sits in parentheses so that an OR inside it cannot get past the
            ' AND with the join condition. A Nothing filter throws at .Length, which sends the
            ' method to the Catch.
            If sFilterConditions.Length > 0 Then
                sql = sql & " where  (" & sFilterConditions & " )AND A.SA_CODE=B.SA_CODE(+)  "
            ElseIf sFilterConditions.Length = 0 Then
                sql = sql & " where  A.SA_CODE=B.SA_CODE(+)  "
            Else
            End If

            ' DoctorCode is trimmed and its single quotes are doubled so it stays inside the
            ' literal. The equality on C.DO_CODE keeps only patients who have a Visitdetl row for
            ' this doctor.
            If DoctorCode.Length > 0 Then
                sql = sql & " AND  C.DO_CODE NOT IN(Select do_code From  " & sClinicalUser & "doctorHideSettings   where do_code<>'" & DoctorCode.Trim.Replace("'", "''") & "') "
                sql = sql & " AND  A.PT_NO= C.PT_NO(+) "
                sql = sql & " AND " & "C.DO_CODE='" & DoctorCode.Trim.Replace("'", "''") & "'"
                ' GROUP BY turns several visits by one patient into a single row. Oracle requires
                ' every non-aggregated select expression to be repeated here word for word, so a
                ' column added to the SELECT must also be added to this list.
                sql = sql & " GROUP BY  A.PT_NO , "
                sql = sql & "         PTD_DATE , "
                sql = sql & "         B.SA_CODE, "
                sql = sql & "         INITCAP (B.SAC_ALIAS), "
                sql = sql & "         INITCAP (PTC_PTNAME), "
                sql = sql & "         FIRSTNAME, "
                sql = sql & "         MIDDLENAME, "
                sql = sql & "         LASTNAME, "
                sql = sql & "         PTC_SEX, "
                sql = sql & "         PTD_DOB, "
                sql = sql & "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
                sql = sql & "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
                sql = sql & "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D '), "
                sql = sql & "         PTC_LOADD1 , "
                sql = sql & "         PTC_LOADD2 , "
                sql = sql & "         PTC_LOADD3 , "
                sql = sql & "         PTC_LOADD4 , "
                sql = sql & "         PTC_LOPIN , "
                sql = sql & "         PTC_LOPHONE , "
                sql = sql & "         PTC_MOBILE , "
                sql = sql & "         PTC_EMAIL, "
                sql = sql & "         PTC_SERVNO , "
                sql = sql & "         PTC_CIVILCARDNO , "
                sql = sql & "         PTC_PATIENTIMAGENAME , "
                sql = sql & "         PTD_EDDATE , "
                sql = sql & "         INITCAP (PTC_NATIONALITY) , "
                sql = sql & "         IS_CODE , "
                sql = sql & "         NVL (Ptc_alert, 'N'), "
                sql = sql & "         NVL (ptc_alertrem, ''),  "
                sql = sql & "         NVL (ptc_relation, ''), "
                sql = sql & "             A.PT_CODE "
                sql = sql & " , C.Do_Code "
            End If
            ' For pageIndex 3 and pageSize 25, the middle level keeps ROWNUM < 76 and the outer
            ' level keeps r__ >= 51, so the rows returned are 51 to 75. A pageIndex of 0 gives
            ' ROWNUM < 1 and an empty table.
            sql = sql & " order by PTNO) a      WHERE ROWNUM < ( (" & pageIndex & " * " & pageSize & ") + 1)) WHERE r__ >= ( ( (" & pageIndex & " - 1) * " & pageSize & ") + 1)"
            cmd.CommandText = sql

            ' DataTable.Load reads all rows from the reader, and Using closes the reader before
            ' the connection is closed.
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dTable.Load(rdr)
            End Using
            cn.Close()
            Return dTable
        Catch ex As Exception
            ' This logging reads HttpContext.Current.Request, so the method expects to run inside
            ' a web request. Callers get Nothing on failure and an empty table when nothing
            ' matches.
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the unpaged patient search over System.Data.OracleClient. It adds display columns and a
    ''' choice of admission join keyed by in_code: an empty in_code means no admission tables, "A"
    ''' means any current admission, and any other value also requires a patient insurance row with
    ''' that code. Rows are sorted by the sixth select column, which is the salutation-prefixed
    ''' name.
    ''' </summary>
    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "", Optional ByVal DoctorCode As String = "", Optional ByVal in_code As String = "") As DataTable 'ByVal sCurrentHosp As String
        Dim setting As New AppSettings
        Dim cmd As New OracleClient.OracleCommand
        Dim cn As New OracleClient.OracleConnection
        Dim dTable As New DataTable
        Dim sql As String = ""
        Dim sIpMrn As String = ""
        Try
            sClinicalUser = setting.GetClinicalUser()
            cn.ConnectionString = setting.GetConnectionStringForFunc()
            cn.Open()
            cmd.Connection = cn
            sql = " SELECT  "
            ' The periods are stripped from the salutation before '. ' is added. For example,
            ' alias 'MR.' and name 'JOHN SMITH' become 'MR. JOHN SMITH', and InitCap turns that
            ' into 'Mr. John Smith'. With no salutation row, Oracle concatenates the null as
            ' empty, giving '. John Smith'.
            sql = sql & "   A.PT_NO as PtNo,  A.PTD_DATE as PtDate, (SELECT HO_CODE  FROM HOSPITAL) as HospitalCode ,B.SA_CODE as SalutationCode,InitCap(B.SAC_ALIAS) as Salutation,initcap(replace(B.sac_alias,'.','')|| '. ' ||A.PTC_PTNAME) PTC_PTNAME,   "
            ' Unknown gender codes and nulls both fall to the decode default, 'Other'.
            sql = sql & "   InitCap(replace(B.SAC_ALIAS,'.','') || '. ' || A.PTC_PTNAME) AS PtFullName, A.FIRSTNAME as PtFirstName,  A.MIDDLENAME as PtMiddleName, A.LASTNAME as PtLastName ,decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')PtGender, A.PTD_DOB as PtDOB,    "
            ' Oracle treats '' as NULL, so NVL with '' as the default still returns NULL for a
            ' NULL input.
            sql = sql & "   NVL(A.PTC_CIVILCARDNO,'') as PtNationalId,    "
            sql = sql & "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            ' A comma follows a part only when that part is non-null. For example, parts 'A', null
            ' and 'C' give 'A,C', while 'A', 'B' and null give 'A,B,' with a trailing comma.
            sql = sql & "   A.PTC_LOADD1 as PtAddress1, A.PTC_LOADD2 as PtAddress2, A.PTC_LOADD3 as PtAddress3, A.PTC_LOADD4 as PtAddress4,InitCap(A.PTC_LOADD1||decode(A.PTC_LOADD1,null,'',',')||A.PTC_LOADD2||decode(A.PTC_LOADD2,null,'',',')||A.PTC_LOADD3) as AddressAll, A.PTC_LOPIN as PtPinCode,     "
            sql = sql & "   A.PTC_LOPHONE as PtPhone, A.PTC_MOBILE as PtMobile, LOWER(A.PTC_EMAIL) as PtEmail, A.PTC_SERVNO as PtServiceNo,  "
            sql = sql & "   A.PTC_CIVILCARDNO as PtCivilCardNo, A.PTC_PATIENTIMAGENAME as PtPhoto,  A.PTD_EDDATE as EditDate , InitCap(A.PTC_NATIONALITY) as PtNationality, A.IS_CODE SourceInfoCode, "
            sql = sql & "   NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks, NVL(A.ptc_relation,'') ptc_relation,A.PT_CODE as PTCODE,nvl(A.ptc_pttype,'NO') pttype,nvl(A.PTC_PTFLAG,'N') PTC_PTFLAG,nvl(A.PTC_MLC,'N') MLCPATIENT "
            ' VSC_FOLLOWUP is selected in both branches, from the visit row or as the constant
            ' 'N', so callers can always read the column.
            If DoctorCode.Length > 0 Then

                sql = sql & " , C.Do_Code DoCode,nvl(C.VSC_FOLLOWUP,'N') VSC_FOLLOWUP "
            Else
                sql = sql & " , 'N' VSC_FOLLOWUP "
            End If
            ' IP_NO and dmc_slno are always present as columns. Without in_code they are ''
            ' literals, which Oracle returns as NULL.
            If in_code <> "" Then
                sql = sql & " , D.IP_NO,D.dmc_slno,A.PTC_LADOCODE "
            Else
                sql = sql & " , '' IP_NO,'' dmc_slno,A.PTC_LADOCODE "
            End If

            sql = sql & "  FROM PATIENT A,salutation B "
            If DoctorCode.Length > 0 Then
                sql = sql & " , Visitdetl C "
            Else
            End If
            ' The tables listed here must match the join conditions added below. The insurance
            ' tables E and F are added only when in_code is neither empty nor "A".
            If in_code <> "" Then
                If in_code <> "A" Then
                    sql = sql & " , IPadmiss D,patinsurance E,insurancemaster F "
                Else
                    sql = sql & " , IPadmiss D "
                End If
            End If
            If sFilterConditions.Length > 0 Then
                ' Only this filtered branch limits patients to those whose ptc_mhcode appears in
                ' multihospital.
                sql = sql & " where  (" & sFilterConditions & " )AND A.SA_CODE=B.SA_CODE(+)  and A.ptc_mhcode in (select mh_code from  multihospital )  "
                If in_code <> "" Then
                    If in_code <> "A" Then

                        ' E links the patient to the given insurance code, and D must be an
                        ' admission for that patient with ipd_disc null. F adds no columns, but a
                        ' matching insurancemaster row is still required.
                        sql = sql & "AND E.IN_CODE     = '" & in_code.Replace("'", "''") & "' "
                        sql = sql & "AND E.PT_NO=A.pt_no "
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "AND E.IN_CODE=F.IN_CODE "
                        sql = sql & "and D.ipd_disc is null "
                    Else
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "and D.ipd_disc is null "
                    End If
                End If
            ElseIf sFilterConditions.Length = 0 And DoctorCode.Length > 0 Then
                sql = sql & " where  A.SA_CODE=B.SA_CODE(+)  "
                If in_code <> "" Then
                    If in_code <> "A" Then

                        sql = sql & "AND E.IN_CODE     = '" & in_code.Replace("'", "''") & "' "
                        sql = sql & "AND E.PT_NO=A.pt_no "
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "AND E.IN_CODE=F.IN_CODE "
                        sql = sql & "and D.ipd_disc is null "
                    Else
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "and D.ipd_disc is null "
                    End If
                End If

            ElseIf sFilterConditions.Length = 0 And DoctorCode.Length = 0 Then
                sql = sql & " where  A.SA_CODE=B.SA_CODE(+)  "
                If in_code <> "" Then
                    If in_code <> "A" Then

                        sql = sql & "AND E.IN_CODE     = '" & in_code.Replace("'", "''") & "' "
                        sql = sql & "AND E.PT_NO=A.pt_no "
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "AND E.IN_CODE=F.IN_CODE "
                        sql = sql & "and D.ipd_disc is null "
                        ' The session's HoCode has its quotes doubled before it is placed in the
                        ' literal, and it limits the admission to that hospital.
                        sql = sql & "and D.IPC_MHCODE ='" & Replace(CStr(HttpContext.Current.Session.Item("HoCode")), "'", "''") & "'"
                    Else
                        sql = sql & "AND D.PT_NO=A.PT_no "
                        sql = sql & "and D.ipd_disc is null "
                        sql = sql & "and D.IPC_MHCODE ='" & Replace(CStr(HttpContext.Current.Session.Item("HoCode")), "'", "''") & "'"
                    End If
                End If
            Else
            End If
            ' Matches the paged search's doctor conditions. This GROUP BY also lists the extra
            ' columns this query selects, and it adds D.IP_NO and dmc_slno only when those come
            ' from the admission table rather than from constant literals.
            If DoctorCode.Length > 0 Then
                sql = sql & " AND  C.DO_CODE NOT IN(Select do_code From  " & sClinicalUser & "doctorHideSettings   where do_code<>'" & DoctorCode.Trim.Replace("'", "''") & "') "
                sql = sql & " AND  A.PT_NO= C.PT_NO(+) "
                sql = sql & " AND " & "C.DO_CODE='" & DoctorCode.Trim.Replace("'", "''") & "'"
                sql = sql & " GROUP BY  A.PT_NO ,A.ptc_pttype, "
                sql = sql & "         PTD_DATE , "
                sql = sql & "         B.SA_CODE, "
                sql = sql & "         INITCAP (B.SAC_ALIAS), "
                sql = sql & "         INITCAP (A.PTC_PTNAME), "
                sql = sql & "         FIRSTNAME, "
                sql = sql & "         MIDDLENAME, "
                sql = sql & "         LASTNAME, "
                sql = sql & "         A.PTC_SEX, "
                sql = sql & "         A.PTD_DOB, "
                sql = sql & "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
                sql = sql & "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
                sql = sql & "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D '), "
                sql = sql & "         A.PTC_LOADD1 , "
                sql = sql & "         A.PTC_LOADD2 , "
                sql = sql & "         A.PTC_LOADD3 , "
                sql = sql & "         A.PTC_LOADD4 , "
                sql = sql & "         A.PTC_LOPIN , "
                sql = sql & "         A.PTC_LOPHONE , "
                sql = sql & "         A.PTC_MOBILE , "
                sql = sql & "         PTC_EMAIL, "
                sql = sql & "         PTC_SERVNO , "
                sql = sql & "         PTC_CIVILCARDNO , "
                sql = sql & "         PTC_PATIENTIMAGENAME , "
                sql = sql & "         PTD_EDDATE , "
                sql = sql & "         INITCAP (PTC_NATIONALITY) , "
                sql = sql & "         IS_CODE , "
                sql = sql & "         NVL (Ptc_alert, 'N'), "
                sql = sql & "         NVL (ptc_alertrem, ''),  "
                sql = sql & "         NVL (A.ptc_relation, ''), "
                sql = sql & "             A.PT_CODE, "
                sql = sql & "             initcap(replace(B.sac_alias,'.','')|| '. ' ||A.PTC_PTNAME) "
                sql = sql & " , C.Do_Code,C.VSC_FOLLOWUP,PTC_PTFLAG,A.PTC_MLC,A.PTC_LADOCODE "
                If in_code <> "" Then sql = sql & " , D.IP_NO,D.dmc_slno "
            End If
            ' Column 6 is PTC_PTNAME, the salutation-prefixed name built above.
            sql = sql & " order by 6"
            cmd.CommandText = sql
            Using rdr As OracleClient.OracleDataReader = cmd.ExecuteReader()
                dTable.Load(rdr)
            End Using
            cn.Close()
            Return dTable
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get the data table from the Sources of Information.
    ''' </summary>
    ''' <param name="sFilterConditions">The s filter conditions.</param>
    ''' <returns>System.Data.DataTable.</returns>
    Public Function GetSourceOfInformations(Optional ByVal sFilterConditions As String = "") As DataTable
        ' Lists introduction sources with ACTIVE defaulting to 'N' and sorted by description. The
        ' filter follows WHERE without parentheses, so it must be one complete condition.
        Dim setting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dTable As New DataTable
        Dim sql As String = ""
        Try
            cn.ConnectionString = setting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sql = " SELECT  IS_CODE SourceInfoCode,  IS_DESC SourceInformation, NVL(ACTIVE,'N') Status "
            sql = sql & " FROM INTRODUCTIONSOURCE  "
            If sFilterConditions.Length > 0 Then
                sql = sql & " where " & sFilterConditions
            Else
            End If
            sql = sql & " order by IS_DESC"

            cmd.CommandText = sql
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dTable.Load(rdr)
            End Using
            cn.Close()
            Return dTable
        Catch ex As Exception
            setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Normalises a typed patient number by padding and adding a prefix according to the VW_OPPARAM
    ''' row for the hospital code. It returns Nothing if that row or the HOSPITAL row cannot be
    ''' read.
    ''' </summary>
    Public Function PatientNumberConvert(ByVal PatientNo As String, Optional ByVal HoCode As String = "") As String
        Dim c As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim eRstr As String = ""
        Dim ePat As String = ""
        Dim EZeroFill As String = ""
        Dim EPatientGenMode As String = ""
        Dim cri As New Criteria
        Dim hosp As New HospitalDto
        Dim hds As New HospitalDAL
        Dim IPT As String = ""
        Dim strLen As String = ""
        Dim lstrPatType As String = ""
        Dim IG As String
        Dim i As Integer
        Try
            con.ConnectionString = c.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Single quotes are removed outright before any other processing.
            PatientNo = PatientNo.Replace("'", "")
            hosp = hds.GetHospital(cri)(0)
            ' When no hospital code is passed, the code is taken from the current session.
            If String.IsNullOrEmpty(HoCode) Then
                HoCode = HttpContext.Current.Session.Item("HoCode")
            End If
            strSQL = "select nvl(VW_OPPARAM.opc_char,'N') opc_char,VW_OPPARAM.opc_First,VW_OPPARAM.OPC_PTNOSTARTCHAR,nvl(VW_OPPARAM.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE "
            strSQL += "from VW_OPPARAM where MH_CODE='" & HoCode.Replace("'", "''") & "'"
            cmd.CommandText = strSQL

            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ' The Read result is not checked. If no VW_OPPARAM row matches, the GetString that
                ' follows throws and the Catch returns Nothing.
                rdr.Read()
                lstrPatType = rdr.GetString(0).ToUpper()
                ' When opc_char is 'N', the prefix and start-character settings are cleared and
                ' ignored.
                If lstrPatType.Trim <> "N" Then
                    If rdr.IsDBNull(1) Then
                        IPT = ""
                    Else
                        IPT = rdr.GetString(1).ToUpper() 'IP NUMBER PREFIX/CHANGE CHARACTER
                    End If
                    If rdr.IsDBNull(2) Then
                        strLen = ""
                    Else
                        strLen = rdr.GetString(2).ToUpper() 'CONDITION SATISFIED IF PATIENT NUMBER HAS THIS LENGTH
                    End If
                Else
                    IPT = ""
                    strLen = ""
                End If
                ' The generation mode defaults to 'D' in SQL. Only 'A' turns on the leading-letter
                ' handling below.
                EPatientGenMode = rdr.GetString(3).ToUpper()
            End Using

            strSQL = "select NVL(hospitalGroup,'N') hospitalGroup from hospital"
            cmd.CommandText = strSQL
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rdr.Read()
                ' IG is read from the first HOSPITAL row only and controls which prefix the
                ' two-character branch uses.
                IG = rdr.GetString(0).ToUpper()
            End Using
            PatientNo = PatientNo.ToUpper()
            eRstr = IPT
            ' In mode A, a leading letter A to Z (codes 65 to 90 after ToUpper) becomes the prefix
            ' and is removed, so "b123" gives prefix "B" and number "123". Otherwise the prefix is
            ' "A". An empty number makes Asc throw, which leads to Nothing.
            If EPatientGenMode = "A" Then
                If Asc(Left(PatientNo, 1)) >= 65 And Asc(Left(PatientNo, 1)) <= 90 Then
                    eRstr = Left(PatientNo, 1)
                    PatientNo = Mid(PatientNo, 2)
                Else
                    eRstr = "A"
                End If
            End If


            ' Only opc_char 'Y' uses the prefix-length rules. Every other value, 'N' included,
            ' goes to the plain padding at the end.
            If lstrPatType = "Y" Then
                If IsDBNull(eRstr) Or eRstr = "" Then
                    i = InStr(PatientNo, "-")
                    If i = 0 Then
                        ' Without a dash, only the last three characters are kept and padded to
                        ' seven digits after the two-digit current year. For example, "1234"
                        ' becomes yy-0000234.
                        PatientNo = Date.Today.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & Right(Format((Val(Right(PatientNo, 3))), "000000000"), 7)
                    Else
                        ' With a dash at position i, the text up to the dash is kept and the rest
                        ' is padded so the result has 10 characters. For example, "24-15" has i=3
                        ' and becomes "24-0000015".
                        PatientNo = Left(PatientNo, i) & Right(Format((Val(Right(PatientNo, Len(PatientNo) - i))), "000000000"), 10 - i)
                    End If
                ElseIf Len(eRstr) = 2 Then
                    If IsNumeric(Left(PatientNo, 2)) Then
                        i = InStr(PatientNo, "-")
                        If i > 0 Then
                            PatientNo = Left(PatientNo, i) & Right(Format((Val(Right(PatientNo, Len(PatientNo) - i))), "000000000"), 10 - i)
                        Else
                            ' When the hospital-group flag is 'Y' and OPC_PTNOSTARTCHAR is set,
                            ' that value replaces the configured prefix. For example, prefix "XY"
                            ' and "123" give "XY00000123".
                            If IG = "Y" Then
                                If IsDBNull(strLen) Or Len(Trim(strLen)) = 0 Then
                                    PatientNo = eRstr & Format((Val(PatientNo)), "00000000")
                                Else
                                    PatientNo = strLen & Format((Val(PatientNo)), "00000000")
                                End If
                            Else
                                PatientNo = eRstr & Format((Val(PatientNo)), "00000000")
                            End If
                        End If
                    Else
                        ' If the number does not start with two digits, its own first two
                        ' characters become the prefix. For example, "AB12" becomes "AB00000012".
                        eRstr = Left(PatientNo, 2)
                        PatientNo = eRstr & Format((Val(Mid(PatientNo, 3, Len(PatientNo)))), "00000000")
                    End If
                Else
                    ' For other prefix lengths, a number that starts with a digit gets nine digits
                    ' after the prefix, so "A" and "123" give "A000000123". Otherwise its first
                    ' character becomes the prefix.
                    If IsNumeric(Left(PatientNo, 1)) Then
                        PatientNo = eRstr & Format((Val(PatientNo)), "000000000")
                    Else
                        eRstr = Left(PatientNo, 1)
                        PatientNo = eRstr & Format((Val(Mid(PatientNo, 2, Len(PatientNo)))), "000000000")
                    End If
                End If
            Else
                ' Numbers of 10 or more characters are returned unchanged. Shorter ones go through
                ' Val, which stops at the first non-numeric character, so "42" in mode D becomes
                ' "0000000042".
                If Len(PatientNo) < 10 Then
                    If EPatientGenMode = "A" Then
                        PatientNo = eRstr & Val(PatientNo).ToString().PadLeft(9, "0"c)
                    Else
                        PatientNo = Val(PatientNo).ToString().PadLeft(10, "0"c)
                    End If
                End If
            End If
            Return PatientNo
        Catch ex As Exception
            ' Any failure in the lookup or the reshaping is logged, and Nothing is returned
            ' instead of a number.
            c.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
