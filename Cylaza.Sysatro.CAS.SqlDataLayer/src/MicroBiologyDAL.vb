' Reads and writes microbiology and pathology request records in an Oracle database through OLE
' DB, opening and disposing a separate connection in each call. Parameterised statements use
' positional '?' placeholders, so each method appends SQL text and calls AddParameter in the same
' order, and the two must stay in step. Most writes run inside a transaction, and both insert
' paths lock their table before taking MAX+1 as the next code. Session values USERCODE and HOCODE
' and the request URL come from the current HttpContext, so calls must run inside a web request.
' Failures are logged through AppSettings.SaveTextToFile and then surface as a rethrow, Nothing,
' False or 0, depending on the method.
Imports System.Data.OleDb

''' <summary>
''' Keeps no state between calls: each public method builds its own AppSettings, connection and
''' command and disposes them in its Finally block, so one instance carries nothing from one call to
''' the next.
''' </summary>
Public Class MicroBiologyDAL

    ''' <summary>
    ''' Appends one positional parameter named '?'. OLE DB binds by position, not by name, so the
    ''' call order must match the order of '?' marks in the command text. Nothing and DBNull are
    ''' sent as an empty string, which Oracle treats as NULL, and every other value is sent as its
    ''' CStr text; an Integer 42 goes as "42", and Oracle converts the text to the column's type.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal objCmd As OleDbCommand, ByVal oValue As Object)
        If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then
            objCmd.Parameters.AddWithValue("?", "")
        Else
            objCmd.Parameters.AddWithValue("?", CStr(oValue))
        End If
    End Sub

#Region "Demography Details"

    ''' <summary>
    ''' Returns every row and column of MICROBIOLOGY_SPECIMENS. Unlike GetSpecimens, a failure here
    ''' is logged and then rethrown as a new Exception that carries the original message and holds
    ''' the original as InnerException.
    ''' </summary>
    Public Function GetMicroBiologySpecimens() As DataTable
        ' AppSettings supplies both the connection string and the error-log writer, and a new
        ' instance is created on each call.
        Dim oAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objCmd As OleDbCommand
        Dim objConn As New OleDbConnection
        objCmd = New OleDbCommand
        Dim strSql As String = ""
        dtResult = New DataTable

        Try
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSql = "SELECT * FROM MICROBIOLOGY_SPECIMENS"
            objCmd.CommandText = strSql

            ' Using closes the reader before the connection is closed; DataTable.Load reads it to
            ' the end, so the whole result sits in memory when it is returned.
            Using oReader As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dtResult.Load(oReader)
            End Using

            objCmd.Connection = objConn
            objConn.Close()
            Return dtResult
        Catch objEx As Exception
            ' The log text names the class and method through reflection and appends the raw URL
            ' of the current request, so this line also needs a current HttpContext.
            Dim sMessage As String = "Method : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                   & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                   & " , " & "Exception: " & objEx.Message _
                                   & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, objEx, "", "")
            ' Wrapping keeps the message text and puts the original exception, with its stack, in
            ' InnerException, so callers can still reach the cause.
            Throw New Exception(objEx.Message, objEx)

        Finally
            ' Finally also runs after the Return inside Try, so the command and connection are
            ' released on the success path and the failure path alike.
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as GetMicroBiologySpecimens, applied to MICROBIOLOGY_SPECIAL; GetSpecimens
    ''' joins this table through SLNO_SPECIAL.
    ''' </summary>
    Public Function GetMicroBiologySpecialSpecimens() As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objCmd As OleDbCommand
        Dim objConn As New OleDbConnection
        objCmd = New OleDbCommand
        Dim strSql As String = ""
        dtResult = New DataTable

        Try
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSql = "SELECT * FROM MICROBIOLOGY_SPECIAL"
            objCmd.CommandText = strSql

            Using oReader As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dtResult.Load(oReader)
            End Using

            objCmd.Connection = objConn
            objConn.Close()
            Return dtResult
        Catch objEx As Exception
            Dim sMessage As String = "Method : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                   & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                   & " , " & "Exception: " & objEx.Message _
                                   & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, objEx, "", "")
            Throw New Exception(objEx.Message, objEx)

        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists a patient's microbiology request masters with their detail rows. For each detail it
    ''' adds the description and type from whichever lookup table has a matching serial. Both
    ''' lookups are outer-joined on the same PMN_SLNO, so a detail row shows
    ''' DESCRIPTION/SpecimenType when MICROBIOLOGY_SPECIMENS matches and SpecialDesc/SpecialType
    ''' when MICROBIOLOGY_SPECIAL matches, with NULLs where a table has no match. On failure the
    ''' error is logged and Nothing is returned, so callers must check for Nothing before using the
    ''' table.
    ''' </summary>
    Public Function GetSpecimens(ByVal pdcode As String, ByVal PatientNo As String, ByVal IPNo As String, ByVal PrSlno As String, Optional ByVal VisitNo As String = "") As DataTable
        Dim dtResult As New DataTable
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSql As String = ""
        Try
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            ' The (+) markers are Oracle outer-join syntax: a master with no detail rows still
            ' appears once, with NULL detail and lookup columns.
            strSql = " select PATMICROBIOREQMST.PMN_CODE, PATMICROBIOREQMST.PMC_ANTIBIOTIC,PATMICROBIOREQMST.PMC_CLINICALNOTES,PATMICROBIOREQMST.PMC_REQTYPE, "
            strSql += " PATMICROBIOREQMST.PMD_ENTDATE,PATMICROBIOREQMST.PMD_REQDATE ,PATMICROBIOREQMST.PMD_VSTDATE,PATMICROBIOREQMST.PD_CODE,"
            strSql += " PATMICROBIOREQMST.PR_SLNO,MICROBIOLOGY_SPECIMENS.DESCRIPTION, MICROBIOLOGY_SPECIMENS.TYPE SpecimenType, "
            strSql += " MICROBIOLOGY_SPECIAL.DESCRIPTION SpecialDesc,MICROBIOLOGY_SPECIAL.TYPE SpecialType,PATMICROBIOREQDET.* "
            strSql += " from PATMICROBIOREQMST,PATMICROBIOREQDET,MICROBIOLOGY_SPECIMENS,MICROBIOLOGY_SPECIAL where PATMICROBIOREQMST.PMN_CODE=PATMICROBIOREQDET.PMN_CODE(+)"
            strSql += " and PATMICROBIOREQDET.PMN_SLNO=MICROBIOLOGY_SPECIMENS.SLNO_SPECIMENS(+) "
            strSql += " and PATMICROBIOREQDET.PMN_SLNO=MICROBIOLOGY_SPECIAL.SLNO_SPECIAL(+) "
            ' An empty pdcode drops the PD_CODE condition entirely, and VB compares Nothing as
            ' equal to "", so Nothing does the same. GetPathologyRequest instead turns an empty
            ' code into an IS NULL condition.
            If pdcode <> "" Then
                strSql += " AND PD_CODE=?"
                AddParameter(objCmd, pdcode)
            End If
            ' The patient number is always bound. An empty PatientNo is therefore sent as an empty
            ' string, which Oracle treats as NULL, so the query matches no rows.
            strSql += " AND PATMICROBIOREQMST.PMC_PATNO=?"
            AddParameter(objCmd, PatientNo)
            ' A non-blank VisitNo filters by PMC_VSCSLNO and ignores IPNo; IPNo filters only when
            ' VisitNo is empty or only spaces, since Trim turns "  " into "".
            If VisitNo.Trim <> "" Then
                strSql += " AND PATMICROBIOREQMST.PMC_VSCSLNO=?"
                AddParameter(objCmd, VisitNo)
            Else
                strSql += " AND PATMICROBIOREQMST.IP_NO=?"
                AddParameter(objCmd, IPNo)
            End If

            ' PR_SLNO is matched exactly, or, when none is given, restricted to NULL. Requests
            ' that carry a PR_SLNO therefore never appear in the blank-serial list.
            If PrSlno <> "" Then
                strSql += " AND PR_SLNO=?"
                AddParameter(objCmd, PrSlno)
            Else
                strSql += " AND PR_SLNO IS NULL"
            End If
            ' The command text is assigned only after every condition is appended; by this point
            ' two to four parameters are bound, one for each '?'.
            objCmd.CommandText = strSql

            Using oReader As OleDb.OleDbDataReader = objCmd.ExecuteReader
                dtResult.Load(oReader)
            End Using

            Return dtResult
        Catch ex As Exception
            Dim sMessage As String = "Method : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                  & " , " & "Exception: " & ex.Message _
                                  & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                  & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

