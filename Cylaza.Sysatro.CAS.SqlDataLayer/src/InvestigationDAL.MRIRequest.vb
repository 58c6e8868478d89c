' Reads and writes MRI request data and sums insured charges for a patient visit, using OLE DB
' commands against tables whose names are prefixed with sClinicalUser. Each method opens its own
' connection from AppSettings and refreshes sClinicalUser before building SQL, so the prefix is
' current for that call. The read methods return a DataTable, or Nothing on error. SaveMRIRequest
' writes the request header and its study rows, which GetMRIRequest and GetMRIStudies read back;
' the study rows are linked to the header through MR_SLNO. Every method logs exceptions through
' SaveTextToFile and returns a neutral value (0, Nothing or False) instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InvestigationDAL

    'Get Lab Amount
    Public Function GetInsuredAmount(ByVal Type As String, ByVal vscslno As String, ByVal pt_no As String, ByVal doCode As String) As Double
        ' The connection and command are disposed in Finally on every path, so a failed query does
        ' not leave the connection open.
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oApp As New AppSettings
        Dim strSQL As String = ""
        Dim Amount As Double = 0
        Try
            ' sClinicalUser is a field shared across the partial class, so it is set here before
            ' any SQL string uses it as a table prefix.
            sClinicalUser = oApp.GetClinicalUser
            oConn.ConnectionString = oApp.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn


            ' Type chooses which two rate sources are combined. Any other value leaves strSQL
            ' empty, so executing it throws and the catch returns 0.
            If Type = "DENTAL" Then
                ' nvl(sum(RATE),0) turns "no matching rows" into 0 rather than NULL. For example,
                ' no insured rows gives 0, and rates 100 and 250 give 350.
                strSQL = "select nvl(sum(RATE),0) Amt from (select RATE from " & sClinicalUser & "oppatientinvgst where OPC_INSURED='I' and INVGST_REQUEST='Y' and PROCNAME not in ('GRAPHICAL','DENTAL') "

                strSQL = strSQL & " AND vsc_slno=? and pt_no=?  and OPC_MHCODE=?"

                ' UNION ALL rather than UNION, so equal rates from the two sources are both
                ' counted. Rates of 100 and 100 sum to 200; UNION would collapse them to one 100.
                strSQL = strSQL & " Union all"

                strSQL = strSQL & " select PEN_RATE RATE from PatProcdReqExamdetl where PEC_INSURED='I' and  "

                strSQL = strSQL & " vsc_slno=? and pt_no=?  and PEC_MHCODE=?)"
            ElseIf Type = "GRAPHICAL" Then

                strSQL = "select nvl(sum(RATE),0) Amt from (select RATE from " & sClinicalUser & "oppatientinvgst where OPC_INSURED='I' and INVGST_REQUEST='Y' and PROCNAME not in ('GRAPHICAL','DENTAL') "
                strSQL = strSQL & " and vsc_slno=? and pt_no=?  and OPC_MHCODE=?"

                strSQL = strSQL & " Union all"

                strSQL = strSQL & " select PON_RATE RATE from PATDENTALORDERDETL where INC_SLNO is not null and  "

                strSQL = strSQL & " vsc_slno=? and pt_no=? and PDC_MHCODE=?)"
            ElseIf Type = "LAB" Then
                ' The LAB branch combines procedure-exam rates flagged insured with dental order
                ' rates that have an INC_SLNO, and reads no rows from oppatientinvgst.
                strSQL = " select nvl(sum(RATE),0) Amt from (select PEN_RATE RATE from PatProcdReqExamdetl where PEC_INSURED='I' "
                strSQL = strSQL & " and vsc_slno=? and pt_no=?  and PEC_MHCODE=?"

                strSQL = strSQL & " Union all"

                strSQL = strSQL & " select PON_RATE RATE from PATDENTALORDERDETL where INC_SLNO is not null  "
                strSQL = strSQL & " and vsc_slno=? and pt_no=? and PDC_MHCODE=?)"
            End If

            oCmd.CommandText = strSQL
            ' OLE DB binds "?" placeholders by position, not name, so these six values must follow
            ' the order of the placeholders: visit, patient, then the session HoCode for the
            ' MHCODE column, repeated for the second half of the union. Appending "" turns Nothing
            ' into an empty string.
            oCmd.Parameters.AddWithValue("?", vscslno & "")
            oCmd.Parameters.AddWithValue("?", pt_no & "")
            oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            oCmd.Parameters.AddWithValue("?", vscslno & "")
            oCmd.Parameters.AddWithValue("?", pt_no & "")
            oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            ' The query itself already maps an empty sum to 0 through nvl; the DBNull check here
            ' is a further fallback before converting the scalar to Double.
            Amount = CDbl(If(Not IsDBNull(oCmd.ExecuteScalar), oCmd.ExecuteScalar, 0))
            oConn.Close()
            Return Amount
        Catch ex As Exception
            ' The log line records class, method, message and the current request URL; the method
            ' then returns 0, so callers cannot tell a failure from a true zero amount.
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active master rows (MRI_STATUS='Y') of one MRI_TYPE, sorted by description.
    ''' </summary>
    Public Function GetMRIMaster(ByVal sType As String) As DataTable
        Dim oApp As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strSql As String = ""
        Dim oDt As New DataTable
        Try
            oConn.ConnectionString = oApp.GetConnectionString()
            oConn.Open()
            sClinicalUser = oApp.GetClinicalUser()
            oCmd.Connection = oConn
            strSql = "SELECT MRI_CODE, MRI_DESC, MRI_ALIAS, MRI_TYPE FROM " & sClinicalUser & "MRIMASTER "
            ' sType fills the single positional placeholder for MRI_TYPE; only rows flagged 'Y'
            ' are returned.
            strSql += " WHERE MRI_TYPE=? AND MRI_STATUS='Y' ORDER BY MRI_DESC"
            oCmd.CommandText = strSql
            oCmd.Parameters.AddWithValue("?", sType & "")
            ' Load copies all rows into the DataTable before the reader closes, so the table stays
            ' usable after the connection is disposed. No matches give an empty table, not
            ' Nothing.
            Using dr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(dr)
            End Using
            oConn.Close()
            Return oDt
        Catch ex As Exception
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the request header that SaveMRIRequest writes for one patient, doctor and visit; its
    ''' MR_SLNO is the key GetMRIStudies expects.
    ''' </summary>
    Public Function GetMRIRequest(ByVal ptno As String, ByVal docode As String, ByVal VisitNo As String) As DataTable
        Dim oApp As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strSql As String = ""
        Dim oDt As New DataTable
        Try
            oConn.ConnectionString = oApp.GetConnectionString()
            oConn.Open()
            sClinicalUser = oApp.GetClinicalUser()
            oCmd.Connection = oConn
            strSql = "SELECT MR_SLNO,PT_NO,VSC_SLNO,DO_CODE,VSD_DATE,MR_REQDATE,MR_HISTORY,"
            strSql += " ENT_DATE,US_CODE,OTHERS,Diagnosis,MR_APPDATE,METTALICIMPLANT FROM " & sClinicalUser & "MRI_REQUEST "
            strSql += " WHERE PT_NO=? AND DO_CODE=?  AND VSC_SLNO=?"
            oCmd.CommandText = strSql
            ' The order patient, doctor, visit matches the placeholders PT_NO, DO_CODE, VSC_SLNO
            ' in the WHERE clause.
            oCmd.Parameters.AddWithValue("?", ptno & "")
            oCmd.Parameters.AddWithValue("?", docode & "")
            oCmd.Parameters.AddWithValue("?", VisitNo & "")

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using
            oConn.Close()
            Return oDt
        Catch ex As Exception
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the studies stored under one MR_SLNO, joined to MRIMASTER so each row carries its
    ''' description next to the code.
    ''' </summary>
    Public Function GetMRIStudies(ByVal nMrSlno As Long) As DataTable
        Dim oApp As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strSql As String = ""
        Dim oDt As New DataTable
        Try
            oConn.ConnectionString = oApp.GetConnectionString()
            oConn.Open()
            sClinicalUser = oApp.GetClinicalUser()
            oCmd.Connection = oConn
            ' Both tables get the sClinicalUser prefix. MRI_TYPE is read from MRI_STUDY, so it
            ' holds the R, S or O marker that SaveMRIRequest wrote for that row.
            strSql = "SELECT MRI_STUDY.MR_SLNO,MRI_STUDY.MRI_CODE,MRI_STUDY.MRI_TYPE,MRIMASTER.MRI_DESC FROM " & sClinicalUser & "MRI_STUDY," & sClinicalUser & "MRIMASTER "
            ' The MR_SLNO here is a Long, embedded as a number rather than bound as a parameter.
            strSql += " WHERE MRI_STUDY.MRI_CODE=MRIMASTER.MRI_CODE AND MR_SLNO=" & nMrSlno & ""
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using
            oConn.Close()
            Return oDt
        Catch ex As Exception
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new request with its studies, or updates an existing one and replaces its study
    ''' lists, all in one transaction. The method returns True after the commit, or False after a
    ''' rollback. The three arrays must not be Nothing: a Nothing array throws at .Length, which
    ''' rolls the whole save back.
    ''' </summary>
    Public Function SaveMRIRequest(ByVal _MriReqdto As MRIRequestDTO, ByVal MRIRoutine() As String, ByVal MRISpecial() As String, ByVal MRIOther() As String) As Boolean
        Dim oTrans As OleDbTransaction = Nothing
        Dim oApp As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strSql As String = ""
        Dim oDt As New DataTable
        Dim nMrSlNo As Long = 0
        Try
            oConn.ConnectionString = oApp.GetConnectionString
            oConn.Open()
            sClinicalUser = oApp.GetClinicalUser
            oCmd.Connection = oConn
            ' Every command below runs in this transaction, so the header and all study rows
            ' commit or roll back together.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            strSql = "SELECT MR_SLNO FROM " & sClinicalUser & "MRI_REQUEST WHERE PT_NO=? AND DO_CODE=? "
            strSql += " AND VSC_SLNO=?"
            oCmd.CommandText = strSql
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", _MriReqdto.Ptno & "")
            oCmd.Parameters.AddWithValue("?", _MriReqdto.Docode & "")
            oCmd.Parameters.AddWithValue("?", _MriReqdto.Visitno & "")
            ' ExecuteScalar returns Nothing when no row matches. Nothing & "" is "", and Val("")
            ' is 0, so 0 means "no request yet for this patient, doctor and visit."
            nMrSlNo = Val(oCmd.ExecuteScalar & "")
            If nMrSlNo = 0 Then
                ' The exclusive lock stops other transactions writing MRI_REQUEST until this
                ' transaction commits or rolls back. While it is held, no other writer can insert
                ' a row, so the max+1 read next cannot be reused by a concurrent save.
                strSql = "LOCK TABLE " & sClinicalUser & "MRI_REQUEST IN EXCLUSIVE MODE"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                oCmd.ExecuteNonQuery()
                ' The new key is max+1, for example max 41 gives 42. An empty table gives
                ' nvl(NULL,0)+1 = 1.
                strSql = "select nvl(max(MR_SLNO),0)+1 as MR_SLNO from " & sClinicalUser & "MRI_REQUEST"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                nMrSlNo = Val(oCmd.ExecuteScalar & "")
                strSql = "INSERT INTO " & sClinicalUser & "MRI_REQUEST (MR_SLNO,PT_NO,VSC_SLNO,DO_CODE,VSD_DATE,MR_REQDATE,MR_HISTORY,"
                strSql += " ENT_DATE,US_CODE,OTHERS,Diagnosis,MR_APPDATE,METTALICIMPLANT)VALUES("
                strSql += "" & nMrSlNo & ",?,?,?,"
                ' ReqDate fills both VSD_DATE and MR_REQDATE. It is formatted with the invariant
                ' culture so the text always matches the 'dd/MM/yyyy' mask that to_date parses.
                strSql += "to_date('" & _MriReqdto.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql += "to_date('" & _MriReqdto.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql += "?,sysdate,?,?,"
                strSql += "?,"
                ' Date.MinValue stands for "no appointment date" and is stored as NULL. Any other
                ' value keeps its time, for example 05/03/2024 14:30:00 is parsed with the hh24
                ' mask.
                If _MriReqdto.AppDate <> Date.MinValue Then
                    strSql += "to_date('" & _MriReqdto.AppDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                Else
                    strSql += "NULL,"
                End If
                strSql += "?)"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                ' The binding order follows the column list: PT_NO, VSC_SLNO, DO_CODE, then
                ' MR_HISTORY (ClinicalFindings), US_CODE (session user), OTHERS, Diagnosis and
                ' METTALICIMPLANT.
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Ptno & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Visitno & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Docode & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.ClinicalFindings & "")
                oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Other & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Diagnosis & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Implant & "")
                oCmd.ExecuteNonQuery()

                ' Routine selections are stored with MRI_TYPE 'R', special ones with 'S' and other
                ' ones with 'O'; GetMRIStudies returns this marker with each row.
                If MRIRoutine.Length > 0 Then
                    For i As Integer = 0 To MRIRoutine.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'R',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        ' Parameters are cleared on every iteration because the command object is
                        ' reused, and leftover values would shift the positional bindings.
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRIRoutine(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If

                If MRISpecial.Length > 0 Then
                    For i As Integer = 0 To MRISpecial.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'S',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRISpecial(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If

                If MRIOther.Length > 0 Then
                    For i As Integer = 0 To MRIOther.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'O',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRIOther(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If
            Else
                ' The update changes only the editable fields and stamps EDIT_DATE. VSD_DATE and
                ' ENT_DATE keep their values from the first insert.
                strSql = "UPDATE " & sClinicalUser & "MRI_REQUEST SET EDIT_DATE=sysdate,"
                strSql += "  MR_REQDATE=to_date('" & _MriReqdto.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql += "  MR_HISTORY =?,"
                strSql += "  US_CODE=?,OTHERS=?,Diagnosis=?, "
                ' The same MinValue rule applies here, so clearing the appointment date on the
                ' form writes NULL over a stored date.
                If _MriReqdto.AppDate <> Date.MinValue Then
                    strSql += "MR_APPDATE=to_date('" & _MriReqdto.AppDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                Else
                    strSql += "MR_APPDATE=NULL,"
                End If
                strSql += " METTALICIMPLANT =?"

                ' The WHERE clause matches on MR_SLNO and also on patient and doctor, which are
                ' bound as the last two placeholders after the five SET values.
                strSql += " WHERE MR_SLNO=" & nMrSlNo & " AND PT_NO=? AND DO_CODE =?"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", _MriReqdto.ClinicalFindings & "")
                oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Other & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Diagnosis & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Implant & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Ptno & "")
                oCmd.Parameters.AddWithValue("?", _MriReqdto.Docode & "")
                oCmd.ExecuteNonQuery()

                ' Each study type is replaced as a set: delete every row of that type, then insert
                ' the given codes. For example, stored R codes A,B with a new routine array [B,C]
                ' leave B,C. An empty array removes all rows of that type.
                strSql = "DELETE FROM " & sClinicalUser & "MRI_STUDY WHERE  MR_SLNO=" & nMrSlNo & " AND MRI_TYPE ='R'"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                oCmd.ExecuteNonQuery()
                If MRIRoutine.Length > 0 Then
                    For i As Integer = 0 To MRIRoutine.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'R',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRIRoutine(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If

                ' Special studies are replaced the same way as routine ones, limited to rows with
                ' MRI_TYPE 'S'.
                strSql = "DELETE FROM " & sClinicalUser & "MRI_STUDY WHERE  MR_SLNO=" & nMrSlNo & " AND MRI_TYPE ='S'"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                oCmd.ExecuteNonQuery()

                If MRISpecial.Length > 0 Then
                    For i As Integer = 0 To MRISpecial.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'S',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRISpecial(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If

                ' Other studies are replaced the same way, limited to rows with MRI_TYPE 'O'.
                strSql = "DELETE FROM " & sClinicalUser & "MRI_STUDY WHERE  MR_SLNO=" & nMrSlNo & " AND MRI_TYPE ='O'"
                oCmd.CommandText = strSql
                oCmd.Parameters.Clear()
                oCmd.ExecuteNonQuery()
                If MRIOther.Length > 0 Then
                    For i As Integer = 0 To MRIOther.Count - 1
                        strSql = "INSERT INTO " & sClinicalUser & "MRI_STUDY (MR_SLNO,MRI_CODE,MRI_TYPE,ENT_DATE,US_CODE) values ("
                        strSql += "" & nMrSlNo & ",?,'O',"
                        strSql += " sysdate,?)"
                        oCmd.CommandText = strSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", MRIOther(i) & "")
                        oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("UserCode") & "")
                        oCmd.ExecuteNonQuery()
                    Next
                End If
            End If

            ' Commit makes the header and study rows visible together and releases the table lock
            ' taken on the insert path.
            oTrans.Commit()
            oConn.Close()

            Return True
        Catch ex As Exception
            ' oTrans is Nothing only if the failure came before BeginTransaction. Otherwise
            ' rollback undoes any partial header or study writes and releases the lock.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
