' Reads and changes a patient's insurance scheme and room-rent category data through OLE DB. Each
' method opens its own connection from the AppSettings connection string and disposes it in
' Finally. GetProcedureScheme runs a read, a stored procedure call, an update and an audit insert
' on one transaction, and Commit is reached only when every step succeeds. GetCategoryWiseDetl and
' GetCategoryByCode build a SELECT, add each optional filter together with its parameter, and load
' the rows into a DataTable. All SQL uses positional ? placeholders, so parameters must be added
' in the same order as their ? marks appear in the text. Errors are logged through SaveTextToFile
' and are not rethrown.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class IpDischargeBillDAL

#Region "DB/DAL Functions"
    ''' <summary>
    ''' Moves an admission to scheme sccode. It returns True once all steps have committed, and
    ''' False after any exception has been logged. sFrom only chooses the module name written to
    ''' Applog: "IPBILLEDIT" gives "IP Bill Edit", and any other value, including the default empty
    ''' string, gives "IP Discharge Billing". Null string arguments are sent as empty strings.
    ''' </summary>
    Public Function GetProcedureScheme(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String, Optional ByVal sFrom As String = "") As Boolean
        ''----------------------------Default Usage & Declarations-----------------------------------------
        Dim lErr As String
        Dim InsDAL As New IpDischargeBillDAL
        Dim objAppSettings As New AppSettings
        Dim objOLEDBConnection As New OleDbConnection
        Dim objOLEDBCommand As New OleDbCommand
        Dim objOLEDBTransaction As OleDbTransaction
        Dim sSQL As String = ""
        Dim oDs As New DataTable
        Dim sMac As String
        ''-------------------------------------------------------------------------------------------------
        Try
            ''------------------------------------------------------------------------------------------------
            objOLEDBConnection.ConnectionString = objAppSettings.GetConnectionString
            objOLEDBConnection.Open()
            objOLEDBCommand.Connection = objOLEDBConnection
            ' Every command below is enlisted in this transaction. An exception jumps to Catch
            ' before Commit, so a partial scheme change is never committed.
            objOLEDBTransaction = objOLEDBConnection.BeginTransaction
            objOLEDBCommand.Transaction = objOLEDBTransaction
            '--------------------------------------------------------------------------------
            sSQL = "Select * From Ipadmiss Where Ip_No = ?"
            objOLEDBCommand.CommandText = sSQL
            ' Parameters are cleared before each statement because one OleDbCommand object is
            ' reused for all four statements.
            objOLEDBCommand.Parameters.Clear()
            objOLEDBCommand.Parameters.AddWithValue("?", If(ipno, ""))
            Using OdrCreateIpNo As OleDbDataReader = objOLEDBCommand.ExecuteReader
                oDs.Load(OdrCreateIpNo)
            End Using
            '-------------------------------------------------------------------------------------------
            sSQL = ""
            ' The call is wrapped in an anonymous BEGIN ... END block so the procedure can run as
            ' plain command text. Its five positional arguments are ipno, ptno, mhcode, sccode and
            ' insslno, in that order.
            sSQL = sSQL & "BEGIN "
            sSQL = sSQL & "  PROC_IPCHANGEINSURANCE(?,?,?,?,?) ; "
            sSQL = sSQL & "END;"
            objOLEDBCommand.CommandText = sSQL
            objOLEDBCommand.Parameters.Clear()
            objOLEDBCommand.Parameters.AddWithValue("?", If(ipno, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(sccode, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(insslno, ""))
            objOLEDBCommand.ExecuteNonQuery()
            ' Parameter order is sccode then ipno, matching the SET clause appearing before the
            ' WHERE clause.
            sSQL = " UPDATE ipadmiss SET SC_CODE = ? WHERE ip_no = ?"
            objOLEDBCommand.CommandText = sSQL
            objOLEDBCommand.Parameters.Clear()
            objOLEDBCommand.Parameters.AddWithValue("?", If(sccode, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(ipno, ""))
            objOLEDBCommand.ExecuteNonQuery()
            '------------------------------------------------App log Already Specified except Triggers"-----------------------------''
            sSQL = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            sSQL = sSQL & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            sSQL = sSQL & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            sSQL = sSQL & "     Values ('IP',Sysdate,?,Sysdate,'Change Scheme', "
            ' lErr starts as Nothing. When no admission row exists or its Sc_Code is null, it
            ' stays Nothing and If(lErr, "") sends an empty before value. Example: changing S1 to
            ' S2 logs before "Schemecode : S1" and after "Schemecode : S2".
            If oDs.Rows.Count > 0 AndAlso Not IsDBNull(oDs.Rows(0)("Sc_Code")) Then
                lErr += "Schemecode : " & oDs.Rows(0)("Sc_Code") & ""
            End If
            sSQL = sSQL & " ?, "
            sSQL = sSQL & "             'I', "
            Dim sAfter As String = "Schemecode : " & sccode
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             'Change Scheme', "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            ' MachineName and UserName belong to the process running this code, that is the
            ' server. The application user comes from Session UserCode.
            sMac = System.Environment.MachineName
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             ?, "
            sSQL = sSQL & "             '" & IIf(sFrom = "IPBILLEDIT", "IP Bill Edit", "IP Discharge Billing") & "') "
            objOLEDBCommand.CommandText = sSQL
            objOLEDBCommand.Parameters.Clear()
            ' Nine parameters fill the nine ? marks in column order: Apc_Docno, Apc_Before,
            ' Apc_After, Pt_No, Us_Code, Created_Us_Code, Apc_Mhcode, Apc_Machine, Apc_Osuser.
            ' UserCode is bound twice because both user columns take it, and & "" turns a missing
            ' session value into an empty string.
            objOLEDBCommand.Parameters.AddWithValue("?", If(ipno, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", If(lErr, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", sAfter)
            objOLEDBCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objOLEDBCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
            objOLEDBCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
            objOLEDBCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            objOLEDBCommand.Parameters.AddWithValue("?", sMac)
            objOLEDBCommand.Parameters.AddWithValue("?", System.Environment.UserName)
            objOLEDBCommand.ExecuteNonQuery()
            ' Commit comes only after the audit insert, so the scheme change and its log row are
            ' saved together.
            objOLEDBTransaction.Commit()
            objOLEDBConnection.Close()
            Return True
        Catch ex As Exception
            ' HttpContext.Current and its Request are used here as well as above, so this method
            ' relies on running inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOLEDBCommand.Dispose()
            objOLEDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' *****This function is used to  Getting Rmrentdetl Details into a DataTable by the reference of rmslno based on ipc_nucode  
    ''' </summary>
    ''' <param name="rmslno"> This is room slno </param>
    ''' <param name="ipno"> Inpatient admission record No </param>
    ''' <param name="rtCode"> Ward or Theatre or RoomType </param>
    ''' <param name="occupBy"> occupied by </param>
    ''' <param name="pcCode"> This is Category code </param>
    ''' <returns>Returns Details as DataTable</returns>
    ''' <purpose>This Function used to call from other functions and If required used for to show the DataGrid</purpose>
    ''' <remarks></remarks>
    Function GetCategoryWiseDetl(ByVal rmslno As String, Optional ByVal ipno As String = "", Optional ByVal rtCode As String = "", Optional ByVal occupBy As String = "", Optional ByVal pcCode As String = "") As DataTable
        ''----------------------------Default Usage & Declarations-----------------------------------------
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOLEDBCommand As New OleDbCommand
        Dim objOleDbDataReader As OleDbDataReader
        Dim objDataTable As New DataTable
        Dim sSQL As String = ""
        ''-------------------------------------------------------------------------------------------------
        Try
            ' Returns the Rmrentdetl rows for one room serial number, narrowed by each non-empty
            ' optional filter. If anything throws, it returns Nothing, because the Catch block has
            ' no Return.
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOLEDBCommand.Connection = objOleDbConnection
            sSQL = ""
            sSQL += "SELECT Rmrentdetl.RM_SLNO, "
            sSQL += "  Rmrentdetl.RMC_OCCUPBY, "
            sSQL += "  Rmrentdetl.IP_NO, "
            sSQL += "  Rmrentdetl.BD_CODE, "
            sSQL += "  Rmrentdetl.RT_CODE, "
            sSQL += "  Rmrentdetl.PC_CODE, "
            ' NVL defaults give zero for missing amounts, rates and percentages, and 'N' for
            ' missing flags, so callers can read these columns without null checks.
            sSQL += "  NVL(Rmrentdetl.RDN_AMOUNT,'0')RDN_AMOUNT, "
            sSQL += "  NVL(Rmrentdetl.RDN_HOSAMOUNT,'0')RDN_HOSAMOUNT, "
            sSQL += "  NVL(Rmrentdetl.RMC_INSINFO,'')RMC_INSINFO, "
            sSQL += "  Rmrentdetl.RC_CODE, "
            sSQL += "  Rmrentdetl.RDN_ORDER, "
            sSQL += "  NVL(Rmrentdetl.RDN_HOURRATE,'0')RDN_HOURRATE, "
            sSQL += "  NVL(Rmrentdetl.RDN_DISCOUNTPER,'0')RDN_DISCOUNTPER, "
            sSQL += "  NVL(Rmrentdetl.RPC_SCHEME,'N')RPC_SCHEME, "
            sSQL += "  NVL(Rmrentdetl.RDN_COPER,'0')RDN_COPER, "
            sSQL += "  NVL(Rmrentdetl.RMC_MINHOURTAKEN,'N')RMC_MINHOURTAKEN, "
            sSQL += "  Rmrentdetl.RMC_MHCODE, "
            sSQL += "  Rmrentdetl.DC_CODE, "
            sSQL += "  Rmrentdetl.RMC_HOUR,nvl(RMC_RENTSHARETYPE,'N')RMC_RENTSHARETYPE,NVL(RM_PKCODE,'')RM_PKCODE,  "


            ''Copayment of , Tax  Included , on 28.01.2010"

            sSQL += " (DECODE(NVL(Rpc_Scheme,'N'),'Y',(SELECT NVL(IP_COPAYMENTPER,0)  "
            sSQL += "  FROM(PATINSURANCE) "
            sSQL += "  WHERE ins_slno= "
            sSQL += " (SELECT ins_slno "
            sSQL += "         FROM(ipadmiss) "
            sSQL += "WHERE ip_no=? "
            ' This parameter is added before rmslno because its ? sits inside the select list,
            ' earlier in the SQL text than the WHERE clause. Moving the subquery means moving this
            ' line too.
            objOLEDBCommand.Parameters.AddWithValue("?", If(ipno, ""))
            sSQL += " ) ),0)) IP_COPAYMENTOER,RMC_TAXCODE,NVL(RMN_TAXPER,0) RMN_TAXPER,NVL(RMN_TOTTAX,0) RMN_TOTTAX,"
            sSQL += " NVL(RMN_TOTTAXCH,0) RMN_TOTTAXCH,NVL(RMN_TOTTAXCR,0) RMN_TOTTAXCR,NVL(RMC_TAXONNET,'Y') RMC_TAXONNET,  "
            sSQL += " NVL(RMN_TAXSPLITPER,0) RMN_TAXSPLITPER,Nvl(Rmc_Taxneeded,'N') Rmc_Taxneeded "
            sSQL += "FROM Rmrentdetl "
            sSQL += "WHERE Rmrentdetl.rm_slno         = ? "
            objOLEDBCommand.Parameters.AddWithValue("?", If(rmslno, ""))
            ' With an admission number, rows are limited to that admission, and to rows whose
            ' Rc_Code is null or equals the admission's current IPC_CURRCCODE. ipno is bound
            ' twice, once for each ?.
            If ipno <> "" Then
                sSQL += "and Rmrentdetl.ip_no         = ? And ( Rc_Code Is Null Or Rc_Code = (Select IPC_CURRCCODE From Ipadmiss Where Ip_No = ?))"
                objOLEDBCommand.Parameters.AddWithValue("?", ipno)
                objOLEDBCommand.Parameters.AddWithValue("?", ipno)
            End If
            ' Each optional filter appends its clause and its parameter together, which keeps the
            ' text and parameter order aligned. An empty value adds no condition.
            If rtCode <> "" Then
                sSQL += "and Rmrentdetl.RT_CODE         = ? "
                objOLEDBCommand.Parameters.AddWithValue("?", rtCode)
            End If
            If occupBy <> "" Then
                sSQL += "and Rmrentdetl.RMC_OCCUPBY         = ? "
                objOLEDBCommand.Parameters.AddWithValue("?", occupBy)
            End If
            If pcCode <> "" Then
                sSQL += "and Rmrentdetl.Pc_Code         = ? "
                objOLEDBCommand.Parameters.AddWithValue("?", pcCode)
            End If
            objOLEDBCommand.CommandText = sSQL
            objOleDbDataReader = objOLEDBCommand.ExecuteReader
            Using objOleDbDataReader
                objDataTable.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objOLEDBCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' *****This function is used to  Getting Room Category Details into a DataTable by the reference of ipc_nucode  
    ''' </summary>
    ''' <param name="pccode"> This is Category code </param>
    ''' <returns>Returns Details as DataTable</returns>
    ''' <purpose>This Function used to call from other functions and If required used for to show the DataGrid</purpose>
    ''' <remarks></remarks>
    Function GetCategoryByCode(Optional ByVal pccode As String = "") As DataTable
        ''----------------------------Default Usage & Declarations-----------------------------------------
        Dim objAppSettings As New AppSettings
        ' Returns the category code taken from ipparam.ipc_nucode and its procategory description
        ' for the session's HoCode. The result can be narrowed to pccode. An unmatched code gives
        ' an empty table, and an exception gives Nothing.
        Dim objOleDbConnection As New OleDbConnection
        Dim objOLEDBCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSQL As String = ""
        Dim sHocode As String
        ''-------------------------------------------------------------------------------------------------
        Try
            sHocode = "0"
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOLEDBCommand.Connection = objOleDbConnection
            sSQL = ""
            sSQL = "select nvl(ipc_nucode,'')pc_code, NVL(PCC_DESC,'')PCC_DESC from procategory,ipparam where procategory.pc_code=ipparam.ipc_nucode  and ipparam.Mh_Code = ? "
            ' HoCode is the first positional parameter, so it must be added before pccode. & ""
            ' sends an empty string when the session value is missing.
            objOLEDBCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            If pccode <> "" Then
                sSQL += "  and pc_code = ?  "
                objOLEDBCommand.Parameters.AddWithValue("?", pccode)
            End If
            objOLEDBCommand.CommandText = sSQL
            Using objOleDbDataReader As OleDbDataReader = objOLEDBCommand.ExecuteReader
                objDataTable.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objOLEDBCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
