' Reads and updates indent approval and stock data in an Oracle database over OleDb. Each method
' opens its own connection from AppSettings, builds its SQL by string concatenation with single
' quotes doubled, and loads the results into a DataTable. CancelApproveDetails is the only writer:
' it reads the indent's master and detail rows, decides whether an approval already blocks
' cancellation, and then sets the reject flags and writes an audit row in one transaction. On any
' error, every method logs through SaveTextToFile and returns Nothing. That logging reads
' HttpContext.Current.Request, so the methods expect to run inside a web request.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IndentDAL

    ''' <summary>
    ''' Rejects the department or general approval of one indent serial. It returns True when the
    ''' work is committed, a marker string when existing approvals or a type mismatch stop it, and
    ''' Nothing on any exception. The result is Object because it can be a Boolean or a String.
    ''' </summary>
    Public Function CancelApproveDetails(ByVal SrcSlno As String, ByVal AprType As String, Optional ByVal StatusCheck As String = "", Optional ByVal _ApplogDTO As ApplogDto = Nothing)

        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim connection As OleDbConnection = New OleDbConnection
        Dim objAppSettings As AppSettings = New AppSettings
        Dim mAns As Object
        Dim bBeginStatus As Boolean = False
        Dim dtSTRMEDMAST As DataTable = New DataTable
        Dim dtSTRMEDDETL As DataTable = New DataTable
        Dim myTrans As OleDbTransaction

        Dim MhCode As String

        Dim iOnLoadCount As Integer
        Dim iAuth As Integer = 0
        Dim iUpd As Integer
        Dim iAuthAppl As Integer = 0
        Dim bOKPressed As Boolean = False

        Try
            Dim sStoreCheck As String
            Dim sStCode As String
            Dim sOuCode As String
            Dim sApprType As String
            Dim sStr As String

            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmdToExecute.Connection = connection
            ' The two updates and the APPLOG insert all run on this one transaction, so they are
            ' committed or rolled back together.
            myTrans = connection.BeginTransaction()
            cmdToExecute.Transaction = myTrans
            dtSTRMEDMAST.Clear()
            ' Only the first master row is used. It supplies the request target, the store code
            ' and the outlet code, and in central mode the hospital code that scopes every later
            ' statement.
            dtSTRMEDMAST = GetItemApproveDetails(SrcSlno)
            If dtSTRMEDMAST.Rows.Count > 0 Then
                sStoreCheck = dtSTRMEDMAST.Rows(0)("SRC_REQTO")
                sStCode = dtSTRMEDMAST.Rows(0)("ST_CODE")
                sOuCode = dtSTRMEDMAST.Rows(0)("OU_CODE")
                ' MhCode is assigned only in central mode. Every later use of it is also guarded
                ' by the central-mode check.
                If GetHospitalSettings.CentralHospital Then MhCode = dtSTRMEDMAST.Rows(0)("SRC_MHCODE")

            Else
                Throw New Exception("GetItemApproveDetails NO ROW AT STRMEDMAST : " + SrcSlno)
            End If
            'Getting Appoval Type

            If sStoreCheck.Trim = "S" Then
                sApprType = "N"
                Dim lolist As Object

                sStr = " SELECT NVL(OUTLETSTOREAPPROVAL.OUC_APPROVAL,'N')  APPROVE  "
                sStr = sStr & " FROM OUTLET,OUTLETSTOREAPPROVAL "
                sStr = sStr & " WHERE OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) "
                sStr = sStr & " AND OUTLETSTOREAPPROVAL.ST_CODE(+) ='" & Replace(sStCode.Trim, "'", "''") & "'  "
                sStr = sStr & " AND OUTLET.OU_CODE='" & Replace(sOuCode, "'", "''") & "'  "
                cmdToExecute.CommandText = sStr
                lolist = cmdToExecute.ExecuteScalar()

                sApprType = IIf(Not IsDBNull(lolist), lolist, "N")
            Else
                sApprType = "N"
            End If


            ' This aggregate has no GROUP BY, so it returns a single row. That row holds the line
            ' count and how many lines carry each department (D_) or general (G_) flag value: Y
            ' approved, R rejected, P pending, N or null none.
            sStr = " SELECT COUNT(*) COUNT,"
            sStr = sStr & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'Y',1,0)) D_APPR, "
            sStr = sStr & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'R',1,0)) D_REJE, "
            sStr = sStr & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'P',1,0)) D_PEND,  "
            sStr = sStr & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'Y',1,0)) G_APPR, "
            sStr = sStr & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'R',1,0)) G_REJE, "
            sStr = sStr & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'P',1,0)) G_PEND,  "
            sStr = sStr & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'N',1,0)) G_ALL,  "
            sStr = sStr & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'N',1,0)) D_ALL  "
            sStr = sStr & " FROM STRMEDDETL "
            ' Cancelled detail lines are left out of the counts. Detail rows carry the hospital
            ' code in SDC_MHCODE, while the master uses SRC_MHCODE.
            sStr = sStr & " WHERE NVL(SRC_CANCEL,'N')='N'   "
            If GetHospitalSettings.CentralHospital Then sStr = sStr & " And SDC_MHCODE = '" & Replace(MhCode, "'", "''") & "'"
            sStr = sStr & " AND SRC_SLNO='" & Replace(SrcSlno, "'", "''") & "'  "
            cmdToExecute.CommandText = sStr
            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader
                dtSTRMEDDETL.Load(dr)
            End Using
            If dtSTRMEDDETL.Rows.Count > 0 Then
                iOnLoadCount = Val(dtSTRMEDDETL(0)("COUNT"))
                ' The store approval type decides which counts can block the cancel. For example,
                ' with type "B" and AprType "G", D_APPR = 0 and G_APPR = 2 give "BEGINGENAPPR",
                ' while D_APPR = 1 gives "BEGINDEPAPPR" whatever G_APPR is. Type "N" skips every
                ' check.
                If sApprType = "B" Then
                    If AprType = "D" Then
                        iAuth = Val(dtSTRMEDDETL(0)("D_APPR"))
                        If iAuth > 0 Then
                            mAns = "BEGINDEPAPPR"
                            ' Each GoTo Cont jumps past the updates, the log and the commit. Only
                            ' SELECTs have run at this point, so no change is lost.
                            GoTo Cont
                        End If
                    End If
                    If AprType = "G" Then
                        iAuth = Val(dtSTRMEDDETL(0)("D_APPR"))
                        If iAuth = 0 Then
                            iAuth = Val(dtSTRMEDDETL(0)("G_APPR"))
                            If iAuth > 0 Then
                                mAns = "BEGINGENAPPR"
                                GoTo Cont
                            End If
                        Else
                            mAns = "BEGINDEPAPPR"
                            GoTo Cont
                        End If
                    End If
                ElseIf sApprType = "D" Then
                    If AprType = "D" Then
                        iAuth = Val(dtSTRMEDDETL(0)("D_APPR"))
                        If iAuth > 0 Then
                            mAns = "BEGINDETTAPPR"
                            GoTo Cont
                        End If
                    Else
                        ' A request type that differs from the store's single approval type
                        ' returns an error marker. For example, a store type of "D" with AprType
                        ' "G" on serial 123 gives "ERRORD : 123".
                        mAns = "ERROR" + sApprType + " : " + SrcSlno
                        GoTo Cont
                    End If

                ElseIf sApprType = "G" Then
                    If AprType = "G" Then
                        iAuth = Val(dtSTRMEDDETL(0)("G_APPR"))
                        If iAuth > 0 Then
                            mAns = "BEGINGENAPPR"
                            GoTo Cont
                        End If
                    Else
                        mAns = "ERROR" + sApprType + " : " + SrcSlno
                        GoTo Cont
                    End If

                End If
                ' A non-empty StatusCheck skips both updates. The call then only runs the approval
                ' checks above, writes the optional log row and commits, returning True.
                If StatusCheck.Length = 0 Then
                    sStr = "UPDATE STRMEDMAST    "
                    ' AprType "D" rejects both the department and general levels. Any other
                    ' AprType rejects only the general level.
                    If AprType = "D" Then
                        sStr = sStr & " SET SRD_DEPAUTH='R',SRD_GENAUTH='R' "
                    Else
                        sStr = sStr & " SET SRD_GENAUTH='R' "
                    End If
                    sStr = sStr & " WHERE SRC_SLNO='" & Replace(SrcSlno, "'", "''") & "' "
                    If GetHospitalSettings.CentralHospital Then sStr = sStr & " AND SRC_MHCODE= '" & Replace(MhCode, "'", "''") & "' "
                    cmdToExecute.CommandText = sStr
                    iUpd = cmdToExecute.ExecuteNonQuery()
                    ' Zero affected rows means no master row matched the serial (and hospital
                    ' code). Throwing here sends control to the Catch, which rolls the transaction
                    ' back.
                    If iUpd = 0 Then
                        Throw New Exception("STRMEDMAST NOT UPDATED : " + SrcSlno)
                    End If

                    sStr = "UPDATE STRMEDDETL    "
                    If AprType = "D" Then
                        sStr = sStr & " SET SRD_DEPAUTH='R',SRD_GENAUTH='R' "
                    Else
                        sStr = sStr & " SET SRD_GENAUTH='R' "
                    End If
                    ' This update matches every detail line of the serial, cancelled lines
                    ' included. The counts above excluded those lines.
                    sStr = sStr & " WHERE SRC_SLNO='" & Replace(SrcSlno, "'", "''") & "' "
                    If GetHospitalSettings.CentralHospital Then sStr = sStr & " AND SDC_MHCODE= '" & Replace(MhCode, "'", "''") & "' "
                    cmdToExecute.CommandText = sStr
                    iUpd = cmdToExecute.ExecuteNonQuery()
                    If iUpd = 0 Then

                        Throw New Exception("STRMEDDETL NOT UPDATED : " + SrcSlno)

                    End If
                End If
            Else
                Throw New Exception("STRMED NO ROW FOUND " + SrcSlno)
            End If

            'Log 
            If Not IsNothing(_ApplogDTO) Then
                With _ApplogDTO

                    sStr = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION ,  "
                    sStr = sStr & "APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE , apc_machine , apc_osuser , apc_modulefrom ) VALUES  "
                    sStr = sStr & "( '" & Replace(.APC_MODULE, "'", "''") & "' ,SYSDATE , '" & Replace(.APC_DOCNO, "'", "''") & "' ,SYSDATE, '" & Replace(.APC_TYPE, "'", "''") & "' , '" & Replace(.APC_BEFORE, "'", "''") & "' ,  "
                    sStr = sStr & "'" & Replace(.APC_ACTION, "'", "''") & "','" & Replace(.APC_AFTER, "'", "''") & "','" & Replace(.PT_NO, "'", "''") & "','" & Replace(.US_CODE, "'", "''") & "','" & Replace(.APC_REASON, "'", "''") & _
                        "','" & Replace(.CREATED_US_CODE, "'", "''") & "' ,  "
                    sStr = sStr & "'" & Replace(.apc_mhcode, "'", "''") & "' , '" & Replace(.APC_MACHINE, "'", "''") & "' , '" & Replace(.APC_OSUSER, "'", "''") & "' , '" & Replace(.APC_MODULEFROM, "'", "''") & "' )  "
                    cmdToExecute.CommandText = sStr
                    cmdToExecute.ExecuteNonQuery()

                End With

            End If
            ' The commit is reached only after both updates and the optional log insert have
            ' succeeded.
            myTrans.Commit()
            mAns = True

' Early exits land on this label inside the Try. They then fall through to Finally and return the
' marker string held in mAns.
Cont:
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                          & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                           & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                          & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' myTrans is still Nothing if the failure came before BeginTransaction, for example
            ' while opening the connection, so the rollback is guarded.
            If Not IsNothing(myTrans) Then myTrans.Rollback()
            ' The Finally block still runs after this Return, so the command and connection are
            ' disposed on every path.
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connection.Dispose()

        End Try

        Return mAns

    End Function

    ''' <summary>
    ''' Searches users by name or alias and returns them ordered by name. In central mode the search
    ''' is limited to users linked to the hospital code MhCode.
    ''' </summary>
    Public Function GetUser(ByVal Sword As String, ByVal MhCode As String, Optional ByVal sFilter As String = "") As DataTable
        Dim connection As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sSQL As String = ""
        Dim sField As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = connection
            ' Central mode joins USERS to USERCLINICS. Other modes query USERS alone and ignore
            ' MhCode.
            If GetHospitalSettings.CentralHospital Then


                sSQL = " SELECT USERS.US_CODE,USERS.USC_NAME,USERS.USC_ALIAS,USERS.* "
                sSQL = sSQL & "  FROM USERS,USERCLINICS WHERE USERS.US_CODE=USERCLINICS.US_CODE "
                ' A non-empty sFilter replaces the status and name conditions instead of adding to
                ' them. It is appended raw after an existing condition, so it must start with "
                ' AND".
                If sFilter.Length = 0 Then
                    sSQL = sSQL & " AND STATUS='Y' "
                    sSQL = sSQL & " AND USC_STATUS='Y' "
                    ' The search word is upper-cased and matched as a substring of either column.
                    ' For example, "ann" becomes LIKE '%ANN%'. An empty Sword matches every row
                    ' whose name or alias is not null.
                    sSQL = sSQL & " AND ( UPPER(USERS.USC_NAME) LIKE '%" & Replace(Sword.ToUpper, "'", "''") & "%' OR UPPER(USERS.USC_ALIAS) LIKE '%" & Replace(Sword.ToUpper, "'", "''") & "%' ) "
                Else
                    sSQL = sSQL & sFilter

                End If
                sSQL = sSQL & " AND USERS.US_CODE=Userclinics.US_CODE "
                sSQL = sSQL & " AND USERCLINICS.MH_CODE='" & Replace(MhCode, "'", "''") & "'"
                sSQL = sSQL & " ORDER BY USERS.USC_NAME "
            Else
                sSQL = " SELECT USERS.US_CODE,USERS.USC_NAME,USERS.USC_ALIAS,USERS.* "
                ' WHERE 1=1 lets every optional condition that follows begin with AND.
                sSQL = sSQL & "  FROM USERS WHERE 1=1 "

                If sFilter.Length = 0 Then
                    sSQL = sSQL & " AND USC_STATUS='Y' "
                    sSQL = sSQL & " AND ( UPPER(USERS.USC_NAME) LIKE '%" & Replace(Sword.ToUpper, "'", "''") & "%' OR UPPER(USERS.USC_ALIAS) LIKE '%" & Replace(Sword.ToUpper, "'", "''") & "%' ) "
                Else
                    sSQL = sSQL & sFilter
                End If
                sSQL = sSQL & " ORDER BY USERS.USC_NAME "


            End If
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            connection.Close()
            ' Unfiltered searches are cut to 50 rows by removing from the end, so the first 50 by
            ' name remain. For example, 73 matches leave rows 1 to 50. Filtered results keep every
            ' row.
            If sFilter.Length = 0 Then
                While dt.Rows.Count > 50
                    dt.Rows.RemoveAt(dt.Rows.Count - 1)
                End While
            End If

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists hospitals for selection. In central mode these are active hospitals with active clinic
    ''' links, optionally for one user and excluding one code. Otherwise every HOSPITAL row is
    ''' returned.
    ''' </summary>
    Public Function GetUserMultiHospitalList(ByVal User As String, Optional ByVal CurMhCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim connection As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sSQL As String = ""
        Dim sField As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = connection
            If GetHospitalSettings.CentralHospital Then

                sSQL = " SELECT MULTIHOSPITAL.MH_CODE,UPPER(MULTIHOSPITAL.MHC_DESC) MHC_DESC,MULTIHOSPITAL.MHC_ALIAS,NVL(MULTIHOSPITAL.MHC_CENTRALSTORECLINIC,'N')  MHC_CENTRALSTORECLINIC   "
                ' Without a user restriction, a hospital appears once for each active USERCLINICS
                ' row that links to it.
                sSQL = sSQL & " FROM MULTIHOSPITAL,USERCLINICS WHERE MULTIHOSPITAL.MHC_STATUS='Y' AND USERCLINICS.STATUS='Y' AND USERCLINICS.MH_CODE=MULTIHOSPITAL.MH_CODE    "
                If User.Trim.Length > 0 Then
                    sSQL = sSQL & " AND USERCLINICS.US_CODE='" & Replace(User, "'", "''") & "'  "
                End If

                If CurMhCode.Trim.Length > 0 Then
                    ' Only the column side is upper-cased, so the exclusion matches only when
                    ' CurMhCode is given in upper case.
                    sSQL = sSQL & " AND UPPER(MULTIHOSPITAL.MH_CODE) NOT IN ('" & Replace(CurMhCode, "'", "''") & "') "
                End If

                ' sFilter is appended raw after the existing conditions and must begin with "
                ' AND".
                If sFilter.Trim.Length > 0 Then
                    sSQL = sSQL & sFilter
                End If



                ' MHC_DESC here is the upper-cased alias from the select list, so the sort is
                ' case-insensitive.
                sSQL = sSQL & "ORDER BY MHC_DESC "

            Else
                ' The hospital columns are renamed to MH_CODE, MHC_DESC and MHC_ALIAS so callers
                ' read the same names in both modes. This branch has no MHC_CENTRALSTORECLINIC
                ' column and ignores all three arguments.
                sSQL = " SELECT HOSPITAL.HO_CODE MH_CODE ,UPPER(HOSPITAL.HOC_NAME)  MHC_DESC ,HOSPITAL.HOC_NAME MHC_ALIAS FROM HOSPITAL   "
                sSQL = sSQL & "ORDER BY HOSPITAL.HOC_NAME "

            End If
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            connection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stock batches of one item, with item, category, tax and outlet quantity details.
    ''' They come from one outlet, or from every outlet assigned to the session user for the IT
    ''' module.
    ''' </summary>
    Public Function GetOutletItemBatchList(ByVal ItemCode As String, Optional ByVal OutletCode As String = "", Optional ByVal sFilter As String = "") As DataTable

        Dim connection As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sSQL As String = ""
        Dim sField As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = connection

            ' ROW_NUMBER over a constant partition numbers all returned rows in batch-number
            ' order, so lblSlNo runs 1, 2, 3 across the whole result.
            sSQL = sSQL & "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Itc_Batchno) lblSlNo, "
            sSQL = sSQL & "       Phamedstock.Itc_Docno, "
            sSQL = sSQL & "       Phamedstock.PHC_STCODE, "
            sSQL = sSQL & "       Phamedstock.Itc_Doctype, "
            sSQL = sSQL & "       Phamedstock.Itc_Slno, "
            sSQL = sSQL & "       Phamedstock.Su_Code, "
            sSQL = sSQL & "       INITCAP(PSTPARAM.PSC_DESC) PSC_DESC, "
            sSQL = sSQL & "       to_char(Itd_Expdate,'dd/MM/yyyy') Itd_Expdate ,"
            sSQL = sSQL & "       NVL(Phamedstock.Itn_Qty,0) Itn_Qty , "
            sSQL = sSQL & "       round( Phamedstock.Itn_Loose,2) Itn_loose, "
            sSQL = sSQL & "       NVL(Phamedstock.Itc_Purtype,'N') Itc_Purtype , "
            sSQL = sSQL & "       NVL(Phamedstock.Itn_Prate,0) Itn_Prate, "
            sSQL = sSQL & "       NVL(Phamedstock.Itn_Mrp, 0) Itn_Mrp , "
            ' DECODE maps a strip or pack of 0 to 1, and NVL maps null to 1. For example, 0
            ' becomes 1 and 10 stays 10, so callers can divide by these values.
            sSQL = sSQL & "       DECODE(NVL(Phamedstock.Itn_Strip,1),0,1,NVL(Phamedstock.Itn_Strip,1)) Itn_Strip, "
            sSQL = sSQL & "       DECODE(NVL(Phamedstock.Itn_Pack,1),0,1,NVL(Phamedstock.Itn_Pack,1)) Itn_Pack , "
            sSQL = sSQL & "       Phamedstock.Tx_Code, "
            sSQL = sSQL & "       NVL(Phamedstock.Itn_Originalmrp,0) Itn_Originalmrp, "
            sSQL = sSQL & "       NVL(Phamedstock.Itc_Mrptype,'N') Itc_Mrptype, "
            sSQL = sSQL & "       Phamedstock.Itc_Batchno Batch, nvl(phamedstock.itc_purtype,'N') itc_purtype, to_char(phamedstock.itd_docdt,'dd/mm/yyyy') itd_docdt ,  "
            sSQL = sSQL & "       INITCAP(medcategory.mcc_desc) mcc_desc,  initcap(meddesc.itc_desc) itc_desc ,     "
            sSQL = sSQL & "    NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,"
            sSQL = sSQL & "  NVL(meddesc.ITN_BREAKQTY,0) ITN_BREAKQTY , "
            sSQL = sSQL & " medcategory.mc_code ,meddesc.it_code  , NVL(meddesc.itn_mrp,0) medMrp,  nvl(meddesc.ITN_LPRATE,0) medprate ,   "
            sSQL = sSQL & " NVL(meddesc.itc_mrptype,'N') medmrptype , NVL(meddesc.ITC_PURTYPE,'N') medpurtype ,DECODE(NVL(meddesc.Itn_Strip,1),0,1,NVL(meddesc.Itn_Strip,1)) meditnstrip ,DECODE(NVL(meddesc.itn_pack,1),0,1,NVL(meddesc.itn_pack,1)) meditnpack ,NVL(meddesc.itn_qty,0) meditnqty  "
            sSQL = sSQL & ", TAX.TXN_SALPER ,nvl(medcategory.mcc_batchrqd,'Y') mcc_batchrqd, meddesc.tx_code  MedtxCode,Phamedstock.Ou_Code,INITCAP(OUC_DESC) OUC_DESC,  "
            ' CSSD counts RECALLEDKITS rows that match this stock row on item, batch, document
            ' number, document type and serial. A value of 0 means no recall entry.
            sSQL = sSQL & " (SELECT NVL(COUNT(*),0) FROM RECALLEDKITS "
            sSQL = sSQL & "  WHERE IT_CODE=PHAMEDSTOCK.IT_CODE "
            sSQL = sSQL & "  AND ITC_BATCHNO=PHAMEDSTOCK.ITC_BATCHNO "
            sSQL = sSQL & "  AND ITC_DOCNO=PHAMEDSTOCK.ITC_DOCNO "
            sSQL = sSQL & "  AND ITC_DOCTYPE=PHAMEDSTOCK.ITC_DOCTYPE "
            sSQL = sSQL & "  AND ITC_SLNO=PHAMEDSTOCK.ITC_SLNO  ) CSSD,NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE  "

            sSQL = sSQL & "  FROM Phamedstock,PSTPARAM, meddesc, medcategory   , tax,PHAMEDDETL,OUTLET "
            sSQL = sSQL & " WHERE     Phamedstock.It_Code = '" & Replace(ItemCode, "'", "''") & "' "
            If OutletCode.Trim.Length > 0 Then
                sSQL = sSQL & " AND Phamedstock.Ou_Code = '" & Replace(OutletCode, "'", "''") & "' "
            Else
                ' With no outlet code given, the user's assigned outlets are used. A null
                ' OUC_CMODULE counts as IT, and Session("UserCode") must be set.
                sSQL = sSQL & " AND Phamedstock.Ou_Code IN ( SELECT OU_CODE " & _
                              " FROM ASSIGN_OUTLET " & _
                              " WHERE NVL(OUC_CMODULE,'IT')='IT' AND US_CODE = '" & Replace(HttpContext.Current.Session("UserCode").ToString, "'", "''") & "' ) " & _
                              " "
            End If
            ' sFilter is appended raw between the item condition and the joins, so it must start
            ' with " AND".
            If sFilter.Trim.Length > 0 Then sSQL = sSQL & sFilter
            sSQL = sSQL & "       AND PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
            sSQL = sSQL & "       AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
            sSQL = sSQL & "       AND OUTLET.OU_CODE =PHAMEDDETL.OU_CODE "
            sSQL = sSQL & "       AND meddesc.it_code = phamedstock.it_code "
            sSQL = sSQL & "       AND medcategory.mc_code = meddesc.mc_code "
            ' PSTPARAM is outer-joined, so a stock row with no matching store row is still
            ' returned with a null PSC_DESC. The other tables are inner joins and drop rows that
            ' have no match.
            sSQL = sSQL & "       AND Phamedstock.PHC_STCODE = PSTPARAM.ST_CODE(+) "
            sSQL = sSQL & " and  phamedstock.tx_code  = tax.tx_code "

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            connection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                                                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try

    End Function

End Class
