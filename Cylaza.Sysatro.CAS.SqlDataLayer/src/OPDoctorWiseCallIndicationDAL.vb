' Builds day-by-day grids for an on-call doctor calendar from Oracle. FillDate returns one row per
' day from fromdate to todate inclusive, with blank docname and docode columns. loaddata returns
' the same days filled with the doctor's name, code and cancel flag taken from doctoroncall joined
' to DOCTOR. Each method opens and disposes its own connection built from AppSettings. On any
' exception it logs through SaveTextToFile and returns Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Public Class OPDoctorWiseCallIndicationDAL
    Dim _appSetting As New AppSettings
    Private _sqlCon As New System.Data.OleDb.OleDbConnection
    Private _oleDbCommand As New System.Data.OleDb.OleDbCommand
    Private _genFunction As New ClassDbFunctions

    Private _oleDbTrans As OleDbTransaction

    Dim Mode As String
    ''' <summary>
    ''' Makes the day rows with Oracle's CONNECT BY LEVEL on dual, where the level limit is the day
    ''' difference plus one. For example, fromdate on the 1st and todate on the 3rd gives 3 - 1 + 1
    ''' = 3 levels, so the rows are the 1st, 2nd and 3rd, each as dd/mm/yyyy text.
    ''' </summary>
    Function FillDate(ByVal fromdate As Date, ByVal todate As Date) As DataTable
        Dim [aS] As New AppSettings
        Dim sqlCmd As OleDbCommand = New OleDbCommand
        Dim sqlCon As OleDbConnection = New OleDbConnection
        Dim strsql As String = ""
        Dim dt As New DataTable
        Try
            sqlCon.ConnectionString = [aS].GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            ' Both dates are formatted with the invariant culture so that the literal always fits
            ' the 'dd/MM/yyyy' mask of to_date. The empty docname and docode columns give the grid
            ' the same column names that loaddata returns. Oracle treats '' as NULL.
            strsql = " select  to_char(to_date('" + fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') + level - 1,'dd/mm/yyyy')  lbldate,''docname,''docode "
            strsql += "  from dual "
            strsql += "connect by level <= to_date('" + todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') - to_date('" + fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') + 1 "
            sqlCmd.CommandText = strsql
            ' The Using block disposes the reader before the Finally block disposes the command
            ' and the connection.
            Using sqlRead As OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(sqlRead)
            End Using
            Return dt

        Catch ex As Exception
            ' The log line reads the current request's raw URL, so this handler expects to run
            ' inside an ASP.NET request.
            [aS].SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Each output column is a scalar subquery tied to the day row, so a day needs at most one
    ''' doctoroncall row. With two or more rows, Oracle raises an error and the method returns
    ''' Nothing. A day with no row gets NULL for docname and docode.
    ''' </summary>
    Function loaddata(ByVal fromdate As Date, ByVal todate As Date) As DataTable
        Dim [aS] As New AppSettings
        Dim sqlCmd As OleDbCommand = New OleDbCommand
        Dim sqlCon As OleDbConnection = New OleDbConnection

        Dim strsql As String = ""

        Dim dt As New DataTable
        Try
            sqlCon.ConnectionString = [aS].GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            ' The day goes back out as dd/MM/yyyy text, the same format FillDate produces, so rows
            ' from the two methods line up.
            strsql = " SELECT to_char(A.LBLDATE,'dd/MM/yyyy') LBLDATE, "
            strsql += "(select  (DOCTOR.DOC_NAME )  from doctoroncall,DOCTOR where DOCTORONCALL.DO_CODE = DOCTOR.DO_CODE  "
            ' trunc removes the time part of DOD_DATE, so an on-call entry at any hour matches its
            ' calendar day.
            strsql += "AND trunc(DOCTORONCALL.DOD_DATE)=A.LBLDATE  "
            strsql += "  ) docname,"
            strsql += " (select  DOCTORONCALL.DO_CODE   from doctoroncall,DOCTOR where DOCTORONCALL.DO_CODE = DOCTOR.DO_CODE  "
            strsql += "AND trunc(DOCTORONCALL.DOD_DATE)=A.LBLDATE  "
            strsql += "  )docode,"
            ' The inner NVL turns a stored NULL cancel flag into 'N'. The outer nvl covers days
            ' with no on-call row at all, so DOC_CANCEL is never NULL.
            strsql += "     nvl(  (SELECT  NVL (DOCTORONCALL.DOC_CANCEL, 'N') "
            strsql += "                  DOC_CANCEL "
            strsql += "          FROM doctoroncall, DOCTOR "
            strsql += "         WHERE DOCTORONCALL.DO_CODE = DOCTOR.DO_CODE "
            strsql += "               AND TRUNC (DOCTORONCALL.DOD_DATE) = A.LBLDATE),'N') "
            strsql += "        DOC_CANCEL "
            strsql += " FROM ( "
            strsql += "SELECT   to_date('" + fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') + LEVEL - 1 LBLDATE "
            strsql += " FROM DUAL  "
            strsql += "CONNECT BY LEVEL <= to_date('" + todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') -  "
            strsql += "to_date('" + fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') + 1    "
            ' The ascending sort is applied inside the inline view of generated days. The outer
            ' select adds no sort of its own.
            strsql += "ORDER BY LBLDATE ASC ) A  "
            sqlCmd.CommandText = strsql
            Using sqlRead As OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(sqlRead)
            End Using



            Return dt

        Catch ex As Exception
            [aS].SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

End Class
