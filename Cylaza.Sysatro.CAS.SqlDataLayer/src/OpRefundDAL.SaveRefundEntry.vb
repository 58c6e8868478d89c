' Saves or cancels an OP advance refund on one OleDb connection and transaction. Each statement
' runs through OPBillDAL.OpBillSql on the shared command, so a call either commits all its writes
' or rolls them all back.
Partial Public Class OpRefundDAL

    ''' <summary>
    ''' Saves the refund of an OP advance in one transaction: a new refund (mode "") is numbered by
    ''' Gen_advoprefund_SlNo and gen_advanceopref_no and written to REFUNDOPADVANCE against the
    ''' advance, as RefundSearch and RefundDetails read it; a refund made on refund requests
    ''' (_IsBasedonRequest, ReqSlNo a comma list) closes them. Mode "C" cancels the refund and is
    ''' logged in APPLOG. False after a logged failure.
    ''' </summary>
    Public Function SaveRefundEntry(ByVal _OPRefundDto As Cylaza.Sysatro.CAS.Core.OPRefundDto, ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto, Optional ByVal mode As String = "",
                                    Optional ByVal _IsBasedonRequest As Boolean = False, Optional ByVal ReqSlNo As String = "") As Boolean
        ' This one list both names the INSERT columns and selects the DTO values through
        ' DtoColumnValues, so names and values stay in the same order. RFC_SLNO is added
        ' separately as the first value.
        Dim aCols() As String = {"CN_CODE", "RF_NO", "RFD_DATE", "RFC_CACR", "AR_SLNO", "RFN_AMT", "RFC_FINYEAR", "RFC_CANCEL", "US_CODE", "BL_CODE", "RFC_CHEQUNO", "RFC_CHEQDATE", "RFC_BANK",
            "MH_CODE", "RFC_PRINTED", "RFC_CCAUTHCODE", "IP_NO", "BKC_CODE", "RFC_DESCRIPTION", "SW_CODE"}
        Dim config As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand()
        Dim con As New OleDb.OleDbConnection()
        Dim trans As OleDb.OleDbTransaction = Nothing
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction
            cmd.Transaction = trans
            With _OPRefundDto
                ' MH_CODE must be set before the serial and refund-number functions run, because
                ' both take it. The session fallback needs a live HttpContext.
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                ' Any mode other than "C", not only "", takes the insert path.
                If mode = "C" Then
                    OPBillDAL.OpBillSql(cmd, "UPDATE REFUNDOPADVANCE SET RFC_CANCEL = 'Y', RFD_EDDATE = SYSDATE WHERE RFC_SLNO = ?", .RFC_SLNO).ExecuteNonQuery()
                    If _ApplogDTO IsNot Nothing Then OPBillDAL.InsertOpBillApplog(cmd, _ApplogDTO)
                Else
                    ' A serial supplied by the caller is kept. The year passed in comes from the
                    ' web server clock, not the database clock.
                    If .RFC_SLNO & "" = "" Then .RFC_SLNO = OPBillDAL.OpBillSql(cmd, "Select Gen_advoprefund_SlNo(?,?) from dual", DateTime.Now.Year, .MH_CODE).ExecuteScalar() & ""
                    If .RF_NO & "" = "" Then .RF_NO = OPBillDAL.OpBillSql(cmd, "Select gen_advanceopref_no(?) from dual", .MH_CODE).ExecuteScalar() & ""
                    ' For a DateTime, Nothing means DateTime.MinValue, so an unset date is
                    ' replaced with the current time.
                    If .RFD_DATE = Nothing Then .RFD_DATE = DateTime.Now
                    If .RFC_CANCEL & "" = "" Then .RFC_CANCEL = "N"
                    ' The 20 columns plus RFC_SLNO give 21 placeholders and 21 values. RFD_EDDATE
                    ' uses the database clock.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO REFUNDOPADVANCE (RFC_SLNO, " & String.Join(", ", aCols) & ", RFD_EDDATE) VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ", SYSDATE)",
                                        New Object() {.RFC_SLNO}.Concat(OPBillDAL.DtoColumnValues(_OPRefundDto, aCols)).ToArray()).ExecuteNonQuery()
                    If _IsBasedonRequest AndAlso ReqSlNo.Trim <> "" Then
                        ' Quotes, blanks and empty items are dropped, so " '12', '15',,'20' "
                        ' becomes 12, 15 and 20, giving three placeholders.
                        Dim aRequests() As String = ReqSlNo.Replace("'", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(r) r.Trim).ToArray()
                        ' The values bind in this order: closing user, refund serial, then each
                        ' request number.
                        OPBillDAL.OpBillSql(cmd, "UPDATE REFUNDREQMAST SET RFC_CLOSE = 'Y', RFC_CLS_USCODE = ?, RFD_CLS_DATE = SYSDATE, RFC_MODULECONVSLNO = ? WHERE RRC_SLNO IN (" &
                                            String.Join(",", Enumerable.Repeat("?", aRequests.Length)) & ")", New Object() {.US_CODE, .RFC_SLNO}.Concat(aRequests).ToArray()).ExecuteNonQuery()
                    End If
                End If
            End With
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes the insert and the request closures together.
            If trans IsNot Nothing Then trans.Rollback()
            ' This log line reads HttpContext.Current.Request, so logging also assumes a web
            ' request.
            config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
