' Reads and writes radiology request data for a patient visit through OleDb, using SQL with Oracle
' functions such as nvl, to_char, to_date and sysdate. Each method opens its own connection from
' AppSettings.GetConnectionString and binds values to positional ? placeholders in the order they
' appear in the SQL. Each method also disposes its command and connection in Finally. The read
' methods fill a DataTable from a data reader. The two write methods wrap their statements in a
' transaction that commits on success and rolls back on an exception. Every method catches
' exceptions, logs them through AppSettings.SaveTextToFile with the method name and the current
' request URL, and returns Nothing or False instead of rethrowing.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RadiologyDAL

    ''' <summary>
    ''' Sets BMC_PRIORITY on the billdetl rows that match the serial, count and product code, inside
    ''' a one-statement transaction. It returns True once the update commits, but the affected row
    ''' count is never read, so keys that match no row still give True. On any exception it rolls
    ''' back, logs and returns False.
    ''' </summary>
    Public Function savePriorityRadiology(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal sPriority As String) As Boolean


        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        ' Stays unassigned until BeginTransaction succeeds, so if opening the connection throws,
        ' the Catch finds Nothing here and skips the rollback.
        Dim mytran As OleDbTransaction
        Dim cSysData As New AppSettings
        Try

            oConn.ConnectionString = cSysData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            mytran = oConn.BeginTransaction()
            ' OleDb refuses to run a command on a connection with a pending transaction unless the
            ' command is enlisted in that transaction, so this assignment must come before
            ' ExecuteNonQuery.
            oCmd.Transaction = mytran

            Dim sSql As String
            sSql = "update billdetl set BMC_PRIORITY=? where  bmc_slno=?  and bmc_cnt=?  and pd_code=? "
            oCmd.CommandText = sSql
            ' OleDb binds ? placeholders by position, not by name, so these four adds must follow
            ' the SQL order: priority, then serial, count and product code. A Nothing argument is
            ' bound as an empty string, so the parameter count always matches the placeholders.
            oCmd.Parameters.AddWithValue("?", If(sPriority, ""))
            oCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            oCmd.Parameters.AddWithValue("?", If(bmccnt, ""))
            oCmd.Parameters.AddWithValue("?", If(pdcode, ""))
            oCmd.ExecuteNonQuery()
            mytran.Commit()
            oConn.Close()
            savePriorityRadiology = True
        Catch ex As Exception

            If mytran IsNot Nothing Then mytran.Rollback()
            ' The log text joins the declaring type, the method name, the exception message and
            ' the raw URL of the current web request, and the exception itself is passed along as
            ' well.
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            savePriorityRadiology = False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

End Class

