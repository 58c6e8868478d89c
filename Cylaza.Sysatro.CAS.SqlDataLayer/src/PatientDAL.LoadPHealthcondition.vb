' Loads a patient's pregnancy and lactation health-condition rows for the clinic code held in the
' session and returns them as a DataTable. It opens an OLE DB connection from app settings, runs a
' parameterised query and fills the table from a reader. Any exception is logged to a text file
' and Nothing is returned. The command and connection are disposed on every path.
Imports Cylaza.Sysatro.CAS.DataEntities
Imports Cylaza.Sysatro.CAS.CoreFX
Imports System.Data.OracleClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Xml.Schema
Imports System.Data.OleDb


Partial Public Class PatientDAL

    ''' <summary>
    ''' Used to load pregnant/lactating at the time of going to AM
    ''' </summary>
    Public Function LoadPHealthcondition(ByVal pt_no As String) As DataTable
        Dim appSettings As New AppSettings
        Dim ocnDB As New OleDbConnection
        Dim cndDB As New OleDbCommand
        Dim dattab As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            ocnDB.ConnectionString = appSettings.GetConnectionString()
            ocnDB.Open()
            ' NVL turns missing pregnant, lactating and alert flags into 'N', and a missing edit
            ' date into the entry date.
            sSql = "    SELECT PT_NO,VSC_SLNO,TO_CHAR(PatientHealthCondition.PHD_ENTDATE,'dd/mm/yyyy') PHD_ENTDATE,TO_CHAR(NVL(PatientHealthCondition.PTD_EDTDATE,PHD_ENTDATE),'dd/mm/yyyy hh:mi:ss AM') PTD_EDTDATE,NVL(PHC_PREGNANT,'N')PHC_PREGNANT, PHN_GESTATIONALAGEINWEEKS, NVL(PHC_LACTATING,'N')PHC_LACTATING, NVL(PHC_ALERTDISPLAYED,'N') PHC_ALERTDISPLAYED "
            sSql = sSql & "  FROM PatientHealthCondition "
            ' OLE DB binds "?" markers by position, so parameters must be added in this order:
            ' pt_no, then MH_CODE.
            sSql = sSql & " where pt_no = ? " & " and MH_CODE = ? "
            cndDB.Connection = ocnDB
            cndDB.CommandText = sSql
            ' With no HoCode in session, DBNull is bound; "MH_CODE = NULL" matches no row, so an
            ' empty table is returned.
            Dim hoCode As Object = HttpContext.Current.Session("HoCode")
            cndDB.Parameters.AddWithValue("pt_no", If(pt_no Is Nothing, CObj(DBNull.Value), pt_no))
            cndDB.Parameters.AddWithValue("MH_CODE", If(hoCode Is Nothing, CObj(DBNull.Value), CStr(hoCode)))
            Using DrAp As OleDbDataReader = cndDB.ExecuteReader()
                dattab.Load(DrAp)
            End Using
            ocnDB.Close()
            Return dattab
        Catch ex As Exception
            appSettings.SaveTextToFile("VisitDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' On failure callers get Nothing rather than an empty table, so they must check for
            ' it.
            Return Nothing
        Finally
            cndDB.Dispose()
            ocnDB.Dispose()
        End Try
    End Function


End Class
