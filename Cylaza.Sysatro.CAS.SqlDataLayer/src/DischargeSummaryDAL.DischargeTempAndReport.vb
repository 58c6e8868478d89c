' Saves discharge summary field definitions in two tables: one master row per field in
' DisSummTemplate, and per-department report rows in DISSUMMREPORTTEMPLATE. Each save opens its
' own connection and transaction and binds values by position. It commits on success; on any
' exception it rolls back, logs through AppSettings and returns False. Both report saves go
' through SaveDischargeRptRows, which differ only in whether the department's rows are cleared up
' front or field by field. Every write stamps SYSDATE and a user code, falling back to the
' session's UserCode.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DischargeSummaryDAL
    ''' <summary>
    ''' Saves one discharge summary field of the master template (DisSummTemplate, read by
    ''' GetDischargeTemplate): Mode "N" or a DTO without SlNo adds it under the next DTN_SLNO, set
    ''' back on the DTO; otherwise field SlNo is rewritten. False after rollback and logging.
    ''' </summary>
    Public Function SaveEditDischargeTemp(ByVal _DischargeDto As DischargeSummaryDto, Optional ByVal Mode As Char = Nothing) As Boolean
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction = Nothing
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' sClinicalUser is a class member, not a local. It is set before any SQL is built
            ' because it is pasted directly in front of each table name.
            sClinicalUser = _AppSettings.GetClinicalUser()
            trans = conn.BeginTransaction()
            cmd.Transaction = trans
            With _DischargeDto
                ' Mode "N" forces an insert even when SlNo is already set, and a SlNo of 0 or less
                ' always inserts. For example, if the highest DTN_SLNO is 12, the new field gets
                ' 13, and that value is written back into the DTO so the caller sees it.
                If Mode = "N"c OrElse .SlNo <= 0 Then
                    cmd.CommandText = "SELECT NVL(MAX(DTN_SLNO),0)+1 FROM " & sClinicalUser & "DisSummTemplate"
                    .SlNo = cmd.ExecuteScalar()
                    strSQL = "INSERT INTO " & sClinicalUser & "DisSummTemplate (DTC_DESC, DTC_DBCOLUMNNAME, DTC_DISPLAYDESC, DTC_STATUS, DTN_SORTORDER, DTC_TYPE, DTC_CUSTOM, DTC_USCODE, DTD_EDDATE, DTN_SLNO) "
                    strSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?)"
                Else
                    strSQL = "UPDATE " & sClinicalUser & "DisSummTemplate SET DTC_DESC = ?, DTC_DBCOLUMNNAME = ?, DTC_DISPLAYDESC = ?, DTC_STATUS = ?, DTN_SORTORDER = ?, "
                    strSQL += "DTC_TYPE = ?, DTC_CUSTOM = ?, DTC_USCODE = ?, DTD_EDDATE = SYSDATE WHERE DTN_SLNO = ?"
                End If
                ' The parameters are added in the order of the "?" markers, which is the same in
                ' both statements. DTN_SLNO comes last, so it is the INSERT's last value and the
                ' UPDATE's WHERE key.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("DTC_DESC", If(.Description, ""))
                cmd.Parameters.AddWithValue("DTC_DBCOLUMNNAME", If(.ColumnName, ""))
                cmd.Parameters.AddWithValue("DTC_DISPLAYDESC", If(.DisplayDesc, ""))
                ' A null Status is saved as "Y", so a field is active unless stated otherwise.
                cmd.Parameters.AddWithValue("DTC_STATUS", If(.Status, "Y"))
                cmd.Parameters.AddWithValue("DTN_SORTORDER", .SortOrder)
                cmd.Parameters.AddWithValue("DTC_TYPE", If(.Type, ""))
                cmd.Parameters.AddWithValue("DTC_CUSTOM", If(.SourceType, ""))
                ' A null USCode falls back to the session's UserCode, then to an empty string.
                ' This reads HttpContext.Current, so it needs an ASP.NET request.
                cmd.Parameters.AddWithValue("DTC_USCODE", If(.USCode, If(HttpContext.Current.Session("UserCode"), "")))
                cmd.Parameters.AddWithValue("DTN_SLNO", .SlNo)
            End With
            ' The command text is set only here, after the parameters, so the earlier MAX select
            ' ran with no parameters attached.
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' trans is Nothing only when the failure happened before BeginTransaction, for example
            ' while opening the connection.
            If trans IsNot Nothing Then trans.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves how one field (SlNo) shows in one department's summary report (DISSUMMREPORTTEMPLATE,
    ''' read by GetDischargeTemplate and GetDischargeReport): the department's row for the field is
    ''' replaced. False after rollback and logging.
    ''' </summary>
    Public Function SaveEditDischargeTempRpt(ByVal _DischargeDto As DischargeSummaryDto, Optional ByVal Mode As Char = Nothing) As Boolean
        ' Mode is ignored. Passing False makes the helper replace only this field's row for its
        ' department.
        Return SaveDischargeRptRows(New List(Of DischargeSummaryDto) From {_DischargeDto}, False)
    End Function

    ''' <summary>
    ''' Saves a department's summary report layout: the department's DISSUMMREPORTTEMPLATE rows are
    ''' replaced by one row per selected field of the list, in one transaction. False after
    ''' rollback and logging.
    ''' </summary>
    Public Function SaveDischargeRpt(ByVal _DischargeDto As List(Of DischargeSummaryDto), Optional ByVal Mode As Char = Nothing) As Boolean
        Return SaveDischargeRptRows(_DischargeDto, True)
    End Function

    ''' <summary>
    ''' With wholeDepartment True, one delete clears the department of the first item, and then only
    ''' items whose Selected is nonzero are inserted. For example, a list of 5 with 3 selected
    ''' leaves the department with 3 rows. With False, each item first deletes its own department
    ''' and SlNo row and is always inserted, whatever its Selected value.
    ''' </summary>
    Private Function SaveDischargeRptRows(ByVal _DischargeDto As List(Of DischargeSummaryDto), ByVal wholeDepartment As Boolean) As Boolean
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction = Nothing
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = _AppSettings.GetClinicalUser()
            trans = conn.BeginTransaction()
            cmd.Transaction = trans
            ' An empty list skips both the delete and the loop, commits nothing and returns True.
            ' The delete uses only the first item's DpCode, while each insert uses its own item's
            ' DpCode.
            If wholeDepartment AndAlso _DischargeDto.Count > 0 Then
                cmd.CommandText = "DELETE FROM " & sClinicalUser & "DISSUMMREPORTTEMPLATE WHERE DTC_DPCODE = ?"
                cmd.Parameters.AddWithValue("DPCODE", If(_DischargeDto(0).DpCode, ""))
                cmd.ExecuteNonQuery()
            End If
            For Each _dto As DischargeSummaryDto In _DischargeDto
                With _dto
                    If Not wholeDepartment Then
                        cmd.Parameters.Clear()
                        cmd.CommandText = "DELETE FROM " & sClinicalUser & "DISSUMMREPORTTEMPLATE WHERE DTC_DPCODE = ? AND DTN_SLNO = ?"
                        cmd.Parameters.AddWithValue("DPCODE", If(.DpCode, ""))
                        cmd.Parameters.AddWithValue("DTN_SLNO", .SlNo)
                        cmd.ExecuteNonQuery()
                    ' Unselected items are skipped only in whole-department mode. Since the
                    ' department was already cleared, they end up with no row.
                    ElseIf .Selected = 0 Then
                        Continue For
                    End If
                    strSQL = "INSERT INTO " & sClinicalUser & "DISSUMMREPORTTEMPLATE (DTN_SLNO, DTC_DPCODE, DTC_DESC, DTC_STATUS, DTC_DISPLAYDESC, DTC_DISPLAYDESCRPT, "
                    strSQL += "DTN_SORTORDER, DTN_SORTORDERRPT, DTC_TEMPLATE, DTC_TYPE, DTC_DEATHSUM, DTC_USCODE, DTD_EDDATE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)"
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSQL
                    cmd.Parameters.AddWithValue("DTN_SLNO", .SlNo)
                    cmd.Parameters.AddWithValue("DTC_DPCODE", If(.DpCode, ""))
                    cmd.Parameters.AddWithValue("DTC_DESC", If(.Description, ""))
                    cmd.Parameters.AddWithValue("DTC_STATUS", If(.Status, "Y"))
                    cmd.Parameters.AddWithValue("DTC_DISPLAYDESC", If(.DisplayDesc, ""))
                    cmd.Parameters.AddWithValue("DTC_DISPLAYDESCRPT", If(.DisplayDescRpt, ""))
                    cmd.Parameters.AddWithValue("DTN_SORTORDER", .SortOrder)
                    cmd.Parameters.AddWithValue("DTN_SORTORDERRPT", .SortOrderRpt)
                    ' TemplateReqd and DeathSumSel default to "N", while Status defaults to "Y".
                    cmd.Parameters.AddWithValue("DTC_TEMPLATE", If(.TemplateReqd, "N"))
                    cmd.Parameters.AddWithValue("DTC_TYPE", If(.Type, ""))
                    cmd.Parameters.AddWithValue("DTC_DEATHSUM", If(.DeathSumSel, "N"))
                    cmd.Parameters.AddWithValue("DTC_USCODE", If(.USCode, If(HttpContext.Current.Session("UserCode"), "")))
                    cmd.ExecuteNonQuery()
                End With
            Next
            ' All deletes and inserts commit together, so a failure on any item keeps none of
            ' them.
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
