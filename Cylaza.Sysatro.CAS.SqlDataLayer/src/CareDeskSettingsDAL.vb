' Stores and reads one row of care desk settings per multi-hospital code in a CAREPARAM table,
' whose name gets the clinical user prefix from AppSettings. SetCareDeskSettings first looks for a
' row with the given MH_CODE, then inserts or updates it. It stores the three boolean flags as
' 'Y'/'N' text. GetCareDeskSettings reads the row back, fills null columns with defaults and turns
' 'Y' into True. Each method opens its own connection, logs any exception through SaveTextToFile
' and disposes the command and connection in Finally.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class CareDeskSettingsDAL
    ''' <summary>
    ''' Set from GetClinicalUser at the start of each call and joined directly in front of
    ''' "CAREPARAM", so whatever it holds becomes the table prefix.
    ''' </summary>
    Private sClinicalUser As String = ""

    Public Function SetCareDeskSettings(_CareDeskSettingsDto As CareDeskSettingsDto) As Boolean
        Dim cmd As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim sConn As New OleDbConnection
        Dim sTemp As String = ""
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim dtResults As New DataTable
        Try
            sConn.ConnectionString = _AppSettings.GetConnectionString
            sConn.Open()
            cmd.Connection = sConn
            sClinicalUser = _AppSettings.GetClinicalUser
            ' Existence check only: a Nothing code is bound as an empty string, the same value
            ' later written or matched.
            sSQL = "SELECT * FROM " & sClinicalUser & "CAREPARAM WHERE MH_CODE=? "
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("?", If(_CareDeskSettingsDto.MultiHospitalCode, ""))
            Using dr = cmd.ExecuteReader
                dtResults.Load(dr)
            End Using
            ' The same command is reused, so the MH_CODE parameter from the lookup must be
            ' removed; otherwise it would be bound to the first placeholder below.
            cmd.Parameters.Clear()
            If dtResults.Rows.Count = 0 Then
                sSQL = "INSERT INTO " + sClinicalUser & _
                       "CAREPARAM "
                sSQL += " (CPC_MEDHISTHEAD,CPC_PASTMEDHISTHEAD,CPC_BLOCKASSESSEDIT,CPC_SHOWSIGNIFICANTDATA,CPC_SHOWOPRESULT, CPC_PAINSCALE, MH_CODE ) "
                sSQL += " values"
                ' OLE DB placeholders are positional, so the order of the parameters added below
                ' must match the order of the ? marks here and in the UPDATE.
                sSQL += " (?,?,"
                ' The flags are put into the SQL as literals rather than parameters; True gives
                ' 'Y' and False gives 'N'.
                sSQL += " '" & IIf(_CareDeskSettingsDto.BlockAssessmentEdit, "Y", "N") & "',"
                sSQL += " '" & IIf(_CareDeskSettingsDto.ShowSignificantData, "Y", "N") & "', "
                sSQL += " '" & IIf(_CareDeskSettingsDto.ShowOPResult, "Y", "N") & "', ?, ?)"
            Else
                sSQL = " UPDATE " + sClinicalUser + "CAREPARAM"
                sSQL &= " SET CPC_MEDHISTHEAD= ?,"
                sSQL &= "  CPC_PASTMEDHISTHEAD= ?,"
                sSQL &= "  CPC_SHOWSIGNIFICANTDATA= '" & IIf(_CareDeskSettingsDto.ShowSignificantData, "Y", "N") & "',"
                sSQL &= "  CPC_SHOWOPRESULT= '" & IIf(_CareDeskSettingsDto.ShowOPResult, "Y", "N") & "',"
                sSQL &= "  CPC_BLOCKASSESSEDIT = '" & IIf(_CareDeskSettingsDto.BlockAssessmentEdit, "Y", "N") & "',"
                sSQL &= "  CPC_PAINSCALE= ? "
                sSQL &= "     WHERE MH_CODE = ? "
            End If
            cmd.CommandText = sSQL
            ' The order is MedHistHead, PastMedHistHead, PAINSCALE, MultiHospitalCode. It fits
            ' both statements: in the INSERT the last two fill CPC_PAINSCALE and MH_CODE, and in
            ' the UPDATE they fill CPC_PAINSCALE and the WHERE clause.
            cmd.Parameters.AddWithValue("?", If(_CareDeskSettingsDto.MedHistHead, ""))
            cmd.Parameters.AddWithValue("?", If(_CareDeskSettingsDto.PastMedHistHead, ""))
            cmd.Parameters.AddWithValue("?", If(_CareDeskSettingsDto.PAINSCALE, ""))
            cmd.Parameters.AddWithValue("?", If(_CareDeskSettingsDto.MultiHospitalCode, ""))
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " ", ex, "", "")
            ' Errors are logged and reported as False rather than thrown.
            Return False
        Finally
            cmd.Dispose()
            sConn.Dispose()
        End Try
    End Function

    Public Function GetCareDeskSettings(mhCode As String) As CareDeskSettingsDto
        Dim cmd As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim sConn As New OleDbConnection
        Dim sTemp As String = ""
        Dim sSQL As String = ""
        Dim dt As New DataTable
        ' Returned unchanged when no row matches, so the caller then gets the DTO's own default
        ' values.
        Dim dtResults As New CareDeskSettingsDto
        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            sConn.ConnectionString = _AppSettings.GetConnectionString
            sConn.Open()
            cmd.Connection = sConn
            sSQL = " SELECT"
            sSQL += " CPC_MEDHISTHEAD as MedHistHead,"
            sSQL += " CPC_PASTMEDHISTHEAD as PastMedHistHead, "
            ' nvl supplies 'N' for missing flags and 'W' for a missing pain scale, so the reads
            ' below never see DBNull in those columns.
            sSQL += " nvl(CPC_SHOWSIGNIFICANTDATA,'N') ShowSignificantData,"
            sSQL += " nvl(CPC_SHOWOPRESULT,'N') ShowOPResult,"
            sSQL += " nvl(CPC_BLOCKASSESSEDIT,'N') BlockAssessmentEdit,"
            sSQL += " nvl(CPC_PAINSCALE,'W') as PAINSCALE,nvl(cpc_ShowMigratedClobData,'N') cpc_ShowMigratedClobData "
            sSQL &= " FROM " + sClinicalUser & "CAREPARAM"
            sSQL &= " WHERE MH_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("?", If(mhCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ' If several rows share the code, each row overwrites the one before it and the
                ' last row read wins.
                While dr.Read
                    ' A null or all-blank heading leaves the DTO's default in place instead of
                    ' copying an empty value.
                    If Not IsDBNull(dr("MedHistHead")) AndAlso dr("MedHistHead").ToString.Trim <> "" Then
                        dtResults.MedHistHead = dr("MedHistHead")
                    End If
                    If Not IsDBNull(dr("PastMedHistHead")) AndAlso dr("PastMedHistHead").ToString.Trim <> "" Then
                        dtResults.PastMedHistHead = dr("PastMedHistHead")
                    End If
                    ' Only an exact 'Y' gives True; for example 'y' or 'N' both give False.
                    dtResults.ShowOPResult = IIf(dr("ShowOPResult") = "Y", True, False)
                    dtResults.ShowSignificantData = IIf(dr("ShowSignificantData") = "Y", True, False)
                    dtResults.BlockAssessmentEdit = IIf(dr("BlockAssessmentEdit") = "Y", True, False)
                    dtResults.PAINSCALE = dr("PAINSCALE")
                    ' This value is read here but is never written by SetCareDeskSettings.
                    dtResults.ShowMigratedClobData = dr("cpc_ShowMigratedClobData")
                End While
            End Using
            Return dtResults
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " ", ex, "", "")
            ' Nothing signals a failure, which is different from the default-filled DTO returned
            ' when no row is found.
            Return Nothing
        Finally
            cmd.Dispose()
            sConn.Dispose()
        End Try
    End Function
End Class
