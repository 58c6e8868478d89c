' Reads and writes antenatal records through OleDb: visit notes, previous-pregnancy history and
' the course of antenatal visits, each tied to a consultation key (OPN_KEY) and a patient number.
' Every method opens its own connection from AppSettings and builds its SQL with table names
' prefixed by the clinical user value, which is re-read into the shared field at the start of each
' call. The load methods return DataTables. On any exception they log through SaveTextToFile and
' return Nothing. SavePrevPregnancies runs its writes in one transaction after first finding or
' creating the consultation, then returns True or False instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Partial Public Class AntenatalDAL
    ''' <summary>
    ''' Table-name prefix shared by all methods of the instance; each method overwrites it from
    ''' GetClinicalUser before building SQL, so it is never used stale.
    ''' </summary>
    Private sClinicalUser As String = ""


    ''' <summary>
    ''' Returns antenatal note rows, newest ANT_DATE first, filtered by consultation or patient,
    ''' doctor, caller context and an optional date range; returns Nothing (not an empty table) when
    ''' anything fails.
    ''' </summary>
    Public Function LoadAntenatalNotes(ByVal OPNKey As Integer, Optional ByVal patientNo As String = "", _
                            Optional ByVal Docode As String = "", Optional ByVal fromdate As DateTime = Nothing, _
                            Optional ByVal todate As DateTime = Nothing, _
                            Optional ByVal sCallfrom As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand
        Dim sqlConnection As OleDbConnection
        sqlConnection = New OleDbConnection
        cmdToExecute = New OleDbCommand

        Dim tbResult As DataTable
        tbResult = New DataTable
        Dim sSql As String = ""
        Dim objDbFunctions As New ClassDbFunctions
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdToExecute.Connection = sqlConnection
            ' The WHERE is left open here; the first condition appended must not start with "and",
            ' which is why one of OPNKey or patientNo is expected.
            sSql = "SELECT * FROM " & sClinicalUser & " ANTENATALNOTES WHERE "
            ' A nonzero OPNKey takes precedence: when it is given, patientNo is ignored entirely,
            ' even if both are supplied.
            If OPNKey <> 0 Then
                sSql &= " OPN_KEY=" & OPNKey & ""
            ElseIf patientNo.Length > 0 Then
                ' Single quotes are doubled so a patient number containing an apostrophe stays
                ' inside the SQL string literal.
                sSql &= " PT_NO='" & patientNo.Replace("'", "''") & "'"
            End If

            If Docode.Length > 0 Then
                sSql &= " and DO_CODE='" & Docode.Replace("'", "''") & "'"
            End If
            ' Rows flagged 'Y' for the requested view are kept, as are rows where both view flags
            ' are null; a row flagged only for the other view is excluded.
            If sCallfrom = "OBSTETRICS" Then
                sSql &= " and (ANC_OBSTETRICS='Y' or ( ANC_OBSTETRICS is null and ANC_OBSTETRICSCHART is null) )"
            End If
            If sCallfrom = "OBSTETRICSCHART" Then
                sSql &= " and (ANC_OBSTETRICSCHART='Y' or ( ANC_OBSTETRICS is null and ANC_OBSTETRICSCHART is null) )"
            End If

            ' An omitted DateTime defaults to DateTime.MinValue, which equals Nothing, so the
            ' range applies only when both ends are given; a single date adds no date filter at
            ' all.
            If fromdate <> Nothing AndAlso todate <> Nothing Then
                ' Dates are written as day/month/year text with invariant culture and parsed back
                ' by TO_DATE with the same mask, so server or thread culture cannot swap day and
                ' month.
                sSql &= " AND ANT_DATE BETWEEN TO_DATE('" & fromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sSql &= " AND  TO_DATE('" & todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            sSql &= " ORDER BY ANT_DATE DESC"

            cmdToExecute.CommandText = sSql

            ' The reader is disposed by the Using block before the connection is closed;
            ' DataTable.Load reads all rows first.
            Using rdrCurrRow As OleDbDataReader = cmdToExecute.ExecuteReader
                tbResult.Load(rdrCurrRow)
            End Using

            sqlConnection.Close()
            Return tbResult
        Catch ex As Exception
            ' The log entry includes the current request's raw URL, so this path expects to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads previous-pregnancy rows for a consultation, falling back to the patient's most recent
    ''' saved set when that consultation has none.
    ''' </summary>
    Public Function LoadPrevPregnancyDetails(Optional ByVal OPNKey As Integer = 0, Optional ByVal PatientNo As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand
        Dim sqlConnection As OleDbConnection
        sqlConnection = New OleDbConnection
        cmdToExecute = New OleDbCommand

        Dim tbResult As DataTable
        tbResult = New DataTable
        Dim retOpnkey As Integer
        Dim sSql As String = ""
        Dim objDbFunctions As New ClassDbFunctions
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdToExecute.Connection = sqlConnection

            ' NVL turns "no rows for this patient" into 0, so retOpnkey is 0 rather than a null
            ' that CInt could not convert.
            sSql = "select nvl(max(ANTENATALNOTES_PREVPREG.opn_key),0) LastOPNKey  from " & sClinicalUser & " ANTENATALNOTES_PREVPREG"
            sSql = sSql & " where pt_no='" & Replace(PatientNo, "'", "''") & "'"
            cmdToExecute.CommandText = sSql
            retOpnkey = CInt(cmdToExecute.ExecuteScalar)

            If OPNKey <> 0 Then
                ' The constant Saved = 'T' and Removed = 'F' columns mark every loaded row as
                ' already stored and not deleted.
                sSql = "SELECT PREVPREG.* ,'T' as Saved , 'F' Removed FROM " & sClinicalUser & " ANTENATALNOTES_PREVPREG PREVPREG WHERE "
                sSql = sSql & " OPN_KEY=" & OPNKey & " "
                sSql &= " ORDER BY OPN_KEY,PP_SLNO"

                cmdToExecute.CommandText = sSql

                Using rdrCurrRow As OleDbDataReader = cmdToExecute.ExecuteReader
                    tbResult.Load(rdrCurrRow)
                End Using
            End If

            ' Fallback: when the requested key yields no rows, or OPNKey was 0, and the patient
            ' has earlier rows, the latest set is returned unless the caller is "SUMMARY".
            ' Example: OPNKey 15 has no rows and the patient's highest key is 12, so rows of
            ' consultation 12 are returned.
            If tbResult.Rows.Count <= 0 AndAlso (retOpnkey > 0 And Not Callfrom = "SUMMARY") Then
                sSql = "SELECT PREVPREG.* ,'T' as Saved , 'F' Removed FROM " & sClinicalUser & " ANTENATALNOTES_PREVPREG PREVPREG WHERE "
                If retOpnkey <> 0 Then
                    sSql = sSql & " OPN_KEY=" & retOpnkey & " "
                End If

                cmdToExecute.CommandText = sSql

                Using rdrCurrRow As OleDbDataReader = cmdToExecute.ExecuteReader
                    tbResult.Load(rdrCurrRow)
                End Using
            End If
            sqlConnection.Close()
            Return tbResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Saves the antenatal header and replaces the previous-pregnancy list for one consultation,
    ''' all in one transaction; returns False after rollback and logging on any failure.
    ''' </summary>
    Public Function SavePrevPregnancies(ByVal OPCosultdto As OpConsultDto, ByVal Antenataldto As AntenatalDTO) As Boolean
        Dim transaction As OleDbTransaction = Nothing

        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand
        Dim OpConsultDAL As OpConsultDAL
        Dim OPCosultdtoExists As OpConsultDto
        Dim sqlConnection As OleDbConnection
        sqlConnection = New OleDbConnection
        cmdToExecute = New OleDbCommand
        OPCosultdtoExists = New OpConsultDto
        OpConsultDAL = New OpConsultDAL

        Dim OPCON_KEY As Integer = 0
        Dim cntResult As Integer
        Dim sSql As String = ""
        cntResult = 0
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            ' The consultation lookup runs before the transaction starts; if it or the connection
            ' open fails, transaction is still Nothing and nothing is rolled back.
            OPCosultdtoExists = OpConsultDAL.GetOpConsultation(OPCosultdto.VisitSlNo, OPCosultdto.PatientNo, OPCosultdto.DoctorCode, "N")


            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            cmdToExecute.Connection = sqlConnection
            transaction = sqlConnection.BeginTransaction
            cmdToExecute.Transaction = transaction

            ' A new consultation is saved on this connection and transaction, so a later failure
            ' also rolls back its creation.
            If OPCosultdtoExists.OpnKey = 0 Then
                OPCosultdto = OpConsultDAL.Save(OPCosultdto, sqlConnection, transaction, "")
            Else
                OPCosultdto = OPCosultdtoExists
            End If

            ' A zero key means the consultation could not be saved; throwing sends control to the
            ' rollback in the Catch block.
            If OPCosultdto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The count decides between updating the existing header and inserting a new one;
            ' previous-pregnancy rows are then rewritten in both cases.
            sSql = "SELECT COUNT(*) FROM " & sClinicalUser & " ANTENATALNOTES WHERE OPN_KEY=" & OPCosultdto.OpnKey & ""
            cmdToExecute.CommandText = sSql

            cntResult = CInt(cmdToExecute.ExecuteScalar)

            With Antenataldto
                If cntResult > 0 Then
                    cmdToExecute.Parameters.Clear()
                    ' OleDb binds "?" markers by position, not by name, so the AddWithValue calls
                    ' below must stay in the same order as the markers.
                    sSql = "UPDATE " & sClinicalUser & " ANTENATALNOTES SET GRAVIDA=?"
                    sSql = sSql & " , PARA=?"
                    sSql = sSql & " , TOT_STILLBIRTH=?"
                    sSql = sSql & " , TOT_LIVE_BIRTH=?"
                    sSql = sSql & " , TOT_ECTOPIC=?"
                    sSql = sSql & " , TOT_ABORTION=?"
                    ' ANTE_EDDATE is stamped with the database's current time on every save rather
                    ' than taken from the DTO.
                    sSql = sSql & " , ANTE_EDDATE=SYSDATE "
                    sSql = sSql & " , US_CODE=?"
                    sSql = sSql & " , ANC_MHCODE=?"
                    sSql = sSql & " , ANN_STARTOPNKEY=?"
                    sSql = sSql & " WHERE OPN_KEY=" & OPCosultdto.OpnKey & ""
                    cmdToExecute.Parameters.AddWithValue("GRAVIDA", ToDbValue(.Gravida))
                    cmdToExecute.Parameters.AddWithValue("PARA", ToDbValue(.Para))
                    cmdToExecute.Parameters.AddWithValue("TOT_STILLBIRTH", ToDbValue(.TotalStillbirths))
                    cmdToExecute.Parameters.AddWithValue("TOT_LIVE_BIRTH", ToDbValue(.TotallivBirth))
                    cmdToExecute.Parameters.AddWithValue("TOT_ECTOPIC", ToDbValue(.TotalEctopic))
                    cmdToExecute.Parameters.AddWithValue("TOT_ABORTION", ToDbValue(.TotalAbortions))
                    cmdToExecute.Parameters.AddWithValue("US_CODE", ToDbValue(CStr(System.Web.HttpContext.Current.Session("USERCODE"))))
                    cmdToExecute.Parameters.AddWithValue("ANC_MHCODE", ToDbValue(CStr(System.Web.HttpContext.Current.Session("HOCODE"))))
                    ' A StartOpnKey of 0 makes this consultation the start of the series, so its
                    ' own key is stored in ANN_STARTOPNKEY.
                    If .StartOpnKey = 0 Then
                        cmdToExecute.Parameters.AddWithValue("ANN_STARTOPNKEY", ToDbValue(OPCosultdto.OpnKey))
                    Else
                        cmdToExecute.Parameters.AddWithValue("ANN_STARTOPNKEY", ToDbValue(.StartOpnKey))
                    End If
                    cmdToExecute.CommandText = sSql

                    cmdToExecute.ExecuteNonQuery()
                    cmdToExecute.Parameters.Clear()

                    ' All existing previous-pregnancy rows for this key are deleted so the loop
                    ' below can reinsert the full list; removed items are simply not reinserted.
                    sSql = "DELETE FROM " & sClinicalUser & " ANTENATALNOTES_PREVPREG WHERE OPN_KEY=" & OPCosultdto.OpnKey & ""
                    cmdToExecute.CommandText = sSql
                    cmdToExecute.ExecuteNonQuery()
                Else
                    ' Twelve "?" markers follow; OPN_KEY, ANT_DATE (from the visit date) and
                    ' ANTE_EDDATE (SYSDATE) are written inline and take no parameter.
                    sSql = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES (OPN_KEY,PT_NO,IP_NO,DO_CODE,ANT_DATE,GRAVIDA,PARA,"
                    sSql &= " TOT_STILLBIRTH,TOT_LIVE_BIRTH,TOT_ECTOPIC,TOT_ABORTION,ANTE_EDDATE,US_CODE,ANC_MHCODE,ANN_STARTOPNKEY)"
                    sSql &= "  values(" & OPCosultdto.OpnKey & ",?,?,"
                    sSql &= " ?,to_date('" & OPCosultdto.VisitDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"
                    sSql &= " ?,?,?,?,"
                    sSql &= "?,?,SYSDATE,?,"
                    sSql &= " ?,"
                    sSql &= "?"
                    sSql &= " )"
                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.Parameters.AddWithValue("PT_NO", ToDbValue(OPCosultdto.PatientNo))
                    cmdToExecute.Parameters.AddWithValue("IP_NO", ToDbValue(OPCosultdto.VisitSlNo))
                    cmdToExecute.Parameters.AddWithValue("DO_CODE", ToDbValue(OPCosultdto.DoctorCode))
                    cmdToExecute.Parameters.AddWithValue("GRAVIDA", ToDbValue(.Gravida))
                    cmdToExecute.Parameters.AddWithValue("PARA", ToDbValue(.Para))
                    cmdToExecute.Parameters.AddWithValue("TOT_STILLBIRTH", ToDbValue(.TotalStillbirths))
                    cmdToExecute.Parameters.AddWithValue("TOT_LIVE_BIRTH", ToDbValue(.TotallivBirth))
                    cmdToExecute.Parameters.AddWithValue("TOT_ECTOPIC", ToDbValue(.TotalEctopic))
                    cmdToExecute.Parameters.AddWithValue("TOT_ABORTION", ToDbValue(.TotalAbortions))
                    cmdToExecute.Parameters.AddWithValue("US_CODE", ToDbValue(CStr(System.Web.HttpContext.Current.Session("USERCODE"))))
                    cmdToExecute.Parameters.AddWithValue("ANC_MHCODE", ToDbValue(CStr(System.Web.HttpContext.Current.Session("HOCODE"))))
                    If .StartOpnKey = 0 Then
                        cmdToExecute.Parameters.AddWithValue("ANN_STARTOPNKEY", ToDbValue(OPCosultdto.OpnKey))
                    Else
                        cmdToExecute.Parameters.AddWithValue("ANN_STARTOPNKEY", ToDbValue(.StartOpnKey))
                    End If
                    cmdToExecute.CommandText = sSql
                    cmdToExecute.ExecuteNonQuery()
                    cmdToExecute.Parameters.Clear()
                End If
                If .lstPrevPreg.Count > 0 Then
                    ' PP_SLNO is renumbered from 1 on each save and counts only kept items.
                    ' Example: three items with the second removed are stored with serial numbers
                    ' 1 and 2.
                    Dim i As Integer = 1
                    For Each item As PrevPregDTO In .lstPrevPreg
                        With item
                            ' Inside this With block, the dot members refer to the list item;
                            ' consultation values are read through OPCosultdto explicitly.
                            If Not .Removed Then
                                sSql = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES_PREVPREG(OPN_KEY,PP_SLNO,PT_NO,IP_NO,DO_CODE,"
                                sSql &= " PP_YEAR,PP_GENDER,PP_GESTAGE,PP_BIRTHWT,PP_DELTYPE,PP_BIRTHPLACE,PP_DURATION,"
                                sSql &= " PP_COMMENTS,PPC_MHCODE,PPC_CURRSTATUS)"

                                ' OPN_KEY and the serial number are inlined, so thirteen "?"
                                ' markers remain, matching the thirteen parameters added below in
                                ' column order.
                                sSql &= " VALUES(" & OPCosultdto.OpnKey & "," & i & ",?,"

                                sSql &= "?,?,?,"

                                sSql &= "?,?,?,"

                                sSql &= "?,?,?,"


                                sSql &= "?,?,?"

                                sSql &= ")"
                                cmdToExecute.Parameters.Clear()
                                cmdToExecute.Parameters.AddWithValue("PT_NO", ToDbValue(OPCosultdto.PatientNo))
                                cmdToExecute.Parameters.AddWithValue("IP_NO", ToDbValue(OPCosultdto.VisitSlNo))
                                cmdToExecute.Parameters.AddWithValue("DO_CODE", ToDbValue(OPCosultdto.DoctorCode))
                                cmdToExecute.Parameters.AddWithValue("PP_YEAR", ToDbValue(.Year))
                                cmdToExecute.Parameters.AddWithValue("PP_GENDER", ToDbValue(.Gender))
                                cmdToExecute.Parameters.AddWithValue("PP_GESTAGE", ToDbValue(.GestAge))
                                cmdToExecute.Parameters.AddWithValue("PP_BIRTHWT", ToDbValue(.birthwt))
                                cmdToExecute.Parameters.AddWithValue("PP_DELTYPE", ToDbValue(.DelivaryType))
                                cmdToExecute.Parameters.AddWithValue("PP_BIRTHPLACE", ToDbValue(.BirthPlace))
                                cmdToExecute.Parameters.AddWithValue("PP_DURATION", ToDbValue(.duration))
                                cmdToExecute.Parameters.AddWithValue("PP_COMMENTS", ToDbValue(.Comments))
                                cmdToExecute.Parameters.AddWithValue("PPC_MHCODE", ToDbValue(CStr(System.Web.HttpContext.Current.Session("HOCODE"))))
                                cmdToExecute.Parameters.AddWithValue("PPC_CURRSTATUS", ToDbValue(.CurrentStatus))
                                cmdToExecute.CommandText = sSql
                                cmdToExecute.ExecuteNonQuery()
                                cmdToExecute.Parameters.Clear()
                                i = i + 1
                            End If
                        End With
                    Next
                End If
            End With

            ' Commit only after the header and every list row succeeded; any exception above skips
            ' it and rolls everything back.
            transaction.Commit()
            sqlConnection.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then
                If transaction IsNot Nothing Then transaction.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmdToExecute.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads antenatal course rows either for one consultation or for a patient's other
    ''' consultations. The date columns come back as dd/mm/yyyy text, and each row is tagged as
    ''' saved and not removed.
    ''' </summary>
    Public Function LoadAntenatalCourse(Optional ByVal OPNKey As Integer = 0, Optional ByVal PatientNo As String = "", Optional ByVal sAscendOrder As String = "N", Optional ByVal nstartOpnkey As Long = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand
        Dim sqlConnection As OleDbConnection
        sqlConnection = New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim tbResult As DataTable
        tbResult = New DataTable

        Dim sSql As String = ""
        Dim objDbFunctions As New ClassDbFunctions
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString
            sqlConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmdToExecute.Connection = sqlConnection
            ' Without a patient number only OPNKey is used, and sAscendOrder and nstartOpnkey have
            ' no effect; no ORDER BY is applied on this path.
            If PatientNo.Length = 0 Then
                ' AC_DATE is returned twice: raw as ACDATE for sorting and as formatted text under
                ' the AC_DATE name for display.
                sSql = "SELECT AC_DATE ACDATE,to_char(AC_DATE,'dd/mm/yyyy') AC_DATE,PT_NO,OPN_KEY,IP_NO,DO_CODE,"
                sSql &= "AC_WEIGHT,AC_URINESUG,AC_SLNO,AC_SIGN,to_char(AND_RETVISIT,'dd/mm/yyyy') AND_RETVISIT,AC_PRESENTN,AC_ODEMAFT,"
                sSql &= "AC_HRISK, AC_HB, AC_GESTAGEU, AC_GESTAGE, AC_FUNDALHT, AC_FH, AC_COMM, AC_BP, ACC_MHCODE, ACC_LIQUORSTATE, "
                sSql &= " 'T' as Saved, 'F' as Removed,ACC_COMPLAINTS,ACC_UT FROM " & sClinicalUser & " ANTENATALNOTES_COURSE COURSE WHERE COURSE.OPN_KEY=" & OPNKey & ""
            Else
                sSql = "SELECT AC_DATE ACDATE,to_char(AC_DATE,'dd/mm/yyyy') AC_DATE,PT_NO,OPN_KEY,IP_NO,DO_CODE,"
                sSql &= "AC_WEIGHT,AC_URINESUG,AC_SLNO,AC_SIGN,to_char(AND_RETVISIT,'dd/mm/yyyy') AND_RETVISIT,AC_PRESENTN,AC_ODEMAFT,"
                sSql &= "AC_HRISK, AC_HB, AC_GESTAGEU, AC_GESTAGE, AC_FUNDALHT, AC_FH, AC_COMM, AC_BP, ACC_MHCODE, ACC_LIQUORSTATE, "
                sSql &= "'T' as Saved, 'F' as Removed,ACC_COMPLAINTS,ACC_UT FROM " & sClinicalUser & " ANTENATALNOTES_COURSE COURSE "
                sSql &= " WHERE COURSE.pt_no='" & PatientNo.Replace("'", "''") & "' "
                ' With a patient number, OPNKey excludes that consultation's rows, so the result
                ' is the patient's other visits.
                If OPNKey <> 0 Then
                    sSql &= " AND COURSE.OPN_KEY <> " & OPNKey & ""
                End If
                ' Restricts the result to consultations from the given starting key onward, on the
                ' assumption that later consultations have larger keys.
                If nstartOpnkey <> 0 Then
                    sSql &= " AND COURSE.OPN_KEY >= " & nstartOpnkey & ""
                End If

                ' Sorting uses the raw ACDATE because the text AC_DATE would sort by day of month
                ' first; only "Y" gives ascending order.
                If sAscendOrder = "Y" Then
                    sSql &= " ORDER BY ACDATE "
                Else
                    sSql &= " ORDER BY ACDATE DESC"
                End If

            End If

            cmdToExecute.CommandText = sSql

            Using rdrCurrRow As OleDbDataReader = cmdToExecute.ExecuteReader
                tbResult.Load(rdrCurrRow)
            End Using

            sqlConnection.Close()
            Return tbResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Converts Nothing to DBNull so an absent reference value is stored as SQL NULL; value types
    ''' such as Integer are never Nothing and pass through unchanged, so 0 is stored as 0.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

End Class
