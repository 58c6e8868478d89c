' Reads and updates inpatient room-rent rows for a discharge bill over OleDb, using Oracle SQL
' (Nvl, Decode, Sysdate, (+) joins). UpdateRoomRentDetl is the only writer. For each DTO it finds
' the linked Dmc_Slno and reads the current values. It flags the Disbillmast row when a charged
' figure changes, rewrites rmrentdetl and appends an Applog audit line, all inside one
' transaction. The other methods are independent read helpers: each opens its own connection, runs
' one parameterised query and returns a DataTable or scalar, logging errors through
' AppSettings.SaveTextToFile. Every Catch reads HttpContext.Current.Request, and the update also
' reads Session, so calls are expected from within a web request.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Applies every DTO in _ListBilling inside one transaction and returns True once all are
    ''' committed. Any exception rolls back every row already written, is logged, and is rethrown
    ''' wrapped, so callers never receive False. sFrom picks the column set: "R" rewrites rate,
    ''' discount, scheme and copay, and "T" rewrites the tax columns. Any other value skips each row
    ''' but still commits and returns True, as does an empty list.
    ''' </summary>
    Public Function UpdateRoomRentDetl(ByVal _ListBilling As List(Of RoomRentdetlDto), Optional ByVal sFrom As String = "R") As Boolean
        Dim objAppSettings As New AppSettings()
        ' Stays Nothing until BeginTransaction runs, so if Open fails first, the IsNot Nothing
        ' guard in the Catch skips the rollback.
        Dim objOleDbTrans As OleDbTransaction

        Dim agent As String

        Dim objOleDbCon As New OleDbConnection()
        Dim objOleDbCmd As New OleDbCommand()
        Try
            agent = ""
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            ' One transaction covers the Disbillmast flag, the rmrentdetl update and the Applog
            ' insert for all rows, so data and audit commit or roll back together. The shared
            ' command must carry it, because OleDb will not execute a command on a connection with
            ' a pending transaction unless the command is enlisted.
            objOleDbTrans = objOleDbCon.BeginTransaction
            objOleDbCmd.Transaction = objOleDbTrans

            ' Rows are processed in list order on the one command, and a failure on any row
            ' abandons all remaining rows.
            For Each billingdto As RoomRentdetlDto In _ListBilling
                With billingdto
                    If sFrom = "R" Then
                        Dim dtt As New DataTable
                        Dim oldRate As Double = 0
                        Dim oldDiscount As Double = 0
                        Dim oldCopay As Double = 0
                        Dim bmcSlno As String = ""
                        Dim olscheme As String = ""
                        ' The five-column key (IP_NO, PC_CODE, RT_CODE, RM_SLNO, RMC_OCCUPBY)
                        ' identifies one room-rent line and is repeated in every statement of this
                        ' branch.
                        agent = "SELECT Dmc_Slno FROM Disrmrentdetl "
                        agent &= "WHERE IP_NO      =? "
                        agent &= "AND PC_CODE      =? "
                        agent &= "AND RT_CODE      =? "
                        agent &= "AND RM_SLNO      =? "
                        agent &= "AND RMC_OCCUPBY  =? "

                        objOleDbCmd.CommandText = agent
                        ' The same command object is reused for every statement, so its parameters
                        ' are cleared each time. OleDb binds '?' by position, so the AddWithValue
                        ' order must match the placeholder order exactly.
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .occupBy & "")
                        ' ExecuteScalar gives Nothing when no Disrmrentdetl row matches, and
                        ' concatenating with an empty string turns that into "". The bmcSlno <> ""
                        ' test then treats it as having no linked discharge bill.
                        bmcSlno = objOleDbCmd.ExecuteScalar & ""
                        ' Reads the stored values before the update so they can be compared with
                        ' the DTO and written into the audit's before text. Nvl makes a null
                        ' amount, discount or copay read as 0.
                        agent = "SELECT Nvl(RDN_AMOUNT,0) RDN_AMOUNT,Nvl(RDN_DISCOUNTPER,0) RDN_DISCOUNTPER,Rpc_Scheme,Nvl(Rdn_Coper,0) Rdn_Coper FROM rmrentdetl "
                        agent &= "WHERE IP_NO      =? "
                        agent &= "AND PC_CODE      =? "
                        agent &= "AND RT_CODE      =? "
                        agent &= "AND RM_SLNO      =? "
                        agent &= "AND RMC_OCCUPBY  =? "
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .occupBy & "")
                        ' The Using block closes the reader before the command is reused for the
                        ' next statement. Only the first loaded row is consulted.
                        Using dr As OleDbDataReader = objOleDbCmd.ExecuteReader
                            dtt.Load(dr)
                        End Using
                        ' If no rmrentdetl row matches, the old values stay 0 and blank, the
                        ' update below affects no rows, and an Applog line is still written.
                        If dtt.Rows.Count > 0 Then
                            oldRate = Val(dtt.Rows(0).Item("RDN_AMOUNT"))
                            oldDiscount = Val(dtt.Rows(0).Item("RDN_DISCOUNTPER"))
                            olscheme = dtt.Rows(0).Item("Rpc_Scheme") & ""
                            oldCopay = Val(dtt.Rows(0).Item("Rdn_Coper"))
                        End If

                        If bmcSlno <> "" Then

                            ' Compares numeric values via Val. A stored rate of 1500 and a DTO
                            ' rate of "1500.00" count as unchanged, so no flag is set. A discount
                            ' going from 10 to 12 sets Dmc_Detmodified to 'Y' and records the
                            ' session user as editor. A change to copay or scheme alone never sets
                            ' the flag.
                            If Not Val(.rdnamount) = oldRate Or Not oldDiscount = Val(.discountperc) Then
                                agent = "Update Disbillmast Set Dmc_Edituscode = ?,Dmc_Detmodified = 'Y' Where Dmc_Slno = ?"
                                objOleDbCmd.CommandText = agent
                                objOleDbCmd.Parameters.Clear()
                                ' A missing Session("UserCode") becomes an empty string through
                                ' the concatenation.
                                objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                                objOleDbCmd.Parameters.AddWithValue("?", bmcSlno)
                                objOleDbCmd.ExecuteNonQuery()
                            End If

                        End If
                        ' All values are sent as strings (via & "") and left to the database to
                        ' convert to the column types.
                        agent = "UPDATE rmrentdetl "
                        agent &= "SET RDN_AMOUNT   =?, "
                        agent &= "  RDN_DISCOUNTPER=? , "
                        agent &= "  RPC_SCHEME     =?, "
                        agent &= "  RDN_COPER      =? "
                        agent &= "WHERE IP_NO      =? "
                        agent &= "AND PC_CODE      =? "
                        agent &= "AND RT_CODE      =? "
                        agent &= "AND RM_SLNO      =? "
                        agent &= "AND RMC_OCCUPBY  =? "
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .rdnamount & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .discountperc & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rpcscheme & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .coperc & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .occupBy & "")
                        objOleDbCmd.ExecuteNonQuery()
                        ' Audit row: module 'IP', action 'M', type and reason 'Room Rent Change',
                        ' both dates Sysdate, and Pt_No looked up from Ipadmiss by the same IP
                        ' number. The ten placeholders are filled in this order: doc no, before,
                        ' after, Ipadmiss lookup, user, creating user, HoCode, machine, OS user
                        ' and module-from.
                        agent = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
                        agent &= "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
                        agent &= "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
                        agent &= "     Values ('IP',Sysdate,?,Sysdate,'Room Rent Change', "
                        ' Example: rmslno 3, pcode P1, scheme Y, rate 1500, discount 10 and copay
                        ' 0 give "3-P1 Coverage : Y,Rate : 1500,Discountperc : 10,Copayperc : 0".
                        ' newStr uses the same layout with the DTO's values.
                        Dim oldStr As String = .rmslno & "-" & .pcode & " Coverage : " & olscheme & ",Rate : " & oldRate & ",Discountperc : " & oldDiscount & ",Copayperc : " & oldCopay
                        agent &= " ?, "
                        agent &= "             'M', "
                        Dim newStr As String = .rmslno & "-" & .pcode & " Coverage : " & .rpcscheme & ",Rate : " & .rdnamount & ",Discountperc : " & .discountperc & ",Copayperc : " & .coperc

                        agent &= "             ?, "
                        agent &= "             (Select Pt_No From Ipadmiss Where Ip_No = ?), "
                        agent &= "             ?, "
                        agent &= "             'Room Rent Change', "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?) "
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", oldStr)
                        objOleDbCmd.Parameters.AddWithValue("?", newStr)
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                        ' Machine and user names are those of the process running this code, not
                        ' of the browser client.
                        objOleDbCmd.Parameters.AddWithValue("?", Environment.MachineName & "")
                        objOleDbCmd.Parameters.AddWithValue("?", Environment.UserName & "")
                        ' Records the executing assembly's four-part version after the fixed
                        ' prefix "IP Version ".
                        objOleDbCmd.Parameters.AddWithValue("?", "IP Version " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(4))
                        objOleDbCmd.ExecuteNonQuery()


                    ElseIf sFrom = "T" Then
                        ' Same flow as the "R" branch but limited to tax: only Rmn_Tottax is
                        ' compared, and only a change in it flags the linked Disbillmast row.
                        Dim dtt As New DataTable
                        Dim oldTax As Double = 0
                        Dim bmcSlno As String = ""
                        Dim newStr As String, oldStr As String

                        agent = "SELECT Dmc_Slno FROM Disrmrentdetl "
                        agent &= "WHERE IP_NO      =? "
                        agent &= "AND PC_CODE      =? "
                        agent &= "AND RT_CODE      =? "
                        agent &= "AND RM_SLNO      =? "
                        agent &= "AND RMC_OCCUPBY  =? "

                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .occupBy & "")
                        bmcSlno = objOleDbCmd.ExecuteScalar & ""
                        ' Nvl makes a null Rmn_Tottax read as 0, so a new total of 0 counts as
                        ' unchanged.
                        agent = "SELECT Nvl(Rmn_Tottax,0) Rmn_Tottax FROM rmrentdetl "
                        agent &= "WHERE IP_NO      =? "
                        agent &= "AND PC_CODE      =? "
                        agent &= "AND RT_CODE      =? "
                        agent &= "AND RM_SLNO      =? "
                        agent &= "AND RMC_OCCUPBY  =? "
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .occupBy & "")
                        Using dr As OleDbDataReader = objOleDbCmd.ExecuteReader
                            dtt.Load(dr)
                        End Using
                        If dtt.Rows.Count > 0 Then
                            oldTax = Val(dtt.Rows(0).Item("Rmn_Tottax"))
                        End If

                        If bmcSlno <> "" Then

                            ' Example: a stored tax of 0 and a DTO Tottax of "45" differ, so the
                            ' linked bill is flagged. "45" against a stored 45 does not flag it.
                            If Not Val(.Tottax) = oldTax Then
                                agent = "Update Disbillmast Set Dmc_Edituscode = ?,Dmc_Detmodified = 'Y' Where Dmc_Slno = ?"
                                objOleDbCmd.CommandText = agent
                                objOleDbCmd.Parameters.Clear()
                                objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                                objOleDbCmd.Parameters.AddWithValue("?", bmcSlno)
                                objOleDbCmd.ExecuteNonQuery()
                            End If

                        End If

                        ' Sets the total and its ch and cr parts, the two splits with their ch and
                        ' cr parts, the tax code, the percentage and the split percentage. The
                        ' twelve SET values come first, then the five key values; this statement
                        ' binds the key from the DTO's pccode and rmcoccupby.
                        agent = "Update Rmrentdetl Set Rmn_Tottax = ?, Rmn_Tottaxch = ?, Rmn_Tottaxcr = ?, Rmn_Taxsplit1 = ?, "
                        agent = agent & "Rmn_Taxsplit2 = ?, Rmn_Taxsplit1ch = ?, Rmn_Taxsplit2ch = ?, Rmn_Taxsplit1cr = ?, Rmn_Taxsplit2cr = ?, "
                        agent = agent & "Rmc_Taxcode = ?, Rmn_Taxper = ?, Rmn_Taxsplitper = ? Where Ip_No = ? And Pc_Code = ? And Rt_Code = ? And Rm_Slno = ? And Rmc_Occupby = ?"
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .Tottax & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Tottaxch & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Tottaxcr & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit1 & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit2 & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit1ch & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit2ch & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit1cr & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplit2cr & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxper & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .Taxsplitper & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .pccode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rtcode & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmslno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", .rmcoccupby & "")
                        objOleDbCmd.ExecuteNonQuery()
                        ' Same ten-placeholder Applog layout as the "R" branch, with type and
                        ' reason 'Room Rent Tax Change'.
                        agent = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
                        agent &= "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
                        agent &= "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
                        agent &= "     Values ('IP',Sysdate,?,Sysdate,'Room Rent Tax Change', "
                        ' Example: room serial 3 with pccode P1 logs "3-P1 Tax : 0" as before and
                        ' "3-P1 Tax : 45" as after.
                        oldStr = .rmslno & "-" & .pccode & " Tax : " & oldTax
                        agent &= " ?, "
                        agent &= "             'M', "
                        newStr = .rmslno & "-" & .pccode & " Tax : " & .Tottax
                        agent &= "             ?, "
                        agent &= "             (Select Pt_No From Ipadmiss Where Ip_No = ?), "
                        agent &= "             ?, "
                        agent &= "             'Room Rent Tax Change', "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?, "
                        agent &= "             ?) "
                        objOleDbCmd.CommandText = agent
                        objOleDbCmd.Parameters.Clear()
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", oldStr)
                        objOleDbCmd.Parameters.AddWithValue("?", newStr)
                        objOleDbCmd.Parameters.AddWithValue("?", .ipno & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        objOleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                        objOleDbCmd.Parameters.AddWithValue("?", Environment.MachineName & "")
                        objOleDbCmd.Parameters.AddWithValue("?", Environment.UserName & "")
                        objOleDbCmd.Parameters.AddWithValue("?", "IP Version " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(4))
                        objOleDbCmd.ExecuteNonQuery()
                    End If
                End With

            Next


            ' Commits only after every DTO has been processed without error.
            objOleDbTrans.Commit()
            objOleDbCon.Close()

            Return True

        Catch ex As Exception
            ' Logs class and method names, the message and the request's RawUrl before rolling
            ' back, so the entry is written even if the rollback itself throws.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objOleDbTrans IsNot Nothing Then objOleDbTrans.Rollback()
            ' The original exception is kept as InnerException beneath the uniform message.
            Throw New Exception("Failed to Save billing", ex)
        Finally
            ' Runs on success and failure alike, releasing the command and connection opened
            ' above.
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the non-cancelled refunds recorded against one bill serial (BMC_SLNO), each with its
    ''' outlet description. A null RFC_CANCEL counts as not cancelled, and null tax amounts come
    ''' back as 0. On error the method logs and leaves the Catch without a Return, so the caller
    ''' receives Nothing.
    ''' </summary>
    Public Function GetLabBillRefundDetailBuBillNo(Optional ByVal bmcslno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim objOleDbCon As New OleDbConnection
        Dim objOleDbCmd As New OleDbCommand
        Dim agent As String = ""

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon

            agent = "SELECT RFC_SLNO, "
            agent &= "  RF_NO, "
            agent &= "  REFUNDBILLMAST.CN_CODE, "
            agent &= "  REFUNDBILLMAST.OU_CODE, "
            agent &= "  RFD_DATE, "
            agent &= "  RFN_GROAMT, "
            agent &= "  RFN_DISAMT, "
            agent &= "  RFN_NETAMT, "
            agent &= "  RPN_RTTOTCOPAYMENT, "
            agent &= "  RPN_RTPTPAYABLE, "
            agent &= "  BMN_RTCREDIT, "
            agent &= "  OUTLET.OUC_DESC, "
            agent &= "  NVL(RFN_TOTTAXCH,0) RFN_TOTTAXCH,"
            agent &= "  NVL(RFN_TOTTAXCR,0) RFN_TOTTAXCR "
            ' Implicit inner join on OU_CODE: a refund with no matching OUTLET row is left out.
            agent &= "FROM REFUNDBILLMAST, "
            agent &= "  OUTLET "
            agent &= "WHERE REFUNDBILLMAST.OU_CODE=OUTLET.OU_CODE "
            agent &= "AND NVL(REFUNDBILLMAST.RFC_CANCEL,'N') = 'N' "
            agent &= "AND BMC_SLNO                =?  "


            objOleDbCmd.CommandText = agent
            objOleDbCmd.Parameters.AddWithValue("?", bmcslno & "")
            Using dr As OleDbDataReader = objOleDbCmd.ExecuteReader
                dt.Load(dr)
            End Using
            objOleDbCon.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns BED.BDC_HOUR for the bed code as a string. A null column gives "", and a logged
    ''' error gives Nothing.
    ''' </summary>
    Public Function GetIsHalfDayFromBed(Optional ByVal bdcode As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim IsHalfday As String
        Dim objOleDbCon As New OleDbConnection()
        Dim objOleDbCmd As New OleDbCommand()
        Dim sql As String = ""
        IsHalfday = ""
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            sql = " select BDC_HOUR from BED where bd_code=?    "
            objOleDbCmd.CommandText = sql
            objOleDbCmd.Parameters.AddWithValue("?", bdcode & "")
            ' IsDBNull is False for Nothing, so when no bed matches, ExecuteScalar's Nothing
            ' passes this test and is assigned, making the result Nothing.
            If Not IsDBNull(objOleDbCmd.ExecuteScalar()) Then
                IsHalfday = objOleDbCmd.ExecuteScalar
            End If

            ' The connection is released by the Dispose calls in Finally.
            Return IsHalfday

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the rmrentdetl lines for a room serial, optionally narrowed by IP number, pcCode and
    ''' rtCode; an empty string for any optional argument drops that filter. Null rate, hospital
    ''' amount, hour rate, discount and copay read as '0', and null flags read as 'N'. On error it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Function GetRentDettlByPcCpde(ByVal rmslno As String, Optional ByVal ipno As String = "", Optional ByVal pcCode As String = "", Optional ByVal rtCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim objOleDbCon As New OleDbConnection
        Dim objOleDbCmd As New OleDbCommand
        Dim agent As String = ""

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon

            agent &= "SELECT Rmrentdetl.RM_SLNO, "
            agent &= "  Rmrentdetl.PC_CODE, "
            agent &= "  NVL(Rmrentdetl.RDN_AMOUNT,'0')RDN_AMOUNT, "
            agent &= "  NVL(Rmrentdetl.RDN_HOSAMOUNT,'0')RDN_HOSAMOUNT, "
            agent &= "  NVL(Rmrentdetl.RDN_HOURRATE,'0')RDN_HOURRATE, "
            agent &= "  NVL(Rmrentdetl.RDN_DISCOUNTPER,'0')RDN_DISCOUNTPER, "
            agent &= "  NVL(Rmrentdetl.RPC_SCHEME,'N')RPC_SCHEME, "
            agent &= "  NVL(Rmrentdetl.RDN_COPER,'0')RDN_COPER, "

            agent &= "  NVL(Rmrentdetl.RMC_MINHOURTAKEN,'N')RMC_MINHOURTAKEN, "
            agent &= "  Rmrentdetl.RMC_HOUR,nvl(RMC_RENTSHARETYPE,'N')RMC_RENTSHARETYPE,  "
            ' DECODE returns the insurance copayment percentage from PATINSURANCE, found through
            ' the admission's ins_slno, only when Rpc_Scheme is 'Y' (null counts as 'N').
            ' Otherwise it returns 0. The result column is named IP_COPAYMENTOER.
            agent &= " (DECODE(NVL(Rpc_Scheme,'N'),'Y',(SELECT NVL(IP_COPAYMENTPER,0)  "
            agent &= "  FROM(PATINSURANCE) "
            agent &= "  WHERE ins_slno= "
            agent &= " (SELECT ins_slno "
            agent &= "         FROM(ipadmiss) "
            agent &= "WHERE ip_no=? "
            ' Each parameter is added as its placeholder is appended, keeping the positional order
            ' aligned. This first one fills the ip_no in the subquery and is bound from rmslno.
            objOleDbCmd.Parameters.AddWithValue("?", rmslno & "")
            agent &= " ) ),0)) IP_COPAYMENTOER  "
            agent &= "FROM Rmrentdetl  "
            agent &= "WHERE Rmrentdetl.rm_slno         = ? "
            objOleDbCmd.Parameters.AddWithValue("?", rmslno & "")
            ' Each optional filter appends its clause and its parameter together. For example, an
            ' empty ipno with pcCode set adds only the PC_CODE clause, leaving three parameters:
            ' subquery, rm_slno and PC_CODE.
            If ipno <> "" Then
                agent &= "and Rmrentdetl.ip_no         = ? "
                objOleDbCmd.Parameters.AddWithValue("?", ipno)
            End If
            If pcCode <> "" Then
                agent &= "and Rmrentdetl.PC_CODE         = ? "
                objOleDbCmd.Parameters.AddWithValue("?", pcCode)
            End If

            If rtCode <> "" Then
                agent &= "AND Rmrentdetl.rt_code         = ? "
                objOleDbCmd.Parameters.AddWithValue("?", rtCode)
            End If

            objOleDbCmd.CommandText = agent
            Using dr As OleDbDataReader = objOleDbCmd.ExecuteReader
                dt.Load(dr)
            End Using
            objOleDbCon.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists each distinct room category code and description that appears in Rmall for the given
    ''' IP number with Rmc_Occupby 'P'. Because the Ip_No and Rmc_Occupby conditions test Rmall
    ''' columns, only categories having such rows are returned. Returns Nothing after a logged
    ''' error.
    ''' </summary>
    Public Function GetRoomCategoryList(ipNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable

        Dim objOleDbCon As New OleDbConnection
        Dim objOleDbCmd As New OleDbCommand
        Dim agent As String = ""
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            agent &= "SELECT Distinct Rc_Code, "
            agent &= "  Rcc_Desc "
            agent &= "FROM Roomcategory, "
            agent &= "  Rmall "
            agent &= "WHERE Rmall.Rmc_Rccode(+) = Roomcategory.Rc_Code "
            agent &= "AND Rmall.Ip_No           = ? "
            agent &= "AND Rmall.Rmc_Occupby     = 'P'"

            objOleDbCmd.CommandText = agent
            objOleDbCmd.Parameters.AddWithValue("?", ipNo & "")
            Using dr As OleDbDataReader = objOleDbCmd.ExecuteReader
                dt.Load(dr)
            End Using
            objOleDbCon.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the IP number on the Disbillmast row with the given Dmc_Slno. No matching row gives
    ''' Nothing from ExecuteScalar, and a logged error also gives Nothing, so callers cannot tell
    ''' the two apart.
    ''' </summary>
    Public Function GetIpNoFromDischargebill(ByVal dmcSlno As String) As String
        Dim objAppSettings As New AppSettings
        Dim ipno As String = ""

        Dim objOleDbCon As New OleDbConnection()
        Dim objOleDbCmd As New OleDbCommand()
        Dim sql As String = ""
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            sql = "Select Ip_No From Disbillmast Where Dmc_Slno = ?"
            objOleDbCmd.CommandText = sql
            objOleDbCmd.Parameters.AddWithValue("?", dmcSlno & "")
            ipno = objOleDbCmd.ExecuteScalar
            objOleDbCon.Close()
            Return ipno
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()

        End Try
    End Function

End Class
