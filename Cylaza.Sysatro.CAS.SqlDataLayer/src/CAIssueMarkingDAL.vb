' Reads and marks medicine issue records over OleDb. GetIssuedMarkPending lists an outlet's
' unmarked, uncancelled master issues that still have unmarked detail lines. GetIssuedMarkDetls
' lists the unmarked lines of one issue serial. SaveIssueMarking flags the chosen serials' master
' and detail rows as 'Y' and then runs PHAM_PROCESSDATE for the outlet, all in one transaction.
' Each call opens its own connection from AppSettings.GetConnectionString and disposes it in
' Finally; the read methods log failures and return Nothing, while the save logs, rolls back and
' rethrows.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase

''' <summary>
''' Holds no fields, so calls share no state beyond what the database keeps.
''' </summary>
Public Class CAIssueMarkingDAL


  ''' <summary>
  ''' GetIssuedMarkPending() 
  ''' To get the pending issue details
  ''' </summary>
  ''' <returns>DataTable</returns>
  ''' <remarks></remarks>
  Public Function GetIssuedMarkPending(ByVal _OutletCode As String) As DataTable
    Dim _dtblIssueDetails As New DataTable
    Dim objIbsDb As AppSettings
    Dim oleDbCmndObj As OleDbCommand
    Dim oleDbcnnnObj As OleDbConnection
    Dim sqlquery As String = ""
    ' This table, not _dtblIssueDetails, is the one filled and returned.
    Dim _dtblIssue As New DataTable

    objIbsDb = New AppSettings
    oleDbcnnnObj = New OleDbConnection
    oleDbCmndObj = New OleDbCommand
    Try
      oleDbcnnnObj.ConnectionString = objIbsDb.GetConnectionString
      oleDbcnnnObj.Open()

      oleDbCmndObj.Connection = oleDbcnnnObj

      ' A master row qualifies when its mark is exactly 'N', a null cancel flag counts as 'N', and
      ' the subquery finds at least one detail line with the same serial that is unmarked and
      ' uncancelled for the same outlet.
      sqlquery = " SELECT SISMEDMAST.SIC_SLNO,    "
      sqlquery += "         SISMEDMAST.SI_NO,    "
      sqlquery += "         SISMEDMAST.SID_DATE,    "
      sqlquery += "         SISMEDMAST.SIC_ISSUEDBY,    "
      sqlquery += "         SISMEDMAST.SIC_RECVDBY,    "
      sqlquery += "         SISMEDMAST.SIC_MARK,    "
      sqlquery += "         SISMEDMAST.OU_CODE             "
      sqlquery += "    FROM SISMEDMAST    "
      sqlquery += "WHERE SISMEDMAST.SIC_MARK = 'N'  and nvl(SISMEDMAST.sic_cancel,'N') = 'N' "
      sqlquery += "AND         SISMEDMAST.OU_CODE = ? "
      sqlquery += "and sismedmast.sic_slno in(select sic_slno from sismeddetl where "
      sqlquery += "nvl(sic_cancel,'N') = 'N' and SIC_MARK = 'N' and  "
      sqlquery += "OU_CODE = ? )  "
      sqlquery += "ORDER BY SISMEDMAST.SI_NO,SISMEDMAST.SID_DATE  "

      oleDbCmndObj.CommandText = sqlquery
      ' OleDb binds "?" markers by position, so the outlet code is added twice: first for the
      ' outer OU_CODE, then for the subquery's. Dropping either leaves a marker unbound. A Nothing
      ' outlet code is sent as an empty string.
      oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(_OutletCode, String.Empty)
      oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(_OutletCode, String.Empty)
      ' The Using block closes the reader after Load has consumed it, before Finally disposes the
      ' connection.
      Using _OleDbDataReader As OleDbDataReader = oleDbCmndObj.ExecuteReader
        _dtblIssue.Load(_OleDbDataReader)
      End Using
      Return _dtblIssue
    Catch ex As Exception
      ' The log text reads Current.Request.RawUrl, so this code expects to run inside a web
      ' request.
      objIbsDb.SaveTextToFile("Method : " & _
         System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
         " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
         " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase. _
         GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' Callers must tell Nothing (a failure) apart from an empty table (no pending issues).
      Return Nothing
    Finally
      oleDbCmndObj.Dispose()
      oleDbcnnnObj.Dispose()
    End Try
  End Function

  ''' <summary>
   ''' GetIssuedMarkDetls
   ''' </summary>
   ''' <param name="_MasterSlno"></param>
   ''' <returns>Datatble</returns>
   ''' <remarks></remarks>
  Public Function GetIssuedMarkDetls(ByVal _MasterSlno As String) As DataTable

    Dim _dtblIssmrkDetails As New DataTable
    Dim objIbsDb As AppSettings
    Dim oleDbCmndObj As OleDbCommand
    Dim oleDbcnnnObj As OleDbConnection
    Dim sqlquery As String = ""
    Dim _dtblIssue As New DataTable
    objIbsDb = New AppSettings
    oleDbcnnnObj = New OleDbConnection
    oleDbCmndObj = New OleDbCommand
    Try
      oleDbcnnnObj.ConnectionString = objIbsDb.GetConnectionString
      oleDbcnnnObj.Open()

      oleDbCmndObj.Connection = oleDbcnnnObj

      ' The inner joins drop any detail line whose item has no MEDDESC row or whose description
      ' has no MEDCATEGORY row. Here a null mark counts as unmarked, and cancelled lines are not
      ' filtered out.
      sqlquery = "  SELECT SISMEDDETL.SIC_SLNO,    "
      sqlquery += "         SISMEDDETL.IT_CODE,    "
      sqlquery += "         MEDDESC.ITC_DESC,    "
      sqlquery += "         MEDCATEGORY.MCC_ALIAS,    "
      sqlquery += "         SISMEDDETL.ITC_BATCHNO,    "
      sqlquery += "         SISMEDDETL.ITD_EXPDATE,    "
      sqlquery += "         SISMEDDETL.SIN_QTY,    "
      sqlquery += "         SISMEDDETL.ITN_MRP , "
      sqlquery += "            SISMEDDETL.SIC_MARK,  "
      sqlquery += "            SISMEDDETL.itc_doctype, "
      sqlquery += "            SISMEDDETL.itc_docno, "
      sqlquery += "            SISMEDDETL.it_code, "
      sqlquery += "            SISMEDDETL.itc_slno "
      sqlquery += "    FROM SISMEDDETL,    "
      sqlquery += "         MEDDESC,    "
      sqlquery += "         MEDCATEGORY   "
      sqlquery += "   WHERE ( MEDDESC.IT_CODE = SISMEDDETL.IT_CODE ) and   "
      sqlquery += "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE )  and  "
      sqlquery += "              SISMEDDETL.SIC_SLNO = ?  and "
      sqlquery += "           nvl(sismeddetl.sic_mark,'N') = 'N' "
      sqlquery += "order by MEDDESC.ITC_DESC "

      oleDbCmndObj.CommandText = sqlquery
      oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(_MasterSlno, String.Empty)
      Using _OleDbDataReader As OleDbDataReader = oleDbCmndObj.ExecuteReader
        _dtblIssue.Load(_OleDbDataReader)
      End Using
      Return _dtblIssue
    Catch ex As Exception
      objIbsDb.SaveTextToFile("Method : " & _
           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
           " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
           " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase. _
           GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' As in the pending query, Nothing signals a failure, not an empty result.
      Return Nothing
    Finally
      oleDbCmndObj.Dispose()
      oleDbcnnnObj.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' SaveIssueMarking()
  ''' To save the issue marking details
  ''' </summary>
  ''' <returns>Boolean : True or False</returns>
  ''' <remarks></remarks>
    Public Function SaveIssueMarking(ByVal _MastSlno As List(Of String), ByVal _OutletCode As String) As Boolean

        Dim objIbsDb As New AppSettings
        Dim oleDbCmndObj As OleDbCommand
        Dim oleDbcnnnObj As New OleDbConnection
        oleDbCmndObj = New OleDbCommand
        Dim output As String
        ' It starts as Nothing so the Catch block rolls back only if BeginTransaction was reached.
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim ScrollReturn As Boolean
        Dim sqlstring As String = ""
        Dim cerDetlSlno As String = ""
        Dim sqlOUNO As String = ""


        Try
            oleDbcnnnObj.ConnectionString = objIbsDb.GetConnectionString
            oleDbcnnnObj.Open()
            oleDbCmndObj.Connection = oleDbcnnnObj

            _OleDbTransaction = (oleDbcnnnObj.BeginTransaction())
            ' The command must carry the transaction, or its statements would run outside it on
            ' this connection.
            oleDbCmndObj.Transaction = _OleDbTransaction
            ' Each serial gets two updates on the same reused command. Parameters.Clear before
            ' each one keeps the single marker matched to a single value. An empty list skips
            ' straight to the procedure call.
            For Each output In _MastSlno

                sqlstring = "UPDATE SISMEDMAST "
                sqlstring += "   SET SIC_MARK = 'Y' "
                sqlstring += " WHERE SISMEDMAST.SIC_SLNO = ? "
                oleDbCmndObj.CommandText() = sqlstring
                oleDbCmndObj.Parameters.Clear()
                oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(output, String.Empty)
                oleDbCmndObj.ExecuteNonQuery()

                ' This marks every detail line of the serial, whatever its cancel flag.
                sqlstring = " UPDATE SISMEDDETL "
                sqlstring += "   SET SIC_MARK = 'Y' "
                sqlstring += " WHERE     SIC_SLNO = ? "
                oleDbCmndObj.CommandText = sqlstring
                oleDbCmndObj.Parameters.Clear()
                oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(output, String.Empty)
                oleDbCmndObj.ExecuteNonQuery()


            Next

            ' The current time goes in as a literal rather than a parameter. The invariant culture
            ' keeps the AM/PM marker in English to match the 'AM' mask: 14:05:09 is written as
            ' 02:05:09 PM and read back through hh12. The outlet code is the block's only bound
            ' value.
            sqlstring = " BEGIN "
            sqlstring += "   PHAM_PROCESSDATE (TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh12:mi:ss AM'), ?); "
            sqlstring += "END; "
            oleDbCmndObj.CommandText = sqlstring
            oleDbCmndObj.Parameters.Clear()
            oleDbCmndObj.Parameters.Add("?", OleDbType.VarChar).Value = If(_OutletCode, String.Empty)
            oleDbCmndObj.ExecuteNonQuery()


            ' Commit happens only after every update and the procedure call succeed, so a failure
            ' at any step undoes all marks.
            _OleDbTransaction.Commit()
            oleDbcnnnObj.Close()
            ScrollReturn = True
            Return ScrollReturn
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then
                _OleDbTransaction.Rollback()
            End If
            objIbsDb.SaveTextToFile("Method : " & _
                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                      " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                      " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase. _
                      GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures surface as this wrapped exception, with the original as InnerException; the
            ' method never returns False.
            Throw New System.Exception("Failed to Save SaveIssueMarking", ex)
        Finally
            ' Dispose runs even after the explicit Close on the success path.
            oleDbCmndObj.Dispose()
            oleDbcnnnObj.Dispose()
        End Try
    End Function


End Class
