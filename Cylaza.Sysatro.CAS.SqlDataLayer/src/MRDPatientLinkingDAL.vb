' Reads and writes patient links and the patient blocks that follow from them, through OleDb with
' Oracle SQL (decode, nvl, to_date, dual, ROWNUM) over the PATIENT, SALUTATION, PATIENTMERGEDETL
' and BLOCKPATIENT tables. A caller looks up a main patient, searches candidate relatives by
' address, and loads the links already saved. It then passes the edited list to Save, which
' rewrites the links and BLOCKPATIENT rows in one transaction. CheckPatientMessage later reads
' back the stop messages that Save writes. Each method opens and disposes its own connection, so
' the methods need no call order and share only the sClinicalUser field. Save and the error
' logging read HttpContext.Current, so the code expects to run inside a web request that has a
' session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Public Class MRDPatientLinkingDAL

#Region "Variable"
    ''' <summary>
    ''' Overwritten with AppSettings.GetClinicalUser() near the start of GetPatient, Save,
    ''' LoadPatientLinking and LoadSearchPatients; being an instance field, its value is shared by
    ''' every call made on the same instance.
    ''' </summary>
    Dim sClinicalUser As String = ""
#End Region

#Region "Public Methods"

    ' Purpose      : To Load Patient Details
    Public Function GetPatient(ByVal PatientNo As String) As DataTable

        ' Each call builds its own settings, connection and command; nothing is kept between
        ' calls, and Finally disposes the command and connection whether the query succeeds or
        ' fails.
        Dim appSett As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim Count As Integer = 0
        Dim sql As String = ""
        Try

            MyConnection.ConnectionString = appSett.GetConnectionString()
            MyConnection.Open()
            sClinicalUser = appSett.GetClinicalUser()
            MyCommand.Connection = MyConnection
            ' A NULL sex becomes 'M' and so 'Male', and any unlisted code becomes 'Other'. The age
            ' text keeps only the largest non-zero unit: years 0, months 5, days 12 gives '5
            ' Months'; all three zero gives '', which Oracle treats as NULL.
            sql = "Select patient.sa_code ,salutation.sac_alias, initcap(ptc_ptname)ptc_ptname , decode(nvl(PTC_SEX,'M'),'M','Male','F','Female','T','Transgender','O','Other','Other') Gender , decode ( nvl ( patient.PTN_YEARAGE , 0 ) , 0 , decode ( nvl ( patient.PTN_MONTHAGE , 0 ) , 0 ,"
            sql = sql & "decode ( nvl ( patient.PTN_DAYAGE , 0 ) , 0 , '' , to_char ( patient.PTN_DAYAGE ) || ' Days' ) , to_char ( patient.PTN_MONTHAGE ) || ' Months' ) , "
            sql = sql & " to_char ( patient.PTN_YEARAGE ) || ' Years' ) age ,    "
            ' The raw day, month and year counts are also returned, each with NULL turned into 0,
            ' so a caller can rebuild the age in another form.
            sql = sql & " NVL (patient.PTN_DAYAGE, 0) DayAge,nvl(patient.PTN_MONTHAGE, 0)MonthAge,NVL (patient.PTN_YEARAGE, 0)YearAge, initcap(PTC_LOADD1)PTC_LOADD1 , initcap(PTC_LOADD2) PTC_LOADD2 , initcap(PTC_LOADD3)PTC_LOADD3 , initcap(PTC_LOADD4) PTC_LOADD4 , PTC_MOBILE "
            sql = sql & "From Patient ,salutation"
            ' OleDb binds '?' placeholders by position, not by the name passed to AddWithValue, so
            ' parameters must be added in the order their placeholders appear.
            sql = sql & " Where pt_no =? "
            sql = sql & " and salutation.sa_code =patient.sa_code "
            MyCommand.CommandText = sql
            ' A Nothing patient number is sent as an empty string, which Oracle compares as NULL,
            ' so no row matches.
            MyCommand.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))

            ' Load copies the rows and the column schema into dt; an unknown patient number yields
            ' a table that has columns but no rows.
            Using MyReader As OleDbDataReader = MyCommand.ExecuteReader
                dt.Load(MyReader)
            End Using
            MyConnection.Close()
            Return dt

        Catch ex As Exception
            ' The log entry names the class, the method and the request's RawUrl; reading
            ' HttpContext.Current.Request means this path expects a current web request.
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException of the rethrown one.
            Throw New Exception("Failed to Get PatientDetails", ex)
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces all links of PatientNo with the list entries not marked IsRemoved and keeps
    ''' BLOCKPATIENT in step, in one transaction. Returns True after commit; on any exception it
    ''' rolls back, logs, and leaves the Catch without a Return, so VB returns the Boolean default
    ''' False instead of throwing.
    ''' </summary>
    Public Function Save(ByVal PatientNo As String, ByVal lstPatientLinking As List(Of MRDPatientLInkingDTO)) As Boolean


        ' Stays Nothing until BeginTransaction runs; if opening the connection fails, the Catch
        ' sees Nothing and skips the rollback.
        Dim OleDbTransaction As OleDbTransaction
        Dim appSett As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim sql As String = ""
        Try
            sClinicalUser = appSett.GetClinicalUser()
            MyConnection.ConnectionString = appSett.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            OleDbTransaction = MyConnection.BeginTransaction()
            ' Every statement below runs on this one command and transaction, so a failure in any
            ' entry also undoes the opening delete and all earlier inserts.
            MyCommand.Transaction = OleDbTransaction
            ' All existing links of the main patient are deleted first, so the list is written
            ' back in full rather than merged; an entry left out of the list is simply dropped.
            sql = "DELETE FROM PATIENTMERGEDETL WHERE PTC_MAINPTNO=?"
            MyCommand.CommandText = sql
            MyCommand.Parameters.Clear()
            MyCommand.Parameters.AddWithValue("MainPtNo", If(PatientNo, ""))
            MyCommand.ExecuteNonQuery()
            Dim count As Integer
            Dim Total As Double
            ' An empty list leaves the main patient with no links after commit; a Nothing list
            ' throws on Count, and Save then returns False.
            For i = 0 To lstPatientLinking.Count - 1

                If Not lstPatientLinking(i).IsRemoved Then
                    Dim Mergecount As Integer
                    MyCommand.Parameters.Clear()
                    ' The SQL text and the parameters are built side by side so that each '?' is
                    ' followed by the AddWithValue that fills it; keep the two in step when
                    ' changing columns, since OleDb matches them by position.
                    sql = "INSERT INTO PATIENTMERGEDETL (PTC_MAINPTNO,PTC_SUBPTNO,PTC_RELATION,DATAFROM,"
                    sql = sql & "PTD_EDITDATE,PTD_DATE,MH_CODE,US_CODE"
                    sql = sql & ")"
                    sql = sql & "VALUES(?,?,"
                    MyCommand.Parameters.AddWithValue("MainPtNo", If(PatientNo, ""))
                    MyCommand.Parameters.AddWithValue("SubPtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                    sql = sql & " ?,?,"
                    MyCommand.Parameters.AddWithValue("Relation", If(lstPatientLinking(i).Relation, ""))
                    MyCommand.Parameters.AddWithValue("DataFrom", If(lstPatientLinking(i).DataFrom, ""))
                    sql = sql & "to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    ' Dates are sent as invariant-culture strings and parsed by to_date with the
                    ' matching pattern, so server and thread date settings play no part in the
                    ' conversion.
                    MyCommand.Parameters.AddWithValue("EditDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

                    ' When EntryDate equals Nothing (its default value), the date part of EditDate
                    ' is stored instead; both branches add the same SQL and differ only in the
                    ' value bound.
                    If lstPatientLinking(i).EntryDate <> Nothing Then
                        sql = sql & "to_date(?,'dd/MM/yyyy'),"
                        MyCommand.Parameters.AddWithValue("EntryDate", lstPatientLinking(i).EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        sql = sql & "to_date(?,'dd/MM/yyyy'),"
                        MyCommand.Parameters.AddWithValue("EntryDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    sql = sql & "?,?"
                    ' The hospital and user codes come from the session keys 'hoCode' and
                    ' 'UserCode'; a missing key becomes an empty string through Convert.ToString.
                    MyCommand.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session.Item("hoCode")))
                    MyCommand.Parameters.AddWithValue("UsCode", Convert.ToString(HttpContext.Current.Session.Item("UserCode")))
                    sql = sql & ")"
                    MyCommand.CommandText = sql
                    MyCommand.ExecuteNonQuery()
                    ' This runs after the insert, so a link just saved with relation 'SF' is
                    ' counted itself and keeps the block. Only when no row links this sub patient
                    ' as 'SF' are its merge-created block rows (PTC_PTMERGE 'Y', PTC_DATAFROM 'M')
                    ' removed.
                    sql = "select count(*) from patientmergedetl where ptc_subptno=? and  ptc_relation='SF'"
                    MyCommand.CommandText = sql
                    MyCommand.Parameters.Clear()
                    MyCommand.Parameters.AddWithValue("SubPtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                    ' ExecuteScalar returns an Object, and the count is converted implicitly to
                    ' Integer on assignment.
                    Mergecount = MyCommand.ExecuteScalar()
                    If Mergecount = 0 Then
                        sql = "DELETE FROM BLOCKPATIENT WHERE PT_NO=? and PTC_PTMERGE='Y' AND PTC_DATAFROM='M'"
                        MyCommand.CommandText = sql
                        MyCommand.Parameters.Clear()
                        MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                        MyCommand.ExecuteNonQuery()
                    End If

                    ' Only 'SF' links block the sub patient in favour of the main patient; other
                    ' relation codes get the link row alone.
                    If lstPatientLinking(i).Relation = "SF" Then
                        Total = 0D
                        ' F_CHK_DUE is a database function called with the sub patient and the
                        ' hospital code; its scalar result is taken as the amount due.
                        sql = "Select F_CHK_DUE (?,?) from dual "
                        MyCommand.CommandText = sql
                        MyCommand.Parameters.Clear()
                        MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                        MyCommand.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session.Item("hoCode")))
                        Total = MyCommand.ExecuteScalar
                        ' A positive amount adds a non-stopping note (PTC_STOP 'N', PTC_PTMERGE
                        ' 'N') to the main patient: a result of 250 gives the description 'The
                        ' patient already have a due of Rs. 250'. No earlier row is checked, so
                        ' each such save adds one more.
                        If Total > 0 Then
                            MyCommand.Parameters.Clear()
                            sql = "INSERT INTO BLOCKPATIENT(PT_NO,PTC_DESC,US_CODE,PTC_STOP,PTD_DATE,BLD_DATE,PTC_MHCODE,PTC_PTMERGE,PTC_DATAFROM)"
                            sql = sql & "VALUES(?,?,"
                            MyCommand.Parameters.AddWithValue("PtNo", If(PatientNo, ""))
                            MyCommand.Parameters.AddWithValue("PtcDesc", "The patient already have a due of Rs. " & Total)
                            sql = sql & " ?,'N',to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            MyCommand.Parameters.AddWithValue("UsCode", Convert.ToString(HttpContext.Current.Session.Item("UserCode")))
                            MyCommand.Parameters.AddWithValue("PtdDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & "to_date(?,'dd/MM/yyyy'),"
                            MyCommand.Parameters.AddWithValue("BldDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & "?,'N',?"
                            MyCommand.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session.Item("hoCode")))
                            MyCommand.Parameters.AddWithValue("DataFrom", If(lstPatientLinking(i).DataFrom, ""))
                            sql = sql & ")"
                            MyCommand.CommandText = sql
                            MyCommand.ExecuteNonQuery()
                        End If

                        ' The sub patient gets one of two writes: an insert when it has no
                        ' BLOCKPATIENT row, otherwise an update of every row it has. Both set
                        ' PTC_STOP and PTC_PTMERGE to 'Y' with a message that points to the main
                        ' patient ID.
                        sql = "SELECT COUNT(*) FROM BLOCKPATIENT WHERE PT_NO=? "
                        MyCommand.CommandText = sql
                        MyCommand.Parameters.Clear()
                        MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                        count = MyCommand.ExecuteScalar()
                        MyCommand.Parameters.Clear()
                        If count = 0 Then
                            sql = "INSERT INTO BLOCKPATIENT(PT_NO,PTC_DESC,US_CODE,PTC_STOP,PTD_DATE,BLD_DATE,PTC_MHCODE,PTC_PTMERGE,PTC_DATAFROM)"
                            sql = sql & "VALUES(?,?,"
                            MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                            MyCommand.Parameters.AddWithValue("PtcDesc", "This Patient ID " & lstPatientLinking(i).RelativePatNo & " is presently blocked.Use the Patient ID " & PatientNo & ".")
                            sql = sql & " ?,'Y',to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            MyCommand.Parameters.AddWithValue("UsCode", Convert.ToString(HttpContext.Current.Session.Item("UserCode")))
                            MyCommand.Parameters.AddWithValue("PtdDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & "to_date(?,'dd/MM/yyyy'),"
                            MyCommand.Parameters.AddWithValue("BldDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & "?,'Y',?"
                            MyCommand.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session.Item("hoCode")))
                            MyCommand.Parameters.AddWithValue("DataFrom", If(lstPatientLinking(i).DataFrom, ""))
                            sql = sql & ")"
                        Else
                            ' In the UPDATE, PT_NO is bound last because its placeholder sits in
                            ' the WHERE clause after all the SET values. PTD_DATE here keeps only
                            ' the date, while the insert branch stores the date and time.
                            sql = "UPDATE BLOCKPATIENT SET PTC_DESC=?,"
                            MyCommand.Parameters.AddWithValue("PtcDesc", "This Patient ID " & lstPatientLinking(i).RelativePatNo & " is presently blocked.Use the Patient ID " & PatientNo & ".")
                            sql = sql & " US_CODE= ?,PTC_STOP='Y',"
                            MyCommand.Parameters.AddWithValue("UsCode", Convert.ToString(HttpContext.Current.Session.Item("UserCode")))
                            sql = sql & " PTD_DATE=to_date(?,'dd/MM/yyyy'),"
                            MyCommand.Parameters.AddWithValue("PtdDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & " BLD_DATE=to_date(?,'dd/MM/yyyy'),"
                            MyCommand.Parameters.AddWithValue("BldDate", lstPatientLinking(i).EditDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & " PTC_MHCODE=?,PTC_PTMERGE='Y',PTC_DATAFROM=?"
                            MyCommand.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session.Item("hoCode")))
                            MyCommand.Parameters.AddWithValue("DataFrom", If(lstPatientLinking(i).DataFrom, ""))
                            sql = sql & " WHERE PT_NO=?"
                            MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                        End If
                        ' Both branches leave their statement in sql and its parameters on the
                        ' command, so this one execute serves either branch.
                        MyCommand.CommandText = sql
                        MyCommand.ExecuteNonQuery()


                    End If
                Else
                    ' Removed entries were already deleted by the opening DELETE, so this count
                    ' sees only 'SF' links from other main patients; when there are none, the
                    ' merge-created block on the sub patient is lifted.
                    Dim cntperson As Integer
                    sql = "select count(*) from patientmergedetl where ptc_subptno=? and  ptc_relation='SF'"
                    MyCommand.CommandText = sql
                    MyCommand.Parameters.Clear()
                    MyCommand.Parameters.AddWithValue("SubPtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                    cntperson = MyCommand.ExecuteScalar()
                    If cntperson = 0 Then
                        sql = "DELETE FROM BLOCKPATIENT WHERE PT_NO=? and PTC_PTMERGE='Y' AND PTC_DATAFROM='M'"
                        MyCommand.CommandText = sql
                        MyCommand.Parameters.Clear()
                        MyCommand.Parameters.AddWithValue("PtNo", If(lstPatientLinking(i).RelativePatNo, ""))
                        MyCommand.ExecuteNonQuery()
                    End If

                End If


            Next
            ' Commit happens only after every entry has been processed, so callers never see a
            ' partly saved list.
            OleDbTransaction.Commit()
            MyConnection.Close()
            Return True

        Catch ex As Exception
            ' Rolling back also undoes the opening delete, so the links saved before this call
            ' remain.
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()


            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                   & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                   & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patients linked to main patient PatientNo as a display table. The inner join to
    ''' PATIENT and SALUTATION leaves out a link whose sub patient or salutation row is missing.
    ''' </summary>
    Public Function LoadPatientLinking(ByVal PatientNo As String) As DataTable

        Dim appSett As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim dt1 As DataTable
        Dim dt2 As DataTable
        Dim sql As String = ""
        dt1 = New DataTable
        dt2 = New DataTable
        Try
            sClinicalUser = appSett.GetClinicalUser()
            MyConnection.ConnectionString = appSett.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            ' PtdDate is formatted here as dd/mm/yyyy text, and ORDER BY uses this alias, so rows
            ' are sorted on that text character by character rather than by date value.
            sql = "     SELECT to_char(PATIENTMERGEDETL.ptd_date,'dd/mm/yyyy') " & " PtdDate,"
            sql = sql & " PATIENTMERGEDETL.PTC_SUBPTNO PatientNo, "
            sql = sql & " PATIENTMERGEDETL.PTC_RELATION RelationCode," & "patient.sa_code ,initcap(salutation.sac_alias)sac_alias,"
            sql = sql & " initcap(ptc_ptname) ptc_ptname , decode(nvl(PTC_SEX,'M'),'M','Male','F','Female','T','Transgender','O','Other','Other') Gender , "
            sql = sql & " decode ( nvl ( patient.PTN_YEARAGE , 0 ) , 0 , decode ( nvl ( patient.PTN_MONTHAGE , 0 ) , 0 ,"
            sql = sql & " decode ( nvl ( patient.PTN_DAYAGE , 0 ) , 0 , '' , to_char ( patient.PTN_DAYAGE ) || ' Days' ) , to_char ( patient.PTN_MONTHAGE ) || ' Months' ) , "
            sql = sql & " to_char ( patient.PTN_YEARAGE ) || ' Years' ) age ,"
            sql = sql & "NVL (patient.PTN_DAYAGE, 0) DayAge,nvl(patient.PTN_MONTHAGE, 0)MonthAge,NVL (patient.PTN_YEARAGE, 0)YearAge,"
            sql = sql & " initcap(PTC_LOADD1)PTC_LOADD1 ,"
            sql = sql & " initcap(PTC_LOADD2)PTC_LOADD2 ,"
            sql = sql & " initcap(PTC_LOADD3)PTC_LOADD3 ,"
            sql = sql & " initcap(PTC_LOADD4)PTC_LOADD4 ,"
            sql = sql & " PTC_MOBILE"
            sql = sql & " FROM PATIENTMERGEDETL,patient,salutation "
            sql = sql & " WHERE  PATIENTMERGEDETL.PTC_SUBPTNO=PATIENT.PT_NO"
            sql = sql & " AND  salutation.sa_code =patient.sa_code "
            sql = sql & " AND PTC_MAINPTNO=? "
            sql = sql & " ORDER BY PtdDate"

            MyCommand.CommandText = sql
            MyCommand.Parameters.AddWithValue("MainPtNo", If(PatientNo, ""))
            Using MyReader As OleDbDataReader = MyCommand.ExecuteReader
                dt1.Load(MyReader)
            End Using
            ' Columns added by name alone are String columns, so every value copied below is
            ' stored as text, including IsComboVisible and the age counts.
            dt2.Columns.Add("PatientNo")
            dt2.Columns.Add("PatientName")
            dt2.Columns.Add("Gender")
            dt2.Columns.Add("Age")
            dt2.Columns.Add("Address")
            dt2.Columns.Add("Mobile")
            dt2.Columns.Add("Relation")
            dt2.Columns.Add("RelationCode")
            dt2.Columns.Add("EntryDate")
            dt2.Columns.Add("IsComboVisible")
            dt2.Columns.Add("DayAge")
            dt2.Columns.Add("MonthAge")
            dt2.Columns.Add("YearAge")
            dt2.Columns.Add("AgeGender")


            ' When the query finds nothing, the table is returned with its columns and no rows.
            If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then
                For Each Row As DataRow In dt1.Rows()
                    Dim NewRow As DataRow
                    NewRow = dt2.NewRow


                    If Not IsDBNull(Row.Item("PatientNo")) Then
                        NewRow("PatientNo") = Row.Item("PatientNo")
                    End If

                    ' PatientName is the salutation alias, a space and the name when the alias
                    ' exists; a NULL name leaves PatientName as DBNull.
                    If Not IsDBNull(Row.Item("ptc_ptname")) Then
                        If Not IsDBNull(Row.Item("sac_alias")) Then
                            NewRow("PatientName") = Row.Item("sac_alias") & " " & Row.Item("ptc_ptname")
                        Else
                            NewRow("PatientName") = Row.Item("ptc_ptname")
                        End If

                    End If

                    If Not IsDBNull(Row.Item("Gender")) Then
                        NewRow("Gender") = Row.Item("Gender")
                    Else
                        NewRow("Gender") = String.Empty
                    End If

                    If Not IsDBNull(Row.Item("PTC_MOBILE")) Then
                        NewRow("Mobile") = Row.Item("PTC_MOBILE")
                    Else
                        NewRow("Mobile") = String.Empty
                    End If

                    If Not IsDBNull(Row.Item("RelationCode")) Then
                        NewRow("RelationCode") = Row.Item("RelationCode")
                    Else
                        NewRow("RelationCode") = String.Empty
                    End If
                    ' An unlisted code leaves Relation as DBNull while RelationCode keeps the raw
                    ' code.
                    If NewRow("RelationCode") <> "" Then

                        Select Case NewRow("RelationCode")

                            Case "FT"
                                NewRow("Relation") = "Father"
                            Case "MT"
                                NewRow("Relation") = "Mother"
                            Case "HB"
                                NewRow("Relation") = "Husband"
                            Case "WF"
                                NewRow("Relation") = "Wife"
                            Case "UL"
                                NewRow("Relation") = "Uncle"
                            Case "CD"
                                NewRow("Relation") = "Child"
                            Case "SF"
                                NewRow("Relation") = "Self"
                            Case "DR"
                                NewRow("Relation") = "Donor"
                            Case "SG"
                                NewRow("Relation") = "Surrogate"

                        End Select
                    End If
                    If Not IsDBNull(Row.Item("PtdDate")) Then
                        NewRow("EntryDate") = Row.Item("PtdDate")
                    End If


                    ' Address joins the lines that are present with ' , ' after the first one.
                    If Not IsDBNull(Row.Item("PTC_LOADD1")) Then
                        NewRow("Address") = Row.Item("PTC_LOADD1")
                    End If
                    If Not IsDBNull(Row.Item("PTC_LOADD2")) Then
                        NewRow("Address") = NewRow("Address") & " , " & Row.Item("PTC_LOADD2")
                    End If
                    If Not IsDBNull(Row.Item("PTC_LOADD3")) Then
                        NewRow("Address") = NewRow("Address") & " , " & Row.Item("PTC_LOADD3")
                    End If
                    If Not IsDBNull(Row.Item("PTC_LOADD4")) Then
                        NewRow("Address") = NewRow("Address") & " , " & Row.Item("PTC_LOADD4")
                    End If

                    If Not IsDBNull(Row.Item("DayAge")) Then
                        NewRow("DayAge") = Row("DayAge").ToString()
                    End If
                    If Not IsDBNull(Row.Item("MonthAge")) Then
                        NewRow("MonthAge") = Row("MonthAge").ToString()
                    End If
                    If Not IsDBNull(Row.Item("YearAge")) Then
                        NewRow("YearAge") = Row("YearAge").ToString()
                    End If
                    ' Age is rebuilt from the three counts rather than taken from the SQL text: 3
                    ' years, 2 months and 0 days gives '3Y 2M 0D'. The SQL age is NULL only when
                    ' all three counts are zero, and Age is then empty.
                    If Not IsDBNull(Row.Item("age")) Then
                        NewRow("Age") = NewRow("YearAge") & "Y " & NewRow("MonthAge") & "M " + NewRow("DayAge") & "D"
                    Else
                        NewRow("Age") = String.Empty
                    End If
                    ' False marks rows that are saved links; LoadSearchPatients sets True on its
                    ' search results.
                    NewRow("IsComboVisible") = False
                    ' With Age '3Y 2M 0D' and Gender 'Male', AgeGender is '3Y 2M 0D/Male'; with an
                    ' empty Age it is the gender alone.
                    If NewRow("Age") <> String.Empty Then
                        NewRow("AgeGender") = NewRow("Age") & "/" & NewRow("Gender")
                    Else
                        NewRow("AgeGender") = NewRow("Gender")
                    End If

                    dt2.Rows.Add(NewRow)
                Next
                ' AcceptChanges marks the added rows Unchanged, so the returned table reports no
                ' pending changes.
                dt2.AcceptChanges()

            End If


            ' The connection is not closed here; disposing it in Finally closes it.
            Return dt2

        Catch ex As Exception


            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadPatientLinking:" & ex.Message, ex)

        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds other patients with an address line that starts with Address, leaving out PatientNo
    ''' itself. Returns them in the display shape of LoadPatientLinking, without the relation
    ''' columns.
    ''' </summary>
    Public Function LoadSearchPatients(ByVal PatientNo As String, ByVal Address As String) As DataTable

        Dim appSett As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim dt1 As DataTable
        Dim dt2 As DataTable
        Dim sql As String = ""
        dt1 = New DataTable
        dt2 = New DataTable
        Try
            sClinicalUser = appSett.GetClinicalUser()
            MyConnection.ConnectionString = appSett.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection

            sql &= " SELECT "
            sql &= " PATIENT.PT_NO PatientNo, " & " PATIENT.PTD_DATE ,initcap(PATIENT.PTC_PTNAME)PTC_PTNAME "
            sql &= ", decode(nvl(PTC_SEX,'M'),'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, initcap((decode(nvl(PTC_LOADD1,''),'',' ',PTC_LOADD1)) || "
            sql &= " (decode(nvl(PTC_LOADD2,''),'',' ',','||PTC_LOADD2))|| (decode(nvl(PTC_LOADD3,''),'',' ',','||PTC_LOADD3))||"
            sql &= " (decode(nvl(PTC_LOADD4,''),'',' ',','||PTC_LOADD4)) ) addr , PATIENT.PTC_LOPIN , "
            sql &= " patient.PTC_MOBILE, "
            ' Unlike GetPatient, age here always has all three parts, for example '0Y 5M 12D'.
            sql &= "  NVL (patient.PTN_YEARAGE, 0)||'Y '||NVL (patient.PTN_MONTHAGE, 0)||'M '||NVL (patient.PTN_DAYAGE, 0)||'D' age,"
            sql &= " NVL (patient.PTN_YEARAGE, 0) YearAge,"
            sql &= " NVL (patient.PTN_YEARAGE, 0)||'Y '||NVL (patient.PTN_MONTHAGE, 0)||'M '||NVL (patient.PTN_DAYAGE, 0)||'D'||'/'||DECODE (NVL (PTC_SEX, 'M'),'M','Male','F','Female','T','Transgender','O','Other','Other')  AgeGender,"
            sql &= " PATIENT.PTC_LOPHONE , " & "  SALUTATION.SAC_ALIAS , "
            sql &= "   " & " PATIENT.SA_CODE " & "   " & "FROM PATIENT , " & " SALUTATION  "
            sql &= " WHERE ( SALUTATION.SA_CODE = PATIENT.SA_CODE ) and"
            sql &= "   " & "PATIENT.pt_no <> ? and "
            ' A patient matches when any one of its four uppercased lines is like the pattern; a
            ' NULL line is compared as the literal '%'.
            sql &= "((( upper(nvl(PATIENT.PTC_LOADD1,'%')) like ?) or"
            sql &= " (upper (NVL(PATIENT.PTC_LOADD2,'%')) like ? )  OR ( upper (NVL(PATIENT.PTC_LOADD3,'%')) like ? ) or "
            sql &= "  (upper( NVL(PATIENT.PTC_LOADD4,'%')) like ?) )) "
            sql &= "     ORDER BY PTC_PTNAME  ASC  "
            ' ROWNUM is applied in the outer query after the inner ORDER BY, so the result is at
            ' most the first 49 patients by name.
            sql = "SELECT * FROM (" & sql & ") WHERE ROWNUM < 50"

            MyCommand.CommandText = sql
            MyCommand.Parameters.AddWithValue("PtNo", If(PatientNo, ""))
            ' Address must not be Nothing, because ToUpper is called on it directly and the error
            ' is logged and rethrown. An empty Address gives the pattern '%', which matches every
            ' patient except PatientNo, still capped at 49 rows.
            MyCommand.Parameters.AddWithValue("Address1", Address.ToUpper() & "%")
            MyCommand.Parameters.AddWithValue("Address2", Address.ToUpper() & "%")
            MyCommand.Parameters.AddWithValue("Address3", Address.ToUpper() & "%")
            MyCommand.Parameters.AddWithValue("Address4", Address.ToUpper() & "%")
            Using MyReader As OleDbDataReader = MyCommand.ExecuteReader
                dt1.Load(MyReader)
            End Using
            dt2.Columns.Add("PatientNo")
            dt2.Columns.Add("PatientName")
            dt2.Columns.Add("Gender")
            dt2.Columns.Add("Age")
            dt2.Columns.Add("Address")
            dt2.Columns.Add("Mobile")
            dt2.Columns.Add("IsComboVisible")
            dt2.Columns.Add("YearAge")
            dt2.Columns.Add("AgeGender")
            If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then
                For Each Row As DataRow In dt1.Rows()

                    Dim NewRow As DataRow
                    NewRow = dt2.NewRow


                    If Not IsDBNull(Row.Item("PatientNo")) Then
                        NewRow("PatientNo") = Row.Item("PatientNo")
                    End If

                    If Not IsDBNull(Row.Item("ptc_ptname")) Then
                        If Not IsDBNull(Row.Item("sac_alias")) Then
                            NewRow("PatientName") = Row.Item("sac_alias") & " " & Row.Item("ptc_ptname")
                        Else
                            NewRow("PatientName") = Row.Item("ptc_ptname")
                        End If

                    End If

                    If Not IsDBNull(Row.Item("Gender")) Then
                        NewRow("Gender") = Row.Item("Gender")
                    Else
                        NewRow("Gender") = String.Empty
                    End If
                    If Not IsDBNull(Row.Item("age")) Then
                        NewRow("Age") = Row.Item("age")
                    Else
                        NewRow("Age") = String.Empty
                    End If
                    If Not IsDBNull(Row.Item("PTC_MOBILE")) Then
                        NewRow("Mobile") = Row.Item("PTC_MOBILE")
                    Else
                        NewRow("Mobile") = String.Empty
                    End If
                    If Not IsDBNull(Row.Item("addr")) Then
                        NewRow("Address") = Row.Item("addr")
                    End If
                    ' True marks these rows as search results, as against the saved links from
                    ' LoadPatientLinking.
                    NewRow("IsComboVisible") = True
                    If Not IsDBNull(Row.Item("YearAge")) Then
                        NewRow("YearAge") = Row.Item("YearAge")
                    Else
                        NewRow("YearAge") = 0
                    End If
                    If Not IsDBNull(Row.Item("AgeGender")) Then
                        NewRow("AgeGender") = Row.Item("AgeGender")
                    Else
                        NewRow("AgeGender") = String.Empty
                    End If

                    dt2.Rows.Add(NewRow)
                Next
                dt2.AcceptChanges()
            End If


            Return dt2

        Catch ex As Exception

            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
            & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadPatientLinking:" & ex.Message, ex)

        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stop messages for ptno from merge blocks (PTC_STOP 'Y' and PTC_PTMERGE 'Y'), as
    ''' Save writes them for 'SF' sub patients, in one column named descr. On any error it logs and
    ''' returns Nothing instead of throwing, so callers must check for Nothing as well as for an
    ''' empty table.
    ''' </summary>
    Public Function CheckPatientMessage(ByVal ptno As String) As DataTable

        Dim appSett As New AppSettings
        Dim myconnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""
        Try
            myconnection.ConnectionString = appSett.GetConnectionString()
            myconnection.Open()
            MyCommand.Connection = myconnection


            ' Line feeds become '<br />' and the user's name is appended after ' - '. The inner
            ' join to USERS leaves out a block whose US_CODE has no USERS row, such as one saved
            ' with an empty user code from a missing session key.
            Sql = " select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name descr "
            Sql &= "from blockpatient , users  "
            Sql &= "where users.us_code =blockpatient.us_code and ptc_stop='Y' and PTC_PTMERGE='Y' and pt_no =?  "
            MyCommand.CommandText = Sql
            MyCommand.Parameters.AddWithValue("PtNo", If(ptno, ""))
            Using MyReader As OleDbDataReader = MyCommand.ExecuteReader
                dt.Load(MyReader)
            End Using
            myconnection.Close()
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            myconnection.Dispose()
        End Try

    End Function

#End Region

End Class