#End Region

#Region "microbiology request"

    ''' <summary>
    ''' Writes one microbiology request: a master row in PATMICROBIOREQMST from MicroBioDTO and one
    ''' PATMICROBIOREQDET row for each item of lstMicroBioreq, all in one transaction. PageMode "E"
    ''' edits the existing master identified by PMNCode; any other value creates a new master.
    ''' Returns True after commit, or False after rollback and logging, so a statement that fails
    ''' leaves none of the request's changes behind.
    ''' </summary>
    Public Function SaveMicroBiorequest(lstMicroBioreq As List(Of Core.MicroBiologyDTO), MicroBioDTO As Core.MicroBiologyDTO) As Boolean
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim Sql As String = ""
        ' Stays Nothing until BeginTransaction succeeds; the Catch checks for this before rolling
        ' back.
        Dim objtxn As OleDbTransaction
        ' Holds the new PMN_CODE on the create path; in edit mode it stays 0 and
        ' MicroBioDTO.PMNCode is used instead.
        Dim i As Integer = 0
        Try


            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            objtxn = objConn.BeginTransaction()
            ' OLE DB requires the command's Transaction to match the transaction open on its
            ' connection, or execution fails. Every statement below reuses this one command.
            objCmd.Transaction = objtxn


            With MicroBioDTO
                ' Edit mode replaces all detail rows rather than comparing them: it deletes every
                ' detail for PMNCode, updates the master, then inserts the list again. An empty
                ' list therefore leaves the master with no details.
                If .PageMode = "E" Then
                    ' Clearing is needed before each statement because the same command object is
                    ' reused, and positional parameters would otherwise pile up from the previous
                    ' statement.
                    objCmd.Parameters.Clear()
                    Sql = "DELETE FROM PATMICROBIOREQDET WHERE PMN_CODE=?"
                    AddParameter(objCmd, .PMNCode)
                    objCmd.CommandText = Sql
                    objCmd.ExecuteNonQuery()

                    objCmd.Parameters.Clear()
                    ' The request date travels as text. ToString with the invariant culture gives
                    ' a two-digit day and month, a four-digit year and a 24-hour clock, which
                    ' matches the TO_DATE mask 'dd/MM/yyyy hh24:mi:ss'. So 2 PM is written as 14,
                    ' and server date settings play no part.
                    Sql = "UPDATE PATMICROBIOREQMST SET PMD_REQDATE=TO_DATE(?,'dd/MM/yyyy hh24:mi:ss'),"
                    AddParameter(objCmd, .Reqdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    Sql += " PMD_EDITDATE=SYSDATE,PMC_REQTYPE=?,PMC_CLINICALNOTES=?, "
                    AddParameter(objCmd, .ReqType)
                    AddParameter(objCmd, .ClinicalNotes)
                    Sql += " PMC_ANTIBIOTIC=?, "
                    AddParameter(objCmd, .AntiBioticUsed)
                    ' With no PRSLno, the column is set to a literal NULL and no parameter is
                    ' added. This keeps the '?' count equal to the parameter count: five, or six
                    ' when a serial is given.
                    If .PRSLno <> "" Then
                        Sql += " PR_SLNO=? "
                        AddParameter(objCmd, .PRSLno)
                    Else
                        Sql += " PR_SLNO=NULL"
                    End If
                    Sql += " WHERE PMN_CODE=?"
                    AddParameter(objCmd, CStr(.PMNCode))


                    objCmd.CommandText = Sql
                    objCmd.ExecuteNonQuery()

                    If lstMicroBioreq.Count > 0 Then
                        ' Each detail row takes the master code from the outer MicroBioDTO, not
                        ' from the list item; only SpecimenNo and Remarks come from the item.
                        For Each MBioreq As Core.MicroBiologyDTO In lstMicroBioreq
                            With MBioreq
                                objCmd.Parameters.Clear()
                                Sql = "INSERT INTO PATMICROBIOREQDET(PMN_CODE,PMN_SLNO,PMC_USCODE,PMC_REMARKS,PMC_EDTDATE)"
                                Sql += " VALUES(?,?,?,"
                                AddParameter(objCmd, MicroBioDTO.PMNCode)
                                AddParameter(objCmd, .SpecimenNo)
                                ' A missing USERCODE session entry is Nothing, which AddParameter
                                ' sends as an empty string.
                                AddParameter(objCmd, System.Web.HttpContext.Current.Session("USERCODE"))
                                Sql += " ?,SYSDATE "
                                AddParameter(objCmd, .Remarks)
                                Sql += ")"
                                objCmd.CommandText = Sql
                                objCmd.ExecuteNonQuery()

                            End With
                        Next
                    End If

                Else
                    objCmd.Parameters.Clear()
                    ' In Oracle the exclusive lock is held until the Commit or Rollback below. Two
                    ' concurrent saves therefore cannot read the same MAX(PMN_CODE): the second
                    ' waits until the first has finished.
                    objCmd.CommandText = "LOCK TABLE PATMICROBIOREQMST IN EXCLUSIVE MODE"
                    objCmd.ExecuteNonQuery()
                    ' NVL turns an empty table into 0, so the first code is 1; if the largest
                    ' existing code is 41, the new code is 42.
                    Sql = "SELECT NVL(MAX(PMN_CODE),0)+1 AS PMNCODE FROM PATMICROBIOREQMST"
                    objCmd.CommandText = Sql
                    i = CInt(objCmd.ExecuteScalar)

                    ' Seventeen columns are written. The visit date, entry date and edit date come
                    ' from SYSDATE, and the rest are bound in column order by the AddParameter
                    ' calls placed between the text pieces below: thirteen parameters, or fourteen
                    ' when PR_SLNO is given.
                    Sql = "INSERT INTO PATMICROBIOREQMST (PMC_VSCSLNO,PMN_CODE,PD_CODE,PMD_VSTDATE,PMD_USCODE,PMD_REQDATE,PMD_ENTDATE,PMD_EDITDATE,"
                    Sql += " IP_NO,PMC_REQTYPE,PMC_PATNO,PMC_OPIP,PMC_DOCODE,PMC_CLINICALNOTES,PMC_ANTIBIOTIC,MH_CODE,PR_SLNO)"
                    Sql += " VALUES(?, ?,?,SYSDATE,?, "
                    AddParameter(objCmd, .VscSlno)
                    AddParameter(objCmd, CStr(i))
                    AddParameter(objCmd, .pdcode)
                    AddParameter(objCmd, System.Web.HttpContext.Current.Session("USERCODE"))
                    Sql += " TO_DATE(?,'dd/MM/yyyy hh24:mi:ss'),sysdate,sysdate,?,"
                    AddParameter(objCmd, .Reqdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    AddParameter(objCmd, .IpNo)
                    Sql += " ?,?,?,?,"
                    AddParameter(objCmd, .ReqType)
                    AddParameter(objCmd, .PatientNo)
                    AddParameter(objCmd, .OPIP)
                    AddParameter(objCmd, .Docode)

                    Sql += " ?,?,?,"
                    AddParameter(objCmd, .ClinicalNotes)
                    AddParameter(objCmd, .AntiBioticUsed)
                    ' MH_CODE is filled from the session's HOCODE, the same session value the
                    ' pathology methods store in PAT_MHCODE.
                    AddParameter(objCmd, System.Web.HttpContext.Current.Session("HOCODE"))
                    If .PRSLno <> "" Then
                        Sql += " ?"
                        AddParameter(objCmd, .PRSLno)
                    Else
                        Sql += " NULL"
                    End If

                    Sql += ")"
                    objCmd.CommandText = Sql
                    objCmd.ExecuteNonQuery()

                    If lstMicroBioreq.Count > 0 Then
                        For Each MBioreq As Core.MicroBiologyDTO In lstMicroBioreq
                            With MBioreq
                                objCmd.Parameters.Clear()
                                Sql = "INSERT INTO PATMICROBIOREQDET(PMN_CODE,PMN_SLNO,PMC_USCODE,PMC_REMARKS,PMC_EDTDATE)"
                                Sql += " VALUES(?,?,?,"
                                ' New details use the code just computed in i, so they belong to
                                ' the master inserted above within the same transaction.
                                AddParameter(objCmd, i)
                                AddParameter(objCmd, .SpecimenNo)
                                AddParameter(objCmd, System.Web.HttpContext.Current.Session("USERCODE"))
                                Sql += " ?,SYSDATE "
                                AddParameter(objCmd, .Remarks)
                                Sql += ")"
                                objCmd.CommandText = Sql
                                objCmd.ExecuteNonQuery()

                            End With
                        Next
                    End If
                End If
            End With

            ' Commit also releases the exclusive table lock taken on the create path.
            objtxn.Commit()
            objConn.Close()
            SaveMicroBiorequest = True
        Catch ex As Exception
            ' Rollback undoes any delete, update or insert already run in this call, and in the
            ' create path it also releases the table lock.
            If objtxn IsNot Nothing Then objtxn.Rollback()

            Dim sMessage As String = "Method : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                  & " , " & "Exception: " & ex.Message _
                                  & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                  & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return False
        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes the microbiology request found by Pdcode, PatNo, IPNo and PR_SLNO, deleting the
    ''' details first and then the master, in one transaction. Returns True after commit and False
    ''' after rollback and logging. A blank PrSlno targets the request whose PR_SLNO is NULL, which
    ''' is how SaveMicroBiorequest stores a blank serial.
    ''' </summary>
    Public Function DeleteMicroBiorequest(ByVal PatNo As String, ByVal IPNo As String, ByVal Pdcode As String, Optional ByVal PrSlno As String = "") As Boolean
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim Sql As String = ""
        Dim objtxn As OleDbTransaction
        Dim i As Integer = 0
        Try


            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            objtxn = objConn.BeginTransaction()
            objCmd.Transaction = objtxn


            objCmd.Parameters.Clear()
            ' Details are located through the master row, so they must be deleted while that row
            ' still exists. The '=' before the subquery expects at most one matching master; if
            ' several match, Oracle raises an error and the Catch rolls back. If none match,
            ' nothing is deleted and the method still returns True.
            Sql = "DELETE FROM PATMICROBIOREQDET WHERE PMN_CODE=(SELECT PMN_CODE FROM PATMICROBIOREQMST"

            Sql += " WHERE  PD_CODE=? AND PMC_PATNO=?"
            AddParameter(objCmd, Pdcode)
            AddParameter(objCmd, PatNo)
            Sql += " AND IP_NO=?"
            AddParameter(objCmd, IPNo)
            If PrSlno <> "" Then
                Sql += " AND  PR_SLNO=?"
                AddParameter(objCmd, PrSlno)
            Else
                Sql += " AND PR_SLNO IS NULL"
            End If
            Sql += ")"
            objCmd.CommandText = Sql
            objCmd.ExecuteNonQuery()

            ' The same four conditions, bound in the same order as in the subquery above, so both
            ' statements target the same master.
            objCmd.Parameters.Clear()
            Sql = " DELETE FROM PATMICROBIOREQMST "
            Sql += " WHERE  PD_CODE=? AND PMC_PATNO=?"
            AddParameter(objCmd, Pdcode)
            AddParameter(objCmd, PatNo)
            Sql += " AND IP_NO=?"
            AddParameter(objCmd, IPNo)

            If PrSlno <> "" Then
                Sql += " AND  PR_SLNO=?"
                AddParameter(objCmd, PrSlno)
            Else
                Sql += " AND PR_SLNO IS NULL"
            End If

            objCmd.CommandText = Sql
            objCmd.ExecuteNonQuery()

            objtxn.Commit()
            objConn.Close()
            DeleteMicroBiorequest = True
        Catch ex As Exception
            If objtxn IsNot Nothing Then objtxn.Rollback()

            Dim sMessage As String = "Method : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                  & " , " & "Exception: " & ex.Message _
                                  & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                  & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return False
        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
#End Region

#Region "Pathology Request"

    ''' <summary>
    ''' Inserts one pathology request and returns its new PA_CODE, or 0 after rollback and logging
    ''' if any step fails. Codes are numbered per PAT_MHCODE: the next code is the largest one for
    ''' the session's hocode plus one, read under an exclusive table lock so concurrent inserts
    ''' cannot pick the same number. For this reason UpdatePathologyRequest identifies a row by
    ''' PA_CODE together with PAT_MHCODE.
    ''' </summary>
    Public Function SavPathologyRequest(ByVal _Pathology As Core.PathologyRequestDto) As Integer
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim objcls As New ClassDbFunctions
        Dim strTableName As String = ""
        Dim strSql As String = ""
        Dim strId As String = ""
        Dim objtxn As OleDbTransaction
        Try


            ' The value from GetClinicalUser is placed directly before ' PATHOLOGY' in every
            ' statement of this class that touches that table, so all of them address the same
            ' table.
            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            objtxn = objConn.BeginTransaction()
            objCmd.Transaction = objtxn

            objCmd.Parameters.Clear()
            objCmd.CommandText = "LOCK TABLE " & strTableName & " PATHOLOGY IN EXCLUSIVE MODE"
            objCmd.ExecuteNonQuery()
            ' Example: with codes 1 to 7 already stored for this hocode, the query returns 8; with
            ' none, NVL gives 0 + 1 = 1. Rows under other PAT_MHCODE values do not affect the
            ' result.
            strSql = "SELECT NVL(MAX(PA_CODE) ,0)+1 PACODE " _
                    & " FROM " & strTableName & " PATHOLOGY WHERE PAT_MHCODE =?"
            AddParameter(objCmd, Web.HttpContext.Current.Session("hocode"))

            objCmd.CommandText = strSql
            ' The code is kept as text for binding, and CInt converts it only for the return
            ' value.
            strId = CStr(objCmd.ExecuteScalar())

            objCmd.Parameters.Clear()
            strSql = "INSERT "
            strSql = strSql & " INTO " & strTableName & " PATHOLOGY "
            strSql = strSql & "  ( "
            strSql = strSql & "    PA_CODE , "
            strSql = strSql & "    PT_NO , "
            strSql = strSql & "    IP_NO , "
            strSql = strSql & "    DO_CODE , "
            strSql = strSql & "    PD_CODE , "
            strSql = strSql & "    PR_SLNO , "
            strSql = strSql & "    PA_DATE , "
            strSql = strSql & "    PA_HISTORY , "
            strSql = strSql & "    PA_RADIOLOGY , "
            strSql = strSql & "    PA_ENDOSCOPY , "
            strSql = strSql & "    PA_CLINICAL , "
            strSql = strSql & "    SURGERY_DATE , "
            strSql = strSql & "    PA_SPECMEN , "
            strSql = strSql & "    PA_SPEC1 , "
            strSql = strSql & "    PA_SPEC2  , "
            strSql = strSql & "    PA_SPEC3  , "
            strSql = strSql & "    PA_SPEC4  , "
            strSql = strSql & "    PA_SPEC5  , "
            strSql = strSql & "    PA_SPEC6  , "
            strSql = strSql & "    PA_SPEC7  , "
            strSql = strSql & "    PA_SPEC8  , "
            strSql = strSql & "    PA_SPEC9   , "
            strSql = strSql & "    COMMENTS   , "
            strSql = strSql & "    PAT_TYPE   , "
            strSql = strSql & "    US_CODE , "
            strSql = strSql & "    ENT_DATE,  "
            strSql = strSql & "    PAT_MHCODE  "
            strSql = strSql & "  ) "
            strSql = strSql & "  VALUES "
            ' PA_DATE comes from the server's SYSDATE, not from the caller, and PAT_TYPE is always
            ' the literal 'I', the value GetPathologyRequest filters on.
            strSql = strSql & "  ( ?, ?, ?, ?, ?,  ?, sysdate, "
            AddParameter(objCmd, strId)
            AddParameter(objCmd, _Pathology.PatientNo)
            AddParameter(objCmd, _Pathology.Ipno)
            AddParameter(objCmd, _Pathology.DoctorCode)
            AddParameter(objCmd, _Pathology.Pdcode)
            AddParameter(objCmd, _Pathology.PrSlno)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.History)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.RadioFindngs)
            strSql = strSql & "   ?, "
            AddParameter(objCmd, _Pathology.Endoscopy)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.ClinicalDiagnsis)
            ' When the surgery date equals Nothing (its type's default), it is stored as NULL and
            ' no parameter is added. Otherwise it is sent as text with a 12-hour clock and an
            ' AM/PM marker for TO_DATE to convert.
            If _Pathology.OperationDate <> Nothing Then
                strSql = strSql & "    TO_DATE(?,'dd/MM/yy hh12:mi AM'), "
                AddParameter(objCmd, _Pathology.OperationDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
            Else
                strSql = strSql & "    NULL, "
            End If
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.Specimen)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenOne)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenTwo)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenThree)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenFour)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenFive)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenSix)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenSeven)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenEight)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, _Pathology.SpecimenNine)
            strSql = strSql & "    ?, 'I', "
            AddParameter(objCmd, _Pathology.Comments)
            strSql = strSql & "    ?, "
            AddParameter(objCmd, System.Web.HttpContext.Current.Session("USERCODE"))
            strSql = strSql & "    sysdate, "
            strSql = strSql & "    ? )"
            AddParameter(objCmd, System.Web.HttpContext.Current.Session("HOCODE"))

            objCmd.CommandText = strSql
            objCmd.ExecuteNonQuery()

            objtxn.Commit()
            objConn.Close()
            ' The failure path returns 0; success returns the result of the MAX+1 query, which is
            ' 1 or higher when the existing codes are not negative.
            Return CInt(strId)
        Catch ex As Exception
            If objtxn IsNot Nothing Then objtxn.Rollback()
            Dim sMessage As String = "Method : " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , " & "Exception: " & ex.Message _
                                 & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                 & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return 0

        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the history, findings, diagnosis, surgery date, specimen fields and comments of the
    ''' row with PACODE under the session's HOCODE, and stamps ENT_DATE with SYSDATE. Patient,
    ''' admission, doctor, PD_CODE, PR_SLNO, PAT_TYPE and US_CODE are left as they are. Returns True
    ''' once the statement commits, even when no row matched, and False after rollback and logging.
    ''' </summary>
    Public Function UpdatePathologyRequest(ByVal _Pathology As Core.PathologyRequestDto, ByVal PACODE As Integer) As Boolean
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim objcls As New ClassDbFunctions
        Dim strTableName As String = ""
        Dim strSql As String = ""
        Dim strId As String = ""
        Dim objtxn As OleDbTransaction
        Try

            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            objtxn = objConn.BeginTransaction()
            objCmd.Transaction = objtxn

            objCmd.Parameters.Clear()
            strSql = " Update " & strTableName & " PATHOLOGY set "
            strSql = strSql & "PA_HISTORY =?,"
            AddParameter(objCmd, _Pathology.History)
            strSql = strSql & "PA_RADIOLOGY =?, "
            AddParameter(objCmd, _Pathology.RadioFindngs)
            strSql = strSql & "PA_ENDOSCOPY =?, "
            AddParameter(objCmd, _Pathology.Endoscopy)
            strSql = strSql & "PA_CLINICAL =? ,"
            AddParameter(objCmd, _Pathology.ClinicalDiagnsis)
            ' The date is handled as in the insert; an empty date clears SURGERY_DATE to NULL
            ' instead of keeping the stored value.
            If _Pathology.OperationDate <> Nothing Then
                strSql = strSql & "SURGERY_DATE = TO_DATE(?,'dd/MM/yy hh12:mi AM'), "
                AddParameter(objCmd, _Pathology.OperationDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
            Else
                strSql = strSql & "  SURGERY_DATE =NULL, "
            End If
            strSql = strSql & "PA_SPECMEN    =?,"
            AddParameter(objCmd, _Pathology.Specimen)
            strSql = strSql & "PA_SPEC1 =?, "
            AddParameter(objCmd, _Pathology.SpecimenOne)
            strSql = strSql & "PA_SPEC2 =?, "
            AddParameter(objCmd, _Pathology.SpecimenTwo)
            strSql = strSql & "PA_SPEC3 =?, "
            AddParameter(objCmd, _Pathology.SpecimenThree)
            strSql = strSql & "PA_SPEC4 =?, "
            AddParameter(objCmd, _Pathology.SpecimenFour)
            strSql = strSql & "PA_SPEC5 =?, "
            AddParameter(objCmd, _Pathology.SpecimenFive)
            strSql = strSql & "PA_SPEC6 =?, "
            AddParameter(objCmd, _Pathology.SpecimenSix)
            strSql = strSql & "PA_SPEC7 =?, "
            AddParameter(objCmd, _Pathology.SpecimenSeven)
            strSql = strSql & "PA_SPEC8 =?, "
            AddParameter(objCmd, _Pathology.SpecimenEight)
            strSql = strSql & "PA_SPEC9 =?, "
            AddParameter(objCmd, _Pathology.SpecimenNine)
            strSql = strSql & "COMMENTS =?, "
            AddParameter(objCmd, _Pathology.Comments)
            strSql = strSql & " ENT_DATE  = sysdate "
            ' The key is bound last because positional binding follows the text: fifteen or
            ' sixteen SET parameters come before PA_CODE and HOCODE.
            strSql = strSql & " where  PA_CODE =?"
            AddParameter(objCmd, CStr(PACODE))
            strSql = strSql & " AND PAT_MHCODE =?"
            AddParameter(objCmd, System.Web.HttpContext.Current.Session("HOCODE"))

            objCmd.CommandText = strSql
            objCmd.ExecuteNonQuery()

            objtxn.Commit()
            objConn.Close()
            Return True
        Catch ex As Exception
            If objtxn IsNot Nothing Then objtxn.Rollback()
            Dim sMessage As String = "Method : " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , " & "Exception: " & ex.Message _
                                 & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                 & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return False

        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns pathology rows for one patient and admission under the session's HOCODE. An empty
    ''' Pdcode or PrSlno becomes an IS NULL condition, so the blank case finds rows that have no
    ''' code or serial rather than all rows. On failure the error is logged and the function ends
    ''' without a Return, so the caller receives Nothing.
    ''' </summary>
    Public Function GetPathologyRequest(ByVal PatientNo As String, ByVal ipno As String, ByVal Pdcode As String, ByVal docode As String, Optional ByVal PrSlno As String = "", Optional ByVal PACODE As Integer = 0) As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtResults As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSql As String = ""
        Dim strTableName As String = ""
        dtResults = New DataTable
        Try

            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSql = "select * from " & strTableName & " PATHOLOGY WHERE "
            strSql = strSql & " PT_NO=? AND IP_NO =?"
            AddParameter(objCmd, PatientNo)
            AddParameter(objCmd, ipno)
            strSql += "  AND PAT_MHCODE =?"
            AddParameter(objCmd, System.Web.HttpContext.Current.Session("HOCODE"))
            ' Only rows stored with PAT_TYPE 'I' are returned, the value SavPathologyRequest
            ' always writes.
            strSql += " AND PAT_TYPE ='I'"
            If Pdcode <> "" Then
                strSql += " AND  PD_CODE =?"
                AddParameter(objCmd, Pdcode)
            Else
                strSql += " AND  PD_CODE  is null "
            End If

            ' PACODE 0 adds no condition, so every row matching the other conditions comes back; a
            ' non-zero value narrows the result to that code.
            If PACODE <> 0 Then
                strSql += " AND  PA_CODE =?"
                AddParameter(objCmd, CStr(PACODE))
            End If
            If PrSlno <> "" Then
                strSql += " AND  PR_SLNO =?"
                AddParameter(objCmd, PrSlno)
            Else
                strSql += " AND  PR_SLNO  is null "
            End If

            objCmd.CommandText = strSql


            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                dtResults.Load(dr)
            End Using

            Return dtResults
        Catch ex As Exception
            Dim sMessage As String = "Method : " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , " & "Exception: " & ex.Message _
                                 & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                 & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")

        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the pathology rows that match the same conditions as GetPathologyRequest, except
    ''' that PAT_TYPE is not checked here. The method uses no transaction, so the single DELETE
    ''' commits on its own under OLE DB's auto-commit. Returns True whether or not any row was
    ''' removed, and False only after a logged error.
    ''' </summary>
    Public Function CancelPathologyRequest(ByVal PatientNo As String, ByVal ipno As String, ByVal docode As String, ByVal Pdcode As String, Optional ByVal PrSlno As String = "", Optional ByVal PACODE As Integer = 0) As Boolean

        Dim objCmd As New OleDb.OleDbCommand
        Dim objConn As New OleDb.OleDbConnection
        Dim strSql As String
        Dim strTableName As String = ""
        Dim oAppSettings As New AppSettings
        Try


            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            ' Oracle accepts DELETE without FROM, so this removes rows from the same table that
            ' the other pathology methods use.
            strSql = "Delete  " & strTableName & " PATHOLOGY WHERE "
            strSql = strSql & " PT_NO=? AND IP_NO=?"
            AddParameter(objCmd, PatientNo)
            AddParameter(objCmd, ipno)
            strSql += "  AND PAT_MHCODE=?"
            AddParameter(objCmd, System.Web.HttpContext.Current.Session("HOCODE"))
            If Pdcode <> "" Then
                strSql += " AND  PD_CODE =?"
                AddParameter(objCmd, Pdcode)
            Else
                strSql += " AND  PD_CODE  is null "
            End If
            ' With PACODE 0, every row matching the other conditions is deleted, which can be more
            ' than one request.
            If PACODE <> 0 Then
                strSql += " AND  PA_CODE =?"
                AddParameter(objCmd, CStr(PACODE))
            End If
            If PrSlno <> "" Then
                strSql += " AND  PR_SLNO =?"
                AddParameter(objCmd, PrSlno)
            Else
                strSql += " AND  PR_SLNO  is null "
            End If
            objCmd.CommandText = strSql
            objCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Dim sMessage As String = "Method : " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                 & " , " & "Exception: " & ex.Message _
                                 & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                 & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return False

        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Builds a list of lab requests as one SELECT chosen by Labtype: "H" gives the pathology part,
    ''' "M" the microbiology part, and "A" both, joined by UNION ALL. sFilterConditions is SQL text
    ''' appended after WHERE. It applies to the column aliases of the inner selects, so it must be a
    ''' non-empty condition, for example one on PT_NO or REPORTTYPE. No parameters are bound. A
    ''' failure is logged and Nothing is returned.
    ''' </summary>
    Public Function LoadLabTestRequests(ByVal sFilterConditions As String, Optional ByVal Labtype As String = "", Optional ByVal _paTHParam As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtresult As New DataTable
        Dim objCmd As New OleDb.OleDbCommand
        Dim objConn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim strTableName As String = ""
        Dim strselect As String = ""
        Try

            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn


            ' For "A", this opens an outer SELECT whose closing parenthesis is added just before
            ' the WHERE, so the filter covers both halves of the union.
            If Labtype = "A" Then
                strselect = strselect & "  SELECT * FROM ( "
            End If
            ' The pathology half depends on _paTHParam: "Y" lists procedure requests that have a
            ' matching pathology row, "N" lists pathology rows whose pd_code is NULL, and any
            ' other value adds nothing. If that leaves the text incomplete (for example Labtype
            ' "H" or "A" with a blank _paTHParam, or an unknown Labtype), the command cannot
            ' execute and the method returns Nothing.
            If Labtype = "H" Or Labtype = "A" Then
                If _paTHParam = "Y" Then

                    strselect += "  SELECT * FROM ( "

                    ' Every branch returns the same 23 columns in the same order under the same
                    ' aliases, because UNION ALL pairs columns by position. A column added to one
                    ' branch must also be added to the others.
                    strselect += "  SELECT patient.PTC_PATIENTIMAGENAME AS PtPhoto, "
                    strselect += "    patprocdreqmst.ou_CODE, "
                    strselect += "    IPADMISS.PT_NO, IPADMISS.ip_no, IPADMISS.IPD_DATE, patprocdreqdet.pd_code, "
                    strselect += "    TO_CHAR(patprocdreqmst.pRD_DATE,'dd/MM/yyyy hh24:mi:ss') PRD_DATE, "
                    strselect += "    OUTLET.OUC_DESC , "
                    strselect += "    patprocdreqmst.pR_SLNO pR_SLNO, "
                    strselect += "    initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME, "
                    ' A missing priority shows as 'L', and a missing ordered date falls back to
                    ' PRD_DATE.
                    strselect += "    NVL(PRC_PRIORITY,'L') PRC_PRIORITY, "
                    strselect += "    'IP' ptc_type, "
                    strselect += "    initcap(DOC_NAME) DOC_NAME, "
                    strselect += "    DOCTOR.DO_CODE , "
                    strselect += "    TO_CHAR(NVL(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/MM/yyyy hh24:mi:ss') PRD_ORDERED_DATE , "
                    strselect += "    SALUTATION.SAC_ALIAS , "
                    strselect += "    patprocdreqmst.pk_code, "
                    strselect += "    'N' ptc_inhouse, "
                    ' A scalar subquery gives the outlet description found through LB_CODE,
                    ' separate from OUC_DESC above, which comes from ou_CODE.
                    strselect += "    (SELECT OUTLET.OUC_DESC "
                    strselect += "    FROM outlet "
                    strselect += "    WHERE OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE "
                    strselect += "    )outlets , "
                    ' The WHERE below keeps only PDC_REPTYPE 'H', so the NVL default 'N' never
                    ' appears in this branch and REPORTTYPE is 'H' on every row.
                    strselect += "    NVL(PDC_REPTYPE,'N') REPORTTYPE, "
                    ' REQDATE comes from the pathology row's PA_DATE. PA_CODE is the constant 0
                    ' here, while the "N" branch returns the real code.
                    strselect += "    TO_CHAR(PA_DATE,'dd/MM/yyyy hh24:mi:ss') REQDATE, prodescription.PDC_DESC Description, 0 PA_CODE "
                    strselect += "  FROM patprocdreqmst, "
                    strselect += "    patprocdreqdet, "
                    strselect += "    IPADMISS, "
                    strselect += "    doctor, "
                    strselect += "    patient, "
                    strselect += "    OUTLET, "
                    strselect += "    salutation, "
                    strselect += "    " & strTableName & " PATHOLOGY, "
                    strselect += "    prodescription "
                    strselect += "  WHERE patprocdreqmst.PR_SLNO= patprocdreqdet.PR_SLNO "
                    strselect += "  And patprocdreqdet.pd_code = prodescription.pd_code "
                    strselect += "  AND patprocdreqmst.IP_NO    = IPADMISS.IP_NO "
                    strselect += "  AND doctor.do_code          = patprocdreqmst.do_code "
                    strselect += "  AND patient.pt_no           = ipadmiss.pt_no "
                    strselect += "  AND OUTLET.OU_CODE(+)       = patprocdreqmst.ou_CODE "
                    strselect += "  AND PATIENT.SA_CODE         = SALUTATION.SA_CODE "
                    ' Rows with any PRC_CANCEL value are excluded.
                    strselect += "  AND PRC_CANCEL   IS NULL "
                    ' A procedure request is matched to pathology rows on PR_SLNO, patient,
                    ' PD_CODE and admission together, the same four fields SavPathologyRequest
                    ' stores. A request with several matching pathology rows appears once for each
                    ' of them.
                    strselect += "  AND patprocdreqmst.PR_SLNO    =  " & strTableName & " PATHOLOGY.PR_SLNO "
                    strselect += "  AND patprocdreqmst.pt_no    =  " & strTableName & " PATHOLOGY.pt_no "
                    strselect += "  AND patprocdreqdet.pd_code  =  " & strTableName & " PATHOLOGY.pd_code "
                    strselect += "  AND patprocdreqmst.ip_no    =  " & strTableName & " PATHOLOGY.ip_no "
                    strselect += "  AND PDC_REPTYPE = 'H')  "


                ElseIf _paTHParam = "N" Then
                    strselect += "  SELECT * FROM ( "

                    strselect += "  SELECT patient.PTC_PATIENTIMAGENAME AS PtPhoto, "
                    ' Columns that have no source here are filled with empty-string constants so
                    ' the shape matches the other branches, and REPORTTYPE is fixed to 'H'.
                    strselect += "    '' ou_CODE, "
                    strselect += "    IPADMISS.PT_NO, IPADMISS.ip_no, IPADMISS.IPD_DATE, '' pd_code, "
                    strselect += "    '' PRD_DATE, "
                    strselect += "    '' OUC_DESC , "
                    strselect += "    '' pR_SLNO, "
                    strselect += "    initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME, "
                    strselect += "    '' PRC_PRIORITY, "
                    strselect += "    'IP' ptc_type, "
                    strselect += "    initcap(DOC_NAME) DOC_NAME, "
                    strselect += "    DOCTOR.DO_CODE , "
                    strselect += "    '' PRD_ORDERED_DATE , "
                    strselect += "    SALUTATION.SAC_ALIAS , "

                    strselect += "    '' pk_code, "
                    strselect += "    'N' ptc_inhouse, "
                    strselect += "    '' outlets , "
                    strselect += "    'H' REPORTTYPE, "
                    strselect += "    TO_CHAR(PA_DATE,'dd/MM/yyyy hh24:mi:ss') REQDATE, '' Description,  PA_CODE "

                    strselect += "FROM IPADMISS, "
                    strselect += "  doctor, "
                    strselect += "  patient, "
                    strselect += "  salutation, "
                    strselect += "   " & strTableName & " PATHOLOGY "
                    ' Pathology rows are joined to admission, doctor, patient and salutation, and
                    ' only rows whose pd_code is NULL are kept.
                    strselect += "WHERE " & strTableName & " PATHOLOGY.IP_NO = IPADMISS.IP_NO "
                    strselect += "AND doctor.do_code                   = " & strTableName & " PATHOLOGY.do_code "
                    strselect += "AND patient.pt_no                    = ipadmiss.pt_no "
                    strselect += "AND PATIENT.SA_CODE                  = SALUTATION.SA_CODE "
                    strselect += "AND pd_code                         IS NULL ) "
                End If
            End If


            ' UNION ALL keeps the rows of both halves without removing duplicates.
            If Labtype = "A" Then
                strselect += "  Union all "
            End If


            ' The microbiology half joins procedure requests to PATMICROBIOREQMST on PR_SLNO,
            ' patient (PMC_PATNO), PD_CODE and IP_NO, so a row appears only after
            ' SaveMicroBiorequest has stored a master with those values. PDC_REPTYPE must also be
            ' 'M'.
            If Labtype = "M" Or Labtype = "A" Then

                strselect += "  SELECT * FROM ( "

                strselect += "  SELECT patient.PTC_PATIENTIMAGENAME AS PtPhoto, "
                strselect += "    patprocdreqmst.ou_CODE, "
                strselect += "    IPADMISS.PT_NO, IPADMISS.ip_no, IPADMISS.IPD_DATE, patprocdreqdet.pd_code, "
                strselect += "    TO_CHAR(patprocdreqmst.pRD_DATE,'dd/MM/yyyy hh24:mi:ss') PRD_DATE, "
                strselect += "    OUTLET.OUC_DESC , "
                strselect += "    patprocdreqmst.pR_SLNO pR_SLNO, "
                strselect += "    initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME, "
                strselect += "    NVL(PRC_PRIORITY,'L') PRC_PRIORITY, "
                strselect += "    'IP' ptc_type, "
                strselect += "    initcap(DOC_NAME) DOC_NAME, "
                strselect += "    DOCTOR.DO_CODE , "
                strselect += "    TO_CHAR(NVL(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/MM/yyyy hh24:mi:ss') PRD_ORDERED_DATE , "
                strselect += "    SALUTATION.SAC_ALIAS , "
                strselect += "    patprocdreqmst.pk_code, "
                strselect += "    'N' ptc_inhouse, "
                strselect += "    (SELECT OUTLET.OUC_DESC "
                strselect += "    FROM outlet "
                strselect += "    WHERE OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE "
                strselect += "    )outlets , "
                strselect += "    NVL(PDC_REPTYPE,'N') REPORTTYPE, "
                ' REQDATE here is the microbiology master's PMD_REQDATE, the date
                ' SaveMicroBiorequest writes from the DTO.
                strselect += "    TO_CHAR(PMD_REQDATE,'dd/MM/yyyy hh24:mi:ss') REQDATE, prodescription.PDC_DESC Description, 0 PA_CODE "

                strselect += "  FROM patprocdreqmst, "
                strselect += "    patprocdreqdet, "
                strselect += "    IPADMISS, "
                strselect += "    doctor, "
                strselect += "    patient, "
                strselect += "    OUTLET, "
                strselect += "    salutation, "
                strselect += "    PATMICROBIOREQMST, "
                strselect += "    prodescription "
                strselect += "  WHERE patprocdreqmst.PR_SLNO= patprocdreqdet.PR_SLNO "
                strselect += "  And patprocdreqdet.pd_code = prodescription.pd_code "
                strselect += "  AND patprocdreqmst.IP_NO    = IPADMISS.IP_NO "
                strselect += "  AND doctor.do_code          = patprocdreqmst.do_code "
                strselect += "  AND patient.pt_no           = ipadmiss.pt_no "
                strselect += "  AND OUTLET.OU_CODE(+)       = patprocdreqmst.ou_CODE "
                strselect += "  AND PATIENT.SA_CODE         = SALUTATION.SA_CODE "
                strselect += "  AND PRC_CANCEL              IS NULL "
                strselect += "  AND patprocdreqmst.PR_SLNO    =   PATMICROBIOREQMST.PR_SLNO "
                strselect += "  AND patprocdreqmst.pt_no    =   PATMICROBIOREQMST.PMC_PATNO "
                strselect += "  AND patprocdreqdet.pd_code  =  PATMICROBIOREQMST.pd_code "
                strselect += "  AND patprocdreqmst.ip_no    =  PATMICROBIOREQMST.ip_no "
                strselect += "  AND PDC_REPTYPE = 'M')  "

            End If


            ' Trace for "A" with "Y": SELECT * FROM ( SELECT * FROM (pathology) Union all SELECT *
            ' FROM (microbiology) ) WHERE filter. For "H" or "M" alone, the text is SELECT * FROM
            ' (branch) WHERE filter, so the filter sees the same column names in either case.
            If Labtype = "A" Then
                strselect = strselect & "  ) WHERE  " & sFilterConditions & " "
            Else
                strselect = strselect & " WHERE " & sFilterConditions & " "
            End If

            objCmd.CommandText = strselect

            Using oReader As OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dtresult.Load(oReader)
            End Using
            Return dtresult

        Catch ex As Exception
            Dim sMessage As String = "Method : " & _
                                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                  & " , " & "Exception: " & ex.Message _
                                  & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                  & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return Nothing

        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Lists pathology rows with the patient name and salutation, newest PA_DATE first and then by
    ''' patient number. _Filter is appended straight after the last join condition, so it must be
    ''' empty or begin with AND. Unlike the other pathology readers, this method adds no HOCODE or
    ''' PAT_TYPE condition of its own. On failure the error is logged and Nothing is returned.
    ''' </summary>
    Public Function SearchPathologyRequest(ByVal _Filter As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim objCmd As New OleDb.OleDbCommand
        Dim objConn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim strTableName As String = ""
        Dim dtResults As New DataTable
        Try

            strTableName = oAppSettings.GetClinicalUser()
            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn


            strSql = " SELECT  PATHOLOGY.PT_NO ,  initcap(PATIENT.PTC_PTNAME) PTC_PTNAME, SALUTATION.SAC_ALIAS ,      "
            ' REQDATE shows only the day, while the ORDER BY uses the full PA_DATE, so requests
            ' made on the same day still sort by time.
            strSql += " PATHOLOGY.PA_HISTORY  , to_char(PATHOLOGY.PA_DATE,'dd/MM/yyyy') REQDATE  , PATHOLOGY.IP_NO, "
            ' The table is given the alias PATHOLOGY, so the select list and the filter can refer
            ' to PATHOLOGY.column whatever prefix GetClinicalUser returns.
            strSql += "  PATHOLOGY.PA_CODE      FROM PATIENT , SALUTATION  ," & strTableName & " PATHOLOGY PATHOLOGY  "
            strSql += " WHERE   PATHOLOGY.PT_NO= PATIENT.PT_NO  AND  "
            strSql += "   SALUTATION.SA_CODE = PATIENT.SA_CODE    "

            strSql += _Filter

            strSql += "  ORDER BY  PATHOLOGY.PA_DATE desc, PATIENT.PT_NO  "
            objCmd.CommandText = strSql

            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                dtResults.Load(dr)
            End Using

            Return dtResults
        Catch ex As Exception
            Dim sMessage As String = "Method : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                   & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                   & " , " & "Exception: " & ex.Message _
                                   & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl _
                                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSettings.SaveTextToFile(sMessage, ex, "", "")
            Return Nothing
        Finally

            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function
#End Region

End Class
