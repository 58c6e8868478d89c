' Reads inpatient death register entries that have no matching DEATHICDS row yet, optionally
' narrowed by a code, and returns them as a DataTable. It does this with one Oracle-syntax query
' over an OleDb connection. On any exception it writes a log entry and returns Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Public Class MRDPendingDeathICDDAL

    ''' <summary>
    ''' An empty or Nothing _mhCode skips the DRC_MHCODE filter, so every qualifying death is
    ''' returned.
    ''' </summary>
    Public Function GetpendingDeathList(Optional ByVal _mhCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim strConditions As String = ""
        Dim oleDbCOn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim oDt As New DataTable
        Try
            oleDbCOn.ConnectionString = objAppSettings.GetConnectionString
            oleDbCOn.Open()
            oleDbCmd.Connection = oleDbCOn
            strSQL = " SELECT DEATHREGMAST.DR_SLNO,    "
            strSQL += "         DEATHREGMAST.PT_NO,    "
            strSQL += "         DEATHREGMAST.IP_NO,    "
            strSQL += "         DEATHREGMAST.SA_CODE,    "
            ' Adds a period after the salutation alias only when the alias has none, so Mr becomes
            ' Mr. before the patient name.
            strSQL += "        INITCAP(decode(instr(SAC_ALIAS,'.'),0,sac_alias||'.',sac_alias)||Ptc_ptname ) ptName,    "
            ' The age text joins the year, month and day parts and drops any part that is zero or
            ' null, so 2 years, 0 months and 5 days gives "2Y 5D ".
            strSQL += "          decode(DEATHREGMAST.DRC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') ptSex," + _
              "   DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            strSQL += " || DECODE (NVL (PTN_MONTHAGE, 0), 0, '',PTN_MONTHAGE || 'M ') "
            strSQL += " || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') as ptAge, "

            strSQL += "         INITCAP(DOCTOR.DOC_NAME) DOC_NAME, "
            strSQL += "         INITCAP(DECDoc.DOC_NAME) DecDOC_NAME, "
            strSQL += "         DEATHREGMAST.DRD_DEATH , "
            strSQL += "            DEATHREGMAST.DRD_DATE, "
            strSQL += "            DEATHREGMAST.IPOP, "
            strSQL += "            DEATHREGMAST.drc_addocode, "
            strSQL += "            DEATHREGMAST.drd_admn "
            strSQL += "    FROM DEATHREGMAST,SALUTATION,DOCTOR,DOCTOR DECDoc "
            strSQL += "    where DEATHREGMAST.IPOP = 'I'  "
            strSQL += "            and SALUTATION.SA_CODE(+)= DEATHREGMAST.SA_CODE "
            strSQL += "            AND DEATHREGMAST.DRD_DATE  <= sysdate "
            ' The admitting doctor join is an inner join, so rows without a matching doctor are
            ' dropped, while the declaring doctor join keeps them.
            strSQL += " AND DEATHREGMAST.drc_addocode=doctor.do_code "
            strSQL += " AND DEATHREGMAST.DRC_DECDOCODE=DECDoc.do_code(+) "

            If Not String.IsNullOrEmpty(_mhCode) Then
                ' OleDb parameters bind by position, so any new ? placeholder must be added in the
                ' same order as its parameter.
                strSQL += "          And DRC_MHCODE=? "
                oleDbCmd.Parameters.AddWithValue("?", _mhCode)
            End If
            ' Leaves out every entry that already has an ICD record.
            strSQL += "            and   DR_SLNO not in (SELECT DR_SLNO FROM DEATHICDS WHERE DEATHICDS.DR_SLNO = DEATHREGMAST.DR_SLNO) "
            strSQL += "ORDER BY DEATHREGMAST.DRD_DATE ,DEATHREGMAST.PTC_PTNAME "
            oleDbCmd.CommandText = strSQL
            Using dr As OleDbDataReader = oleDbCmd.ExecuteReader()
                oDt.Load(dr)
            End Using
            oleDbCOn.Close()
            Return oDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing instead of an exception and must check for it.
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCOn.Dispose()
        End Try
    End Function


End Class