''' <summary>
''' Data access for the radiology request form. Three methods read the saved request header and its
''' tests, two read visit data used to prefill the form, one reads technician names for lookup and
''' one reads a patient's birth date. SaveRequest replaces the saved request for a visit.
''' </summary>
Public Class RadiologyRequestFormDAL
    ''' <summary>
    ''' Fetches saved request headers for a patient and visit, joined to DOCTOR to get the doctor's
    ''' name, and narrows to one request when Slno is not empty. The join is written in the WHERE
    ''' clause, so it is an inner join, and a request whose DO_CODE has no DOCTOR row is not
    ''' returned.
    ''' </summary>
    Public Function GetSavedPatientRadiologyRequest(PtNo As String, vscSlno As String, Optional Slno As String = "") As DataTable
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = " SELECT RADIOLOGY_REQUEST.SLNO as Slno, "
            sSql &= "       RADIOLOGY_REQUEST.PT_NO as PtNo, "
            sSql &= "       RADIOLOGY_REQUEST.VSC_SLNO as VscSlno, "
            sSql &= "       RADIOLOGY_REQUEST.DO_CODE as DoCode,        "
            sSql &= "       DOCTOR.DOC_NAME as DocName, "
            sSql &= "       RADIOLOGY_REQUEST.US_CODE as UserCode, "
            sSql &= "       RADIOLOGY_REQUEST.PAYMENT as PaymentType, "
            sSql &= "       RADIOLOGY_REQUEST.LOCAL_EXAM as LocalExam, "
            sSql &= "       RADIOLOGY_REQUEST.OTHER_DAIG as OtherDiag, "
            sSql &= "       RADIOLOGY_REQUEST.ALLERGIES as Allergies, "
            sSql &= "       RADIOLOGY_REQUEST.PREGNANT as IsPregnent, "
            sSql &= "       RADIOLOGY_REQUEST.CONTRAST as IsContrast, "
            sSql &= "       RADIOLOGY_REQUEST.SEDATION as IsSedation, "
            ' Dates are rendered as 12-hour text with an AM/PM marker. SaveRequest parses APP_DATE
            ' in this same layout, so an AppDate read here can be sent back unchanged on the next
            ' save.
            sSql &= "       to_char(RADIOLOGY_REQUEST.APP_DATE ,'dd/MM/yyyy hh12:mi:ss AM') as AppDate, "
            sSql &= "       to_char(RADIOLOGY_REQUEST.ENT_DATE,'dd/MM/yyyy hh12:mi:ss AM') as EntryDate, "
            sSql &= "       to_char(RADIOLOGY_REQUEST.EDIT_DATE ,'dd/MM/yyyy hh12:mi:ss AM') as EditDate, "
            sSql &= "       RADIOLOGY_REQUEST.TECHNICIAN as TechnisionName, "
            sSql &= "       RADIOLOGY_REQUEST.CONSENT "
            sSql &= "  FROM RADIOLOGY_REQUEST,DOCTOR "
            sSql &= "  WHERE RADIOLOGY_REQUEST.DO_CODE=DOCTOR.DO_CODE "
            sSql &= "  AND RADIOLOGY_REQUEST.PT_NO=?"
            sSql &= "  AND RADIOLOGY_REQUEST.VSC_SLNO=?"
            myCmd.Parameters.AddWithValue("?", If(PtNo, ""))
            myCmd.Parameters.AddWithValue("?", If(vscSlno, ""))
            ' The optional serial filter and its parameter are appended together after the patient
            ' and visit parameters, which keeps the positional order. An empty or Nothing Slno
            ' returns every request for the visit.
            If Not String.IsNullOrEmpty(Slno) Then
                sSql &= " AND RADIOLOGY_REQUEST.SLNO=?"
                myCmd.Parameters.AddWithValue("?", Slno)
            End If

            myCmd.CommandText = sSql

            ' DataTable.Load consumes the whole reader. An empty result gives a table with columns
            ' and no rows, so callers can tell it apart from the Nothing returned after an
            ' exception.
            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            Return odt
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the consultation remarks, diagnosis, local examination, allergies and opn_key for one
    ''' patient, visit and doctor. Its column aliases line up with the form fields that
    ''' GetSavedPatientRadiologyRequest returns.
    ''' </summary>
    Public Function GetPatientOpConsult(ptno As String, VscSlno As String, DoCode As String) As DataTable
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = " SELECT OPC_REMARKS as OpRemarks, "
            sSql &= "       OPC_DIAGN as OthDiag, "
            sSql &= "       LOCALEXAM as LocalExam, "
            sSql &= "       Allergies, "
            sSql &= "       opn_key "
            ' The GetClinicalUser result is concatenated directly in front of the table name, so
            ' it must carry any separator it needs. It is the only part of this SQL that is not
            ' bound as a parameter.
            sSql &= "  FROM " & sClinicalWhere & "oppatientconsult "
            sSql &= " WHERE     pt_no = ? "
            sSql &= "       AND vsc_slno = ? "
            sSql &= "       AND do_code = ? "
            myCmd.Parameters.AddWithValue("?", If(ptno, ""))
            myCmd.Parameters.AddWithValue("?", If(VscSlno, ""))
            myCmd.Parameters.AddWithValue("?", If(DoCode, ""))

            myCmd.CommandText = sSql

            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            Return odt
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists saved tests for a patient and visit, with each test's product description from
    ''' PRODESCRIPTION. The inner join drops tests whose PD_CODE has no description row. A non-empty
    ''' slno limits the result to the tests of one request.
    ''' </summary>
    Public Function GetSavedRadiologyTestsForPatient(ptno As String, VscSlno As String, Optional slno As String = "") As DataTable
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = " SELECT RADIOLOGY_REQUEST_TEST.SLNO as Slno, "
            sSql &= "       RADIOLOGY_REQUEST_TEST.PT_NO as PtNO, "
            sSql &= "       RADIOLOGY_REQUEST_TEST.VSC_SLNO as VscSlno, "
            sSql &= "       RADIOLOGY_REQUEST_TEST.INV_DESC InvDesc, "
            sSql &= "       RADIOLOGY_REQUEST_TEST.PD_CODE as PdCode, "
            sSql &= "       PRODESCRIPTION.PDC_DESC as ProDesc, "
            sSql &= "       RADIOLOGY_REQUEST_TEST.REMARKS as Remarks "
            sSql &= "  FROM RADIOLOGY_REQUEST_TEST, PRODESCRIPTION "
            sSql &= " WHERE (RADIOLOGY_REQUEST_TEST.PD_CODE = PRODESCRIPTION.PD_CODE) "
            sSql &= " AND RADIOLOGY_REQUEST_TEST.PT_NO =?"
            sSql &= " AND RADIOLOGY_REQUEST_TEST.VSC_SLNO = ?"
            myCmd.Parameters.AddWithValue("?", If(ptno, ""))
            myCmd.Parameters.AddWithValue("?", If(VscSlno, ""))
            If Not String.IsNullOrEmpty(slno) Then
                sSql &= " AND RADIOLOGY_REQUEST_TEST.SLNO=?"
                myCmd.Parameters.AddWithValue("?", slno)
            End If

            myCmd.CommandText = sSql

            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            Return odt
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the stored request for a patient visit with the DTO's contents in one transaction.
    ''' It deletes the old tests, deletes the old header, allocates a serial, inserts the header and
    ''' then inserts each test under that serial. If any step throws, the rollback leaves the
    ''' previous rows in place and the method returns False.
    ''' </summary>
    Public Function SaveRequest(_RadioReqFrmDto As RadiologyRequestFormDto) As Boolean

        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim mytran As OleDbTransaction
        Dim cSysData As New AppSettings
        Try
            oConn.ConnectionString = cSysData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            mytran = oConn.BeginTransaction()
            oCmd.Transaction = mytran
            Dim sSql As String

            ' Test rows are removed for the whole patient and visit, whereas the header delete
            ' below also narrows by doctor.
            sSql = "DELETE FROM RADIOLOGY_REQUEST_TEST "
            sSql = sSql & "   WHERE   PT_NO=     ?  "
            sSql = sSql & "   AND  VSC_SLNO=     ? "
            oCmd.CommandText = sSql
            ' One command object runs every statement, so its parameters are cleared before each
            ' new SQL; otherwise leftover values would shift the positional binding.
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PT_NO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.VSC_SLNO, ""))
            oCmd.ExecuteNonQuery()

            sSql = "DELETE FROM RADIOLOGY_REQUEST "
            sSql = sSql & "   WHERE   PT_NO=     ?  "
            sSql = sSql & "   AND  VSC_SLNO=     ? "
            sSql = sSql & "   AND  DO_CODE=     ? "
            oCmd.CommandText = sSql
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PT_NO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.VSC_SLNO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.DO_CODE, ""))
            oCmd.ExecuteNonQuery()

            ' The next serial is one above the highest stored; with a highest SLNO of 41 the
            ' new request gets 42, and the first gets 1.
            sSql = "SELECT nvl(MAX(SLNO),0)+1 FROM RADIOLOGY_REQUEST"
            oCmd.CommandText = sSql
            oCmd.Parameters.Clear()
            ' The serial is written back onto the DTO, so the header insert and every test insert
            ' below bind the same SLNO, and that SLNO links the test rows to their header.
            _RadioReqFrmDto.SLNO = oCmd.ExecuteScalar

            sSql = " INSERT INTO RADIOLOGY_REQUEST (SLNO, "
            sSql &= "                               PT_NO, "
            sSql &= "                               VSC_SLNO, "
            sSql &= "                               DO_CODE, "
            sSql &= "                               ENT_DATE, "
            sSql &= "                               US_CODE, "
            sSql &= "                               PAYMENT, "
            sSql &= "                               LOCAL_EXAM, "
            sSql &= "                               OTHER_DAIG, "
            sSql &= "                               ALLERGIES, "
            sSql &= "                               PREGNANT, "
            sSql &= "                               CONTRAST, "
            sSql &= "                               SEDATION, "
            sSql &= "                               APP_DATE, "
            sSql &= "                               TECHNICIAN, "
            sSql &= "                               EDIT_DATE, "
            sSql &= "                               CONSENT) "
            sSql = sSql & "     VALUES (?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            ' ENT_DATE and EDIT_DATE take the database clock through sysdate, so they are not
            ' bound. That is why there are 15 placeholders and 15 parameters for 17 columns.
            sSql &= "             sysdate, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            sSql = sSql & "             ?, "
            ' The to_date mask here must stay in step with the .NET format string used when
            ' APP_DATE is bound below; if either one changes alone, the insert fails and the whole
            ' save rolls back.
            sSql = sSql & "             to_date(?,'dd/MM/yyyy hh:mi:ss am'),"
            sSql = sSql & "             ?, "
            sSql &= "             sysdate, "
            sSql = sSql & "             ?) "
            oCmd.CommandText = sSql
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.SLNO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PT_NO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.VSC_SLNO, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.DO_CODE, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.US_CODE, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PAYMENT, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.LOCAL_EXAM, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.OTHER_DAIG, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.ALLERGIES, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PREGNANT, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.CONTRAST, ""))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.SEDATION, ""))
            ' APP_DATE is formatted with the invariant culture so the designator is always AM or
            ' PM whatever the server culture, which is what the to_date mask expects. For example,
            ' a time of 14:07:09 is sent as 02:07:09 PM.
            oCmd.Parameters.AddWithValue("?", _RadioReqFrmDto.APP_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            ' Every single quote in the technician name is replaced by a space before binding, so
            ' the stored name, and the names GetDistinctTechnisionName returns later, contain no
            ' quotes.
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.TECHNICIAN, "").Replace("'", " "))
            oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.CONSENT, ""))
            oCmd.ExecuteNonQuery()

            ' Each entry in RadiologyRequestList becomes one RADIOLOGY_REQUEST_TEST row under the
            ' header's serial. An empty list saves a header with no tests. A Nothing list throws,
            ' which rolls back everything, including the two deletes.
            For Each itm As RadiologyRequest In _RadioReqFrmDto.RadiologyRequestList

                sSql = " INSERT INTO RADIOLOGY_REQUEST_TEST (SLNO, "
                sSql &= "                                    PT_NO, "
                sSql &= "                                    VSC_SLNO, "
                sSql &= "                                    INV_DESC, "
                sSql &= "                                    PD_CODE, "
                sSql &= "                                    REMARKS) "

                sSql = sSql & "     VALUES (?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?) "

                oCmd.CommandText = sSql
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.SLNO, ""))
                oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.PT_NO, ""))
                oCmd.Parameters.AddWithValue("?", If(_RadioReqFrmDto.VSC_SLNO, ""))
                oCmd.Parameters.AddWithValue("?", If(itm.INV_DESC, ""))
                oCmd.Parameters.AddWithValue("?", If(itm.PD_CODE, ""))
                oCmd.Parameters.AddWithValue("?", If(itm.REMARKS, ""))
                oCmd.ExecuteNonQuery()
            Next

            ' The commit comes only after every test row is inserted, so the header and its tests
            ' become visible together or not at all.
            mytran.Commit()
            SaveRequest = True
        Catch ex As Exception
            ' Here the failure is logged before the rollback, while savePriorityRadiology rolls
            ' back first; either way the method returns False.
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            If mytran IsNot Nothing Then mytran.Rollback()
            SaveRequest = False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the visit's investigation rows whose PROCNAME is RADIOLOGY for one patient, doctor
    ''' and visit, with product descriptions, ordered by PD_CODE, so the form can offer tests
    ''' already ordered at consultation.
    ''' </summary>
    Public Function GetInvestigationRadiology(ptno As String, VscSlno As String, DoCode As String) As DataTable
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = "SELECT OPPATIENTINVGST.OPN_KEY, "
            sSql &= "       OPPATIENTINVGST.VSC_SLNO, "
            sSql &= "       OPPATIENTINVGST.PT_NO, "
            sSql &= "       OPPATIENTINVGST.VSD_DATE, "
            sSql &= "       OPPATIENTINVGST.DO_CODE, "
            sSql &= "       OPPATIENTINVGST.PD_CODE, "
            sSql &= "       OPPATIENTINVGST.OU_CODE, "
            sSql &= "       OPPATIENTINVGST.US_CODE, "
            sSql &= "       OPPATIENTINVGST.REMARKS as Remarks, "
            sSql &= "       PRODESCRIPTION.PDC_DESC as PdcDesc "
            sSql &= "  FROM " & sClinicalWhere & "OPPATIENTINVGST, PRODESCRIPTION "
            sSql &= " WHERE (OPPATIENTINVGST.PD_CODE = PRODESCRIPTION.PD_CODE) "
            sSql &= " AND   PT_NO = ? and DO_CODE=? " & " and PROCNAME='RADIOLOGY' and " & " VSC_SLNO=? order by PD_CODE"
            ' Parameters are added as patient, doctor and visit to match the placeholder order in
            ' the WHERE clause, which differs from the order of the method's arguments.
            myCmd.Parameters.AddWithValue("?", If(ptno, ""))
            myCmd.Parameters.AddWithValue("?", If(DoCode, ""))
            myCmd.Parameters.AddWithValue("?", If(VscSlno, ""))

            myCmd.CommandText = sSql

            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            Return odt
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the distinct non-null technician names from saved requests, optionally filtered for
    ''' lookup.
    ''' </summary>
    Public Function GetDistinctTechnisionName(Optional _Filter As String = "") As DataTable
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = " SELECT DISTINCT(RADIOLOGY_REQUEST.TECHNICIAN) as TechName FROM  RADIOLOGY_REQUEST WHERE RADIOLOGY_REQUEST.TECHNICIAN IS NOT NULL "

            ' A non-empty filter is upper-cased and wrapped in % on both sides, then compared with
            ' the upper-cased column, which gives a case-insensitive substring match. For example,
            ' filter ab is bound as %AB% and matches xAbY. With no filter, the command carries no
            ' parameters and every name is returned.
            If Not String.IsNullOrEmpty(_Filter) Then
                sSql &= " AND UPPER(RADIOLOGY_REQUEST.TECHNICIAN) LIKE ?"
                myCmd.Parameters.AddWithValue("?", "%" & _Filter.ToUpper & "%")
            End If

            myCmd.CommandText = sSql

            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            Return odt
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's date of birth as dd/MM/yyyy text, an empty string when PTD_DOB is
    ''' null, and Nothing when an exception is caught.
    ''' </summary>
    Public Function GetPatientDOB(PtNo As String) As String
        Dim cSysData As New AppSettings
        Dim odbConnection As New OleDbConnection
        Dim myCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sClinicalWhere As String
        Dim sSql As String = ""
        Try
            odbConnection.ConnectionString = cSysData.GetConnectionString
            odbConnection.Open()
            sClinicalWhere = cSysData.GetClinicalUser()
            myCmd.Connection = odbConnection
            sSql = "SELECT to_char(PTD_DOB,'dd/MM/yyyy') as Dob from patient where pt_no=?"
            myCmd.Parameters.AddWithValue("?", If(PtNo, ""))

            myCmd.CommandText = sSql

            Using reader As OleDbDataReader = myCmd.ExecuteReader
                odt.Load(reader)
            End Using

            ' Only the first row is read. When no patient matches, Rows(0) throws and the Catch
            ' returns Nothing, so callers get Nothing both for an unknown patient and for a
            ' database error.
            If Not IsDBNull(odt.Rows(0)("Dob")) Then
                Return odt.Rows(0)("Dob").ToString
            End If

            Return ""
        Catch ex As Exception
            cSysData.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return Nothing
        Finally
            myCmd.Dispose()
            odbConnection.Dispose()
        End Try
    End Function

End Class
