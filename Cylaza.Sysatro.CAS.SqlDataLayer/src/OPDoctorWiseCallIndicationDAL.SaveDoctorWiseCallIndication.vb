' Saves the on-call doctors for a date range in one transaction. It deletes the whole range, reads
' the highest serial for the current year, then inserts each qualifying row with the next number.
' A row the list leaves out or blank therefore stays cleared.
Partial Public Class OPDoctorWiseCallIndicationDAL

    ''' <summary>
    ''' Replaces the doctors on call from fromdate to todate (DOCTORONCALL, one row per day as
    ''' loaddata reads it) with the listed days that name a doctor. Each row is numbered with the
    ''' year and a six-digit running number. One transaction; False after a logged failure.
    ''' </summary>
    Public Function SaveDoctorWiseCallIndication(ByVal ListDoctorWiseCallIndication As List(Of Cylaza.Sysatro.CAS.Core.OPDoctorWiseCallIndicationDto), ByVal fromdate As Date, ByVal todate As Date) As Boolean
        Dim [aS] As New AppSettings
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim sqlTrans As OleDb.OleDbTransaction = Nothing
        Try
            sqlCon.ConnectionString = [aS].GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sqlTrans = sqlCon.BeginTransaction
            sqlCmd.Transaction = sqlTrans
            ' The range is half-open up to the day after todate, so a todate carrying a time still
            ' covers that whole day. With fromdate 1 Mar and todate 3 Mar 15:00, rows from 1 Mar
            ' 00:00 up to but excluding 4 Mar 00:00 are removed.
            sqlCmd.CommandText = "DELETE FROM DOCTORONCALL WHERE DOD_DATE >= ? AND DOD_DATE < ?"
            sqlCmd.Parameters.AddWithValue("?", fromdate.Date)
            sqlCmd.Parameters.AddWithValue("?", todate.Date.AddDays(1))
            sqlCmd.ExecuteNonQuery()
            ' The prefix is the year of the server clock, not of the saved days.
            Dim sPrefix As String = DateTime.Now.Year.ToString
            sqlCmd.Parameters.Clear()
            sqlCmd.CommandText = "SELECT MAX(DOC_SLNO) FROM DOCTORONCALL WHERE DOC_SLNO LIKE ?"
            sqlCmd.Parameters.AddWithValue("?", sPrefix & "%")
            ' The delete runs first, so the numbers of deleted rows no longer count toward the
            ' maximum. With a maximum of prefix plus "000041", Mid drops the prefix and nLast
            ' becomes 41, and no match gives 0. Past 999999 the format writes seven digits.
            Dim nLast As Long = Val(Mid(sqlCmd.ExecuteScalar() & "", sPrefix.Length + 1))
            For Each oItem As Cylaza.Sysatro.CAS.Core.OPDoctorWiseCallIndicationDto In ListDoctorWiseCallIndication
                ' Rows without a doctor or outside the range are not inserted.
                If oItem.DO_CODE & "" = "" OrElse oItem.DOD_DATE.Date < fromdate.Date OrElse oItem.DOD_DATE.Date > todate.Date Then Continue For
                nLast += 1
                sqlCmd.Parameters.Clear()
                sqlCmd.CommandText = "INSERT INTO DOCTORONCALL (DOC_SLNO, DOD_DATE, DO_CODE, MH_CODE, US_CODE, DOD_ENTEREDDT, DOD_EDDATE, DOC_CANCEL) VALUES (?, ?, ?, ?, ?, SYSDATE, SYSDATE, ?)"
                sqlCmd.Parameters.AddWithValue("?", sPrefix & nLast.ToString("000000"))
                sqlCmd.Parameters.AddWithValue("?", oItem.DOD_DATE.Date)
                sqlCmd.Parameters.AddWithValue("?", oItem.DO_CODE)
                ' Blank codes fall back to the session's HoCode and UserCode, and a blank cancel
                ' flag becomes "N".
                sqlCmd.Parameters.AddWithValue("?", IIf(oItem.MH_CODE & "" = "", System.Web.HttpContext.Current.Session("HoCode") & "", oItem.MH_CODE))
                sqlCmd.Parameters.AddWithValue("?", IIf(oItem.US_CODE & "" = "", System.Web.HttpContext.Current.Session("UserCode") & "", oItem.US_CODE))
                sqlCmd.Parameters.AddWithValue("?", IIf(oItem.DOC_CANCEL & "" = "", "N", oItem.DOC_CANCEL))
                sqlCmd.ExecuteNonQuery()
            Next
            sqlTrans.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            [aS].SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

End Class
