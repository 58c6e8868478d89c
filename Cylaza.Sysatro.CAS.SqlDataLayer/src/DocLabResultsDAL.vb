' Reads and saves a doctor's favourite lab procedures in the DRLABRESULT table over OleDb, each
' method opening its own connection from AppSettings and disposing it in Finally.
' GetProcedureforDocFavourite outer-joins the procedure view to DRLABRESULT to flag each lab
' procedure, SaveFavourite rewrites rows inside one transaction, and GetDoctorFavourite returns
' the doctor's raw rows. All SQL uses positional ? placeholders filled by AddParameter, so
' parameters must be added in the same order as their placeholders appear in the text. The first
' two methods read session values from the current HttpContext, and every error path logs the
' request URL, so they need a live web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Public Class DocLabResultsDAL
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Lists active lab procedures for the doctor with a Y/N Favourite flag, optionally narrowed by
    ''' the words in ProCode, and only favourites when bFavourites is True; on any exception it logs
    ''' and returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetProcedureforDocFavourite(ByVal DocCode As String, Optional ByVal ProCode As String = "", Optional ByVal bFavourites As Boolean = True) As DataTable
        Dim myappsett As New AppSettings
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim table As New DataTable
        Dim sSql As String = ""
        Try
            Conn.ConnectionString = myappsett.GetConnectionString()
            Conn.Open()
            sClinicalUser = myappsett.GetClinicalUser()
            cmd.Connection = Conn

            sSql = "   Select ROW_NUMBER() over(order by VW_PRODESCRIPTION.PDC_DESC) SLNO,      "
            ' The outer join leaves DRLABRESULT.pd_code null when the doctor has no row for the
            ' procedure, so decode turns a match into 'Y' and a miss into 'N'.
            sSql += " decode(DRLABRESULT.pd_code,null,'N','Y') Favourite, "
            sSql += " VW_PRODESCRIPTION.pdc_desc,"
            sSql += " VW_PRODESCRIPTION.pd_Code,"
            sSql += " VW_PRODESCRIPTION.clinicalproccode,"
            sSql += " DRLABRESULT.DLN_ORDER "
            sSql += " From VW_PRODESCRIPTION, "
            sSql += " DRLABRESULT "
            sSql += " Where VW_PRODESCRIPTION.pd_code = DRLABRESULT.pd_code(+) And "
            sSql += " VW_PRODESCRIPTION.pdc_status = 'Y'"
            ' The doctor filter carries (+) so it stays part of the outer join; without it,
            ' procedures the doctor has not chosen would be dropped. Its parameter is added here
            ' because this is the first placeholder.
            sSql += " and DRLABRESULT.do_code(+)=? and"
            AddParameter(cmd, DocCode)
            sSql += " VW_PRODESCRIPTION.PDC_REQINBILLSCRN='Y' "
            sSql += " and VW_PRODESCRIPTION.CLINICALPROCCODE='LAB'"
            If ProCode <> "" Then
                ' Each word must appear in the description: "blood sugar" becomes two LIKE tests,
                ' '%BLOOD%' and '%SUGAR%', joined by AND. A double space yields an empty word,
                ' giving '%%', which matches any non-null description.
                Dim sWords() As String = ProCode.ToUpper.Split(" "c)
                sSql = sSql & "  and  ("
                For i As Integer = 0 To sWords.Length - 1
                    If i > 0 Then sSql += " and "
                    sSql += "upper(VW_PRODESCRIPTION.PDC_DESC) like ?"
                    AddParameter(cmd, "%" & sWords(i) & "%")
                Next
                sSql += ")"
            End If
            sSql += " AND PDC_REPTYPE IN ('N','X','I') "
            sSql = sSql + " AND VW_PRODESCRIPTION.MH_CODE=?"
            ' Added last to match the final placeholder; a missing session value becomes DBNull,
            ' and MH_CODE = NULL matches no rows, so the result is empty.
            AddParameter(cmd, System.Web.HttpContext.Current.Session("HOCODE"))
            If bFavourites Then
                ' Keeps only procedures the outer join matched to a DRLABRESULT row for this
                ' doctor.
                sSql += " AND decode(DRLABRESULT.pd_code,null,'N','Y')='Y'"
            End If
            sSql += " order by VW_PRODESCRIPTION.pdc_desc"
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                table.Load(dr)
            End Using
            Conn.Close()
            Return table
        Catch ex As Exception
            myappsett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each item, deletes any existing row for that doctor and procedure, then inserts a fresh
    ''' one only if Favourite is set, so unticked items are removed and ticked ones are replaced
    ''' with the new sort order. All statements share one transaction; on failure it rolls back,
    ''' logs and returns False, the Boolean default.
    ''' </summary>
    Public Function SaveFavourite(ByVal _ProcedureDtoList As List(Of DocLabResultsDto)) As Boolean
        Dim myappsett As New AppSettings
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim oTrans As OleDbTransaction = Nothing
        Try
            sClinicalUser = myappsett.GetClinicalUser()
            Conn.ConnectionString = myappsett.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            oTrans = Conn.BeginTransaction()
            cmd.Transaction = oTrans
            For Each item In _ProcedureDtoList
                Dim oItem As DocLabResultsDto = item
                sSql = "Delete from DRLABRESULT where DO_CODE="
                sSql = sSql & "? AND PD_CODE= ?"
                ' The command object is reused for every statement, so old parameters must be
                ' cleared or the placeholders would bind the wrong values.
                cmd.Parameters.Clear()
                AddParameter(cmd, item.DocCode)
                AddParameter(cmd, item.ProcCode)
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                If item.Favourite Then
                    sSql = " INSERT INTO DRLABRESULT "
                    sSql += "( DO_CODE,PD_CODE,MH_CODE,US_CODE,DLN_ORDER,DLD_EDDATE)"
                    sSql = sSql & " VALUES(?,?"
                    sSql = sSql + ",?,?, "
                    ' The edit date is taken from the database clock, not the web server.
                    sSql = sSql + "?,sysdate)"
                    cmd.Parameters.Clear()
                    AddParameter(cmd, item.DocCode)
                    AddParameter(cmd, item.ProcCode)
                    AddParameter(cmd, System.Web.HttpContext.Current.Session("HOCODE"))
                    AddParameter(cmd, System.Web.HttpContext.Current.Session("UserCode"))
                    AddParameter(cmd, oItem.SortOrder)
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End If
                oItem = Nothing
            Next
            oTrans.Commit()
            Conn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            myappsett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every DRLABRESULT column for the doctor's rows, or Nothing after logging if the
    ''' query fails.
    ''' </summary>
    Public Function GetDoctorFavourite(ByVal DocCode As String) As DataTable
        Dim myappsett As New AppSettings
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim table As New DataTable
        Dim sSql As String = ""
        Try
            Conn.ConnectionString = myappsett.GetConnectionString()
            Conn.Open()
            sClinicalUser = myappsett.GetClinicalUser()
            cmd.Connection = Conn
            sSql = "SELECT * from DRLABRESULT where DO_CODE =? "
            AddParameter(cmd, DocCode)
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                table.Load(dr)
            End Using
            Conn.Close()
            Return table
        Catch ex As Exception
            myappsett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds every value as a string, so a SortOrder of 3 is sent as "3". Nothing and empty strings
    ''' both convert to "" and are sent as DBNull.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim sValue As String = Convert.ToString(value)
        If sValue = "" Then
            cmd.Parameters.Add("?", OleDbType.VarWChar).Value = DBNull.Value
        Else
            cmd.Parameters.Add("?", OleDbType.VarWChar).Value = sValue
        End If
    End Sub
End Class
