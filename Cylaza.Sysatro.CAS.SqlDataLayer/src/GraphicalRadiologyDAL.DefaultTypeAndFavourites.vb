' Reads and writes radiology settings through OleDb for the current web session, taking the
' hospital code and user code from session state. The three methods share no state between calls;
' each opens its own connection from the AppSettings connection string and disposes it in Finally.
' Each method logs any exception to a file and returns a fallback instead of rethrowing: Nothing,
' False or an empty string. OleDb placeholders are positional, so parameters must be added in the
' same order as the question marks.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Web.UI
Imports System.Data.OracleClient

Partial Public Class GraphicalRadiologyDAL

    ''' <summary>
    ''' Returns the first non-null RadiologyDefault_Code for the doctor code and the session's
    ''' HoCode. Nothing is returned if there are no rows, if every value is null, or if an error
    ''' occurs.
    ''' </summary>
    Public Function GetDefaultRadiologyType(ByVal docode As String) As String
        Dim Appset As New AppSettings
        Dim sqlAddCmd As OleDbCommand
        Dim sqlAddConn As OleDbConnection = New OleDbConnection
        sqlAddCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""

        Try

            sClinicalUser = Appset.GetClinicalUser
            sqlAddConn.ConnectionString = Appset.GetConnectionString()
            sqlAddConn.Open()
            sqlAddCmd.Connection = sqlAddConn
            ' The value from GetClinicalUser is put directly in front of the table name, so it has
            ' to carry any separator the name needs.
            sSQL = " select RadiologyDefault_Code from " & sClinicalUser & "PHARMACYSETTINGS where do_code=? and PHC_MHCODE=?"
            sqlAddCmd.CommandText = sSQL
            sqlAddCmd.Parameters.AddWithValue("?", docode & "")
            ' Appending an empty string turns a missing session value into an empty string instead
            ' of Nothing.
            sqlAddCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            Using dtrLabSam As OleDb.OleDbDataReader = sqlAddCmd.ExecuteReader
                While dtrLabSam.Read
                    If Not dtrLabSam.IsDBNull(0) Then
                        ' Returning from inside the Using still closes the reader and runs
                        ' Finally, which disposes the command and the connection.
                        Return dtrLabSam.GetString(0)
                    End If
                End While
            End Using
            sqlAddConn.Close()
            ' Exit Function in a String function returns Nothing, the same result as an error.
            Exit Function
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlAddCmd.Dispose()
            sqlAddConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Mode "0" inserts a favourite row stamped with the session hospital and user codes. Any other
    ''' value, including Nothing, deletes instead. Returns True if the statement runs, even when the
    ''' delete matches no rows.
    ''' </summary>
    Public Function AddRemoveFavourites(ByVal PoCode As String, ByVal DoCode As String, ByVal Mode As String) As Boolean
        Dim Appset As New AppSettings
        Dim sqlAddCmd As OleDbCommand
        Dim sqlAddConn As OleDbConnection = New OleDbConnection
        sqlAddCmd = New OleDbCommand
        Dim dto As New DoctorDto
        Dim dal As New DoctorDAL
        Dim objClinicalcrt As New Criteria
        Dim SQRY As String = ""
        Dim stable As String = ""
        Try
            sqlAddConn.ConnectionString = Appset.GetConnectionString()
            sqlAddConn.Open()
            sqlAddCmd.Connection = sqlAddConn
            If Mode = "0" Then
                SQRY = " Insert into DRproorgans(PO_CODE, DO_CODE, DPC_MHCODE,US_CODE,dpd_edtdate) "
                SQRY += "values(?,"
                SQRY += "?,"
                ' sysdate is the database server's time, not the web server's.
                SQRY += "?,?,sysdate)"
                sqlAddCmd.Parameters.AddWithValue("?", PoCode & "")
                sqlAddCmd.Parameters.AddWithValue("?", DoCode & "")
                sqlAddCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
                sqlAddCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("usercode") & "")
            Else
                ' The delete matches only on DO_CODE and PO_CODE, so it removes that pair for
                ' every hospital and user code.
                SQRY = " delete from DRproorgans where "
                SQRY += " DO_CODE=?"
                SQRY += "  and PO_CODE=?"
                ' DoCode goes first here because DO_CODE comes before PO_CODE in this statement,
                ' unlike the insert.
                sqlAddCmd.Parameters.AddWithValue("?", DoCode & "")
                sqlAddCmd.Parameters.AddWithValue("?", PoCode & "")
            End If
            sqlAddCmd.CommandText = SQRY
            sqlAddCmd.ExecuteNonQuery()
            sqlAddConn.Close()

            Return True
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlAddCmd.Dispose()
            sqlAddConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the image name for a radiology type code. A match in the exam detail table, which
    ''' needs PRC_STATUS 'Y', is returned as is. A match only in the image position table, with no
    ''' status check, gets a "Y|" prefix; for example, an image name "abc" found only there gives
    ''' "Y|abc". No match, or an error, gives "".
    ''' </summary>
    Public Function CheckdataExist(ByVal PrcCode As String) As String
        Dim Appset As New AppSettings
        Dim sqlAddCmd As OleDbCommand
        Dim sqlAddConn As OleDbConnection = New OleDbConnection
        sqlAddCmd = New OleDbCommand
        Dim SQRY As String = ""
        Dim stable As String = ""
        Dim retstring As String = ""
        Dim dt As New DataTable
        Try
            sqlAddConn.ConnectionString = Appset.GetConnectionString()
            sqlAddConn.Open()
            sqlAddCmd.Connection = sqlAddConn
            SQRY = "SELECT PRC_IMAGENAME FROM PATPROCDREQEXAMDETL,PRORADIOLOGYTYPE WHERE PATPROCDREQEXAMDETL.PRC_CODE=PRORADIOLOGYTYPE.PRC_CODE "
            SQRY = SQRY & " AND PRORADIOLOGYTYPE.PRC_STATUS='Y' AND PRORADIOLOGYTYPE.PRC_CODE=?"
            sqlAddCmd.CommandText = SQRY
            sqlAddCmd.Parameters.AddWithValue("?", PrcCode & "")
            Using dtr As OleDb.OleDbDataReader = sqlAddCmd.ExecuteReader
                dt.Load(dtr)
            End Using
            If dt.Rows.Count > 0 Then
                ' Only the first row is used, and a null image name becomes "".
                retstring = dt.Rows(0).Item("PRC_IMAGENAME") & ""
            Else
                ' Reset clears both the rows and the column schema, so the second Load starts from
                ' an empty table.
                dt.Reset()
                SQRY = "SELECT PRC_IMAGENAME FROM PROEXAMMASTIMGPOS,PRORADIOLOGYTYPE WHERE PROEXAMMASTIMGPOS.PRC_CODE=PRORADIOLOGYTYPE.PRC_CODE "
                SQRY = SQRY & " AND PRORADIOLOGYTYPE.PRC_CODE=?"
                sqlAddCmd.CommandText = SQRY
                ' Clearing is required because the command is reused. Keeping the old parameter
                ' would send two values for one placeholder.
                sqlAddCmd.Parameters.Clear()
                sqlAddCmd.Parameters.AddWithValue("?", PrcCode & "")
                Using dtr As OleDb.OleDbDataReader = sqlAddCmd.ExecuteReader
                    dt.Load(dtr)
                End Using
                If dt.Rows.Count > 0 Then
                    retstring = "Y|" & dt.Rows(0).Item("PRC_IMAGENAME") & ""
                End If

            End If
            sqlAddConn.Close()
            Return retstring
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            sqlAddCmd.Dispose()
            sqlAddConn.Dispose()
        End Try
    End Function

End Class
