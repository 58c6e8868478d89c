' Reads and writes a patient's family history through OleDb: it looks up active relations,
' completes dictionary words from a prefix, inserts or updates the family history row keyed by
' patient number, loads that row and its disease entries, and deletes disease entries. Each method
' creates its own AppSettings, opens a new connection from its connection string, builds the SQL
' text piece by piece and adds positional "?" parameters in the same order as their placeholders,
' then disposes the command and connection in Finally. The only shared state is sClinicalUser,
' which each method reloads from AppSettings before it builds SQL. On failure, readers return
' Nothing, Create and Save return False, and DeleteDisease rethrows.
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Public Class FamilyHistoryDAL
    ''' <summary>
    ''' Prefix written directly in front of table names, as in sClinicalUser &amp; "FAMILYHISTORY",
    ''' with nothing added between them, so any separator the name needs must already be part of the
    ''' value. Every method overwrites it at the start, so a value from an earlier call is never
    ''' relied on.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Returns the active rows of RELATION with columns renamed to RelationCode, Relation and
    ''' ShortName, sorted by description. A row with a null REC_STATUS is read as 'N' by NVL and so
    ''' is left out. A blank or whitespace-only filter adds no condition. Unlike the other tables
    ''' here, RELATION does not get the sClinicalUser prefix.
    ''' </summary>
    Public Function GetRelation(Optional ByVal sFilter As String = "") As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection
            sSQL = "   SELECT RE_CODE RelationCode, REC_DESC Relation , REC_ALIAS ShortName  "
            sSQL = sSQL & "  FROM RELATION "
            sSQL = sSQL & "  where  NVL(REC_STATUS,'N')='Y' "
            ' The filter is trimmed and upper-cased and matched against upper(REC_DESC), so
            ' matching ignores case and finds substrings. For example, " bro " becomes "BRO", the
            ' pattern becomes '%BRO%', and it matches "Brother". The database builds the wildcard
            ' pattern with ||, so the parameter holds only the user's text.
            If sFilter.Trim.Length > 0 Then
                sSQL = sSQL & " and upper(REC_DESC) like '%' || ? || '%'  "
                oleDbCommand.Parameters.AddWithValue("?", sFilter.Trim.ToUpper())
            End If
            sSQL = sSQL & " order by REC_DESC ASC  "

            oleDbCommand.CommandText = sSQL
            Using oledbReader As OleDbDataReader = oleDbCommand.ExecuteReader

                dt.Load(oledbReader)

            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception

            ' The log line takes the class and method names by reflection and reads
            ' HttpContext.Current.Request.RawUrl, so this logging expects to run during a web
            ' request.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing, not an empty table, signals an error, so callers must test for Nothing to
            ' tell a failure apart from "no matches".
            Return Nothing
        Finally
            oleDbCommand.Dispose()

            oleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns up to NoOfWords entries from meddictionary that start with sFilter, ignoring case
    ''' and sorted by their upper-case form. Unlike GetRelation, the filter is not trimmed, so
    ''' leading spaces become part of the prefix. An empty filter gives the pattern '%' and matches
    ''' every word, up to the limit.
    ''' </summary>
    Public Function GetDictionaryWords(ByVal sFilter As String, Optional ByVal NoOfWords As Integer = 50) As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            oleDbConnection.ConnectionString = appSettings.GetConnectionString

            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' The ORDER BY sits inside the subquery and rownum is applied outside it, so the limit
            ' takes the first N words after sorting. If rownum were in the same query level,
            ' Oracle would pick N arbitrary rows first and sort only those.
            sSQL = "Select mdc_word from ("
            sSQL = sSQL & " Select mdc_word from " & sClinicalUser & "meddictionary where upper(mdc_word) like ? || '%'"
            oleDbCommand.Parameters.AddWithValue("?", sFilter.ToUpper)
            sSQL = sSQL & " order by upper(mdc_word)"
            ' The limit is written into the SQL as text. With the default of 50 the clause becomes
            ' "where rownum <= 50", and a value of zero or less returns no rows.
            sSQL = sSQL & " ) where rownum <= " & NoOfWords
            oleDbCommand.CommandText = sSQL

            Using oledbReader As OleDbDataReader = oleDbCommand.ExecuteReader

                dt.Load(oledbReader)

            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one FAMILYHISTORY row from the DTO. A Nothing string field is stored as "" through
    ''' If(x, ""), and ED_DATE is the database server's SYSDATE. It does not check whether a row for
    ''' this PtNo already exists. It returns True once the statement runs and False after any logged
    ''' failure.
    ''' </summary>
    Public Function Create(ByVal _fhDto As Core.FamilyHistoryDto) As Boolean
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            sSQL = " INSERT INTO " & sClinicalUser & "FAMILYHISTORY ( "
            sSQL = sSQL & "   PT_NO, FHC_FATHER_LD_STATUS, FHC_FATHER_D_REASON,  "
            sSQL = sSQL & "   FHC_MOTHER_LD_STATUS, FHC_MOTHER_D_REASON, FHC_NO_LIVING_BROS,  "
            sSQL = sSQL & "   FHC_NO_DICEASED_BROS, FHC_BROS_D_REASON, FHC_NO_LIVING_SRS,  "
            sSQL = sSQL & "   FHC_NO_DICEASED_SRS, FHC_SRS_D_REASON, ED_DATE,  "
            sSQL = sSQL & "   US_CODE)  "
            ' OleDb matches parameters by position, not by name. Each AddWithValue call directly
            ' follows the "?" it fills, so the eight parameters go in column order, from PT_NO
            ' first to US_CODE last.
            sSQL = sSQL & "VALUES ( ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.PtNo, ""))
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.FathersLiveDiceaseStatus, ""))
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.FathersDiceasedReason, ""))
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.MothersLiveDiceaseStatus, ""))
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.MothersDiceasedReason, ""))
            ' The brother and sister counts are written into the SQL as their text form, not
            ' passed as parameters, so each must turn into a valid numeric literal. For example, a
            ' count of 2 adds " 2, ". Because they add no "?", they do not shift the parameter
            ' positions.
            sSQL = sSQL & " " & _fhDto.NumberOfLivingBros & ", "
            sSQL = sSQL & " " & _fhDto.NumberOfDiceasedBros & ", "
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.BrothersDiceasedReason, ""))
            sSQL = sSQL & " " & _fhDto.NumberOfLivingSrs & ", "
            sSQL = sSQL & " " & _fhDto.NumberOfDiceasedSrs & ", "
            sSQL = sSQL & " ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.SistersDiceasedReason, ""))
            ' SYSDATE is evaluated on the server and needs no parameter, so only one more
            ' placeholder, US_CODE, follows it.
            sSQL = sSQL & " SYSDATE, "
            sSQL = sSQL & " ?)"
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.UserCode, ""))

            oleDbCommand.CommandText = sSQL
            oleDbCommand.ExecuteNonQuery()
            oleDbConnection.Close()
            Return True
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every field of the FAMILYHISTORY rows whose PT_NO equals the DTO's PtNo and sets
    ''' ED_DATE to the server's SYSDATE. The affected row count is ignored, so the method returns
    ''' True even when no row matches. The caller must choose between Create and Save.
    ''' </summary>
    Public Function Save(ByVal _fhDto As Core.FamilyHistoryDto) As Boolean
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            sSQL = " UPDATE " & sClinicalUser & "FAMILYHISTORY "
            sSQL = sSQL & "SET   "
            sSQL = sSQL & "       FHC_FATHER_LD_STATUS     = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.FathersLiveDiceaseStatus, ""))
            sSQL = sSQL & "       FHC_FATHER_D_REASON      = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.FathersDiceasedReason, ""))
            sSQL = sSQL & "       FHC_MOTHER_LD_STATUS     = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.MothersLiveDiceaseStatus, ""))
            sSQL = sSQL & "       FHC_MOTHER_D_REASON      = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.MothersDiceasedReason, ""))
            sSQL = sSQL & "       FHC_NO_LIVING_BROS       = " & _fhDto.NumberOfLivingBros & ", "
            sSQL = sSQL & "       FHC_NO_DICEASED_BROS     = " & _fhDto.NumberOfDiceasedBros & ", "
            sSQL = sSQL & "       FHC_BROS_D_REASON        = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.BrothersDiceasedReason, ""))
            sSQL = sSQL & "       FHC_NO_LIVING_SRS        = " & _fhDto.NumberOfLivingSrs & ", "
            sSQL = sSQL & "       FHC_NO_DICEASED_SRS      = " & _fhDto.NumberOfDiceasedSrs & ", "
            sSQL = sSQL & "       FHC_SRS_D_REASON         = ?, "
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.SistersDiceasedReason, ""))
            sSQL = sSQL & "       ED_DATE                  = SYSDATE, "
            sSQL = sSQL & "       US_CODE                  = ?"
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.UserCode, ""))
            ' The PtNo parameter is added last because the WHERE placeholder comes after all the
            ' SET placeholders. Adding it earlier would move every value one column over.
            sSQL = sSQL & " WHERE  PT_NO                   = ?"
            oleDbCommand.Parameters.AddWithValue("?", If(_fhDto.PtNo, ""))
            oleDbCommand.CommandText = sSQL
            oleDbCommand.ExecuteNonQuery()
            oleDbConnection.Close()
            Return True
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the patient's FAMILYHISTORY rows with columns renamed to the DTO's property names,
    ''' such as PtNo and FathersLiveDiceaseStatus, with the oldest ED_DATE first. A Nothing patient
    ''' number is sent as "".
    ''' </summary>
    Public Function LoadFamilyHistory(ByVal PT_NO As String) As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sOrderBySQL As String = ""

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection

            sSQL = " SELECT  "
            sSQL = sSQL & "PT_NO PtNo, FHC_FATHER_LD_STATUS FathersLiveDiceaseStatus, FHC_FATHER_D_REASON FathersDiceasedReason,  "
            sSQL = sSQL & "   FHC_MOTHER_LD_STATUS MothersLiveDiceaseStatus, FHC_MOTHER_D_REASON MothersDiceasedReason,  "
            sSQL = sSQL & "   FHC_NO_LIVING_BROS NumberOfLivingBros,   FHC_NO_DICEASED_BROS NumberOfDiceasedBros, FHC_BROS_D_REASON BrothersDiceasedReason,  "
            sSQL = sSQL & "   FHC_NO_LIVING_SRS NumberOfLivingSrs,  FHC_NO_DICEASED_SRS NumberOfDiceasedSrs, FHC_SRS_D_REASON SistersDiceasedReason,  "
            sSQL = sSQL & "   ED_DATE EntryDate,   US_CODE UserCode "
            sSQL = sSQL & "FROM " & sClinicalUser & "FAMILYHISTORY  "
            sSQL = sSQL & "WHERE PT_NO = ? "
            oleDbCommand.Parameters.AddWithValue("?", If(PT_NO, ""))
            sSQL = sSQL & "Order By ED_DATE Asc "

            oleDbCommand.CommandText = sSQL

            Using oledbReader As OleDbDataReader = oleDbCommand.ExecuteReader

                dt.Load(oledbReader)

            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists each disease recorded for the patient once. It joins FAMILYDISEASEHISTORY to
    ''' EMR_DATAMAST on EDN_SLNO to get the description, then groups by code and description. For
    ''' example, three rows with EDN_SLNO 5, one for each relative, give one row: 5 and its
    ''' EDC_DESC. Results are ordered by EDN_SLNO.
    ''' </summary>
    Public Function LoadFamilyDiseaseHistory(ByVal PT_NO As String) As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sOrderBySQL As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection
            sSQL = "  SELECT A.EDN_SLNO,B.EDC_DESC "
            sSQL = sSQL & " FROM " & sClinicalUser & "FAMILYDISEASEHISTORY A," & sClinicalUser & "EMR_DATAMAST B "
            sSQL = sSQL & " WHERE A.PT_NO=? " _
                            & " AND A.EDN_SLNO=B.EDN_SLNO " _
                            & " Group By  A.EDN_SLNO,B.EDC_DESC Order By A.EDN_SLNO"
            oleDbCommand.Parameters.AddWithValue("?", If(PT_NO, ""))
            oleDbCommand.CommandText = sSQL

            Using oledbReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oledbReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every FAMILYDISEASEHISTORY row for one patient and one disease code, with diagnosis
    ''' age, relation code, death age, remarks and EDN_SLNO. rowNo counts from 1 in FDN_SLNO order.
    ''' The outer query has no ORDER BY, so rowNo, not the position of a row in the table, carries
    ''' that order.
    ''' </summary>
    Public Function LoadFamilyDiseaseHistoryDetl(ByVal PT_NO As String, ByVal EDN_SLNO As String) As System.Data.DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sOrderBySQL As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser
            oleDbCommand.Connection = oleDbConnection
            sSQL = "  SELECT A.FDN_DIAGNOSISAGE As Diagonosis,A.RE_CODE,A. FDN_DEATHAGE As Death, A.FDC_REMARKS As Remarks,"
            sSQL = sSQL & "A.EDN_SLNO, row_number() over (order by A.FDN_SLNO)  AS rowNo "
            sSQL = sSQL & " FROM " & sClinicalUser & "FAMILYDISEASEHISTORY A WHERE A.PT_NO=? " _
                              & " AND A.EDN_SLNO=?"
            ' Parameters are added in placeholder order: PT_NO first, then EDN_SLNO.
            oleDbCommand.Parameters.AddWithValue("?", If(PT_NO, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(EDN_SLNO, ""))

            oleDbCommand.CommandText = sSQL
            Using oledbReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(oledbReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every FAMILYDISEASEHISTORY row for the patient inside a transaction and returns True
    ''' after the commit. Unlike the other methods, a failure is not reported by the return value:
    ''' the exception is logged and then thrown again.
    ''' </summary>
    Public Function DeleteDisease(ByVal PT_NO As String) As Boolean
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommandDelete As New OleDb.OleDbCommand
        Dim oleDbCommandUpdate As New OleDb.OleDbCommand()
        Dim oleDbTrans As OleDb.OleDbTransaction = Nothing
        Dim sSQL As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommandDelete.Connection = oleDbConnection

            ' The transaction starts after Open and is attached to the command before it runs.
            ' OleDb refuses to run a command without its Transaction set while its connection has
            ' a pending transaction.
            oleDbTrans = oleDbConnection.BeginTransaction
            oleDbCommandDelete.Transaction = oleDbTrans

            sSQL = "Delete from " & sClinicalUser & "FAMILYDISEASEHISTORY where PT_NO= ?"
            oleDbCommandDelete.Parameters.AddWithValue("?", If(PT_NO, ""))

            oleDbCommandDelete.CommandText = sSQL
            oleDbCommandDelete.ExecuteNonQuery()

            oleDbTrans.Commit()
            oleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' oleDbTrans is still Nothing if the failure happened before BeginTransaction, for
            ' example when Open fails, so a rollback is tried only for a transaction that was
            ' actually started.
            If oleDbTrans IsNot Nothing Then
                If oleDbTrans IsNot Nothing Then oleDbTrans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The original exception becomes the InnerException, so callers see both the message
            ' above and the real cause. The Finally block still disposes the command and
            ' connection before the exception leaves the method.
            Throw New Exception("Failed to Delete Family History.", ex)
        Finally
            oleDbCommandDelete.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

End Class
