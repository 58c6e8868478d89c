' Fetches the MLC entry rows for one serial number as a DataTable, joining each entry to its
' patient, salutation and doctor, and to its recording user where one exists. Each call opens and
' disposes its own OleDb connection, built from the AppSettings connection string. Errors are
' logged and returned as Nothing.
Imports Cylaza.Sysatro.CAS.CoreObjects
Imports System.Data.OleDb
Imports System.Data.OracleClient

Imports Cylaza.Sysatro.CAS.DataLayerInterface
Imports Cylaza.Sysatro.CAS.CoreObjects.Registration
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Nothing means an error occurred, while an empty table means no entry matched.
    ''' </summary>
    Public Function MLCDetails(ByVal _Filter As String) As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""

        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim dt As New DataTable
        Try

            myConnection.ConnectionString = objSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection

            ' MLD_ARRIVAL comes back as formatted text on a 12-hour clock, so it sorts only as a
            ' string in any later processing.
            strsql = "Select ML_SLNO, MLCENTRY.PT_NO,  MLC_PLACE,MLC_BROUGHT, MLCENTRY.DO_CODE,DOC_NAME, ML_CODE, MLC_MHCODE,to_char(MLD_ARRIVAL,'dd/mm/yyyy HH:MI:SS AM') MLD_ARRIVAL ,"
            strsql &= "   SALUTATION.SAC_ALIAS,initcap(PTC_PTNAME) PTC_PTNAME,MLCENTRY.US_CODE,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME ,(SELECT MLC_DESC FROM MLCTYPE where ml_code =  MLCENTRY.ML_CODE )MLC_DESC "
            strsql &= "   FROM MLCENTRY,users,SALUTATION,PATIENT,DOCTOR "
            strsql &= "    WHERE  PATIENT.PT_NO = MLCENTRY.PT_NO    "
            strsql &= "    AND  PATIENT.sa_code = salutation.sa_code   AND MLCENTRY.do_code = Doctor.do_code  "
            ' The (+) outer join keeps entries that have no matching user; their USERNAME is then
            ' null.
            strsql &= "   AND MLCENTRY.US_CODE=USERS.US_CODE(+)  "
            strsql = strsql & "  AND  ( MLCENTRY.ML_SLNO = ? )    "
            strsql &= "    ORDER BY MLCENTRY.MLD_ARRIVAL desc   "

            myCommand.CommandText = strsql
            ' OleDb binds parameters by position, so the "?" name is ignored.
            myCommand.Parameters.AddWithValue("?", If(_Filter, String.Empty))


            Using dr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This runs after either Return, so both paths release the connection.
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function
End Class
