' Reads indent records from an Oracle database over OleDb: one method lists indent headers for a
' store, the other lists the item lines of one indent. Both follow one pattern: open a new
' connection from the AppSettings connection string, bind values to positional "?" markers, and
' load the reader into a DataTable. On any error they log through AppSettings.SaveTextToFile and
' return Nothing, so callers must tell Nothing apart from an empty table. The INC_SLNO column
' returned by INTwiseSearch is the key that INTwiseSearch2 takes.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Core


Public Class IndentSearchDAL

    ''' <summary>
    ''' Returns the unmarked indent headers of store ST_CODE, joined to the outlet description and
    ''' ordered by date then indent number. If IN_NO is given, only that indent is returned.
    ''' </summary>
    Public Function INTwiseSearch(ByVal IN_NO As String, ByVal ST_CODE As String) As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand1 As New OleDbCommand()

        Dim _DataTable As New DataTable()
        Dim SQLstring As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand1.Connection = _OleDbConnection

            ' In VB a Nothing string compares equal to "", so a null IN_NO also takes this
            ' no-filter branch.
            If IN_NO = "" Then
                SQLstring = " SELECT  INDENTMAST.IND_DATE ,      "
                SQLstring = SQLstring & "            OUTLET.OUC_DESC ,          "
                SQLstring = SQLstring & "            INDENTMAST.INC_TYPE , "
                SQLstring = SQLstring & "            NVL(INDENTMAST.INC_MARK,'N') INC_MARK, "
                SQLstring = SQLstring & "            INDENTMAST.INC_CANCEL ,    "
                SQLstring = SQLstring & "            INDENTMAST.INC_SLNO ,       "
                SQLstring = SQLstring & "            INDENTMAST.IN_NO "
                SQLstring = SQLstring & "FROM      INDENTMAST,OUTLET "
                SQLstring = SQLstring & "WHERE "
                SQLstring = SQLstring & "            (OUTLET.OU_CODE = INDENTMAST.OU_CODE ) AND "
                SQLstring = SQLstring & "            NVL(INDENTMAST.INC_MARK,'N') = 'N' AND "
                SQLstring = SQLstring & "            INDENTMAST.ST_CODE = ? "
                SQLstring = SQLstring & "ORDER BY INDENTMAST.IND_DATE,INDENTMAST.IN_NO "
                ' OleDb binds parameters by position and ignores their names, so each AddWithValue
                ' must follow the order of the "?" markers. If() turns a Nothing store code into
                ' "".
                _OleDbCommand1.Parameters.AddWithValue("?", If(ST_CODE, ""))
            Else
                SQLstring = " SELECT  INDENTMAST.IND_DATE ,      "
                SQLstring = SQLstring & "            OUTLET.OUC_DESC ,          "
                SQLstring = SQLstring & "            INDENTMAST.INC_TYPE , "
                SQLstring = SQLstring & "            NVL(INDENTMAST.INC_MARK,'N') INC_MARK, "
                SQLstring = SQLstring & "            INDENTMAST.INC_CANCEL ,    "
                SQLstring = SQLstring & "            INDENTMAST.INC_SLNO ,       "
                SQLstring = SQLstring & "            INDENTMAST.IN_NO "
                SQLstring = SQLstring & "FROM      INDENTMAST,OUTLET "
                ' Only the stored column is trimmed, so a padded stored number matches, but IN_NO
                ' is compared exactly as given.
                SQLstring = SQLstring & "WHERE     ( trim(INDENTMAST.IN_NO) = ? ) and "
                SQLstring = SQLstring & "            (OUTLET.OU_CODE = INDENTMAST.OU_CODE ) AND "
                SQLstring = SQLstring & "            NVL(INDENTMAST.INC_MARK,'N') = 'N' AND "
                SQLstring = SQLstring & "            INDENTMAST.ST_CODE = ? "
                SQLstring = SQLstring & "ORDER BY INDENTMAST.IND_DATE,INDENTMAST.IN_NO "
                ' IN_NO is added before ST_CODE because its marker comes first in the WHERE
                ' clause.
                _OleDbCommand1.Parameters.AddWithValue("?", IN_NO)
                _OleDbCommand1.Parameters.AddWithValue("?", If(ST_CODE, ""))
            End If
            _OleDbCommand1.CommandText = SQLstring

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand1.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()

            Return _DataTable
        Catch ex As Exception
            ' Any failure, including an open or query error, is logged with the class name, method
            ' name and request URL, and the method returns Nothing rather than rethrowing.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on both the success and the error path, so the connection is released
            ' even when Close above was never reached.
            _OleDbCommand1.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the item lines of one indent, named by INC_SLNO, with description, quantity, rate,
    ''' order status and QU_NO, sorted by item description.
    ''' </summary>
    Public Function INTwiseSearch2(ByVal INC_SLNO As String) As DataTable
        Dim _AppSettings As New AppSettings

        Dim _OleDbConnection As New OleDbConnection()
        Dim _OleDbCommand1 As New OleDbCommand()

        Dim _DataTable As New DataTable()
        Dim SQLstring As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand1.Connection = _OleDbConnection

            SQLstring = " SELECT     INDENTDETL.INC_SLNO,MEDDESC.ITC_DESC,INDENTDETL.INN_QTY,INDENTDETL.INN_RATE, "
            ' Oracle treats '' as NULL, so DECODE shows 'Pending' for lines with no purchase order
            ' number and the PO_NO value otherwise, under the column alias po.
            SQLstring = SQLstring & "            decode(INDENTDETL.PO_NO, '', 'Pending', po_no) po,INDENTDETL.QU_NO  "
            SQLstring = SQLstring & "FROM       INDENTDETL ,MEDDESC "
            SQLstring = SQLstring & "WHERE      INDENTDETL.INC_SLNO = ? AND  "
            SQLstring = SQLstring & "           INDENTDETL.IT_CODE = MEDDESC.IT_CODE  "
            SQLstring = SQLstring & "ORDER BY MEDDESC.ITC_DESC "
            _OleDbCommand1.Parameters.AddWithValue("?", If(INC_SLNO, ""))

            _OleDbCommand1.CommandText = SQLstring

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand1.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()

            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand1.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
End Class
