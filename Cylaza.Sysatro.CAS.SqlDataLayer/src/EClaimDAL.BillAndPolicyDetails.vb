' Reads and updates insurance e-claim data for hospital bills over OleDb. The update methods write
' hold remarks or an e-claim unique number, and the read methods return bill headers, policy
' details, ICD exclusion counts and claim flags. Each method opens its own connection from
' AppSettings and binds positional "?" parameters, so the order of the AddWithValue calls must
' match the order of the placeholders in the final SQL text. When GetMultihosp returns "Y", a
' hospital-code clause is appended and the session's HoCode is bound as its parameter. Failures
' are logged through SaveTextToFile, and the method then returns False or Nothing instead of
' throwing.
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.Web.UI

Partial Public Class EClaimDAL
    Inherits Page
    'For insurance change
    Function updateremarks(ByVal sModule As String, ByVal sSlno As String, ByVal sRemarks As String) As Boolean
        ' Writes the hold remark to the bill master table chosen by sModule (IPC, OPC, BIL, PBL or
        ' OPR) inside a transaction, and returns True after the commit. Any other module code
        ' leaves no statement text, so execution fails, the transaction is rolled back and the
        ' method returns False.
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleTransaction As OleDbTransaction
        Dim _OleCon As New OleDbConnection
        _OleCmd = New OleDbCommand
        Dim sMultiHosp As String
        Dim strUpdate As String = ""
        sMultiHosp = GetMultihosp()
        ' Opening the connection and starting the transaction both happen before the Try, so a
        ' failure here reaches the caller as an exception rather than as a False result.
        _OleCon.ConnectionString = _AppSettings.GetConnectionString()
        _OleCon.Open()
        _OleCmd.Connection = _OleCon
        _OleTransaction = _OleCon.BeginTransaction()
        _OleCmd.Transaction = _OleTransaction
        Try
            If sModule = "IPC" Then
                strUpdate = "Update Disbillmast" & _
                           " Set DMC_HOLDREMARKS = ? Where Dmc_Slno = ?"
            ElseIf sModule = "OPC" Then
                strUpdate = "Update Opbillmast" & _
                           " Set OPC_HOLDREMARKS = ? Where Opc_Slno = ? "
            ElseIf sModule = "BIL" Then
                strUpdate = "Update Billmast" & _
                             " Set BMC_HOLDREMARKS = ? Where Bmc_Slno = ? "
            ElseIf sModule = "PBL" Then
                strUpdate = "Update Pbillmast" & _
                             " Set BMC_HOLDREMARKS = ? Where Bmc_Slno = ? "
            ElseIf sModule = "OPR" Then
                strUpdate = "Update Receiptmast" & _
                           " Set RPC_HOLDREMARKS = ? Where Rpc_Slno = ? "
            End If
            ' The remark is bound before the serial number to match the order of the SET ? and
            ' WHERE ? placeholders; a Nothing argument is passed as an empty string.
            _OleCmd.Parameters.AddWithValue("?", If(sRemarks, ""))
            _OleCmd.Parameters.AddWithValue("?", If(sSlno, ""))
            If sMultiHosp = "Y" Then
                ' The hospital clause is appended after the serial-number condition, so its
                ' parameter must be added last.
                strUpdate = strUpdate & " and mh_code=?"
                ' A missing HoCode session entry throws here, inside the Try, which rolls the
                ' update back and returns False.
                _OleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            _OleCmd.CommandText = strUpdate
            _OleCmd.ExecuteNonQuery()
            strUpdate = ""
            _OleTransaction.Commit()
            _OleCon.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _OleTransaction.Rollback()
            Return False
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores the e-claim unique number on a submission row and writes a USERLOG audit row in the
    ''' same transaction, so a failure in either statement rolls back both. Returns True only when
    ''' both statements run and the commit succeeds.
    ''' </summary>
    Function UpdateuniqueId(ByVal sUniqId As String, ByVal sSubno As String, ByVal sPrevValues As String, ByVal usid As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleTransaction As OleDbTransaction
        Dim _OleCon As New OleDbConnection
        _OleCmd = New OleDbCommand
        Dim _DbFunc As New ClassDbFunctions
        Dim strUpdate As String = ""
        Dim sDesc As String = ""
        Dim remarks As String
        Dim sMultiHosp As String = ""
        Dim sFilter As String = ""
        ' Opening and starting the transaction are outside the Try, so connection errors reach the
        ' caller as exceptions.
        _OleCon.ConnectionString = _AppSettings.GetConnectionString()
        _OleCon.Open()
        _OleCmd.Connection = _OleCon
        _OleTransaction = _OleCon.BeginTransaction()
        _OleCmd.Transaction = _OleTransaction
        Try
            'MHCODE added for multihospital
            sMultiHosp = GetMultihosp()
            If sMultiHosp = "Y" Then
                sFilter = " And Ins_eclaimsub.MH_CODE=?"
            Else
                sFilter = ""
            End If
            ' With multi-hospital on, the statement becomes "... where INN_SUBNO=? And
            ' Ins_eclaimsub.MH_CODE=?", and HoCode is bound third to match.
            strUpdate = "Update Ins_eclaimsub set INS_ECLAIMUNIQUENO=? where INN_SUBNO=?" & sFilter & ""
            _OleCmd.Parameters.AddWithValue("?", If(sUniqId, ""))
            _OleCmd.Parameters.AddWithValue("?", If(sSubno, ""))
            If sMultiHosp = "Y" Then
                _OleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            _OleCmd.CommandText = strUpdate
            _OleCmd.ExecuteNonQuery()
            strUpdate = ""
            ' The insert below reuses this command, so the three update parameters must be cleared
            ' first or they would fill the insert's placeholders.
            _OleCmd.Parameters.Clear()
            ''For audit log 
            If sPrevValues <> "" Then
                sDesc = "[Description : " & sUniqId & "]" & vbNewLine
                remarks = "Edit"
                ' For example, previous "A1" and new "B2" give "[Description : B2]" followed by
                ' "Description: A1 Changed to B2". When the values are equal, only the first line
                ' is written.
                If sPrevValues <> sUniqId Then
                    sDesc = sDesc & "Description: " & sPrevValues & " Changed to " & sUniqId & vbNewLine
                End If
            Else
                sDesc = "New Unique No. Added.[Description : " & sUniqId & "]"
                remarks = "Add"
            End If
            strUpdate = "Insert into USERLOG (MODULE,CLOGNAME,DDATE,SSERIALNO,ACTIVITY,NARRATION,US_CODE) Values "
            ' The module and log name are literals and the date comes from the database's sysdate.
            ' The four placeholders are bound below in column order: serial, activity, narration,
            ' user.
            strUpdate = strUpdate & "('WM', 'Eclaim Submission',sysdate ,?,?,?,?)"
            _OleCmd.Parameters.AddWithValue("?", If(sSubno, ""))
            _OleCmd.Parameters.AddWithValue("?", remarks)
            ' The narration is cut to its first 500 characters.
            _OleCmd.Parameters.AddWithValue("?", Left(sDesc, 500))
            _OleCmd.Parameters.AddWithValue("?", If(usid, ""))
            _OleCmd.CommandText = strUpdate
            _OleCmd.ExecuteNonQuery()
            strUpdate = ""
            _OleTransaction.Commit()
            _OleCon.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _OleTransaction.Rollback()
            Return False
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one bill's header for the module code: BillNo, BillDate, Pt_No, Ptc_Name, Advance,
    ''' PTC_SEX, Age, PTC_EMAIL, PTC_MOBILE, DOC_NAME, SPC_DESC and schemecode, plus DO_CODE for
    ''' OPR. Returns an empty table when no row matches, and Nothing on any failure, including an
    ''' unknown module code, which leaves the SQL empty.
    ''' </summary>
    Function GetBillDetails(ByVal strModule As String, ByVal strSlno As String, Optional ByVal hosMulti As String = "", Optional ByVal MHcode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleCon As New OleDbConnection
        Dim dtSlipDetails As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""
        Dim pFilter As String
        Dim iFilter As String
        Dim oFilter As String
        Dim pbFilter As String
        Dim bFilter As String
        _OleCmd = New OleDbCommand
        Try
            _OleCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleCon.Open()
            _OleCmd.Connection = _OleCon
            ' Both optional arguments are overwritten here, so values passed by the caller are
            ' ignored.
            hosMulti = GetMultihosp()
            ' HoCode is read even when multi-hospital is off, so a missing session entry sends
            ' every call down the Catch path and returns Nothing.
            MHcode = HttpContext.Current.Session("HoCode").ToString().Trim()
            ' All five filters hold the same clause. Which one is used depends only on the module
            ' branch.
            If hosMulti = "Y" Then
                iFilter = " And A.MH_Code=? "
                bFilter = " And A.MH_Code=? "
                oFilter = " And A.MH_Code=? "
                pFilter = " And A.MH_Code=? "
                pbFilter = " And A.MH_Code=? "
            Else
                iFilter = ""
                bFilter = ""
                oFilter = ""
                pFilter = ""
                pbFilter = ""
            End If
            ''Changed for OPC for Requirement 2018-02-098-MediClaim Insurance Bill No Empty on Eclaim Submission Screen
            If strModule = "OPC" Then

                ' The Age expression joins only the non-zero, non-null parts. For example, year
                ' 35, month 0 and day null give "35 Years ".
                strSql = " SELECT A.Op_No BillNo, A.Opd_Date BillDate, A.Pt_No,DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, "
                strSql = strSql & " INITCAP (B.Ptc_Ptname) Ptc_Name, Initcap(D.SPC_DESC) SPC_DESC, "
                strSql = strSql & " NVL (A.Opn_Advance, 0) Advance,DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ') "
                strSql = strSql & " || DECODE (B.PTN_MONTHAGE,   0, '',  NULL, '',  B.PTN_MONTHAGE || ' Months ') "
                strSql = strSql & " || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') "
                strSql = strSql & "  Age,B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME,A.SC_Code schemecode "
                strSql = strSql & "  FROM Opbillmast A, Patient B,Doctor C,Speciality D  "
                ' Outer joins on doctor and speciality keep the bill row when it has no doctor, or
                ' the doctor has no speciality; those columns then come back null.
                strSql = strSql & " WHERE A.Pt_No = B.Pt_No  AND A.DO_CODE=C.DO_CODE(+) " & _
                        " AND C.SP_CODE=D.SP_CODE(+)  AND Opc_Slno = ? " & pFilter & ""
            ElseIf strModule = "IPC" Then
                'Age column added for bill upload
                strSql = "Select A.Dm_No BillNo,A.Dmd_Date BillDate,Decode(B.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, Initcap(D.SPC_DESC) SPC_DESC, A.Pt_No,Initcap(B.Ptc_Ptname) Ptc_Name,Nvl(A.Dmn_Advance,0) Advance, B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME, " & _
                    " DECODE (B.PTN_YEARAGE, 0, '', null, '', B.PTN_YEARAGE || ' Years ')" & _
                    "|| DECODE (B.PTN_MONTHAGE, 0, '',null, '', B.PTN_MONTHAGE || ' Months ')" & _
                    "|| DECODE (B.PTN_DAYAGE, 0, '',null, '', B.PTN_DAYAGE || ' Days ') Age,E.SC_Code schemecode From Disbillmast A,Patient B,Doctor C,Speciality D,IPadmiss E Where A.Pt_No = B.Pt_No " & _
                    "AND A.IP_NO=E.IP_NO" & _
                    " AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) And A.Dmc_Slno = ?" & iFilter
            ElseIf strModule = "OPR" Then
                ' Receipts join their detail rows, so DISTINCT collapses duplicates. The outer
                ' select then looks up the speciality from whichever doctor code the inner query
                ' chose.
                strSql = " Select F.*,Initcap(H.SPC_DESC) SPC_DESC From( "
                strSql = strSql & " Select DISTINCT A.Rp_No BillNo,A.Rpd_Date BillDate,  A.Pt_No,Initcap(Ptc_Name) Ptc_Name,0 Advance ,   "
                strSql = strSql & " DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')   "
                strSql = strSql & " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ')   "
                strSql = strSql & " || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age, B.PTC_EMAIL ,B.PTC_MOBILE, "
                ' When RPC_ENT is 'B', the doctor comes from the receipt header; otherwise it
                ' comes from the detail row. Detail rows with different doctors can therefore
                ' still yield several rows.
                strSql = strSql & " DECODE(A.RPC_ENT,'B',INITCAP(C.DOC_NAME),INITCAP(E.DOC_NAME))  DOC_NAME,DECODE(A.RPC_ENT,'B',A.DO_CODE,D.DO_CODE)  DO_CODE,A.SC_Code schemecode "
                ' Here the hospital filter comes before "A.Rpc_Slno = ?" in the text, which is why
                ' the OPR branch below binds MHcode before the serial number.
                strSql = strSql & " From Receiptmast A,Patient B,Doctor C ,Receiptdetl D,Doctor E Where A.Pt_No = B.Pt_NO AND A.DO_CODE=C.DO_CODE(+) " & oFilter & ""
                strSql = strSql & " AND A.RPC_SLNO=D.RPC_SLNO AND D.DO_CODE=E.DO_CODE(+) AND A.Rpc_Slno = ?  ) F,Doctor G,Speciality H "
                strSql = strSql & " Where F.DO_CODE=G.DO_CODE(+) AND G.SP_CODE=H.SP_CODE(+) "
            ElseIf strModule = "BIL" Then
                'Query for advance amount
                strSql = " Select A.Bm_No BillNo,A.Bmd_Date BillDate,A.Pt_No,Initcap(Ptc_Name) Ptc_Name,Nvl(A.Bmn_Advamount,0) Advance, "
                strSql = strSql & "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')  "
                strSql = strSql & " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ') || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age, "
                strSql = strSql & " B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME, Initcap(D.SPC_DESC) SPC_DESC,A.SC_Code schemecode From Billmast A,Patient B, "
                strSql = strSql & "Doctor C,Speciality D Where A.PT_NO=B.PT_NO AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) AND A.Bmc_Slno = ?" & bFilter & ""
            ElseIf strModule = "PBL" Then
                'Query for advance amount
                strSql = " Select A.Bm_No BillNo,A.Bmd_Date BillDate,A.Pt_No,Initcap(A.Hoc_Ptname) Ptc_Name,Nvl(A.Bmn_Advamount,0) Advance, "
                ' Unlike the other branches, PBL outer-joins Patient and takes the name from the
                ' bill's own Hoc_Ptname. A bill with no patient record still returns a row, with
                ' null patient columns.
                strSql = strSql & "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX,  DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')  "
                strSql = strSql & " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ') || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age,"
                strSql = strSql & " B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME,Initcap(D.SPC_DESC) SPC_DESC,A.SC_Code schemecode From Pbillmast A,Patient B,  "
                strSql = strSql & " Doctor C,Speciality D Where A.PT_NO=B.PT_NO(+) AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) AND A.Bmc_Slno = ?" & pbFilter & ""
            End If
            ' Every branch except OPR puts the serial placeholder before the hospital placeholder,
            ' so the binding order is reversed only for OPR.
            If strModule = "OPR" Then
                If hosMulti = "Y" Then
                    _OleCmd.Parameters.AddWithValue("?", MHcode)
                End If
                _OleCmd.Parameters.AddWithValue("?", If(strSlno, ""))
            Else
                _OleCmd.Parameters.AddWithValue("?", If(strSlno, ""))
                If hosMulti = "Y" Then
                    _OleCmd.Parameters.AddWithValue("?", MHcode)
                End If
            End If
            _OleCmd.CommandText = strSql
            ' The reader is loaded fully into the table and disposed before the connection is
            ' closed.
            Using oRdr As OleDbDataReader = _OleCmd.ExecuteReader()
                _dt.Load(oRdr)
            End Using
            _OleCon.Close()
            dtSlipDetails = _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtSlipDetails = Nothing
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
        Return dtSlipDetails
    End Function

    ''' <summary>
    ''' Returns the policy number, member id, insurance name and policy name for one patient
    ''' insurance serial. Receiver, TPA and payer columns are added according to tpain, and the
    ''' method returns Nothing on failure.
    ''' </summary>
    Function GetPolicyDetails(ByVal InsSlno As String, Optional ByVal tpain As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleCon As New OleDbConnection
        Dim dtSlipDetails As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""
        Dim sMultiHosp As String
        Dim mlti As String = ""
        _OleCmd = New OleDbCommand
        ' A missing "Multi" app setting counts as "N". The hospital filter is applied only when
        ' both this setting and GetMultihosp give "Y".
        sMultiHosp = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMultiHosp) Then
            sMultiHosp = "N"
        End If
        mlti = GetMultihosp()
        Try
            _OleCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleCon.Open()
            _OleCmd.Connection = _OleCon
            strSql = " Select A.Ins_Policyno,A.Inc_Memberid,Initcap(B.INC_DESC) INC_DESC, INITCAP (C.POC_NAME) POC_NAME,"

            If tpain = "I" Then
                strSql = strSql & "decode(B.INC_RECEIVERID ,null,B.INC_PAYERID,B.INC_RECEIVERID)  Receiverid,''TPA_NAME,B.INC_PAYERID "
            ElseIf tpain = "IP" Then
                strSql = strSql & "decode(B.INC_RECEIVERID ,null,B.INC_PAYERID,B.INC_RECEIVERID)  Receiverid,''TPA_NAME,C.POC_PAYERID "
            ElseIf tpain = "TP" Then
                ' TP and T take the receiver id and name from the TPA master. TP reads the payer
                ' from the policy master, and T reads it from the insurance master.
                strSql = strSql & "TPAMASTER.TPC_RECEIVERID Receiverid,Initcap(TPAMASTER.TPA_NAME) TPA_NAME,C.POC_PAYERID"
            ElseIf tpain = "T" Then
                strSql = strSql & "TPAMASTER.TPC_RECEIVERID Receiverid,Initcap(TPAMASTER.TPA_NAME) TPA_NAME,B.INC_PAYERID"
            Else
                ' With no recognised tpain, the select list ends with "POC_NAME,", so the trailing
                ' comma is removed to keep the SQL valid.
                strSql = strSql.TrimEnd(","c)
            End If

            strSql = strSql & " From Patinsurance A,Insurancemaster B,Policymaster C "
            'TP_CODE condition for Multiclaim
            If tpain = "T" Or tpain = "TP" Then
                strSql = strSql & ",TPAMASTER "
            End If
            strSql = strSql & " Where A.IN_CODE=B.IN_CODE AND A.PO_CODE=C.PO_CODE AND A.Ins_Slno =? "
            ' The serial is bound first because its placeholder precedes the optional C.MH_Code
            ' placeholder added below.
            _OleCmd.Parameters.AddWithValue("?", If(InsSlno, ""))
            'TP_CODE condition for Multiclaim
            If tpain = "T" Or tpain = "TP" Then
                ' The TPA master is listed in FROM only for T and TP, and this condition joins it
                ' through the patient insurance TP_CODE.
                strSql = strSql & "AND A.TP_CODE=TPAMASTER.TP_CODE "
            End If
            If sMultiHosp = "Y" And mlti = "Y" Then
                strSql = strSql & "AND C.MH_Code=? "
                _OleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                If tpain = "I" Or tpain = "IP" Then
                    strSql = strSql & "AND A.IN_CODE=C.IN_CODE "
                ElseIf tpain = "T" Or tpain = "TP" Then
                    ' In the multi-hospital case, TPA options link the policy to the patient
                    ' insurance by TP_CODE instead of IN_CODE. Any other tpain adds neither link
                    ' beyond PO_CODE.
                    strSql = strSql & "AND A.TP_CODE=C.TP_CODE  "
                End If
            Else
                ' Without the multi-hospital filter, the policy is always linked by IN_CODE,
                ' whatever the value of tpain.
                strSql = strSql & "AND A.IN_CODE=C.IN_CODE "
            End If
            _OleCmd.CommandText = strSql
            Using oRdr As OleDbDataReader = _OleCmd.ExecuteReader()
                _dt.Load(oRdr)
            End Using
            _OleCon.Close()
            dtSlipDetails = _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtSlipDetails = Nothing
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
        Return dtSlipDetails
    End Function
    'For ICD exclusion
    Function ExcludeIcd(ByVal icdCode As String, ByVal sccode As String) As DataSet
        ' Counts the exclusion rows for one scheme and ICD code, and returns them as a DataSet
        ' with one table holding a single row and a "count" column. A value above zero means the
        ' pair is listed as excluded. Returns Nothing on failure.
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleCon As New OleDbConnection
        Dim dtSlipDetails As DataSet
        Dim _dtBilldiags As New DataTable
        Dim _dt As New DataSet
        Dim strSql As String = ""
        _OleCmd = New OleDbCommand
        Try
            _OleCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleCon.Open()
            _OleCmd.Connection = _OleCon
            strSql = "select count(*) as count from schemeicdexclusion where sc_code=? and ic_code=?"
            ' The scheme is bound before the ICD code to match "sc_code=? and ic_code=?".
            _OleCmd.Parameters.AddWithValue("?", If(sccode, ""))
            _OleCmd.Parameters.AddWithValue("?", If(icdCode, ""))
            _OleCmd.CommandText = strSql
            Using oRdr As OleDbDataReader = _OleCmd.ExecuteReader()
                _dtBilldiags.Load(oRdr)
                _dt.Tables.Add(_dtBilldiags)
            End Using
            _OleCon.Close()
            dtSlipDetails = _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtSlipDetails = Nothing
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
        Return dtSlipDetails
    End Function
    'For outpatient icon in claim status
    Function GetClaimOPC(ByVal strSlno As String) As DataTable
        ' Reads the insurance-claim flag and approval code for one outpatient bill serial. No
        ' hospital filter is applied. Returns an empty table when there is no match and Nothing on
        ' failure.
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleCon As New OleDbConnection
        Dim dtSlipDetails As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""
        _OleCmd = New OleDbCommand
        Try
            _OleCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleCon.Open()
            _OleCmd.Connection = _OleCon
            strSql = "Select Opc_Insclame,Ins_Opapprovalcode From Opbillmast Where Opc_Slno = ?"
            _OleCmd.Parameters.AddWithValue("?", If(strSlno, ""))
            _OleCmd.CommandText = strSql
            Using oRdr As OleDbDataReader = _OleCmd.ExecuteReader()
                _dt.Load(oRdr)
            End Using
            _OleCon.Close()
            dtSlipDetails = _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtSlipDetails = Nothing
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
        Return dtSlipDetails
    End Function
    'For inpatient icon in claim status
    Function GetClaimIPC(ByVal strSlno As String) As DataTable
        ' Reads the insurance-claim flag and the admission number for one discharge bill serial,
        ' with no hospital filter. Returns an empty table when there is no match and Nothing on
        ' failure.
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As OleDbCommand
        Dim _OleCon As New OleDbConnection
        Dim dtSlipDetails As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""
        _OleCmd = New OleDbCommand
        Try
            _OleCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleCon.Open()
            _OleCmd.Connection = _OleCon
            strSql = "Select Dmc_Insclaim,Ip_No From Disbillmast Where Dmc_Slno = ?"
            _OleCmd.Parameters.AddWithValue("?", If(strSlno, ""))
            _OleCmd.CommandText = strSql
            Using oRdr As OleDbDataReader = _OleCmd.ExecuteReader()
                _dt.Load(oRdr)
            End Using
            _OleCon.Close()
            dtSlipDetails = _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtSlipDetails = Nothing
        Finally
            _OleCmd.Dispose()
            _OleCon.Dispose()
        End Try
        Return dtSlipDetails
    End Function
End Class
