' Reads insurance, doctor, encounter-type and coding lookups from the database, and updates one
' patient insurance row. Each public method opens its own OleDb connection from an AppSettings
' connection string, runs one SQL statement and disposes the command and connection in Finally.
' Values are bound through positional ? markers, so parameters must be added in the same order as
' their markers appear in the SQL. On any exception the method writes the method name, message and
' current request URL to the AppSettings log file and returns Nothing, or False for the update,
' instead of rethrowing. The methods share no state and can be called in any order.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreDataProvider
Imports Cylaza.Sysatro.CAS.CoreDataProvider.Core
Imports Cylaza.Sysatro.CAS.CoreDataProvider.Constants
Imports Cylaza.Sysatro.CAS.CoreDataProvider.Constants.TABLE_NAMES
Imports Cylaza.Sysatro.CAS.CoreDataProvider.Constants.FIELD_NAMES
Imports System.Security.Cryptography
Partial Public Class DiagnoLinkDAL
    ''' <summary>
    ''' Returns the ICD_MARKED column of DIAGNOLINKSTATUS rows matching one doctor code and module
    ''' serial number. The table has one row per match and may be empty, so callers must check
    ''' Rows.Count before reading a value.
    ''' </summary>
    Public Function GetICDMarking(ByVal DoCode As String, ByVal ModuleNo As String) As DataTable
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            SQL = " SELECT NVL(ICD_MARKED,'') ICD_MARKED FROM DIAGNOLINKSTATUS"
            SQL &= " WHERE DO_CODE = ? AND MODULESLNO = ? "

            _OleDbCommand.CommandText = SQL
            ' OleDb binds ? markers by position and ignores the @ names, so DoCode must be added
            ' before ModuleNo. If(...,"") binds an empty string when the caller passes Nothing.
            _OleDbCommand.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            _OleDbCommand.Parameters.AddWithValue("@ModuleNo", If(ModuleNo, ""))

            ' DataTable.Load reads the whole result set. The Using block closes the reader before
            ' Finally disposes the command and connection.
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            Return _datatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here tells callers the query failed, which differs from an empty table
            ' meaning no row matched.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Joins PATINSURANCE to INSURANCEMASTER on IN_CODE, so the patient insurance row picked by
    ''' INS_SLNO returns its insurance company description and payer id.
    ''' </summary>
    Public Function GetTopupInsurance(ByVal insNo As String, ByVal topup As String) As DataTable
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The fragment ends with "and ", so the appended INS_SLNO clause completes the WHERE
            ' condition.
            SQL = "select INC_DESC,INC_PAYERID from Patinsurance,INSURANCEMASTER where Patinsurance.in_code=INSURANCEMASTER.in_code and "

            SQL += "INS_SLNO=?"

            _OleDbCommand.CommandText = SQL
            _OleDbCommand.Parameters.AddWithValue("@insNo", If(insNo, ""))

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            Return _datatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetRomCode() As DataTable
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The query has no filter and no ORDER BY, so every ROMMASTER row is returned in
            ' whatever order the database produces.
            SQL = "select RM_CODE ,RMC_DESC  from ROMMASTER "
            _OleDbCommand.CommandText = SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            Return _datatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    'FOR THE MOMENT WE ARE NOT HAVE DIFFERENT ENCOUNTER FOR IP/OP.SO FETCHING IP AND OP TYPES
    Public Function GetEncounterType(ByVal moduletype As String, Optional ByVal defaultvalue As String = "N") As DataTable
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' Only rows with ECC_TYPE 'T' are considered. Every appended fragment starts with a
            ' space so the concatenated SQL stays valid.
            SQL = "select EC_CODE ,ECC_DESC,ECC_VALUE  from encountertype where ECC_TYPE='T' "
            ' Any moduletype other than "IP", including "OP" or Nothing, takes the OP branch. For
            ' example, "IP" with defaultvalue "Y" yields only ECC_MODULE 'IP' rows with ECC_VALUE
            ' '3'. "IP" with the default "N" yields both 'IP' and 'BT' rows.
            If moduletype = "IP" Then
                If defaultvalue = "Y" Then
                    SQL += " and ECC_MODULE in('IP') and ECC_VALUE='3' "
                Else
                    SQL += " and ECC_MODULE in('IP','BT') "
                End If
            Else
                ' Only an exact "Y" narrows the list to the single default entry. Any other
                ' defaultvalue returns every OP and BT encounter type.
                If defaultvalue = "Y" Then
                    SQL += " and ECC_MODULE in('OP') and ECC_VALUE='1' "
                Else
                    SQL += " and ECC_MODULE in('OP','BT') "
                End If
            End If
            SQL += " order by ECC_DESC"
            _OleDbCommand.CommandText = SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            Return _datatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows that reference insurance serial number slno and returns the count as a
    ''' string, such as "0" when none do. OPIP, ModuleName and tpup together choose the table and
    ''' the column that is matched.
    ''' </summary>
    Public Function GetInsslno(ByVal OPIP As String, ByVal slno As String, ByVal ModuleName As String, ByVal tpup As String) As String
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' For IP, tpup "Y" checks the copay-deducted column of DISBILLMAST, and anything else
            ' checks IPADMISS.INS_SLNO.
            If OPIP = "IP" Then
                If tpup = "Y" Then
                    SQL = "select count(*) count from disbillmast where DMC_COPAYDED_INSSLNO=? "
                Else
                    SQL = "select count(*) count from ipadmiss where ins_slno=? "
                End If

            ElseIf OPIP = "OP" Then
                ' In the OP branch only OPC and PBL look at tpup. OPR and BIL always match
                ' INS_SLNO. For example, OP with PBL and tpup "Y" counts PBILLMAST rows whose
                ' BMC_COPAYDED_INSSLNO equals slno.
                If ModuleName = "OPC" Then
                    If tpup = "Y" Then
                        SQL = "select count(*) count from opbillmast where OPC_COPAYDED_INSSLNO =? "
                    Else
                        SQL = "select count(*) count from opbillmast where ins_slno =? "
                    End If

                ElseIf ModuleName = "OPR" Then
                    SQL = "select count(*) count from opbillmast where ins_slno=? "
                ElseIf ModuleName = "BIL" Then
                    SQL = "select count(*) count from billmast where ins_slno=? "
                ElseIf ModuleName = "PBL" Then
                    If tpup = "Y" Then
                        SQL = "select count(*) count from pbillmast where BMC_COPAYDED_INSSLNO =? "
                    Else
                        SQL = "select count(*) count from pbillmast where ins_slno =? "
                    End If
                End If
            End If
            ' If OPIP is neither IP nor OP, or ModuleName is outside OPC, OPR, BIL and PBL, SQL is
            ' still empty here. Execution then throws, and the catch returns Nothing.
            _OleDbCommand.CommandText = SQL
            ' Every SQL variant above has exactly one ? marker, so this single parameter serves
            ' all of them.
            _OleDbCommand.Parameters.AddWithValue("@slno", If(slno, ""))

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            ' COUNT(*) without GROUP BY always returns exactly one row, so Rows(0)(0) exists
            ' whenever the query ran.
            Return _datatable.Rows(0)(0).ToString
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the insurance code of the PATINSURANCE row with INS_SLNO slno to Incode inside a
    ''' transaction. It returns True after the commit even when no row matched, because the
    ''' ExecuteNonQuery count is not checked.
    ''' </summary>
    Public Function SaveInsslno(ByVal Incode As String, ByVal slno As String) As Boolean
        Dim appSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim tran As OleDbTransaction
        Dim sql As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            tran = _OleDbConnection.BeginTransaction
            ' OleDb requires a command on a connection with a pending transaction to carry that
            ' transaction, or execution throws.
            _OleDbCommand.Transaction = tran
            Dim hccode As String = System.Web.HttpContext.Current.Session("CentralHospital")

            sql = "update patinsurance set in_code=? where ins_slno=?"

            _OleDbCommand.CommandText = sql
            ' Incode is added before slno because the SET marker comes before the WHERE marker.
            _OleDbCommand.Parameters.AddWithValue("@Incode", If(Incode, ""))
            _OleDbCommand.Parameters.AddWithValue("@slno", If(slno, ""))
            _OleDbCommand.ExecuteNonQuery()
            tran.Commit()
            Return True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' If opening the connection failed, no transaction was begun and tran is still
            ' Nothing, so the rollback is skipped.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            Return False
        Finally
            ' Disposing the connection in Finally runs after both Commit and Rollback, so the
            ' transaction is finished before the connection is released.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetReqDoctor() As DataTable
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' Lists active doctors (Doc_Status 'Y') whose department type is not 'P', with names
            ' passed through INITCAP and sorted by name. NVL maps a null department type to 'N',
            ' so doctors in departments without a type are still listed.
            SQL = "Select initcap(DOC_NAME)DOC_NAME,Do_code from doctor,speciality,department where  doctor.SP_CODE =speciality.SP_CODE "
            SQL &= " and speciality.dp_code=department.dp_code and nvl(dpc_dptype,'N')<>'P' and Doctor.Doc_Status='Y' order by DOC_NAME"


            _OleDbCommand.CommandText = SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            Return _datatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the DLPhysiotoDoctor setting from the first CLINICALPARAM row. It returns Nothing when
    ''' the table has no rows or the query fails, so callers must handle Nothing as well as the flag
    ''' text.
    ''' </summary>
    Public Function GetReqDoctorflag() As String
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            ' Unlike the other lookups, this one uses the clinic connection string, so
            ' CLINICALPARAM is read through that database.
            _OleDbConnection.ConnectionString = appSettings.GetConnectionStringClinic()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' NVL makes a null setting read as 'N', so a row that exists always returns 'N' or the
            ' stored value.
            SQL = "Select nvl(cpc_DLPhysiotoDoctor,'N') DLPhysiotoDoctor from clinicalparam"
            _OleDbCommand.CommandText = SQL
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            If _datatable.Rows.Count > 0 Then
                Return _datatable.Rows(0)(0).ToString
            Else
                Return Nothing
            End If
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw department type of one active doctor, joined through speciality to
    ''' department. It returns Nothing when no active doctor has that code. Unlike GetReqDoctor,
    ''' this lookup does not exclude type 'P'.
    ''' </summary>
    Public Function GetReqDoctordptype(ByVal docode As String) As String
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            SQL = "Select dpc_dptype from doctor,speciality,department where  doctor.SP_CODE =speciality.SP_CODE "
            SQL &= " and speciality.dp_code=department.dp_code and Doctor.Doc_Status='Y' And Doctor.Do_Code=? "
            _OleDbCommand.CommandText = SQL
            _OleDbCommand.Parameters.AddWithValue("@docode", If(docode, ""))
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            If _datatable.Rows.Count > 0 Then
                ' If several rows match, only the first row's value is returned.
                Return _datatable.Rows(0)(0).ToString
            Else
                Return Nothing
            End If
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the approval-required flag from SCHEMEOP for a scheme and code pair, with NVL
    ''' reading null as 'N'. It returns Nothing when no row matches or the query fails.
    ''' </summary>
    Public Function GetAppReq(ByVal sccode As String, ByVal pdcode As String) As String
        Dim _datatable As New DataTable
        Dim appSettings As New AppSettings

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection

        Dim SQL As String = ""
        Try
            _OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The CentralHospital session value decides whether the query is also limited to the
            ' hospital code held in the session.
            Dim hccode As String = System.Web.HttpContext.Current.Session("CentralHospital")
            SQL = "select nvl(SC_APPROVALREQ,'N') appreq from schemeop where sc_code=? and pd_code=? "
            ' The two fixed parameters are added before the optional third one, in the same order
            ' as the ? markers in the SQL.
            _OleDbCommand.Parameters.AddWithValue("@sccode", If(sccode, ""))
            _OleDbCommand.Parameters.AddWithValue("@pdcode", If(pdcode, ""))
            If hccode = "Y" Then
                ' The base SQL ends with a space, so the appended "and" clause joins the WHERE
                ' correctly. Its marker is last, matching the parameter added next.
                SQL = SQL + "and SCC_MHCODE=?"
                ' Convert.ToString turns a missing hoCode session value into an empty string
                ' rather than Nothing.
                _OleDbCommand.Parameters.AddWithValue("@hoCode", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            _OleDbCommand.CommandText = SQL
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _datatable.Load(_OleDbDataReader)
            End Using
            If _datatable.Rows.Count > 0 Then
                ' When several scheme rows match, for example because no hospital filter was
                ' added, only the first row's flag is used.
                Return _datatable.Rows(0)(0).ToString
            Else
                Return Nothing
            End If
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
