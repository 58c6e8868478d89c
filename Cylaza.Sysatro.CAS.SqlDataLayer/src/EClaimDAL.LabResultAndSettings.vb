' Provides data access for e-claim work: vital-sign readings for a visit, lab-result flags for
' bill lines, clearing a denial attachment with an audit entry, and reading and writing e-claim
' settings. Each method opens its own OleDb connection from AppSettings.GetConnectionString, binds
' values through positional ? placeholders, and disposes the command and connection in Finally.
' Failures are logged through AppSettings.SaveTextToFile and reported as Nothing or False instead
' of being thrown. The one exception is deleteAttachment, which opens its connection and
' transaction before its Try block. GetVitalDetails and GetLabResult add a filter on the session's
' hospital code when hosmulti is "Y".
Imports System.Data.OracleClient
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core



Partial Public Class EClaimDAL

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns a one-row table with columns OPn_DBp and OPn_SBp for visit vscSlno. Each value comes
    ''' from the latest nurse assessment with a nonzero reading, or from the consult record when
    ''' that lookup matches the empty literal. Any error is logged and the method returns Nothing.
    ''' </summary>
    Public Function GetVitalDetails(ByVal vscSlno As String, ByVal doCode As String, Optional ByVal hosmulti As String = "") As DataTable
        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataTable1 As New DataTable
        Dim strSql As String = ""
        Dim Dql As String = ""
        Dim filename As String = ""
        Dim strSqlvisiting As String = ""
        Dim clinicalUser As String = ""
        Try
            ' The clinical user value is spliced into the FROM clauses as plain text because table
            ' and schema names cannot be bound as ? parameters.
            clinicalUser = objDA.GetClinicalUser()
            oConnection.ConnectionString = objDA.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' The pattern is DECODE(x, '', consult, x), where x is the nurse-assessment reading.
            ' When x matches the empty literal, the consult reading is returned; otherwise x
            ' itself is returned. That is why the nurse subquery is written twice, once as the
            ' test and once as the result.
            strSql = "SELECT DECODE( "
            strSql = strSql + "  (SELECT nvl(OPn_DBp,0) FROM " & clinicalUser & " nurse_assessment WHERE VSC_SLNO= ? "
            ' OleDb ignores the "?" name and binds parameters by the order they are added. Each
            ' AddWithValue must therefore follow the text that adds its placeholder. A column uses
            ' 5 values without hosmulti and 8 with it, so the whole query takes 10 or 16.
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_DBp                                                                       <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND NAC_MHCODE=? "
                ' If the HoCode session key is absent, ToString throws a NullReferenceException;
                ' the Catch turns that into a Nothing result.
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' The max(NA_SLNO) subquery picks the most recent assessment with a nonzero reading,
            ' so the outer nurse subquery yields at most one row. This inner subquery filters only
            ' by visit, not by hospital.
            strSql = strSql & " and NA_SLNO=(select max(NA_SLNO)slno from " & clinicalUser & " nurse_assessment WHERE VSC_SLNO = ? AND OPn_DBp <> 0 "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  )),'', "
            strSql = strSql + "  (SELECT nvl(OPn_DBp,0) "
            ' Nothing narrows the consult lookup to one row. If several consult rows for the visit
            ' have a nonzero reading, Oracle raises a single-row subquery error, which the Catch
            ' turns into Nothing.
            strSql = strSql + "  FROM " & clinicalUser & "oppatientconsult "
            strSql = strSql + "  WHERE VSC_SLNO=? "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_DBp  <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND OPC_MHCODE=?"
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSql = strSql + "  ),"
            strSql = strSql + "  (SELECT nvl(OPn_DBp,0) FROM " & clinicalUser & " nurse_assessment WHERE VSC_SLNO= ? "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_DBp                                                                       <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND NAC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSql = strSql & " and NA_SLNO=(select max(NA_SLNO)slno from " & clinicalUser & " nurse_assessment WHERE VSC_SLNO = ? AND OPn_DBp <> 0 "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  )))OPn_DBp, "

            ' The systolic column repeats the diastolic construction. Its placeholders continue
            ' the same positional count, so its parameters must be added after all of the
            ' diastolic ones.
            strSql = strSql + " DECODE( "
            strSql = strSql + "  (SELECT nvl(OPn_SBp,0)  FROM " & clinicalUser & " nurse_assessment WHERE VSC_SLNO= ? "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_SBp                                                                       <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND NAC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSql = strSql & " and NA_SLNO=(select max(NA_SLNO)slno from " & clinicalUser & " nurse_assessment WHERE VSC_SLNO = ? AND OPn_SBp <> 0 "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  )),'', "
            strSql = strSql + "  (SELECT nvl(OPn_SBp,0) "
            strSql = strSql + "  FROM " & clinicalUser & "oppatientconsult "
            strSql = strSql + "  WHERE VSC_SLNO=? "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_SBp  <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND OPC_MHCODE=?"
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSql = strSql + "  ),"
            strSql = strSql + "  (SELECT nvl(OPn_SBp,0)  FROM " & clinicalUser & " nurse_assessment WHERE VSC_SLNO= ? "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  AND OPn_SBp                                                                       <>0 "
            If (hosmulti = "Y") Then
                strSql = strSql & " AND NAC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSql = strSql & " and NA_SLNO=(select max(NA_SLNO)slno from " & clinicalUser & " nurse_assessment WHERE VSC_SLNO = ? AND OPn_SBp <> 0 "
            oCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            strSql = strSql + "  )))OPn_SBp "

            ' Selecting from dual guarantees exactly one result row, even when every subquery
            ' finds nothing.
            strSql = strSql + "FROM dual"


            oCommand.CommandText = strSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            ' The Finally block still runs after this Return, so the command and connection are
            ' disposed before the caller receives the table.
            Return oDataTable
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the non-refunded lines of one bill with Itemdesc, lab (the product's e-claim
    ''' result-required flag, defaulting to 'N') and LabResult (Y/N). OPC keys by
    ''' Opbillmast.Opc_Slno, BIL by Billmast.Bmc_Slno and IPC by Disbillmast.Dmc_Slno. Any other
    ''' modules value leaves strSql empty, so ExecuteReader fails; the Catch has no Return, so the
    ''' function yields Nothing.
    ''' </summary>
    Public Function GetLabResult(ByVal slno As String, ByVal modules As String, Optional ByVal hosmulti As String = "") As DataTable

        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataTable1 As New DataTable
        Dim strSql As String = ""
        Dim Dql As String = ""
        Dim filename As String = ""
        Dim strSqlvisiting As String = ""
        Dim clinicalUser As String = ""

        Try
            clinicalUser = objDA.GetClinicalUser()
            oConnection.ConnectionString = objDA.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            If (modules = "OPC") Then
                strSql = "SELECT DECODE( "
                ' Counts checked testresult rows for the same bill and product code. DECODE maps a
                ' count of 0 to 'N' and any other count to 'Y'; for example, two checked rows give
                ' 2, which gives 'Y'.
                strSql = strSql & "  (SELECT COUNT(pd_code) FROM testresult t WHERE NVL(tsc_checked,'N')='Y' "
                strSql = strSql & "  AND t.bmc_slno                                                     =Billdetl.Bmc_Slno "
                strSql = strSql & "  AND t.pd_code                                                      =Billdetl.pd_code "
                strSql = strSql + "  ),0,'N','Y') LabResult, "
                strSql = strSql + "  NVL(PRODESCRIPTION.PDC_RESULTREQ_ECLAIM,'N') lab, "
                strSql = strSql + "  Prodescription.Pdc_Desc Itemdesc "
                strSql = strSql + "FROM Opbillmast, "
                strSql = strSql + "  Billmast, "
                strSql = strSql + "  Billdetl, "
                strSql = strSql + "  Prodescription, "
                strSql = strSql + "  Testresult "
                strSql = strSql + "WHERE Opbillmast.Opc_Slno                                                     = Billdetl.Opc_Slno "
                strSql = strSql + "AND Billmast.Bmc_Slno                                                         = Billdetl.Bmc_Slno "
                ' The (+) marks an Oracle outer join on the testresult side, so bill lines without
                ' any result row still appear. A line matching several testresult rows is repeated
                ' once per match.
                strSql = strSql + "AND billdetl.bmc_slno                                                         = testresult.bmc_slno(+) "
                strSql = strSql + "AND Billdetl.pd_code                                                          = testresult.TSC_pdcodesub(+) "
                strSql = strSql + "AND billdetl.BMC_cnt                                                          = testresult.BMC_cnt(+) "
                strSql = strSql + "AND Billdetl.Pd_Code                                                          = Prodescription.Pd_Code "
                strSql = strSql + "AND Opbillmast.Opc_Slno                                                       = ? "
                oCommand.Parameters.AddWithValue("?", If(slno, ""))
                ' Keeps only lines with an amount left after refunds, with NVL counting nulls as
                ' 0. Net 100 with refund 40 gives 60 and is kept; net 100 with refund 100 gives 0
                ' and is dropped.
                strSql = strSql + "AND nvl(Billdetl.bmn_netamt,0)-NVL(BDN_REFUNDAMT,0)>0 "
                If (hosmulti = "Y") Then
                    ' The same hospital code is bound twice, so nvl(MH_CODE,?) = ? also lets bills
                    ' with a null MH_CODE pass as the session's hospital. Convert.ToString is used
                    ' so a missing session key does not throw.
                    strSql = strSql + " AND nvl(Opbillmast.MH_CODE,?) = ? "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                End If

            ElseIf (modules = "BIL") Then
                ' This is the same projection as OPC, but the bill is chosen directly by
                ' Billmast.Bmc_Slno, without going through Opbillmast.
                strSql = "SELECT DECODE( "
                strSql = strSql & "  (SELECT COUNT(pd_code) FROM testresult t WHERE NVL(tsc_checked,'N')='Y' "
                strSql = strSql & "  AND t.bmc_slno                                                     =Billdetl.Bmc_Slno "
                strSql = strSql & "  AND t.pd_code                                                      =Billdetl.pd_code "
                strSql = strSql + "  ),0,'N','Y') LabResult, "
                strSql = strSql + "  NVL(PRODESCRIPTION.PDC_RESULTREQ_ECLAIM,'N') lab, "
                strSql = strSql + "  Prodescription.Pdc_Desc Itemdesc "
                strSql = strSql + "FROM  "
                strSql = strSql + "  Billmast, "
                strSql = strSql + "  Billdetl, "
                strSql = strSql + "  Prodescription, "
                strSql = strSql + "  Testresult "
                strSql = strSql + "WHERE  Billmast.Bmc_Slno                                                         = Billdetl.Bmc_Slno "
                strSql = strSql + "AND billdetl.bmc_slno                                                         = testresult.bmc_slno(+) "
                strSql = strSql + "AND Billdetl.pd_code                                                          = testresult.TSC_pdcodesub(+) "
                strSql = strSql + "AND billdetl.BMC_cnt                                                          = testresult.BMC_cnt(+) "
                strSql = strSql + "AND Billdetl.Pd_Code                                                          = Prodescription.Pd_Code "
                strSql = strSql + "AND Billmast.Bmc_Slno                                                       = ? "
                oCommand.Parameters.AddWithValue("?", If(slno, ""))
                strSql = strSql + "AND nvl(Billdetl.bmn_netamt,0)-NVL(BDN_REFUNDAMT,0)>0 "
                If (hosmulti = "Y") Then
                    strSql = strSql + " AND nvl(Billmast.MH_CODE,?) = ? "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                End If
            ElseIf (modules = "IPC") Then
                strSql = "SELECT DECODE( "
                strSql = strSql & "  (SELECT COUNT(pd_code) FROM testresult t WHERE NVL(tsc_checked,'N')='Y' "
                strSql = strSql & "  AND t.bmc_slno                                                     =Billdetl.Bmc_Slno "
                strSql = strSql & "  AND t.pd_code                                                      =Billdetl.pd_code "
                strSql = strSql + "  ),0,'N','Y') LabResult, "
                strSql = strSql + "  NVL(PRODESCRIPTION.PDC_RESULTREQ_ECLAIM,'N') lab, "
                strSql = strSql + "  Prodescription.Pdc_Desc Itemdesc "
                strSql = strSql + "FROM Disbillmast, "
                strSql = strSql + "  Billmast, "
                strSql = strSql + "  Billdetl, "
                strSql = strSql + "  Prodescription, "
                strSql = strSql + "  Testresult "
                ' IPC reaches bill lines through Disbillmast to Billmast on Dmc_Slno, so one
                ' discharge serial can gather lines from several bills.
                strSql = strSql + "WHERE Disbillmast.Dmc_Slno                                                     = Billmast.Dmc_Slno "
                strSql = strSql + "AND Billmast.Bmc_Slno                                                         = Billdetl.Bmc_Slno "
                strSql = strSql + "AND billdetl.bmc_slno                                                         = testresult.bmc_slno(+) "
                strSql = strSql + "AND Billdetl.pd_code                                                          = testresult.TSC_pdcodesub(+) "
                strSql = strSql + "AND billdetl.BMC_cnt                                                          = testresult.BMC_cnt(+) "
                strSql = strSql + "AND Billdetl.Pd_Code                                                          = Prodescription.Pd_Code "
                strSql = strSql + "AND Disbillmast.Dmc_Slno                                                        = ? "
                oCommand.Parameters.AddWithValue("?", If(slno, ""))
                strSql = strSql + "AND nvl(Billdetl.bmn_netamt,0)-NVL(BDN_REFUNDAMT,0)>0 "
                If (hosmulti = "Y") Then
                    strSql = strSql + " AND nvl(Disbillmast.MH_CODE,?) = ? "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                End If
            End If

            oCommand.CommandText = strSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Clears the stored file name on the denial record for billno and remno, then writes a USERLOG
    ''' audit row, both in one transaction. Returns True after commit and False after rollback.
    ''' Opening the connection and beginning the transaction happen before the Try, so failures
    ''' there propagate to the caller.
    ''' </summary>
    Public Function deleteAttachment(ByVal remno As String, ByVal billno As String, ByVal fname1 As String, ByVal usCode As String, ByVal MhCode As String) As Boolean
        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oTransaction As OleDbTransaction
        Dim strSql As String = ""
        Dim StrSql2 As String = ""
        oConnection.ConnectionString = objDA.GetConnectionString()
        oConnection.Open()
        oCommand.Connection = oConnection
        oTransaction = oConnection.BeginTransaction()
        oCommand.Transaction = oTransaction
        Try
            ' An update that matches no rows is not treated as an error; the log row is still
            ' written, committed, and True is returned.
            strSql = "update eclaimdenialmast set ECC_FILENAME=null where billno=? and rem_no=? "
            oCommand.Parameters.AddWithValue("?", If(billno, ""))
            oCommand.Parameters.AddWithValue("?", If(remno, ""))
            oCommand.CommandText = strSql
            oCommand.ExecuteNonQuery()
            ' The command is reused, so Clear is required. Otherwise the insert would receive five
            ' positional values, with billno and remno first.
            oCommand.Parameters.Clear()
            strSql = ""
            StrSql2 = "Insert into USERLOG (MODULE,CLOGNAME,DDATE,SSERIALNO,ACTIVITY,NARRATION,US_CODE) Values "
            ' The narration is concatenated in SQL with ||, so the file name is bound as a
            ' parameter. The log row records sysdate, billno as the serial and usCode as the user.
            StrSql2 += "('IN', 'ECLAIM_RESUBMISION',sysdate ,?,'Edit','Attachment ' || ? || ' is deleted ',?)"
            oCommand.Parameters.AddWithValue("?", If(billno, ""))
            oCommand.Parameters.AddWithValue("?", If(fname1, ""))
            oCommand.Parameters.AddWithValue("?", If(usCode, ""))
            oCommand.CommandText = StrSql2
            oCommand.ExecuteNonQuery()
            StrSql2 = ""
            ' Committing only after both statements succeed keeps the attachment removal and its
            ' log entry together.
            oTransaction.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolls back the cleared file name when the log insert, or the update itself, fails.
            oTransaction.Rollback()
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the settings rows for one hospital code. The set of PARAMID values is chosen by
    ''' type: ERX, ERXPH, EAUTH, CEED, PBM, AVMERE or INS. For an unrecognised type, strSql holds
    ''' only the AND clause, which is invalid SQL, so the Catch logs the error and returns Nothing.
    ''' </summary>
    Public Function GetEclaimSettings(ByVal type As String, ByVal mhcode As String) As DataTable
        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSql As String = ""
        Dim Strsql1 As String = ""
        Try
            oConnection.ConnectionString = objDA.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            Dim centralhos = System.Web.HttpContext.Current.Session("CentralHospital")
            If type = "ERX" Then
                strSql = " select * from eclaimsettings where PARAMID in('DHALINK' , 'DHAeRxUploadFunction' ,'DHALoginName' ,'DHALoginPassword' , 'DHADispositionFlag' , 'DHAValidateTransLink','DHAERXSEARCHFUNCTION')  "
            ElseIf type = "ERXPH" Then
                strSql = " select * from eclaimsettings where PARAMID in('PharmacyID' , 'PharmacyLoginName' , 'PharmacyLoginPassword' , 'ExternalERXDoctor', 'RequireSenderIDForOnlineValidation' , 'SENDERID','PHSENDERID' )  "
            ElseIf type = "EAUTH" Then
                strSql = " select * from eclaimsettings where PARAMID in('EAUTHLINK')  "
            ElseIf type = "CEED" Then
                strSql = " select * from eclaimsettings where PARAMID in('CEEDLINK' , 'CEEDPASSWORD' , 'CEEDSERVICE','CEEDUSERNAME') "
            ElseIf type = "PBM" Then
                strSql = " select * from eclaimsettings where PARAMID in('PBMIntegrationUrl' , 'PBMIntegrationHostUrl' , 'PBMLoginName' , 'PBMLoginPassword') "
            ElseIf type = "AVMERE" Then
                strSql = " select * from eclaimsettings where PARAMID in('AVMEREPASSWORD' , 'AVMERESERVICE' , 'AVMEREUSERNAME') "
            ElseIf type = "INS" Then
                strSql = " select * from eclaimsettings where PARAMID in('InsuranceValidationUrl') "


            End If
            ' The hospital filter is appended after the branch so every type shares it. Each
            ' branch's text must therefore end in a WHERE clause for this AND to attach to.
            strSql = strSql + "  and ESC_MHCODE = ?  "
            oCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            oCommand.CommandText = strSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes PARAMVALUE for each DTO, matched by PARAMID alone, so every row with that id changes
    ''' whatever its ESC_MHCODE. There is no transaction, so each update commits on its own; a
    ''' failure partway leaves earlier items changed and returns False. An empty list returns True.
    ''' A Nothing list throws in For Each and returns False.
    ''' </summary>
    Public Function UpdateEclaimSettings(ByVal _ListeClaimSettings As System.Collections.Generic.List(Of EclaimSettingsDto)) As Boolean
        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSql As String = ""
        Dim Strsql1 As String = ""
        Try
            oConnection.ConnectionString = objDA.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            For Each oEC As EclaimSettingsDto In _ListeClaimSettings

                Dim EC As EclaimSettingsDto = oEC
                ' PARAMID is set to its own value, so the id is bound twice. The order PARAMID,
                ' PARAMVALUE, PARAMID must match the three placeholders.
                strSql = " UPDATE ECLAIMSETTINGS SET PARAMID = ? , " & _
                         "PARAMVALUE  = ?  " & _
                         "WHERE PARAMID = ? "
                ' Cleared at the start of each pass because the same command object is reused for
                ' every item.
                oCommand.Parameters.Clear()
                oCommand.Parameters.AddWithValue("?", If(EC.PARAMID, ""))
                oCommand.Parameters.AddWithValue("?", If(EC.PARAMVALUE, ""))
                oCommand.Parameters.AddWithValue("?", If(EC.PARAMID, ""))
                oCommand.CommandText = strSql
                oCommand.ExecuteNonQuery()
                EC = Nothing
            Next

            oConnection.Close()
            Return True
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one settings row for the given hospital code, in the shape GetEclaimSettings reads
    ''' by PARAMID and ESC_MHCODE. No check for an existing row is made. A row the database rejects,
    ''' for example on a constraint, is caught, logged and returns False.
    ''' </summary>
    Public Function SaveEclaimSettings(ByVal paramid As String, ByVal paramvalue As String, ByVal mhcode As String) As Boolean
        Dim objDA As New AppSettings
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim strSql As String = ""
        Dim Strsql1 As String = ""
        Try
            oConnection.ConnectionString = objDA.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            strSql = " INSERT INTO ECLAIMSETTINGS (PARAMID , PARAMVALUE , ESC_MHCODE) VALUES(? , ? , ?) "
            oCommand.Parameters.AddWithValue("?", If(paramid, ""))
            oCommand.Parameters.AddWithValue("?", If(paramvalue, ""))
            oCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            oCommand.CommandText = strSql
            oCommand.ExecuteNonQuery()

            oConnection.Close()
            Return True
        Catch ex As Exception
            objDA.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
