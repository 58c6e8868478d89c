' Reads and writes free-text interpretations for lab procedures: the saved per-result text in
' testresultinterpretation and the per-procedure template text in procinterpretation, keyed by
' procedure code and MH code. The Oracle-client methods bind named parameters, while the OleDb
' methods use positional ? markers, so parameter order matters there. SaveInterpretation keeps
' procinterpretation, the pdc_interpretation flag in prodescription_multi and an APPLOG audit row
' in step inside one transaction. Each public method catches its own exceptions, logs them through
' AppSettings.SaveTextToFile with the request URL, and returns Nothing or False instead of
' throwing.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core.Entities
Imports System.Data.OracleClient

Partial Public Class LabResultDAL
#Region "SavedInterpretationlist"
    ''' <summary>
    ''' Returns the stored interpretation rows for one result, or for several when printing. When
    ''' FromPrint is exactly "N", each key must match a single value. Any other FromPrint value
    ''' treats bmc_cnt, MainpdCode and TestPdCode as comma-separated lists, which BindInList
    ''' expands. Group is compared with NVL(tsc_group,'N'), so rows with a null group match only
    ''' when Group is 'N'. A null key argument throws when it is trimmed, and like any other failure
    ''' it is logged and Nothing is returned.
    ''' </summary>
    Public Function GetSavedInterPretationForEditing(ByVal bmcslno As String, ByVal bmc_cnt As String, ByVal MainpdCode As String, ByVal TestPdCode As String, ByVal Group As Char, Optional ByVal FromPrint As String = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objconn As New OracleConnection
        Dim objcmd As New OracleCommand
        Dim objdataset As New DataTable
        Dim sSQL As String = ""
        Dim sValue As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            objconn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objcmd.Connection = objconn
            sSQL = " SELECT testresultinterpretation.tsc_interepretation interepretation"
            sSQL += "  FROM testresultinterpretation "
            sSQL += " WHERE     bmc_slno = :bmc_slno "
            objcmd.Parameters.AddWithValue("bmc_slno", bmcslno.Trim())
            If FromPrint = "N" Then
                sSQL += "       AND bmc_cnt = :bmc_cnt "
                objcmd.Parameters.AddWithValue("bmc_cnt", bmc_cnt.Trim())
                sSQL += "       AND pd_code = :pd_code "
                objcmd.Parameters.AddWithValue("pd_code", MainpdCode.Trim())
                sSQL += "       AND TSC_PDCODESUB = :pdcodesub "
                objcmd.Parameters.AddWithValue("pdcodesub", TestPdCode.Trim())
            Else
                ' Each list gets its own parameter prefix so names such as :cnt_0 and :pd_0 cannot
                ' clash. The Oracle client binds by name, so the order in which these parameters
                ' are added does not matter.
                sSQL += "       AND bmc_cnt in( " & BindInList(objcmd, "cnt_", bmc_cnt.Trim()) & " )"
                sSQL += "       AND pd_code in( " & BindInList(objcmd, "pd_", MainpdCode.Trim()) & ") "
                sSQL += "       AND TSC_PDCODESUB in( " & BindInList(objcmd, "sub_", TestPdCode.Trim()) & ") "
            End If
            sSQL += "       AND NVL (tsc_group, 'N') = :tsc_group "
            objcmd.Parameters.AddWithValue("tsc_group", Group.ToString())
            objcmd.CommandText = sSQL
            ' Load consumes the whole reader, and the Using closes it before the connection is
            ' closed below.
            Using objdatareader As OracleDataReader = objcmd.ExecuteReader()
                objdataset.Load(objdatareader)
            End Using
            objconn.Close()
            Return objdataset
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objcmd.Dispose()
            objconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a comma-separated string into one bound parameter per item and returns the matching
    ''' placeholder list for an IN clause. Each item is trimmed. If it is wrapped in single quotes,
    ''' those are removed and doubled quotes are collapsed. For prefix "cnt_" and input "'A',
    ''' 'B''C'" it adds cnt_0 = A and cnt_1 = B'C and returns ":cnt_0,:cnt_1". An empty string still
    ''' yields one empty-string parameter, so the IN list is never empty.
    ''' </summary>
    Private Function BindInList(ByVal cmd As OracleCommand, ByVal prefix As String, ByVal values As String) As String
        Dim names As New List(Of String)
        Dim i As Integer = 0
        For Each item As String In values.Split(","c)
            Dim v As String = item.Trim()
            ' The length check stops a lone ' from counting as both the opening and the closing
            ' quote, which would make the Substring length negative.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            Dim name As String = prefix & i.ToString()
            cmd.Parameters.AddWithValue(name, v)
            names.Add(":" & name)
            i += 1
        Next
        Return String.Join(",", names.ToArray())
    End Function
#End Region
#Region "LabIntepretation"
    ''' <summary>
    ''' Fetches the template interpretation for a procedure code within the MH code held in session
    ''' under "HoCode". A missing session value or a null TestPdCode binds as an empty string.
    ''' </summary>
    Public Function GetInterPretation(ByVal TestPdCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objconn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objdataset As New DataTable
        Dim sSQL As String = ""
        Dim sValue As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionString()
            objconn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objcmd.Connection = objconn
            sSQL = " SELECT pdc_interpretation interepretation"
            sSQL += "  FROM procinterpretation "
            ' OleDb ignores the parameter names, so the two values below must be added in the same
            ' order as the ? markers.
            sSQL = sSQL + " WHERE pd_code = ? AND mh_code = ? "
            objcmd.Parameters.AddWithValue("?", If(TestPdCode, ""))
            objcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            objcmd.CommandText = sSQL
            Using objdatareader As OleDbDataReader = objcmd.ExecuteReader()
                objdataset.Load(objdatareader)
            End Using
            objconn.Close()
            Return objdataset
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objconn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Creates, updates or deletes the procinterpretation row for a PD_CODE and MH_CODE pair and
    ''' writes a matching APPLOG entry. All of this runs in one transaction that is committed only
    ''' after every statement succeeds. TemplateType "F" marks the row as a footer note, and any
    ''' other value, including the empty default, stores 'I'. Returns True after commit, or False
    ''' after rollback and logging.
    ''' </summary>
    Public Function SaveInterpretation(ByVal HTMLDATA As Object, ByVal PDCODE As String, ByVal MHCODE As String, ByVal USCODE As String, ByVal DeleteAction As Boolean, Optional ByVal TemplateType As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim objdatareader As OleDbDataReader
        Dim objconn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objtransaction As OleDbTransaction = Nothing
        Dim objDbFunctions As New ClassDbFunctions
        Dim sSQL As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionString()
            objconn.Open()
            objcmd.Connection = objconn
            objtransaction = objconn.BeginTransaction
            objcmd.Transaction = objtransaction
            ' Existence is checked on PD_CODE and MH_CODE only, not on template type. An 'F' save
            ' over an existing 'I' row therefore rewrites that row's type and text instead of
            ' adding a second row.
            sSQL = "select count(*) from procinterpretation where PD_CODE=? and MH_CODE=? "
            objcmd.CommandText = sSQL
            objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
            objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
            Dim icnt As Integer = objcmd.ExecuteScalar
            If icnt > 0 Then
                ' When a row exists, the update path leaves the prodescription_multi flag
                ' unchanged, so the flag only changes on create and delete.
                If DeleteAction = False Then
                    sSQL = "update procinterpretation SET "
                    If TemplateType = "F" Then
                        sSQL += "  PDC_TEMPLATETYPE='F' "
                    Else
                        sSQL += "  PDC_TEMPLATETYPE='I' "
                    End If
                    sSQL += "  ,PDC_INTERPRETATION = ?"
                    sSQL = sSQL + " where PD_CODE=? and MH_CODE=?"
                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    Dim para1 As OleDbParameter
                    ' The text is bound with an explicit VarChar type rather than through
                    ' AddWithValue. It must be added first because it fills the first ? in the SET
                    ' clause.
                    para1 = New OleDbParameter("?", OleDbType.VarChar)
                    para1.Value = Trim(HTMLDATA.ToString())
                    objcmd.Parameters.Add(para1)
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.ExecuteNonQuery()

                    Dim clientip As String = objAppSettings.GetClientIPAddress()
                    If TemplateType = "F" Then
                        ' The four ? markers take, in order, the procedure code as document
                        ' number, the MH code, the user code and the client IP. Every APPLOG
                        ' insert in this method uses the same order.
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Footer Note ',sysdate,'Procedure Footer Note Updated'  , sysdate , null,?,?,?,'Procedure Footer Note','Procedure Footer Note Updated','M') "
                    Else
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Interpretation ',sysdate,'Procedure Interpretation Updated'  , sysdate , null,?,?,?,'Procedure Interpreted','Procedure Interpretation Updated','M') "
                    End If

                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(USCODE))
                    objcmd.Parameters.AddWithValue("?", If(clientip, ""))
                    objcmd.ExecuteNonQuery()
                Else
                    ' Deleting sets the prodescription_multi flag to 'N' whatever TemplateType
                    ' says, even though creating a footer note never sets it.
                    sSQL = "delete procinterpretation where PD_CODE=? and MH_CODE=?"
                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.ExecuteNonQuery()

                    sSQL = "update prodescription_multi set pdc_interpretation='N' where PD_CODE=? and MH_CODE=?"
                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.ExecuteNonQuery()

                    Dim clientip As String = objAppSettings.GetClientIPAddress()
                    If TemplateType = "F" Then
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Footer Note ',sysdate,'Procedure Footer Note Deleted'  , sysdate , null,?,?,?,'Procedure Footer Note','Procedure Footer Note Deleted','D') "
                    Else
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Interpretation ',sysdate,'Procedure Interpretation Deleted'  , sysdate , null,?,?,?,'Procedure Interpreted','Procedure Interpretation Deleted','D') "
                    End If

                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(USCODE))
                    objcmd.Parameters.AddWithValue("?", If(clientip, ""))
                    objcmd.ExecuteNonQuery()
                End If
            Else
                ' A delete request with no existing row falls through here, runs nothing, commits
                ' the empty transaction and returns True.
                If DeleteAction = False Then
                    If TemplateType = "F" Then
                        sSQL = "INSERT INTO procinterpretation (PDC_INTERPRETATION, PD_CODE, MH_CODE,PDC_TEMPLATETYPE) values (?,?,?,'F')"
                    Else
                        sSQL = "INSERT INTO procinterpretation (PDC_INTERPRETATION, PD_CODE, MH_CODE,PDC_TEMPLATETYPE) values (?,?,?,'I')"
                    End If

                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    Dim para1 As OleDbParameter
                    para1 = New OleDbParameter("?", OleDbType.VarChar)
                    para1.Value = Trim(HTMLDATA.ToString())
                    objcmd.Parameters.Add(para1)
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.ExecuteNonQuery()

                    ' Only interpretations, not footer notes, set the prodescription_multi flag to
                    ' 'Y', which LoadInterpretationStatus reads back.
                    If TemplateType <> "F" Then
                        sSQL = "update prodescription_multi set pdc_interpretation='Y' where PD_CODE=? and MH_CODE=?"
                        objcmd.CommandText = sSQL
                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                        objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                        objcmd.ExecuteNonQuery()
                    End If

                    Dim clientip As String = objAppSettings.GetClientIPAddress()
                    If TemplateType = "F" Then
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Footer Note ',sysdate,'Procedure  Footer Note Created'  , sysdate , null,?,?,?,'Footer Note Not Created','Procedure Footer Note Created','C') "
                    Else
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'LR',? ,'Procedure Interpretation ',sysdate,'Procedure Interpretation Created'  , sysdate , null,?,?,?,'Procedure Not Interpreted','Procedure Interpretation Created','C') "
                    End If

                    objcmd.CommandText = sSQL
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
                    objcmd.Parameters.AddWithValue("?", Trim(USCODE))
                    objcmd.Parameters.AddWithValue("?", If(clientip, ""))
                    objcmd.ExecuteNonQuery()
                End If
            End If
            objtransaction.Commit()
            objconn.Close()
            Return True
        Catch ex As Exception
            ' objtransaction is still Nothing if opening the connection failed, so a rollback is
            ' attempted only once a transaction exists.
            If objtransaction IsNot Nothing Then objtransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objcmd.Dispose()
            objconn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the interpretation text for one template type. The default of 'I' matches what
    ''' SaveInterpretation writes for non-footer saves. The result is the raw scalar: the text,
    ''' DBNull if the column is null, or Nothing when no row matches or an error was logged. Callers
    ''' must check it before calling ToString.
    ''' </summary>
    Public Function LoadIntepretation(ByVal PDCODE As String, ByVal MHCODE As String, Optional ByVal TemplateType As String = "I") As Object
        Dim objAppSettings As New AppSettings
        Dim objdatareader As OracleDataReader
        Dim objconn As New OracleConnection
        Dim objcmd As New OracleCommand
        Dim objdataset As New DataTable
        Dim sSQL As String = ""
        Dim sValue As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            objconn.Open()
            objcmd.Connection = objconn
            ' Unlike the existence check in SaveInterpretation, this lookup also filters on
            ' PDC_TEMPLATETYPE, so asking for 'F' finds nothing when the stored row is typed 'I'.
            sSQL = "select PDC_INTERPRETATION from procinterpretation where PD_CODE=:pd_code and MH_CODE=:mh_code AND PDC_TEMPLATETYPE=:templatetype"
            objcmd.Parameters.AddWithValue("pd_code", Trim(PDCODE))
            objcmd.Parameters.AddWithValue("mh_code", Trim(MHCODE))
            objcmd.Parameters.AddWithValue("templatetype", If(TemplateType, ""))
            objcmd.CommandText = sSQL
            Dim icnt = objcmd.ExecuteScalar
            objconn.Close()
            Return icnt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the interpretation flag for a procedure from prodescription_multi, treating a null
    ''' stored value as 'N'. The scalar object is converted to Char on return, so a one-letter value
    ''' comes back as that letter. When no row exists, or an error is logged, the Char default is
    ''' returned instead.
    ''' </summary>
    Public Function LoadInterpretationStatus(ByVal PDCODE As String, ByVal MHCODE As String) As Char
        Dim objAppSettings As New AppSettings
        Dim objdatareader As OleDbDataReader
        Dim objconn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objdataset As New DataTable
        Dim sSQL As String = ""
        Dim sValue As String = ""
        Try
            objconn.ConnectionString = objAppSettings.GetConnectionString()
            objconn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objcmd.Connection = objconn
            ' The query has no row limit, and ExecuteScalar takes only the first column of the
            ' first row. If several rows exist for the pair, only one of their flags is seen.
            sSQL = "select nvl(prodescription_multi.pdc_interpretation,'N') pdc_interpretation from prodescription_multi where PD_CODE=? and MH_CODE=?"
            objcmd.Parameters.AddWithValue("?", Trim(PDCODE))
            objcmd.Parameters.AddWithValue("?", Trim(MHCODE))
            objcmd.CommandText = sSQL
            Dim icnt = objcmd.ExecuteScalar
            objconn.Close()
            Return icnt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objconn.Dispose()
        End Try

    End Function
#End Region

End Class
