' Records department ("D") or general ("G") approval decisions on the lines of a store
' requisition, and lists past requisition lines for one item. SaveApproveDetails runs every
' statement in one OleDb transaction: it updates each STRMEDDETL line, re-counts line states for
' the whole requisition, updates STRMEDMAST once every line is settled, and may insert an
' INTENTAUTH row; any exception rolls everything back. GetStoreRequestionByItem builds a filtered
' join across requisition header, detail, item, category and outlet tables, optionally limited to
' the most recent requisitions. Both methods read GetHospitalSettings.CentralHospital to add
' hospital-code filters. OleDb binds "?" placeholders by position, so AddWithValue calls must stay
' in the same order as the placeholders they fill.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Web
Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns True after commit and Nothing after any failure, so callers must tell the two apart.
    ''' SrcAprType picks the approval stage, SrcSlno names the requisition, and each
    ''' ApprovalRequisition item supplies one line's status, quantity and unit.
    ''' </summary>
    Public Function SaveApproveDetails(ByVal _ApprovalDto As ApprovalRequisitionDto)

        Dim myConnection As OleDbConnection
        Dim myCmd As OleDbCommand = New OleDbCommand()
        myConnection = New OleDbConnection()
        Dim _AppSettings As New AppSettings
        Dim transaction As OleDbTransaction
        Dim SrcType As String
        ' Decides whether an INTENTAUTH row is inserted once the header check is done.
        Dim IAC_Type As Boolean = False
        ' Counts lines marked "Y" in this call. It only matters when the requisition is not yet
        ' fully settled.
        Dim cntAutho As Integer = 0
        Dim dtmain As DataTable = New DataTable()
        Dim dtDetl As DataTable = New DataTable()
        Dim DocCount As Integer
        Dim ReturnVal As Integer
        Dim Authrised As Integer = 0
        Dim AllAuth As Integer = 0
        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString()
            myConnection.Open()
            myCmd.Connection = myConnection
            ' The line updates, the header update and the INTENTAUTH insert share this
            ' transaction, so they commit or roll back together.
            transaction = myConnection.BeginTransaction()
            myCmd.Transaction = transaction

            ' Only "D" and "G" build an update statement in the loop below.
            SrcType = _ApprovalDto.SrcAprType
            Dim SrcSlNo As String = _ApprovalDto.SrcSlno
            Dim SDC_MHCODE As String = _ApprovalDto.SrcMhCode
            Dim sqlStatement As String
            Dim Apr As Integer = 0
            Dim Req As Integer = 0
            Dim Yes As Integer = 0
            For Each row As ApprovalRequisitionItem In _ApprovalDto.ApprovalRequisition
                If row.SrcStatus = "P" Then
                    Apr = Apr + 1
                End If
                If row.SrcStatus = "R" Then
                    Req = Req + 1
                End If
                If row.SrcStatus = "Y" Then
                    Yes = Yes + 1
                End If

                ' One command object is reused for every statement, so its parameters are cleared
                ' before each one is built.
                myCmd.Parameters.Clear()
                If SrcType = "D" Then

                    ' Placeholder order is status, quantity, UOM type, UOM quantity, optional
                    ' approver, serial, item, optional hospital code. The parameters are added in
                    ' exactly that order.
                    sqlStatement = "update strmeddetl set SRD_DEPAUTH=?,SRN_QTY=?, "
                    myCmd.Parameters.AddWithValue("SRD_DEPAUTH", "" & row.SrcStatus)
                    myCmd.Parameters.AddWithValue("SRN_QTY", "" & row.SrnQty)
                    sqlStatement = sqlStatement & " SRC_UOMTYPE=?, SRN_UOMQTY=? "
                    myCmd.Parameters.AddWithValue("SRC_UOMTYPE", "" & row.SRC_UOMTYPE)
                    myCmd.Parameters.AddWithValue("SRN_UOMQTY", "" & row.SRN_UOMQTY)
                    ' Only an approval stamps the database SYSDATE and the session user code. "P"
                    ' and "R" leave the approval date and user columns as they were.
                    If row.SrcStatus = "Y" Then
                        sqlStatement = sqlStatement + " ,SRD_DEPAPPRDATE=SYSDATE,SRC_DEPAPPUSCODE=? "
                        myCmd.Parameters.AddWithValue("SRC_DEPAPPUSCODE", "" & HttpContext.Current.Session("UserCode"))
                        cntAutho = cntAutho + 1
                    End If

                    sqlStatement = sqlStatement & " where SRC_SLNO=? and IT_CODE=?  "
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    myCmd.Parameters.AddWithValue("IT_CODE", "" & row.SrcItemCode)
                    ' In central-hospital mode the same serial can exist for several hospitals, so
                    ' the hospital code narrows the update to one of them.
                    If GetHospitalSettings.CentralHospital Then
                        sqlStatement = sqlStatement & " AND SDC_MHCODE= ? "
                        myCmd.Parameters.AddWithValue("SDC_MHCODE", "" & SDC_MHCODE)
                    End If

                End If


                ' Same shape as the department branch, but it writes the general-stage columns
                ' SRD_GENAUTH, SRD_GENAPPRDATE and SRC_GENAPPUSCODE.
                If SrcType = "G" Then
                    sqlStatement = "update strmeddetl set SRD_GENAUTH=?,SRN_QTY=?,  "
                    myCmd.Parameters.AddWithValue("SRD_GENAUTH", "" & row.SrcStatus)
                    myCmd.Parameters.AddWithValue("SRN_QTY", "" & row.SrnQty)
                    sqlStatement = sqlStatement & " SRC_UOMTYPE=?, SRN_UOMQTY=? "
                    myCmd.Parameters.AddWithValue("SRC_UOMTYPE", "" & row.SRC_UOMTYPE)
                    myCmd.Parameters.AddWithValue("SRN_UOMQTY", "" & row.SRN_UOMQTY)
                    If row.SrcStatus = "Y" Then
                        sqlStatement = sqlStatement + " ,SRD_GENAPPRDATE=SYSDATE,SRC_GENAPPUSCODE=? "
                        myCmd.Parameters.AddWithValue("SRC_GENAPPUSCODE", "" & HttpContext.Current.Session("UserCode"))
                        cntAutho = cntAutho + 1
                    End If

                    sqlStatement = sqlStatement & " where SRC_SLNO=? and IT_CODE=? "
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    myCmd.Parameters.AddWithValue("IT_CODE", "" & row.SrcItemCode)

                    If GetHospitalSettings.CentralHospital Then
                        sqlStatement = sqlStatement & " AND SDC_MHCODE= ? "
                        myCmd.Parameters.AddWithValue("SDC_MHCODE", "" & SDC_MHCODE)
                    End If

                End If

                myCmd.CommandText = sqlStatement

                ' If no row matches, the exception rolls back every line already updated. So each
                ' item code sent must exist on the requisition.
                ReturnVal = myCmd.ExecuteNonQuery()
                If ReturnVal = 0 Then
                    Throw New Exception("STRMEDDETL NOT UPDATED : " & SrcSlNo)
                End If

            Next

            myCmd.Parameters.Clear()
            ' Counts every non-cancelled line of the requisition, not only the lines sent in this
            ' call. NVL maps an unset status to 'N', so such a line adds to COUNT but to none of
            ' the status sums.
            sqlStatement = " SELECT COUNT(*) COUNT,"
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'Y',1,0)) D_APPR, "
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'R',1,0)) D_REJE, "
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_DEPAUTH,'N'),'P',1,0)) D_PEND,  "
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'Y',1,0)) G_APPR, "
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'R',1,0)) G_REJE, "
            sqlStatement = sqlStatement & " SUM(DECODE(NVL(SRD_GENAUTH,'N'),'P',1,0)) G_PEND  "
            sqlStatement = sqlStatement & " FROM STRMEDDETL "
            sqlStatement = sqlStatement & " WHERE NVL(SRC_CANCEL,'N')='N'   "
            If GetHospitalSettings.CentralHospital Then
                sqlStatement = sqlStatement & " And SDC_MHCODE = ?"
                myCmd.Parameters.AddWithValue("SDC_MHCODE", "" & SDC_MHCODE)
            End If
            sqlStatement = sqlStatement & " AND SRC_SLNO=?  "
            myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)

            myCmd.CommandText = sqlStatement
            ' The read runs inside the open transaction, so it sees the line updates made above.
            Using drmain As OleDbDataReader = myCmd.ExecuteReader
                dtDetl.Load(drmain)
            End Using

            If dtDetl.Rows.Count > 0 Then
                ' The aggregate query returns exactly one row, so this branch is always taken
                ' after a successful read.
                DocCount = CInt(Val(dtDetl(0).Item("COUNT")))
                If SrcType = "G" Then
                    ' At the general stage, a line counts as settled if it was approved or
                    ' rejected here, or already rejected by the department. Example: 5 lines with
                    ' G_APPR 3, G_REJE 1 and D_REJE 1 give Authrised 5, which equals DocCount;
                    ' AllAuth is 2.
                    Authrised = CInt(Val(dtDetl(0).Item("G_APPR")) + Val(dtDetl(0).Item("G_REJE")) + Val(dtDetl(0).Item("D_REJE")))
                    ' AllAuth counts general rejections plus lines already rejected by the
                    ' department. The requisition is marked rejected only when that count equals
                    ' DocCount. Department-rejected lines add to both Authrised and AllAuth.
                    AllAuth = CInt(Val(dtDetl(0).Item("G_REJE")) + Val(dtDetl(0).Item("D_REJE")))
                End If
                If SrcType = "D" Then
                    ' Example: 4 lines all rejected by the department give Authrised 4 and AllAuth
                    ' 4, which both equal DocCount, so the header is marked rejected.
                    Authrised = CInt(Val(dtDetl(0).Item("D_APPR")) + Val(dtDetl(0).Item("D_REJE")))
                    AllAuth = CInt(Val(dtDetl(0).Item("D_REJE")))
                End If

                ' The header changes only when every line has a final decision. A single pending
                ' or unset line leaves it untouched.
                If DocCount = Authrised Then

                    myCmd.Parameters.Clear()
                    sqlStatement = "UPDATE STRMEDMAST    "
                    If SrcType = "D" Then
                        If AllAuth <> DocCount Then
                            sqlStatement = sqlStatement & " SET SRD_DEPAUTH='Y' "
                        Else
                            ' A requisition fully rejected at department level is also marked
                            ' rejected at the general stage, so nothing is left for that stage to
                            ' decide.
                            sqlStatement = sqlStatement & " SET SRD_DEPAUTH='R',SRD_GENAUTH='R' "
                        End If
                    End If
                    If SrcType = "G" Then
                        If AllAuth <> DocCount Then
                            sqlStatement = sqlStatement & " SET SRD_GENAUTH='Y' "
                        Else
                            sqlStatement = sqlStatement & " SET SRD_GENAUTH='R' "
                        End If
                    End If

                    ' Remarks is read with .Length directly, so it must not be Nothing. An empty
                    ' string adds no remark.
                    If _ApprovalDto.Remarks.Length > 0 Then
                        sqlStatement = sqlStatement & " , SRC_REMARKS=? "
                        myCmd.Parameters.AddWithValue("SRC_REMARKS", _ApprovalDto.Remarks.ToString())
                    End If

                    sqlStatement = sqlStatement & " WHERE SRC_SLNO=? "
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    If GetHospitalSettings.CentralHospital Then
                        ' The header table stores its hospital code in SRC_MHCODE, while the
                        ' detail table uses SDC_MHCODE.
                        sqlStatement = sqlStatement & " AND SRC_MHCODE= ? "
                        myCmd.Parameters.AddWithValue("SRC_MHCODE", "" & SDC_MHCODE)
                    End If
                    myCmd.CommandText = sqlStatement
                    Dim ReturnVal1 As Integer
                    ReturnVal1 = myCmd.ExecuteNonQuery()
                    If ReturnVal1 = 0 Then
                        Throw New Exception("STRMEDMAST NOT UPDATED : " & SrcSlNo)
                    End If

                    ' A settled requisition with at least one approved line gets an INTENTAUTH
                    ' row. A fully rejected one gets none.
                    If AllAuth <> DocCount Then
                        IAC_Type = True
                    Else
                        IAC_Type = False
                    End If

                ElseIf cntAutho > 0 Then
                    ' Even while some lines are still open, approving any line in this call still
                    ' records an INTENTAUTH entry.
                    IAC_Type = True
                End If
            End If

            If IAC_Type = True Then
                Dim AicSlNo As String
                If SrcType = "D" Then
                    myCmd.Parameters.Clear()
                    ' The next key is the highest open AIC_SLNO for this requisition plus one,
                    ' formatted with a ten-digit mask. Example: a maximum of '0000000004' gives '
                    ' 0000000005', and no rows gives ' 0000000001'. The leading sign space is
                    ' removed by the Trim before the insert.
                    sqlStatement = "SELECT to_char(to_number(nvl(max(AIC_SLNO),'0000000000'))+1,'0000000000')  keyval  from intentauth where  NVL(IAC_STATUS,'N')='N'  and src_slno=?"
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    If GetHospitalSettings.CentralHospital Then
                        sqlStatement = sqlStatement & " And IAC_MHCODE = ?"
                        myCmd.Parameters.AddWithValue("IAC_MHCODE", "" & SDC_MHCODE)
                    End If
                    myCmd.CommandText = sqlStatement
                    AicSlNo = myCmd.ExecuteScalar
                    ' An empty key stops the save, and the catch block rolls back every update.
                    If AicSlNo = "" Then
                        Throw New Exception("FAILED TO GET INTENTAUTH > D >  AIC_SLNO : " & SrcSlNo)
                    End If
                End If

                If SrcType = "G" Then
                    myCmd.Parameters.Clear()
                    ' At the general stage an open department-type INTENTAUTH row must already
                    ' exist for the requisition. Its key is only checked here and is then replaced
                    ' by the next query.
                    sqlStatement = "select MAX(AIC_SLNO) keyval  from intentauth where IAC_TYPE='D' and NVL(IAC_STATUS,'N')='N'  and src_slno=?"
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    If GetHospitalSettings.CentralHospital Then
                        sqlStatement = sqlStatement & " And IAC_MHCODE = ?"
                        myCmd.Parameters.AddWithValue("IAC_MHCODE", "" & SDC_MHCODE)
                    End If
                    myCmd.CommandText = sqlStatement
                    AicSlNo = myCmd.ExecuteScalar
                    If AicSlNo = "" Then
                        Throw New Exception("FAILED TO GET INTENTAUTH > G >AIC_SLNO : " & SrcSlNo)
                    End If

                    myCmd.Parameters.Clear()
                    ' The general stage then computes its own next key the same way as the
                    ' department path.
                    sqlStatement = "select to_char(to_number(NVL(MAX(AIC_SLNO),'0000000000'))+1,'0000000000')  keyval  from intentauth where NVL(IAC_STATUS,'N')='N'  and src_slno=?"
                    myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                    If GetHospitalSettings.CentralHospital Then
                        sqlStatement = sqlStatement & " And IAC_MHCODE = ?"
                        myCmd.Parameters.AddWithValue("IAC_MHCODE", "" & SDC_MHCODE)
                    End If
                    myCmd.CommandText = sqlStatement
                    AicSlNo = myCmd.ExecuteScalar

                End If

                myCmd.Parameters.Clear()
                ' The new row is stored open (IAC_STATUS 'N') with the stage code as IAC_TYPE.
                ' IAD_DATE and IAD_EDDATE both come from SYSDATE.
                sqlStatement = "INSERT INTO INTENTAUTH (SRC_SLNO,AIC_SLNO,IAD_DATE,IAC_TYPE,IAC_STATUS,US_CODE,IAD_EDDATE "
                If GetHospitalSettings.CentralHospital Then
                    sqlStatement = sqlStatement & ",IAC_MHCODE "
                End If
                ' The column list and the VALUES list gain the hospital code under the same
                ' CentralHospital test, which keeps their counts equal.
                sqlStatement = sqlStatement & " ) VALUES (?, ?,"
                myCmd.Parameters.AddWithValue("SRC_SLNO", "" & SrcSlNo)
                myCmd.Parameters.AddWithValue("AIC_SLNO", AicSlNo.Trim)
                sqlStatement = sqlStatement & " SYSDATE,?,'N' ,?,SYSDATE "
                myCmd.Parameters.AddWithValue("IAC_TYPE", "" & SrcType)
                myCmd.Parameters.AddWithValue("US_CODE", "" & HttpContext.Current.Session("UserCode"))
                If GetHospitalSettings.CentralHospital Then
                    sqlStatement = sqlStatement & " ,?) "
                    myCmd.Parameters.AddWithValue("IAC_MHCODE", "" & SDC_MHCODE)
                Else
                    sqlStatement = sqlStatement & " ) "
                End If

                myCmd.CommandText = sqlStatement
                myCmd.ExecuteNonQuery()

            End If

            ' The commit runs only after every statement above has succeeded.
            transaction.Commit()


            Return True
        Catch ex As Exception
            ' The log entry holds the method name, the message and the request URL. Both this and
            ' the Session reads need a live HttpContext.Current.
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back undoes the line updates, the header change and any insert made before
            ' the failure.
            If transaction IsNot Nothing Then
                If transaction IsNot Nothing Then transaction.Rollback()
            End If
            Return Nothing

        Finally
            ' Disposing the connection also closes it on both the success path and the failure
            ' path.
            myCmd.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Requests - For Receive Items
    ''' </summary>
    ''' <param name="ItCode"></param>
    ''' <param name="OuCode"></param>
    ''' <returns>object</returns>
    Public Function GetStoreRequestionByItem(ByVal ItCode As String, ByVal OuCode As String, ByVal MHCode As String, _
                                             ByVal ReqTo As String, Optional Day As Integer = 1, Optional ByVal reqStPhCode As String = "", _
                                             Optional ToMHCode As String = "")
        ' Returns a DataTable of detail lines for one item requested to store ("S") or pharmacy
        ' ("P"), oldest first. On failure it returns the exception message as a String instead.
        Dim myConnection As OleDbConnection
        Dim myCmd As OleDbCommand = New OleDbCommand()
        myConnection = New OleDbConnection()
        Dim _AppSettings As New AppSettings
        Dim transaction As OleDbTransaction
        Dim dt As DataTable = New DataTable()
        Try
            ' The setting is read once and used for both the main filter and the subquery filter.
            Dim CentralHospital As Boolean = GetHospitalSettings.CentralHospital

            myConnection.ConnectionString = _AppSettings.GetConnectionString()
            myConnection.Open()
            ' No transaction is started, and the command runs on its own.
            myCmd.Connection = myConnection

            Dim sqlstmt As String
            sqlstmt = " SELECT  STRMEDMAST.SR_NO,"
            sqlstmt = sqlstmt & "  MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS, "
            sqlstmt = sqlstmt & "  NVL(STRMEDDETL.Srn_qty,0) Srn_qty, "
            sqlstmt = sqlstmt & "  STRMEDDETL.SRN_ORDER, "
            sqlstmt = sqlstmt & "  NVL(STRMEDDETL.SRN_SUPQTY,0) SRN_SUPQTY,NVL(STRMEDDETL.SRN_CANQTY,0) SRN_CANQTY, "
            sqlstmt = sqlstmt & "  NVL(STRMEDDETL.SRN_OUTLETMAXQTY,0) SRN_OUTLETMAXQTY, "
            sqlstmt = sqlstmt & "  NVL(STRMEDDETL.SRN_QOH,0) SRN_QOH, "
            sqlstmt = sqlstmt & "  NVL(STRMEDDETL.SRN_QTY,0) SRN_QTY, "
            sqlstmt = sqlstmt & "  STRMEDDETL.SRN_REMARK, "
            sqlstmt = sqlstmt & "  OUTLET.OUC_DESC, "
            If CentralHospital Then
                ' In central mode the source and destination clinic names come from MULTIHOSPITAL.
                ' Otherwise both columns show the single HOSPITAL name.
                sqlstmt = sqlstmt & "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= STRMEDMAST.SRC_DESTMHCODE ) ToClinic, "
                sqlstmt = sqlstmt & "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= STRMEDMAST.SRC_MHCODE     ) FromClinic, "
            Else
                sqlstmt = sqlstmt & " (SELECT HOC_NAME FROM HOSPITAL) ToClinic, "
                sqlstmt = sqlstmt & " (SELECT HOC_NAME FROM HOSPITAL) FromClinic, "
            End If
            ' Any SRC_REQTO code other than 'S' or 'P' yields NULL for both the label and the
            ' Store column.
            sqlstmt = sqlstmt & "  DECODE(STRMEDMAST.SRC_REQTO,'S','Store','P','Pharmacy') SRC_REQTO, "
            sqlstmt = sqlstmt & "  DECODE(STRMEDMAST.SRC_REQTO,'S', "
            sqlstmt = sqlstmt & "  (SELECT STORE.STC_DESC FROM STORE WHERE STORE.ST_CODE= STRMEDMAST.ST_CODE), "
            sqlstmt = sqlstmt & "  'P', "
            sqlstmt = sqlstmt & "  (SELECT PHARMACY.PHC_NAME FROM PHARMACY WHERE PHARMACY.PH_CODE=STRMEDMAST.SRC_PHACODE) "
            sqlstmt = sqlstmt & "  ) Store, "
            sqlstmt = sqlstmt & "  STRMEDMAST.SRD_DATE,MCC_DESC,MCC_ALIAS,   "
            ' Status codes become words, and a NULL status becomes 'N', which maps to 'No'.
            sqlstmt = sqlstmt & "  DECODE(NVL(STRMEDDETL.SRD_DEPAUTH,'N'),'Y','Yes','R','Reject','P','Pending','No') SRD_DEPAUTH, "
            sqlstmt = sqlstmt & "  DECODE(NVL(STRMEDDETL.SRD_GENAUTH,'N'),'Y','Yes','R','Reject','P','Pending','No') SRD_GENAUTH  "
            ' These are comma joins with inner conditions below, so a line whose item, category or
            ' outlet has no match is left out.
            sqlstmt = sqlstmt & " FROM STRMEDMAST,STRMEDDETL,MEDDESC,OUTLET,MEDCATEGORY "
            sqlstmt = sqlstmt & "   WHERE STRMEDMAST.SRC_SLNO         =STRMEDDETL.SRC_SLNO "
            sqlstmt = sqlstmt & "   AND NVL(STRMEDMAST.SRC_CANCEL,'N')='N' "
            sqlstmt = sqlstmt & "   AND STRMEDDETL.IT_CODE=MEDDESC.IT_CODE "
            sqlstmt = sqlstmt & "   AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sqlstmt = sqlstmt & "   AND STRMEDMAST.OU_CODE=OUTLET.OU_CODE "
            sqlstmt = sqlstmt & "   AND STRMEDDETL.IT_CODE=?"
            myCmd.Parameters.AddWithValue("IT_CODE", "" & ItCode)
            sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_REQTO=?"
            myCmd.Parameters.AddWithValue("SRC_REQTO", "" & ReqTo)
            ' OuCode must not be Nothing because .Length is read, and an empty string skips the
            ' outlet filter.
            If OuCode.Length > 0 Then
                sqlstmt = sqlstmt & "   AND STRMEDMAST.OU_CODE=?"
                myCmd.Parameters.AddWithValue("OU_CODE", OuCode)
            End If
            If CentralHospital Then
                sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_MHCODE=?"
                myCmd.Parameters.AddWithValue("SRC_MHCODE", "" & MHCode)
                ' The destination-hospital filter applies only in central mode and only when
                ' ToMHCode is not blank.
                If ToMHCode.Trim.Length > 0 Then
                    sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_DESTMHCODE=?"
                    myCmd.Parameters.AddWithValue("SRC_DESTMHCODE", ToMHCode)
                End If
            End If
            If reqStPhCode.Length > 0 Then

                ' reqStPhCode is matched against the store code or the pharmacy code depending on
                ' ReqTo. For any other ReqTo it is ignored.
                If ReqTo = "S" Then
                    sqlstmt = sqlstmt & "   AND STRMEDMAST.ST_CODE=?"
                    myCmd.Parameters.AddWithValue("ST_CODE", reqStPhCode)
                End If
                If ReqTo = "P" Then
                    sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_PHACODE=?"
                    myCmd.Parameters.AddWithValue("SRC_PHACODE", reqStPhCode)
                End If
            End If

            ' With Day above zero, only lines from the Day most recent matching requisitions are
            ' returned. The subquery repeats every outer filter with its own parameters, because
            ' each "?" needs a value at its own position.
            If Day > 0 Then
                sqlstmt = sqlstmt & " AND STRMEDMAST.SRC_SLNO IN     ( "
                sqlstmt = sqlstmt & " SELECT SRC_SLNO FROM ("
                sqlstmt = sqlstmt & "    SELECT STRMEDMAST.SRC_SLNO from STRMEDMAST,STRMEDDETL "
                sqlstmt = sqlstmt & "    WHERE STRMEDMAST.SRC_SLNO=STRMEDDETL.SRC_SLNO         "
                sqlstmt = sqlstmt & "      AND NVL(STRMEDMAST.SRC_CANCEL,'N')='N'              "
                sqlstmt = sqlstmt & "      AND STRMEDDETL.IT_CODE   =?          "
                myCmd.Parameters.AddWithValue("IT_CODE", "" & ItCode)
                sqlstmt = sqlstmt & "      AND STRMEDMAST.SRC_REQTO =?           "
                myCmd.Parameters.AddWithValue("SRC_REQTO", "" & ReqTo)
                If OuCode.Length > 0 Then
                    sqlstmt = sqlstmt & "   AND STRMEDMAST.OU_CODE=?"
                    myCmd.Parameters.AddWithValue("OU_CODE", OuCode)
                End If
                If CentralHospital Then
                    sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_MHCODE=?"
                    myCmd.Parameters.AddWithValue("SRC_MHCODE", "" & MHCode)
                    If ToMHCode.Trim.Length > 0 Then
                        sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_DESTMHCODE=?"
                        myCmd.Parameters.AddWithValue("SRC_DESTMHCODE", ToMHCode)
                    End If
                End If
                If reqStPhCode.Length > 0 Then

                    If ReqTo = "S" Then
                        sqlstmt = sqlstmt & "   AND STRMEDMAST.ST_CODE=?"
                        myCmd.Parameters.AddWithValue("ST_CODE", reqStPhCode)
                    End If
                    If ReqTo = "P" Then
                        sqlstmt = sqlstmt & "   AND STRMEDMAST.SRC_PHACODE=?"
                        myCmd.Parameters.AddWithValue("SRC_PHACODE", reqStPhCode)
                    End If
                End If
                sqlstmt = sqlstmt & "    ORDER BY STRMEDMAST.SRD_DATE DESC                     "
                ' ROWNUM is applied outside the sorted inner query so it keeps the newest rows. It
                ' counts one row per matching detail line. Example: with Day 1, the default, only
                ' the latest serial stays.
                sqlstmt = sqlstmt & " ) WHERE  ROWNUM <= " & Day & " ) "
            End If
            ' The final result is ordered by requisition date, oldest first.
            sqlstmt = sqlstmt & "   ORDER BY STRMEDMAST.SRD_DATE ASC "
            myCmd.CommandText = sqlstmt

            Using dr As OleDbDataReader = myCmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            ' Callers get a String here rather than a DataTable, so they must check the type of
            ' the result.
            Return ex.Message
        Finally
            ' Disposing the connection closes it whether the query succeeded or not.
            myCmd.Dispose()
            myConnection.Dispose()
        End Try
    End Function

End Class
