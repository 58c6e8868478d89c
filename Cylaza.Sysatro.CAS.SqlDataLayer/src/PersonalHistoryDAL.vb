' Reads and writes a patient's personal history in an Oracle database through OleDb, and serves
' the occupation, marital status and dictionary-word lists used to fill it in. Every public method
' opens its own connection from AppSettings, builds SQL with positional "?" placeholders, runs it,
' and disposes the command and connection in Finally. Read methods return a DataTable, or Nothing
' after an exception has been logged. Create and Save run inside one transaction and return False
' after a rollback. They may first add a new OCCUPATION row from free text, then write
' PERSONALHISTORY, then copy the occupation and marital codes onto the Patient row.
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb


Public Class PersonalHistoryDAL
    ''' <summary>
    ''' Holds the text from GetClinicalUser. Some queries prefix it straight onto a table name, such
    ''' as PERSONALHISTORY, meddictionary and Nurse_assessment, while OCCUPATION, MSTATUS and
    ''' Patient are used without it. Each method reloads it before building SQL, so no value carries
    ''' over between calls.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Adds the next positional parameter. OleDb binds "?" placeholders by order, not by name, so
    ''' calls must follow the placeholders' left-to-right order. A Nothing value is sent as an empty
    ''' string rather than DBNull.
    ''' </summary>
    Private Sub AddTextParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As String)
        cmd.Parameters.AddWithValue("?", If(value, String.Empty))
    End Sub

    ''' <summary>
    ''' Returns the active occupations, sorted by description. When sFilter is given, it keeps only
    ''' descriptions that contain it, ignoring case. For example, "eng" becomes the pattern "%ENG%"
    ''' and is matched against upper(OCC_DESC).
    ''' </summary>
    Public Function GetOccupations(Optional ByVal sFilter As String = "") As DataTable

        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""

        Try
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            sClinicalUser = settings.GetClinicalUser()
            cmd.Connection = cn
            sSql = " SELECT OC_CODE OccupationCode, OCC_DESC OccupationName, OCC_ALIAS ShortName "
            sSql = sSql & "            FROM OCCUPATION  "
            ' A NULL status counts as 'N', so only rows explicitly marked 'Y' are returned.
            sSql = sSql & "WHERE NVL(OCC_STATUS,'N')='Y' "
            ' A blank or whitespace-only filter adds no condition and no parameter, so the query
            ' then has no placeholders at all.
            If sFilter.Trim().Length > 0 Then
                sSql = sSql & " and upper(OCC_DESC) like ?  "
                AddTextParameter(cmd, "%" & sFilter.Trim().ToUpper() & "%")
            End If
            sSql = sSql & " order by OCC_DESC ASC  "

            cmd.CommandText = sSql
            Using myOraDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(myOraDataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Logs the class, method, message and request URL through AppSettings. The method then
            ' returns Nothing instead of throwing, so callers must tell Nothing (failure) apart
            ' from an empty table (no matches).
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active marital statuses, filtered like GetOccupations. Sorting depends on
    ''' Orderby: an empty or Nothing value sorts by description, the exact text "Orderby" sorts by
    ''' rank and then description, and any other non-empty text adds no ORDER BY clause at all.
    ''' </summary>
    Public Function GetMaritalStatus(Optional ByVal sFilter As String = "", Optional ByVal Orderby As String = "") As DataTable

        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""

        Try
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            sClinicalUser = settings.GetClinicalUser()
            cmd.Connection = cn
            sSql = " SELECT  "
            ' MRANK maps both a NULL and a 0 MSN_ORDER to 99999. For example, with orders 2, NULL
            ' and 0, the row with order 2 sorts first and the other two follow by description.
            sSql = sSql & "MS_CODE MaritalStatusCode, MSC_DESC MaritalStatus, MSC_ALIAS ShortName, DECODE(NVL(MSTATUS.MSN_ORDER,99999),0,99999,MSN_ORDER) MRANK    "
            sSql = sSql & "   FROM MSTATUS "
            sSql = sSql & "WHERE NVL(MSC_STATUS,'N')='Y' "
            If sFilter.Trim().Length > 0 Then
                sSql = sSql & " and upper(MSC_DESC) like ?  "
                AddTextParameter(cmd, "%" & sFilter.Trim().ToUpper() & "%")
            End If
            ' The non-empty, non-"Orderby" case falls through both branches, so row order is then
            ' whatever the database returns.
            If Orderby IsNot Nothing AndAlso Orderby.Length > 0 Then
                If Orderby = "Orderby" Then
                    sSql = sSql & " order by MRANK,MSC_DESC ASC  "
                End If
            Else
                sSql = sSql & " order by MSC_DESC ASC  "
            End If
            cmd.CommandText = sSql
            Using myOraDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(myOraDataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to NoOfWords dictionary words that start with sFilter, ignoring case, in
    ''' alphabetical order. The filter is not trimmed or checked for blanks: an empty filter gives
    ''' the pattern "%" and returns the first NoOfWords words overall. A Nothing filter throws
    ''' inside the Try and yields Nothing.
    ''' </summary>
    Public Function GetDictionaryWords(sFilter As String, Optional ByVal NoOfWords As Integer = 50) As DataTable
        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""

        Try
            sClinicalUser = settings.GetClinicalUser()
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The sort happens in the inner query and rownum is applied outside it. This order
            ' matters: Oracle numbers rows before ORDER BY at the same level, so limiting inside
            ' would pick arbitrary rows. With filter "ab" and the default of 50, the result is the
            ' first 50 words starting with "AB", alphabetically.
            sSql = "Select mdc_word from (" & _
                " Select mdc_word from " & sClinicalUser & "meddictionary where upper(mdc_word) like ?"
            AddTextParameter(cmd, sFilter.ToUpper() & "%")
            sSql = sSql & " order by upper(mdc_word)"
            ' NoOfWords is an Integer, so it is appended as literal digits rather than bound. A
            ' value of 0 or less returns no rows.
            sSql = sSql & " ) where rownum <= " & NoOfWords
            cmd.CommandText = sSql
            Using myOraDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(myOraDataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new PERSONALHISTORY row for _phDto.PtNo and returns True on commit. It may also
    ''' insert an occupation and update the Patient row, all in one transaction. The DTO is changed
    ''' in place: a newly generated OccupationCode is written back to it.
    ''' </summary>
    Public Function Create(ByVal _phDto As PersonalHistoryDto) As Boolean
        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""
        Dim Transcation As OleDb.OleDbTransaction


        Dim objCls As New ClassDbFunctions
        Try
            sClinicalUser = settings.GetClinicalUser()
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Assigning the transaction to cmd is required for every statement below to take part
            ' in it. The Commit or Rollback then applies to the occupation insert, the history
            ' insert and the Patient update together.
            Transcation = cn.BeginTransaction
            cmd.Transaction = Transcation

            ' A new occupation is created only when the user typed a name but chose no existing
            ' code. If a code is supplied, the typed text is ignored.
            If _phDto.OccupationCode = String.Empty And _phDto.Occupation <> String.Empty Then
                ' The new key comes from GetMasterMaxNo. It is stored on the DTO so that the
                ' history insert and the Patient update below both reference the new row.
                _phDto.OccupationCode = objCls.GetMasterMaxNo(_phDto.Occupation, "OCCUPATION", "OC_CODE", 4, "")
                sSql = "Insert Into OCCUPATION (OC_CODE,OCC_DESC,OCC_ALIAS,OCC_STATUS,US_CODE,OCD_EDDATE) Values ("
                sSql = sSql & "?,"
                sSql = sSql & "?,"
                ' In Create, OCC_ALIAS receives the generated code itself, since the third
                ' parameter below is OccupationCode.
                sSql = sSql & "?,'Y',? , "
                sSql = sSql & "sysdate)"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                AddTextParameter(cmd, _phDto.OccupationCode)
                AddTextParameter(cmd, _phDto.Occupation.Trim().ToUpper())
                AddTextParameter(cmd, _phDto.OccupationCode)
                AddTextParameter(cmd, _phDto.UserCode)
                cmd.ExecuteNonQuery()
            End If

            ' Only the PERSONALHISTORY table carries the clinical-user prefix. The OCCUPATION
            ' insert above and the Patient update below do not.
            sSql = " INSERT INTO " & sClinicalUser & "PERSONALHISTORY ( "
            sSql = sSql & "   PT_NO, OC_CODE, MS_CODE,  "
            sSql = sSql & "   PHN_NOSONS, PHN_NODAUGHTERS, PHC_HIGHESTEDU,  "
            sSql = sSql & "   PHC_PHYSICALSTRENGTH, PHC_PSYCOSTRENGTH, PHC_NOPREGNANCY,  "
            sSql = sSql & "   PHC_SEXUALACTIVITY, PHC_NOTESONPHISTORY, ED_DATE,  "
            sSql = sSql & "   US_CODE)  "
            sSql = sSql & "VALUES (?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            ' These counts are bound like the other values.
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & " ?, "
            sSql = sSql & "SYSDATE, "
            sSql = sSql & " ?)"

            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            ' These twelve values must stay in the same order as the twelve "?" placeholders above.
            ' PT_NO comes first, then the codes, the counts and text columns, and US_CODE last.
            AddTextParameter(cmd, _phDto.PtNo)
            AddTextParameter(cmd, _phDto.OccupationCode)
            AddTextParameter(cmd, _phDto.MaritalStatusCode)
            ' Numeric counts go straight to AddWithValue, so their type is inferred from the DTO
            ' property. Unlike text fields, a Nothing value is not turned into an empty string.
            cmd.Parameters.AddWithValue("?", _phDto.NumberOfSons)
            cmd.Parameters.AddWithValue("?", _phDto.NumberOfDaughters)
            AddTextParameter(cmd, _phDto.HighestEducation)
            AddTextParameter(cmd, _phDto.PhysicalStrength)
            AddTextParameter(cmd, _phDto.PsycologicalStrength)
            cmd.Parameters.AddWithValue("?", _phDto.NoOfPregnancy)
            AddTextParameter(cmd, _phDto.SexualActivity)
            AddTextParameter(cmd, _phDto.NotesOnPersonalHistory)
            AddTextParameter(cmd, _phDto.UserCode)
            cmd.ExecuteNonQuery()

            ' Runs if either code is non-blank, and then overwrites both Patient columns. For
            ' example, OccupationCode "0012" with a blank MaritalStatusCode writes "0012" and an
            ' empty MS_CODE, which Oracle stores as NULL.
            If _phDto.OccupationCode.Trim().Length > 0 Or _phDto.MaritalStatusCode.Trim().Length > 0 Then
                sSql = " Update Patient SET "
                sSql = sSql & " OC_CODE = ?, MS_CODE = ? Where PT_NO=?"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                AddTextParameter(cmd, _phDto.OccupationCode.Trim)
                AddTextParameter(cmd, _phDto.MaritalStatusCode.Trim)
                AddTextParameter(cmd, _phDto.PtNo)
                cmd.ExecuteNonQuery()
            End If

            ' Commit happens only after all statements succeed. Any exception skips it and reaches
            ' the rollback in Catch.
            Transcation.Commit()
            cn.Close()
            Return True


        Catch ex As Exception
            ' The check covers a failure before BeginTransaction, for example in GetClinicalUser
            ' or cn.Open, when there is no transaction to roll back.
            If Transcation IsNot Nothing Then Transcation.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates the existing PERSONALHISTORY row for _phDto.PtNo, with the same occupation creation
    ''' and Patient copy as Create. The affected-row count is not read. So when no row matches PtNo,
    ''' the update changes nothing and the method still commits and returns True.
    ''' </summary>
    Public Function Save(ByVal _phDto As PersonalHistoryDto) As Boolean
        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""
        Dim Transcation As OleDb.OleDbTransaction


        Dim objCls As New ClassDbFunctions
        Try
            sClinicalUser = settings.GetClinicalUser()
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Transcation = cn.BeginTransaction
            cmd.Transaction = Transcation
            If _phDto.OccupationCode = String.Empty And _phDto.Occupation <> String.Empty Then
                _phDto.OccupationCode = objCls.GetMasterMaxNo(_phDto.Occupation, "OCCUPATION", "OC_CODE", 4, "")
                sSql = "Insert Into OCCUPATION (OC_CODE,OCC_DESC,OCC_ALIAS,OCC_STATUS,US_CODE,OCD_EDDATE) Values ("
                sSql = sSql & "?,"
                sSql = sSql & "?,"
                sSql = sSql & "?,'Y',? , "
                sSql = sSql & "sysdate)"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                AddTextParameter(cmd, _phDto.OccupationCode)
                AddTextParameter(cmd, _phDto.Occupation.Trim().ToUpper())
                ' In Save, OCC_ALIAS gets the first five characters of the typed occupation, not
                ' yet upper-cased. For example, "Carpenter" gives "Carpe". Create instead uses the
                ' generated code here.
                AddTextParameter(cmd, Left(_phDto.Occupation, 5))
                AddTextParameter(cmd, _phDto.UserCode)
                cmd.ExecuteNonQuery()
            End If

            ' PT_NO is the match key and is not itself updated. Its parameter is therefore bound
            ' last, after US_CODE, to match the WHERE placeholder.
            sSql = " UPDATE " & sClinicalUser & "PERSONALHISTORY "
            sSql = sSql & "SET "
            sSql = sSql & "       OC_CODE               = ?, "
            sSql = sSql & "       MS_CODE               = ?, "
            ' These counts are bound like the other values.
            sSql = sSql & "       PHN_NOSONS            = ?, "
            sSql = sSql & "       PHN_NODAUGHTERS       = ?, "
            sSql = sSql & "       PHC_HIGHESTEDU        = ?, "
            sSql = sSql & "       PHC_PHYSICALSTRENGTH  = ?, "
            sSql = sSql & "       PHC_PSYCOSTRENGTH     = ?, "
            sSql = sSql & "       PHC_NOPREGNANCY       = ?, "
            sSql = sSql & "       PHC_SEXUALACTIVITY    = ?, "
            sSql = sSql & "       PHC_NOTESONPHISTORY   = ?, "
            sSql = sSql & "       ED_DATE               = SYSDATE, "
            sSql = sSql & "       US_CODE               = ? "
            sSql = sSql & "WHERE  PT_NO                 = ?"
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            AddTextParameter(cmd, _phDto.OccupationCode)
            AddTextParameter(cmd, _phDto.MaritalStatusCode)
            cmd.Parameters.AddWithValue("?", _phDto.NumberOfSons)
            cmd.Parameters.AddWithValue("?", _phDto.NumberOfDaughters)
            AddTextParameter(cmd, _phDto.HighestEducation)
            AddTextParameter(cmd, _phDto.PhysicalStrength)
            AddTextParameter(cmd, _phDto.PsycologicalStrength)
            cmd.Parameters.AddWithValue("?", _phDto.NoOfPregnancy)
            AddTextParameter(cmd, _phDto.SexualActivity)
            AddTextParameter(cmd, _phDto.NotesOnPersonalHistory)
            AddTextParameter(cmd, _phDto.UserCode)
            AddTextParameter(cmd, _phDto.PtNo)
            cmd.ExecuteNonQuery()

            ' Same rule as in Create: if either code is non-blank, both Patient columns are
            ' rewritten from the DTO.
            If _phDto.OccupationCode.Trim().Length > 0 Or _phDto.MaritalStatusCode.Trim().Length > 0 Then
                sSql = " Update Patient SET "
                sSql = sSql & " OC_CODE = ?, MS_CODE = ? Where PT_NO=?"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                AddTextParameter(cmd, _phDto.OccupationCode.Trim)
                AddTextParameter(cmd, _phDto.MaritalStatusCode.Trim)
                AddTextParameter(cmd, _phDto.PtNo)
                cmd.ExecuteNonQuery()
            End If

            Transcation.Commit()
            cn.Close()
            Return True


        Catch ex As Exception
            If Transcation IsNot Nothing Then Transcation.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the personal-history rows for one patient, with columns aliased to the DTO's
    ''' property names. Occupation and marital-status names are joined in by code.
    ''' </summary>
    Public Function LoadPersonalHistory(ByVal PT_NO As String) As DataTable

        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""
        Dim sFilter As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            sClinicalUser = settings.GetClinicalUser()
            cmd.Connection = cn
            sSql = " SELECT  "
            sSql = sSql & " A.PT_NO PtNo, A.OC_CODE OccupationCode, B.OCC_DESC OccupationName,  A.MS_CODE MaritalStatusCode, C.MSC_DESC MaritalStatus,  "
            sSql = sSql & "    A.PHN_NOSONS NumberOfSons,  A.PHN_NODAUGHTERS NumberOfDaughters,  A.PHC_HIGHESTEDU HighestEducation,  "
            sSql = sSql & "    A.PHC_PHYSICALSTRENGTH PhysicalStrength,  A.PHC_PSYCOSTRENGTH PsycologicalStrength,  A.PHC_NOPREGNANCY NoOfPregnancy,  "
            sSql = sSql & "    A.PHC_SEXUALACTIVITY SexualActivity,  A.PHC_NOTESONPHISTORY NotesOnPersonalHistory,  A.ED_DATE EntryDate,  "
            sSql = sSql & "    A.US_CODE UserCode "
            sSql = sSql & "FROM " & sClinicalUser & "PERSONALHISTORY A, OCCUPATION B, MSTATUS C "
            ' The Oracle (+) outer joins keep the history row even when its code is blank or has
            ' no match. OccupationName or MaritalStatus then comes back NULL instead of the row
            ' being dropped.
            sSql = sSql & "WHERE A.MS_CODE=C.MS_CODE(+)  "
            sSql = sSql & "           AND A.OC_CODE = B.OC_CODE(+) "
            sSql = sSql & "           AND A.PT_NO = ?"
            cmd.CommandText = sSql
            AddTextParameter(cmd, PT_NO)
            Using myOraDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(myOraDataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the PASTHISTORY text from Nurse_assessment for a patient and DO_CODE. The serial
    ''' number it uses depends on PrevData: with "Previous" it uses the latest serial number that
    ''' has a past history; otherwise it uses the VSC_SLNO passed in.
    ''' </summary>
    Public Function LoadPastHistoryCD(ByVal PT_NO As String, ByVal DO_CODE As String, ByVal VSC_SLNO As String, Optional ByVal PrevData As String = "") As DataTable

        Dim settings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Dim sSql As String = ""
        Dim sFilter As String = ""
        Dim VSC_SLNO1 As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            sClinicalUser = settings.GetClinicalUser()
            cmd.Connection = cn

            ' This lookup runs on every call, even when its result is not used.
            sSql = "SELECT MAX(VSC_SLNO) VSC_SLNO FROM " & sClinicalUser & "Nurse_assessment WHERE PT_NO = ? AND DO_CODE = ? AND PASTHISTORY is not null "
            cmd.CommandText = sSql
            AddTextParameter(cmd, PT_NO)
            AddTextParameter(cmd, DO_CODE)
            ' MAX returns one row even when nothing matches, with a NULL value. DBNull.ToString
            ' gives an empty string, so a "Previous" request with no earlier entry matches no
            ' serial number and returns an empty table.
            VSC_SLNO1 = cmd.ExecuteScalar().ToString()

            sSql = " SELECT  "
            sSql = sSql & " A.PASTHISTORY PASTHISTORY  "
            sSql = sSql & "FROM " & sClinicalUser & "Nurse_assessment A "
            sSql = sSql & "WHERE A.PT_NO= ?"
            sSql = sSql & "           AND A.DO_CODE = ?"
            ' The parameters for the lookup query must be cleared here; otherwise the next query
            ' would see four parameters for its three placeholders.
            cmd.Parameters.Clear()
            AddTextParameter(cmd, PT_NO)
            AddTextParameter(cmd, DO_CODE)
            ' Both branches add the same condition and differ only in which serial number is
            ' bound. For example, if entries 3 and 7 have past history and PrevData is "Previous",
            ' entry 7 is read whatever VSC_SLNO says.
            If PrevData = "Previous" Then
                sSql = sSql & "           AND A.VSC_SLNO = ?"
                AddTextParameter(cmd, VSC_SLNO1)
            Else
                sSql = sSql & "           AND A.VSC_SLNO = ?"
                AddTextParameter(cmd, VSC_SLNO)
            End If
            ' Rows whose PASTHISTORY is a single space are excluded, as well as NULLs. A NULL
            ' fails the != comparison in Oracle.
            sSql = sSql & " AND A.PASTHISTORY != ' ' "
            cmd.CommandText = sSql
            Using myOraDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(myOraDataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    
End Class
