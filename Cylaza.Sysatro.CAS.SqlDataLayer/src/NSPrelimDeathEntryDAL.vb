' Reads and writes preliminary death records in the PRELIMINARYDEATH table through OleDb, using
' Oracle SQL (NVL, to_date, (+) outer joins, LOCK TABLE). Each method opens its own connection
' from AppSettings.GetConnectionString and disposes it in Finally, so no state is shared between
' calls. Failures are logged through AppSettings.SaveTextToFile. The two readers then return
' Nothing, while the two writers roll back their transaction and rethrow. In every statement,
' values bound with '?' are matched by position, not by name, so the order of AddWithValue calls
' must follow the order of the placeholders in the SQL text.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Functions
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection
Imports System.Web

''' <summary>
''' Stateless data-access class: each method creates, uses and disposes its own AppSettings,
''' connection and command.
''' </summary>
Public Class NSPrelimDeathEntryDAL

    ''' <summary>
    ''' Returns the preliminary death rows for one patient and admission, with the declaring
    ''' doctor's name added as docName. The join with doctor is an inner join, so a row whose
    ''' declaring doctor code has no doctor record is not returned. No match gives an empty table,
    ''' and an error gives Nothing.
    ''' </summary>
    Public Function GetPrelimDeathDetails(Optional PatientNo As String = "", Optional IPNo As String = "") As DataTable
        Dim objappsetting As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try
            objConnection.ConnectionString = objappsetting.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sQuery = "SELECT PRELIMINARYDEATH.*, DOCTOR.DOC_NAME docName,PDD_DEATHCAREDATE "
            sQuery &= "   FROM PRELIMINARYDEATH, doctor " &
                                    " WHERE PRELIMINARYDEATH.PT_NO = ? " &
                                    " AND  PRELIMINARYDEATH.IP_NO = ? "
            sQuery &= "AND PRELIMINARYDEATH.PDC_DECLAREDDOCODE = doctor.do_code"
            objCommand.CommandText = sQuery
            ' A Nothing argument is bound as an empty string, so it cannot match a real patient or
            ' admission number.
            objCommand.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            objCommand.Parameters.AddWithValue("IP_NO", If(IPNo, ""))
            Using dr = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()

            Return dt
        Catch ex As Exception
            Call objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new record when PageMode is "N"; any other mode updates the record found by
    ''' PDN_SLNO and IP_NO. Both paths run inside one transaction and stamp PDD_ENTDATE with the
    ''' time of the call. It returns True once committed and throws a wrapped exception after
    ''' rollback. The affected-row count is not checked.
    ''' </summary>
    Public Function SavePrelimDeath(ByVal DeathDetaildto As NSPrelimDeathEntryDto, ByVal PageMode As String) As Boolean

        Dim objAppSetting As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim Cur_date As Date
        Dim sQuery As String = ""
        Dim sPDNNO As String = ""
        Dim objFunction As New ClassDbFunctions
        ' The current time is formatted with the same pattern that every to_date call below
        ' parses, and Cur_date is then used as the entry timestamp in both branches.
        objFunction.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), Cur_date, "dd/MM/yyyy hh:mm:ss tt")
        Try
            objConnection.ConnectionString = objAppSetting.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' The lock taken in the insert branch is held until this transaction commits or rolls
            ' back.
            objTran = objConnection.BeginTransaction()
            objCommand.Transaction = objTran
            If PageMode = "N" Then

                With DeathDetaildto

                    ' The exclusive lock stops other sessions from inserting between reading
                    ' MAX(PDN_SLNO) and inserting the new row, so two concurrent saves cannot
                    ' compute the same number.
                    objCommand.CommandText = "LOCK TABLE PRELIMINARYDEATH IN EXCLUSIVE MODE"
                    objCommand.ExecuteNonQuery()
                    ' Next serial number: if the current maximum is 41, the new row gets 42. On an
                    ' empty table NVL turns the NULL maximum into 0, so the first row gets 1.
                    sQuery = "SELECT NVL(MAX(PDN_SLNO),0 ) + 1 PDN_SLNO  FROM PRELIMINARYDEATH"
                    objCommand.CommandText = sQuery
                    sPDNNO = objCommand.ExecuteScalar
                    sQuery = "INSERT INTO PRELIMINARYDEATH (PDN_SLNO,PT_NO,IP_NO,US_CODE,OU_CODE,"
                    sQuery &= " PDD_ENTDATE, PDD_DEATHDATE, PDC_DECLAREDDOCODE, PDC_MHCODE,pdc_Deathcare,pdc_DeatchCareUscode,pdd_deathCareDate) "
                    ' The serial number is written into the SQL text. The first four placeholders
                    ' that follow are PT_NO, IP_NO, US_CODE and OU_CODE, bound in that order
                    ' below.
                    sQuery &= " VALUES(" & sPDNNO & ",?,?,?,?,"
                    ' Dates go into the text as literals. The .NET pattern "hh:mm:ss tt" matches
                    ' Oracle's "hh:mi:ss AM", so a time of 14:07:09 is written as 02:07:09 PM and
                    ' parsed back to the same time.
                    sQuery &= " to_date('" & Cur_date.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'),"
                    sQuery &= " to_date('" & .DEATHDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'),"
                    sQuery &= "?,?,?,?, "
                    ' The death-care date is converted only when it differs from Nothing.
                    ' Otherwise an empty literal takes its column, and the closing parenthesis
                    ' comes from whichever branch runs.
                    If .PDC_DEATHCAREDATE <> Nothing Then
                        sQuery &= " to_date('" & .PDC_DEATHCAREDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'))"
                    Else
                        sQuery &= " '' ) "
                    End If

                    objCommand.CommandText = sQuery
                    ' This binding order must match the placeholders exactly: the four before the
                    ' date literals, then the doctor code, hospital code, death-care flag and
                    ' death-care user.
                    objCommand.Parameters.AddWithValue("PT_NO", If(.PT_NO, ""))
                    objCommand.Parameters.AddWithValue("IP_NO", If(.IP_NO, ""))
                    objCommand.Parameters.AddWithValue("US_CODE", If(.US_CODE, ""))
                    objCommand.Parameters.AddWithValue("OU_CODE", If(.OU_CODE, ""))
                    objCommand.Parameters.AddWithValue("PDC_DECLAREDDOCODE", If(.DECLAREDDOCODE, ""))
                    objCommand.Parameters.AddWithValue("PDC_MHCODE", If(.MultiHospitalCode, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATHCARE", If(.PDC_DEATHCARE, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATCHCAREUSCODE", If(.PDC_DEATHCAREUSCODE, ""))
                    objCommand.ExecuteNonQuery()

                End With

            Else
                With DeathDetaildto
                    ' Unlike the insert, the update also sets the viewed and closed flags and the
                    ' remarks. It leaves PT_NO and PDN_SLNO unchanged.
                    sQuery = "UPDATE PRELIMINARYDEATH SET PDD_DEATHDATE=to_date('" & .DEATHDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'),"
                    sQuery &= "PDC_DECLAREDDOCODE=?,"
                    sQuery &= "PDD_ENTDATE=to_date('" & Cur_date.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'),"
                    sQuery &= "US_CODE=?,OU_CODE=?,"
                    sQuery &= "PDC_MHCODE=?, pdc_Deathcare=?,pdc_DeatchCareUscode=?, "
                    If .PDC_DEATHCAREDATE <> Nothing Then
                        sQuery &= "pdd_deathCareDate=to_date('" & .PDC_DEATHCAREDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh:mi:ss AM'),"
                    Else
                        sQuery &= "pdd_deathCareDate='',"
                    End If
                    sQuery &= "PDC_DEATHCAREVIEWED= ?,"
                    sQuery &= "PDC_DEATHCARECLOSED= ?,"
                    sQuery &= "PDC_DEATHCAREVIEWREM= ? "
                    ' PDN_SLNO is placed in the text, while IP_NO is the last placeholder, so its
                    ' parameter is added last.
                    sQuery &= "WHERE PDN_SLNO=" & .PDN_SLNO & " AND IP_NO=?"
                    objCommand.CommandText = sQuery
                    objCommand.Parameters.AddWithValue("PDC_DECLAREDDOCODE", If(.DECLAREDDOCODE, ""))
                    objCommand.Parameters.AddWithValue("US_CODE", If(.US_CODE, ""))
                    objCommand.Parameters.AddWithValue("OU_CODE", If(.OU_CODE, ""))
                    objCommand.Parameters.AddWithValue("PDC_MHCODE", If(.MultiHospitalCode, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATHCARE", If(.PDC_DEATHCARE, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATCHCAREUSCODE", If(.PDC_DEATHCAREUSCODE, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATHCAREVIEWED", If(.Viewed, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATHCARECLOSED", If(.Closed, ""))
                    objCommand.Parameters.AddWithValue("PDC_DEATHCAREVIEWREM", If(.Remarks, ""))
                    objCommand.Parameters.AddWithValue("IP_NO", If(.IP_NO, ""))
                    objCommand.ExecuteNonQuery()
                End With
            End If

            objTran.Commit()
            objConnection.Close()

            Return True
        Catch ex As Exception
            ' objTran is still Nothing if opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is rethrown instead of returning False, so callers must catch it to
            ' handle a failed save.
            Throw New Exception("Failed to Save Patient Preliminary Death Info", ex)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists preliminary death records flagged for death care (PDC_DEATHCARE = 'Y') for one
    ''' hospital code, with patient, bed, room type and nursing station details. Doctor and user
    ''' names come from outer joins, so they may be null. Admission, bed, room type and nursing
    ''' station are inner joins, so a record without a bed assignment is left out.
    ''' </summary>
    Public Function GetPendingDeathRequisitionDetails(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "") As DataTable
        Dim objappsetting As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try
            objConnection.ConnectionString = objappsetting.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sQuery = " SELECT PRELIMINARYDEATH.PDN_SLNO, "
            ' Dates are returned as text in the dd/mm/yyyy hh:mi:ss AM form instead of as date
            ' values.
            sQuery &= "       TO_CHAR (PRELIMINARYDEATH.PDD_DEATHCAREDATE, 'dd/mm/yyyy hh:mi:ss AM') PDD_DEATHCAREDATE, "
            sQuery &= "       TO_CHAR (IPADMISS.IPD_DATE, 'dd/mm/yyyy hh:mi:ss AM') IPD_DATE, "
            sQuery &= "       PDC_DEATCHCAREUSCODE, "
            sQuery &= "       PRELIMINARYDEATH.PT_NO, "
            sQuery &= "       PRELIMINARYDEATH.IP_NO, "
            sQuery &= "       IPADMISS.PTC_PTNAME, "
            sQuery &= "       PDC_DECLAREDDOCODE, "
            sQuery &= "       DOCTOR.DOC_NAME docName,NURSTATION.NS_CODE,USERS.USC_NAME,"
            ' Records whose closed or viewed flags are null are reported as 'N'.
            sQuery &= "       nvl(PRELIMINARYDEATH.PDC_DEATHCARECLOSED,'N')PDC_DEATHCARECLOSED,"
            sQuery &= "      nvl(PRELIMINARYDEATH.pdc_DeathcareViewed,'N')pdc_DeathcareViewed, pdc_DeathCareViewRem, "
            sQuery &= "       ROOMTYPE.RTC_DESC,BED.BDC_NO,NURSTATION.NSC_DESC"
            sQuery &= "  FROM PRELIMINARYDEATH, "
            sQuery &= "       DOCTOR, "
            sQuery &= "       IPADMISS, "
            sQuery &= "       NURSTATION,USERS,ROOMTYPE,BED "
            sQuery &= " WHERE PRELIMINARYDEATH.IP_NO = IPADMISS.IP_NO "
            sQuery &= "       AND PRELIMINARYDEATH.PDC_DECLAREDDOCODE = DOCTOR.do_code(+) "
            sQuery &= "       AND PRELIMINARYDEATH.PDC_DEATCHCAREUSCODE=USERS.US_CODE(+)"
            sQuery &= "       AND IPADMISS.BD_CODE=BED.BD_CODE    "
            sQuery &= "       AND ROOMTYPE.RT_CODE = BED.RT_CODE "
            sQuery &= "       AND Bed.NS_CODE = Nurstation.NS_CODE"
            sQuery &= "       AND PRELIMINARYDEATH.PDC_DEATHCARE = 'Y' "
            sQuery &= "       AND PRELIMINARYDEATH.PDC_MHCODE = ? "
            ' The filter is added after "and" as raw SQL, so it must be a complete condition using
            ' the table names in the FROM clause. Only one parameter is bound, so the filter must
            ' not contain '?' placeholders.
            If sFilterConditions.Length > 0 Then
                sQuery &= "      and "
                sQuery &= sFilterConditions
            End If
            objCommand.CommandText = sQuery
            objCommand.Parameters.AddWithValue("PDC_MHCODE", If(mhcode, ""))
            Using dr = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()

            Return dt
        Catch ex As Exception
            Call objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the viewed flag, closed flag and remarks for each listed record in one transaction,
    ''' so either all updates are kept or, on error, none are.
    ''' </summary>
    Public Function SaveDeathRequsitionStaus(ByVal DeathList As List(Of NSPrelimDeathEntryDto)) As Boolean
        Dim objappsetting As New AppSettings
        Dim objcommand As New OleDbCommand
        Dim objconnection As New OleDbConnection
        Dim objTran As OleDbTransaction
        ' Overwritten on every pass, so the return value reflects only the last record's update.
        ' An empty list commits nothing and returns False.
        Dim isRecordsSaved As Boolean = False
        Dim Query As String = ""
        Try
            objconnection.ConnectionString = objappsetting.GetConnectionString
            objconnection.Open()
            objcommand.Connection = objconnection
            objTran = objconnection.BeginTransaction()
            objcommand.Transaction = objTran
            For Each ref As NSPrelimDeathEntryDto In DeathList
                With ref

                    Query = " UPDATE ""PRELIMINARYDEATH"" SET PDC_DEATHCAREVIEWED = ? , "
                    Query &= " PDC_DEATHCARECLOSED = ?,PDC_DEATHCAREVIEWREM= ? "
                    ' PDN_SLNO is inserted into the text as a quoted string literal, unlike the
                    ' unquoted number in SavePrelimDeath.
                    Query &= " WHERE ""PDN_SLNO"" = '" & .PDN_SLNO & "'  "
                    objcommand.CommandText = Query
                    ' The same command is reused for each record, so the previous record's three
                    ' parameters must be cleared before binding new ones.
                    objcommand.Parameters.Clear()
                    objcommand.Parameters.AddWithValue("PDC_DEATHCAREVIEWED", If(.Viewed, ""))
                    objcommand.Parameters.AddWithValue("PDC_DEATHCARECLOSED", If(.Closed, ""))
                    objcommand.Parameters.AddWithValue("PDC_DEATHCAREVIEWREM", If(.Remarks, ""))
                    isRecordsSaved = (objcommand.ExecuteNonQuery <> 0)

                End With
            Next
            objTran.Commit()
            objconnection.Close()
            Return isRecordsSaved
        Catch ex As Exception
            ' As in SavePrelimDeath, the rollback is skipped when the failure happened before the
            ' transaction was started.
            If objTran IsNot Nothing Then objTran.Rollback()
            objappsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objcommand.Dispose()
            objconnection.Dispose()
        End Try
    End Function


End Class
