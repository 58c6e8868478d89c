' Reads surgery theatre bookings that are flagged for rescheduling from an OLE DB database,
' limited to the hospital code held in the web session. One method lists pending bookings in a
' date range. The other follows the chain of reschedules from a single booking. Each call opens
' and disposes its own connection and loads the rows into a DataTable. On any exception it logs
' through AppSettings and returns Nothing, so callers must check for Nothing. Parameters are
' positional "?" placeholders, so the order of the AddWithValue calls must match the order of the
' placeholders in the SQL text.
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Imports System.Linq

Public Class NSSurgeryRescheduleListDAL
    ''' <summary>
    ''' Returns bookings with TBC_RESCHEDULE = 'Y' that are not themselves a reschedule of another
    ''' booking (TBC_RESCH_TBSLNO is null). TBD_DATE must fall from the start of SurBkFrom's day
    ''' through 23:59:59 of SurBkTo's day. An empty or omitted _ptno drops the patient filter.
    ''' </summary>
    Public Function GetSurReSchPendList(ByVal SurBkFrom As DateTime, ByVal SurBkTo As DateTime, Optional ByVal _ptno As String = "") As DataTable
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim _dbConn As New OleDbConnection
        Dim selectCommand As New OleDbCommand
        Dim aSettings As New AppSettings
        Try
            _dbConn.ConnectionString = aSettings.GetConnectionString
            _dbConn.Open()
            selectCommand.Connection = _dbConn
            strSQL = " SELECT TB_SLNO,  "
            strSQL += "       TBC_RESCH_TBSLNO,  "
            strSQL += "       PT_NO,  "
            strSQL += "       ptName,  "
            strSQL += "       ptSex,  "
            strSQL += "       ptAge,  "
            strSQL += "       SR_CODE,  "
            strSQL += "       SRC_DESC,   "
            strSQL += "       DO_CODE,  "
            strSQL += "       doc_name , tb_cancel from (   "
            strSQL += " SELECT TB_SLNO, "
            strSQL += "       TBC_RESCH_TBSLNO, "
            strSQL += "       theatbook.PT_NO, "
            strSQL += "       INITCAP ( "
            ' Adds a trailing period to the salutation alias only when it has none. Example: alias
            ' "Mr" and name "JOHN" give "Mr.JOHN", which INITCAP turns into "Mr.John".
            strSQL += "          DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) "
            strSQL += "          || Ptc_ptname) "
            strSQL += "          ptName, "
            strSQL += "       DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female', 'T','Transgender','O','Other','') ptSex, "
            ' Keeps only the nonzero age parts. For example, 5 years, 0 months and 3 days give "5Y
            ' 3D ".
            strSQL += "          DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            strSQL += "       || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
            strSQL += "       || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
            strSQL += "          AS ptAge, "
            strSQL += "       theatbook.SR_CODE, "
            strSQL += "       INITCAP(SRC_DESC) SRC_DESC,  "
            strSQL += "       THEATBOOK.DO_CODE, "
            strSQL += "       'Dr.'||INITCAP(doc_name) doc_name, "
            ' A null status counts as 'N', and the outer WHERE keeps only rows whose value is 'N'.
            strSQL += "        nvl(FN_GetLastTheatBookStatus(theatbook.TB_SLNO),'N') tb_cancel "
            strSQL += "  FROM theatbook, patient, salutation,surmast,doctor "
            strSQL += " WHERE     theatbook.PT_NO = patient.PT_NO "
            strSQL += "       AND patient.sa_code = salutation.sa_code "
            strSQL += "       AND theatbook.SR_CODE = surmast.SR_CODE "
            strSQL += "       AND THEATBOOK.DO_CODE=doctor.DO_CODE "
            strSQL += "       AND TBC_RESCH_TBSLNO is null "
            strSQL += "       AND TBC_MHCODE = ? "
            ' This parameter is added right after its placeholder because OLE DB binds by position
            ' and not by name.
            selectCommand.Parameters.AddWithValue("@hoCode", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strSQL += "       AND TBC_RESCHEDULE = 'Y' "
            ' The optional patient placeholder always follows the hospital-code placeholder. The
            ' date range below uses literals, so it adds no parameters.
            If Not String.IsNullOrEmpty(_ptno) Then
                strSQL += "       AND theatbook.PT_NO = ? "
                selectCommand.Parameters.AddWithValue("@ptno", _ptno)
            End If
            ' Dates are sent as dd/MM/yyyy text, so any time part of the inputs is dropped. A
            ' SurBkFrom of 3 March 14:00 still starts at 03/03 00:00:00.
            strSQL += "       AND TBD_DATE BETWEEN to_date('" & Format(SurBkFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(SurBkTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

            strSQL += "  order by TBD_DATE)a "
            strSQL += "  where tb_cancel='N'  "
            selectCommand.CommandText = strSQL
            ' The reader is disposed before the connection is closed.
            Using dr As OleDbDataReader = selectCommand.ExecuteReader
                dt.Load(dr)
            End Using

            _dbConn.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success path and the failure path, so the connection is released
            ' even when the method returns Nothing.
            selectCommand.Dispose()
            _dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A hierarchical query. It starts at booking TbSlno and repeatedly adds the bookings whose
    ''' TBC_RESCH_TBSLNO points to the previous row's TB_SLNO. LEVEL gives the depth: the root is 1,
    ''' its reschedule is 2, and so on. The hospital code is checked only in START WITH, not on the
    ''' linked rows.
    ''' </summary>
    Public Function GetReSchDetl(ByVal TbSlno As String) As DataTable
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim _dbConn As New OleDbConnection
        Dim selectCommand As New OleDbCommand
        Dim aSettings As New AppSettings
        Try
            _dbConn.ConnectionString = aSettings.GetConnectionString
            _dbConn.Open()
            selectCommand.Connection = _dbConn
            strSQL = "    SELECT LEVEL, "
            strSQL += "           pt_no, "
            strSQL += "           TB_SLNO, "
            strSQL += "           TBC_RESCH_TBSLNO, "
            strSQL += "           TBD_DATE, "
            strSQL += "           tbd_enddate, "
            strSQL += "           BKD_DATE, "
            strSQL += "           theatbook.TH_REMARK, "
            strSQL += "           TBC_CANREMARKS "
            strSQL += "      FROM theatbook "
            strSQL += "START WITH TB_SLNO = ? AND TBC_MHCODE = ? "
            ' Bound in placeholder order: TbSlno first, then hoCode. A Nothing TbSlno is sent as
            ' an empty string.
            selectCommand.Parameters.AddWithValue("@tbSlno", If(TbSlno, String.Empty))
            selectCommand.Parameters.AddWithValue("@hoCode", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strSQL += "CONNECT BY PRIOR TB_SLNO = TBC_RESCH_TBSLNO "

            selectCommand.CommandText = strSQL
            Using dr As OleDbDataReader = selectCommand.ExecuteReader
                dt.Load(dr)
            End Using

            _dbConn.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selectCommand.Dispose()
            _dbConn.Dispose()
        End Try
    End Function

End Class
