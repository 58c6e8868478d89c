' Reads theatre surgery records, per-hospital settings and edit or billing checks from an Oracle
' database through OLE DB. Every method follows the same pattern: it builds a connection from
' AppSettings, binds values to positional "?" markers in the order they appear in the SQL text,
' then loads a DataTable or reads one scalar. Command and connection are disposed in Finally. A
' failure is logged through AppSettings.SaveTextToFile with the current request URL and returns
' Nothing instead of throwing, so callers must test the result for Nothing.
' GetDischargeStatusForEditing and GetOpParam read HoCode from the session, so they must run
' inside a web request that has that value set.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns one row per surgery of the patient under the hospital code that is not cancelled and
    ''' whose serial is not yet in OPERA_PROCEDURE for that patient and code. Each row carries the
    ''' doctor, the schedule and the times.
    ''' </summary>
    Public Function GetSurgeryLists(ByVal MhCode As String, ByVal PatientNO As String) As DataTable

        Dim dtResults As New DataTable
        Dim objAppSettings As New AppSettings
        Dim myCmd As New OleDbCommand
        Dim Sqlstring As String = ""
        Dim cnn As New OleDbConnection

        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn

            ' The clinical user value is placed as text directly in front of the OPERA_PROCEDURE
            ' table name rather than bound, so it becomes part of the statement itself.
            Dim strUser As String = objAppSettings.GetClinicalUser()
            Sqlstring = " SELECT SURMAST.SRC_DESC AS SURGDESC,PATSURGERY.SR_CODE,"
            Sqlstring += "       PATSURGERY.TB_SLNO,PATSURGERY.SR_SLNO,PATIENT.PTC_PTNAME , PATSURGERY.PT_NO,"
            ' Oracle treats NULL as empty text in ||, so a missing salutation or doctor leaves
            ' only the other part and the space.
            Sqlstring += "       SALUTATION.SAC_ALIAS || ' ' || DOCTOR.DOC_NAME AS DONAME, "
            Sqlstring += "       TO_CHAR (THEATBOOK.BKD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SCHEDULEDATE, "
            Sqlstring += "       TO_CHAR (PATSURGERY.SRD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SURGERYDATE, "
            ' STARTTIME and ENDTIME prefer the recorded surgery start and completion times and
            ' fall back to the booking's TBD_DATE and TBD_ENDDATE when those are NULL. With no
            ' booking row, both stay NULL.
            Sqlstring += "       TO_CHAR (nvl(THEATBOOK.TBD_SURGSTARTEDON,THEATBOOK.TBD_DATE), 'dd/MM/yyyy hh:mi:ss AM') AS STARTTIME, "
            Sqlstring += "       TO_CHAR (nvl(THEATBOOK.TBD_SURGCOMPLETEDON,THEATBOOK.TBD_ENDDATE), 'dd/MM/yyyy hh:mi:ss AM') AS ENDTIME, "
            ' DURATION is in hours: Oracle date subtraction gives days, which is multiplied by 24
            ' and rounded to two places. For example, 10:00:00 to 11:30:00 is 0.0625 days, giving
            ' 1.5. Each value is formatted and parsed back through the same 12-hour format with
            ' seconds before subtracting.
            Sqlstring += " ROUND( 24 * (TO_DATE (TO_CHAR (Nvl(TBD_SURGCOMPLETEDON,THEATBOOK.TBD_ENDDATE), 'dd/MM/yyyy hh:mi:ss AM'), "
            Sqlstring += "                   'dd/MM/yyyy hh:mi:ss AM') "
            Sqlstring += "          - TO_DATE (TO_CHAR (Nvl(TBD_SURGSTARTEDON,THEATBOOK.TBD_DATE), 'dd/MM/yyyy hh:mi:ss AM'), "
            Sqlstring += "                     'dd/MM/yyyy hh:mi:ss AM')),2) "
            Sqlstring += "          DURATION "
            Sqlstring += "  FROM PATSURGERY, "
            Sqlstring += "       THEATBOOK, "
            Sqlstring += "       DOCTOR, "
            Sqlstring += "       SALUTATION, "
            Sqlstring += "       SURMAST, "
            Sqlstring += "       PATIENT "
            ' The (+) marks Oracle outer joins, so a surgery with no booking, doctor or salutation
            ' still appears with NULLs in those columns. SURMAST and PATIENT are inner joins, so a
            ' surgery without matching rows there is dropped. A booking must match on both TB_SLNO
            ' and PT_NO.
            Sqlstring += " WHERE     PATSURGERY.TB_SLNO = THEATBOOK.TB_SLNO(+) "
            Sqlstring += "       AND PATSURGERY.SR_CODE = SURMAST.SR_CODE   "
            ' The subquery's two markers come before the outer ones in the text, so their values
            ' are bound first.
            Sqlstring += " AND PATSURGERY.SR_SLNO NOT IN (SELECT SR_SLNO FROM    " & strUser & "OPERA_PROCEDURE WHERE PT_NO = ? AND OPC_MHCODE = ?)"
            Sqlstring += "       AND PATSURGERY.PT_NO=PATIENT.PT_NO   "
            Sqlstring += "       AND PATSURGERY.PT_NO=THEATBOOK.PT_NO(+)  "
            Sqlstring += "       AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE(+) "
            Sqlstring += "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            Sqlstring += "       AND PATSURGERY.PT_NO=?  "
            Sqlstring += "       AND PATSURGERY.PTC_MHCODE=? "
            ' Any non-NULL SRC_CANCEL value removes the surgery from the list.
            Sqlstring += "       AND PATSURGERY.SRC_CANCEL is null "

            ' Four values fill the four markers in text order: patient and code for the subquery,
            ' then patient and code for the outer filter. A Nothing argument is sent as an empty
            ' string.
            myCmd.Parameters.AddWithValue("?", If(PatientNO, ""))
            myCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            myCmd.Parameters.AddWithValue("?", If(PatientNO, ""))
            myCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            myCmd.CommandText = Sqlstring
            ' Using closes the reader once the table is loaded. The connection is disposed in
            ' Finally on both paths.
            Dim dataReader As OleDbDataReader = myCmd.ExecuteReader()
            Using dataReader
                dtResults.Load(dataReader)
            End Using
            Return dtResults
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings

            ' Building the log text reads HttpContext.Current.Request, so this logging depends on
            ' a current web request.
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same column set as GetSurgeryLists, but the times come only from the booking's
    ''' TBD_DATE and TBD_ENDDATE. Cancelled surgeries are not filtered out, and nothing is excluded
    ''' by OPERA_PROCEDURE.
    ''' </summary>
    Public Function GetPreviouslyCompletedSurgery(ByVal MhCode As String, ByVal _fliter As String) As DataTable

        Dim dtResults As New DataTable
        Dim objAppSettings As New AppSettings
        Dim myCmd As New OleDbCommand
        Dim Sqlstring As String = ""
        Dim cnn As New OleDbConnection

        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            Sqlstring = " SELECT SURMAST.SRC_DESC AS SURGDESC,PATSURGERY.SR_CODE,"
            Sqlstring += "       PATSURGERY.TB_SLNO,PATSURGERY.SR_SLNO,PATIENT.PTC_PTNAME , PATSURGERY.PT_NO,"
            Sqlstring += "       SALUTATION.SAC_ALIAS || ' ' || DOCTOR.DOC_NAME AS DONAME, "
            Sqlstring += "       TO_CHAR (THEATBOOK.BKD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SCHEDULEDATE, "
            Sqlstring += "       TO_CHAR (PATSURGERY.SRD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS SURGERYDATE, "
            Sqlstring += "       TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM') AS STARTTIME, "
            Sqlstring += "       TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM') AS ENDTIME, "
            Sqlstring += " ROUND( 24 * (TO_DATE (TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM'), "
            Sqlstring += "                   'dd/MM/yyyy hh:mi:ss AM') "
            Sqlstring += "          - TO_DATE (TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM'), "
            Sqlstring += "                     'dd/MM/yyyy hh:mi:ss AM')),2) "
            Sqlstring += "          DURATION "
            Sqlstring += "  FROM PATSURGERY, "
            Sqlstring += "       THEATBOOK, "
            Sqlstring += "       DOCTOR, "
            Sqlstring += "       SALUTATION, "
            Sqlstring += "       SURMAST, "
            Sqlstring += "       PATIENT "
            Sqlstring += " WHERE     PATSURGERY.TB_SLNO = THEATBOOK.TB_SLNO(+) "
            Sqlstring += "       AND PATSURGERY.SR_CODE = SURMAST.SR_CODE   "
            Sqlstring += "       AND PATSURGERY.PT_NO=PATIENT.PT_NO   "
            Sqlstring += "       AND PATSURGERY.PT_NO=THEATBOOK.PT_NO(+)  "
            Sqlstring += "       AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE(+) "
            Sqlstring += "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            Sqlstring += "       AND PATSURGERY.PTC_MHCODE=? "
            ' _fliter is inserted verbatim after the code condition and before GROUP BY, so it
            ' must be SQL that continues the WHERE clause, such as text beginning with AND. Only
            ' one value is bound, so the filter cannot add "?" markers. A Nothing filter throws on
            ' Trim, and the method returns Nothing.
            Sqlstring += _fliter.Trim
            ' GROUP BY repeats every selected expression and uses no aggregate, so it only
            ' collapses rows whose values are all identical. A column added to the SELECT list
            ' must be added here as well, or Oracle rejects the statement.
            Sqlstring += " group by SURMAST.SRC_DESC,PATSURGERY.SR_CODE,PATSURGERY.TB_SLNO,PATSURGERY.SR_SLNO,PATIENT.PTC_PTNAME , " & _
                " PATSURGERY.PT_NO,SALUTATION.SAC_ALIAS || ' '|| DOCTOR.DOC_NAME,TO_CHAR (THEATBOOK.BKD_DATE, 'dd/MM/yyyy hh:mi:ss AM')," & _
                "TO_CHAR (PATSURGERY.SRD_DATE, 'dd/MM/yyyy hh:mi:ss AM'),TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM')," & _
                "TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM'), ROUND( 24 * (TO_DATE (TO_CHAR (THEATBOOK.TBD_ENDDATE, 'dd/MM/yyyy hh:mi:ss AM'), " & _
                "'dd/MM/yyyy hh:mi:ss AM') - TO_DATE (TO_CHAR (THEATBOOK.TBD_DATE, 'dd/MM/yyyy hh:mi:ss AM'), 'dd/MM/yyyy hh:mi:ss AM')),2)"

            myCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            myCmd.CommandText = Sqlstring
            Dim dataReader As OleDbDataReader = myCmd.ExecuteReader()
            Using dataReader
                dtResults.Load(dataReader)
            End Using
            Return dtResults
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings

            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the hospital's HON_DECIMAL as text, with a NULL column given as 0. When no hospital
    ''' row matches the code, ExecuteScalar yields Nothing and so does this method.
    ''' </summary>
    Public Function GetDecimalRoundHospital(ByVal MhCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        Dim returnstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            Sqlstring = "select nvl(HOSPITAL.HON_DECIMAL,0) from hospital where HOSPITAL.HO_CODE = ?"
            myCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            myCmd.CommandText = Sqlstring
            Dim roundoff As String
            ' The Object result is converted implicitly to String; for example, a stored 2 comes
            ' back as "2".
            roundoff = myCmd.ExecuteScalar
            cnn.Close()
            Return roundoff
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the surgery date, the anaesthesia type under the column names DO_CODE and DOC_NAME,
    ''' and the recorded start and completion times as text. ANESTYPE is an inner join, so a surgery
    ''' whose AN_CODE has no ANESTYPE row gives an empty table. A missing booking only leaves the
    ''' two times NULL.
    ''' </summary>
    Public Function GetSurgeryInfo(ByVal SurgeryNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            Sqlstring = "SELECT PATSURGERY.SRD_DATE,PATSURGERY.AN_CODE as DO_CODE,ANESTYPE.ANC_DESC as DOC_NAME,"
            Sqlstring += "TO_CHAR (THEATBOOK.TBD_SURGSTARTEDON, 'dd/MM/yyyy hh:mi:ss AM') AS STARTEDON,"
            ' The vbTab placed before the comma is only whitespace to the SQL parser.
            Sqlstring += " TO_CHAR (THEATBOOK.TBD_SURGCOMPLETEDON" & vbTab & ", 'dd/MM/yyyy hh:mi:ss AM') AS COMPLETEDON "
            Sqlstring += "FROM PATSURGERY,ANESTYPE,THEATBOOK "
            Sqlstring += "WHERE  ANESTYPE.AN_CODE = PATSURGERY.AN_CODE "
            Sqlstring += "AND  PATSURGERY.TB_SLNO = THEATBOOK.TB_SLNO(+) "
            Sqlstring += "AND PATSURGERY.SR_SLNO = ?"
            myCmd.Parameters.AddWithValue("?", If(SurgeryNo, ""))
            myCmd.CommandText = Sqlstring
            Dim dataReader As OleDbDataReader = myCmd.ExecuteReader()
            Using dataReader
                dt.Load(dataReader)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnn.Close()
            myCmd.Dispose()
            cnn.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the staff and equipment recorded against one surgery for a hospital code, one row per
    ''' PATSURGERYRESOURCESDETL row that matches both values.
    ''' </summary>
    Public Function GetCompletedSurgeryDetails(ByVal MHCode As String, ByVal SurgeryNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            ' EmpType chooses the name and code to show: SR and AN use the doctor, SN and CN use
            ' the nurse, and OT uses the name from USERS. DECODE has no default here, so other
            ' types get a NULL name, and OT and other types get a NULL code.
            Sqlstring = "SELECT decode(EmpType,'SR',DOC_NAME,'AN',DOC_NAME,'SN',NurseName,'CN',NurseName,'OT',OtherStaff) Doc_name,"
            Sqlstring += " DECODE(EmpType,'SR',Doccode,'AN',Doccode,'SN',Nurse_Code,'CN',Nurse_Code)Do_code,"
            Sqlstring += "SRC_STERNALCLOSURE,SurgenType,EmpType,EquipmentCode,ANAES_CODE,AnsType,"
            ' Doctor names take the salutation alias, or DR when there is none, strip its dots and
            ' append '. ' before the name; for example, alias Dr. becomes 'Dr. NAME'. Rows without
            ' a doctor still build 'DR. ' here, but the outer DECODE ignores it for nurse and
            ' staff types.
            Sqlstring += "EQUIPMENTNAME from( SELECT (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'DR'), '.', '')|| '. '|| DOC_NAME)DOC_NAME, PATSURGERYRESOURCESDETL.DO_CODE Doccode,"
            ' A NULL sternal-closure flag is returned as N.
            Sqlstring += "nvl(PATSURGERYRESOURCESDETL.SRC_STERNALCLOSURE,'N') SRC_STERNALCLOSURE,"
            Sqlstring += "PATSURGERYRESOURCESDETL.SRC_RESOURCETYPE SurgenType, PATSURGERYRESOURCESDETL.SRC_TYPE EmpType,"
            Sqlstring += " PATSURGERYRESOURCESDETL.NR_SLNO Nurse_Code,EQ_CODE EquipmentCode,PATSURGERY.AN_CODE ANAES_CODE,"

            ' Each scalar subquery must find at most one row per resource row, or Oracle raises an
            ' error and the method returns Nothing. No match gives NULL.
            Sqlstring += "(SELECT NURSE.NR_NAME FROM nurse  WHERE  NURSE.NR_SLNO = PATSURGERYRESOURCESDETL.NR_SLNO) NurseName, "
            Sqlstring += "(SELECT USERS.USC_NAME FROM USERS  WHERE  USERS.US_CODE = PATSURGERYRESOURCESDETL.OT_USCODE ) OtherStaff, "
            Sqlstring += "(SELECT ANESTYPE.ANC_DESC FROM ANESTYPE  WHERE ANESTYPE.AN_CODE = PATSURGERY.AN_CODE ) AnsType , "
            ' Equipment is shown as its name followed by the trimmed type in brackets. The type
            ' join is outer, so equipment without a type still appears, with empty brackets.
            Sqlstring += "(SELECT    EQUIPMENTS.EQ_NAME|| ' ('|| TRIM (EQUIPMENT_TYPES.EQ_TYPE)||')' EQUIPNAME FROM EQUIPMENTS, EQUIPMENT_TYPES "
            Sqlstring += "WHERE EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = EQUIPMENTS.EQ_TYPE_CODE     AND EQUIPMENTS.EQ_CODE = PATSURGERYRESOURCESDETL.EQ_CODE) EQUIPMENTNAME "

            Sqlstring += "FROM PATSURGERYRESOURCESDETL, doctor, SALUTATION, PATSURGERY "
            Sqlstring += "WHERE DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            Sqlstring += "AND PATSURGERY.SR_SLNO=PATSURGERYRESOURCESDETL.SR_SLNO "
            ' The doctor join is outer, so nurse, staff and equipment rows without a matching
            ' DO_CODE are kept.
            Sqlstring += "AND DOCTOR.DO_CODE(+) = PATSURGERYRESOURCESDETL.DO_CODE "
            Sqlstring += "AND PATSURGERYRESOURCESDETL.MH_CODE = ?  "
            Sqlstring += "AND PATSURGERY.SR_SLNO = ?)"
            ' Values are bound in text order: the hospital code for MH_CODE, then the surgery
            ' serial.
            myCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            myCmd.Parameters.AddWithValue("?", If(SurgeryNo, ""))
            myCmd.CommandText = Sqlstring
            Dim dataReader As OleDbDataReader = myCmd.ExecuteReader()
            Using dataReader
                dt.Load(dataReader)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnn.Close()
            myCmd.Dispose()
            cnn.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function chk_edit_rec about the inpatient number and the session's
    ''' hospital code, selecting from DUAL to get exactly one value. The returned text is whatever
    ''' that function produces.
    ''' </summary>
    Public Function GetDischargeStatusForEditing(ByVal IpNo As String) As String
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        Dim returnstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            Sqlstring = "select chk_edit_rec(?,?) from dual"
            myCmd.Parameters.AddWithValue("?", If(IpNo, ""))
            ' A missing session value becomes an empty string through the & "" concatenation. This
            ' line needs a current HTTP session.
            myCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            myCmd.CommandText = Sqlstring
            Dim billStatus As String
            billStatus = myCmd.ExecuteScalar
            cnn.Close()
            Return billStatus
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns VSD_BILLGENERATED for the visit, with NULL reported as N. A visit with no row gives
    ''' Nothing. A Nothing VisitKey throws on Trim; the error is logged and Nothing is returned.
    ''' </summary>
    Public Function GetBilledStatusForEditingSurgeryEntry(ByVal VisitKey As String) As String
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        Dim returnstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn
            Sqlstring = "select nvl(VSD_BILLGENERATED,'N') from VISITKEY where VSC_SLNO=?"
            myCmd.Parameters.AddWithValue("?", VisitKey.Trim)
            myCmd.CommandText = Sqlstring
            Dim billStatus As String
            billStatus = myCmd.ExecuteScalar
            cnn.Close()
            Return billStatus
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the code and description of discount authorities whose status is Y, optionally
    ''' narrowed by a search word.
    ''' </summary>
    Public Function GetDiscountAuthority(ByVal Word As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable


        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn

            Sqlstring = " select DISCOUNTAUTHORITY.DAC_DESC,DISCOUNTAUTHORITY.DA_CODE from DISCOUNTAUTHORITY where DISCOUNTAUTHORITY.DAC_STATUS='Y' "
            ' The marker and its value are added together, so a blank word sends a statement with
            ' no markers and no parameters. Both sides are upper-cased, making the match
            ' case-insensitive: "card" becomes "CARD" and matches a description containing "Card".
            ' A % or _ in the word acts as a LIKE wildcard, and a Nothing word throws on Trim.
            If Word.Trim.Length > 0 Then
                Sqlstring += "  AND  UPPER(DISCOUNTAUTHORITY.DAC_DESC) LIKE '%' || ? || '%'"
                myCmd.Parameters.AddWithValue("?", Word.Trim.ToUpper)
            End If
            myCmd.CommandText = Sqlstring
            Dim dataReader As OleDbDataReader = myCmd.ExecuteReader()
            Using dataReader
                dt.Load(dataReader)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            cnn.Close()
            myCmd.Dispose()
            cnn.Dispose()
            objAppSettings = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Reads the IPC_ACCEPTAUTHORITY flag from IPPARAM for the session's hospital code, with NULL
    ''' returned as N. When no row matches, Nothing is returned, and a missing session value is sent
    ''' as an empty string.
    ''' </summary>
    Public Function GetOpParam() As String
        Dim objAppSettings As New AppSettings
        Dim myCmd As OleDbCommand
        Dim dt As DataTable
        Dim cnn As New OleDbConnection
        Dim Sqlstring As String = ""
        Dim returnstring As String = ""
        myCmd = New OleDbCommand
        dt = New DataTable
        Try
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            myCmd.Connection = cnn

            Sqlstring = "select nvl(IPC_ACCEPTAUTHORITY,'N') IPC_ACCEPTAUTHORITY from ipparam where mh_code = ? "
            myCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")

            myCmd.CommandText = Sqlstring
            Dim authority As String
            authority = myCmd.ExecuteScalar
            cnn.Close()
            Return authority
        Catch ex As Exception
            Dim objPrp As AppSettings
            objPrp = objAppSettings
            objPrp.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

End Class
