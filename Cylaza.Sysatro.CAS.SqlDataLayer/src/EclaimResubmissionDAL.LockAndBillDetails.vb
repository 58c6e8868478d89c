' Reads bill headers, lock counts, diagnosis counts and insurance details for e-claim
' resubmission, one independent query per method, keyed by the bill serial, module code and other
' serials held in an EclaimResubmissionDto. Each method opens its own connection from AppSettings,
' builds Oracle-dialect SQL text by branching on _dto.Modules, loads the reader into a DataTable,
' and returns the table or a count read from it. Outside their locals they touch only
' sClinicalUser, reloaded on each call, and the session values CentralHospital and hoCode. Any
' exception is logged through AppSettings.SaveTextToFile with the request URL and becomes Nothing
' or 0.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web


Partial Public Class EclaimResubmissionDAL

#Region "Class Fields"
#End Region

    ''' <summary>
    ''' Returns a one-row table whose LockCount column counts Transblcklog entries for this bill
    ''' under module 'WM' and a screen code of 'S' followed by the trimmed module code. If Modules
    ''' is Nothing, Trim throws inside the Try, and the method returns Nothing.
    ''' </summary>
    Public Function LockDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim lockCount As Integer
        Dim dtlockCount As DataTable
        Dim strSql As String = ""
        Dim lockdetail As String = ""
        Try
            ' sClinicalUser is not a local, so every method overwrites it from AppSettings before
            ' building its query.
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()
            ' Single quotes in the bill number and module are doubled, so A'1 becomes A''1 and
            ' stays inside its literal. The Oracle || operator joins 'S' to the trimmed module, so
            ' a Modules value of " OPC" matches a Trc_Screen of 'SOPC'.
            strSql = "Select Nvl(Count(*),0) LockCount From Transblcklog Where Trc_Pkslno = '" & Replace(_dto.sBillno, "'", "''") & "' And Trc_Screen = 'S'||'" & Replace(_dto.Modules.Trim, "'", "''") & "' And Trc_Module = 'WM'"
            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = strSql
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()

            dtlockCount = dtClaim
        Catch exp As Exception
            ' The logging call reads HttpContext.Current.Request, so this method and the others
            ' must run inside a web request. Otherwise the handler itself throws, and that
            ' exception leaves the method.
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            dtlockCount = Nothing
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        ' Nothing, not an empty table, signals failure. A successful run always yields exactly one
        ' row, because COUNT without GROUP BY returns one row even when nothing matches.
        Return dtlockCount
    End Function

    ''' <summary>
    ''' Builds a bill header query for the module and returns its rows. Every branch aliases its
    ''' columns to the shared names BillNo, BillDate, Pt_No, Ptc_Name, Advance, PTC_SEX, Age,
    ''' PTC_EMAIL, PTC_MOBILE, DOC_NAME, SPC_DESC and sc_code, so a caller can read any module's
    ''' result the same way. The claim and approval columns differ by name and appear only for OPC,
    ''' IPC and PBL; OPR adds DO_CODE.
    ''' </summary>
    Public Function BillDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim dtBilldetail As DataTable
        Dim ssql As String
        Dim billdetail As String = ""
        Dim strmulthoCode As String = ""
        Dim sCnthoc As Object
        Try
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()
            cmdClaim.Connection = conClaim
            ' Kept as an Object from the session. When the value is missing, the later comparison
            ' with "Y" does not match, so no mh_code filter is added.
            sCnthoc = HttpContext.Current.Session("CentralHospital")
            If _dto.Modules = "OPC" Then

                ' The (+) marks Oracle outer joins, so a bill whose doctor or speciality is
                ' missing still returns, with DOC_NAME or SPC_DESC null. PTC_SEX here maps only M
                ' and F; any other code yields null.
                billdetail = " SELECT A.Op_No BillNo, A.Opd_Date BillDate, A.Pt_No,DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, "
                billdetail = billdetail & " INITCAP (B.Ptc_Ptname) Ptc_Name, Initcap(D.SPC_DESC) SPC_DESC, "
                ' Age joins only the parts that are neither zero nor null. For example, year 5,
                ' month 0 and day 3 give '5 Years 3 Days ' with a trailing space. When all three
                ' parts are empty, the result is null, because Oracle treats '' as null.
                billdetail = billdetail & " NVL (A.Opn_Advance, 0) Advance,DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ') "
                billdetail = billdetail & " || DECODE (B.PTN_MONTHAGE,   0, '',  NULL, '',  B.PTN_MONTHAGE || ' Months ') "
                billdetail = billdetail & " || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') "
                billdetail = billdetail & "  Age,B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME,A.Sc_Code sc_code "
                billdetail = billdetail & ",A.Opc_Insclame,A.Ins_Opapprovalcode "
                billdetail = billdetail & "  FROM Opbillmast A, Patient B,Doctor C,Speciality D  "
                billdetail = billdetail & " WHERE A.Pt_No = B.Pt_No  AND A.DO_CODE=C.DO_CODE(+)  AND C.SP_CODE=D.SP_CODE(+)  AND Opc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "' "

            ElseIf _dto.Modules = "IPC" Then
                ' IPC reads sc_code and the approval code from IPADMISS, joined on IP_NO without
                ' (+), so a bill with no admission row returns no rows. Its sex decode also maps T
                ' and O, and turns any other code into 'Other'.
                billdetail = "Select A.Dm_No BillNo,A.Dmd_Date BillDate,Decode(B.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, " & _
                              "Initcap(D.SPC_DESC) SPC_DESC, A.Pt_No,Initcap(B.Ptc_Ptname) Ptc_Name,Nvl(A.Dmn_Advance,0) Advance, B.PTC_EMAIL ,B.PTC_MOBILE," & _
                              "INITCAP(C.DOC_NAME) DOC_NAME,E.Sc_Code sc_code, " & _
                              " DECODE (B.PTN_YEARAGE, 0, '', null, '', B.PTN_YEARAGE || ' Years ')" & _
                              "|| DECODE (B.PTN_MONTHAGE, 0, '',null, '', B.PTN_MONTHAGE || ' Months ')" & _
                              "|| DECODE (B.PTN_DAYAGE, 0, '',null, '', B.PTN_DAYAGE || ' Days ') Age " & _
                              ",A.Dmc_Insclaim,A.Ip_No,E.Ipc_Inspprovalcode From Disbillmast A,Patient B,Doctor C,Speciality D,IPADMISS E " & _
                              "Where A.Pt_No = B.Pt_No AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) " & _
                              "AND A.IP_NO=E.IP_NO " & _
                              "And A.Dmc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
            ElseIf _dto.Modules = "OPR" Then
                ' OPR wraps a DISTINCT inner query F and then looks up the speciality of the
                ' doctor F picked. When RPC_ENT is 'B', the doctor comes from the receipt header;
                ' otherwise it comes from each Receiptdetl line, so lines naming two different
                ' doctors yield two rows. Advance is the constant 0 here.
                billdetail = " Select F.*,Initcap(H.SPC_DESC) SPC_DESC From( "
                billdetail = billdetail & " Select DISTINCT A.Rp_No BillNo,A.Rpd_Date BillDate,  A.Pt_No,Initcap(Ptc_Name) Ptc_Name,0 Advance ,   "
                billdetail = billdetail & " DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')   "
                billdetail = billdetail & " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ')   "
                billdetail = billdetail & " || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age, B.PTC_EMAIL ,B.PTC_MOBILE, "
                billdetail = billdetail & " DECODE(A.RPC_ENT,'B',INITCAP(C.DOC_NAME),INITCAP(E.DOC_NAME))  DOC_NAME,DECODE(A.RPC_ENT,'B',A.DO_CODE,D.DO_CODE)  DO_CODE,A.Sc_Code sc_code "
                billdetail = billdetail & " From Receiptmast A,Patient B,Doctor C ,Receiptdetl D,Doctor E Where A.Pt_No = B.Pt_NO AND A.DO_CODE=C.DO_CODE(+) "
                billdetail = billdetail & " AND A.RPC_SLNO=D.RPC_SLNO AND D.DO_CODE=E.DO_CODE(+) AND A.Rpc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "' ) F,Doctor G,Speciality H "
                billdetail = billdetail & " Where F.DO_CODE=G.DO_CODE(+) AND G.SP_CODE=H.SP_CODE(+) "
            Else
                If _dto.Modules = "BIL" Then
                    billdetail = " Select A.Bm_No BillNo,A.Bmd_Date BillDate,A.Pt_No,Initcap(Ptc_Name) Ptc_Name,Nvl(A.Bmn_Advamount,0) Advance, "
                    billdetail = billdetail & "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX, DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')  " & _
                    " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ') || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age, " & _
                    " B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME, Initcap(D.SPC_DESC) SPC_DESC,A.Sc_Code sc_code From Billmast A,Patient B, " & _
                    "Doctor C,Speciality D Where A.PT_NO=B.PT_NO AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) AND A.Bmc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
                Else
                    If _dto.Modules = "PBL" Then
                        ' PBL takes the displayed name from the bill's own Hoc_Ptname, not from
                        ' the patient record. For a Modules value outside the five handled, no
                        ' query text is built, the command fails, and Nothing is returned.
                        billdetail = " Select A.Bm_No BillNo,A.Bmd_Date BillDate,A.Pt_No,Initcap(A.Hoc_Ptname) Ptc_Name,Nvl(A.Bmn_Advamount,0) Advance, " & _
                                "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female') PTC_SEX,  DECODE (B.PTN_YEARAGE,  0, '',  NULL, '',  B.PTN_YEARAGE || ' Years ')  " & _
                                " || DECODE (B.PTN_MONTHAGE, 0, '', NULL, '', B.PTN_MONTHAGE || ' Months ') || DECODE (B.PTN_DAYAGE,  0, '',  NULL, '',  B.PTN_DAYAGE || ' Days ') Age," & _
                                " B.PTC_EMAIL ,B.PTC_MOBILE,INITCAP(C.DOC_NAME) DOC_NAME,Initcap(D.SPC_DESC) SPC_DESC,A.Sc_Code sc_code,A.Bmc_Insclame,A.Ins_Phapprovalcode " & _
                                " From Pbillmast A,Patient B,  " & _
                                " Doctor C,Speciality D Where A.PT_NO=B.PT_NO AND A.DO_CODE=C.DO_CODE(+) AND C.SP_CODE=D.SP_CODE(+) AND A.Bmc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
                    End If
                End If
            End If
            ' The mh_code clause is appended to the end of whichever query was built, so it joins
            ' the last WHERE. For OPR, that is the outer query over F, G and H, not the inner
            ' receipt query.
            If sCnthoc = "Y" Then
                billdetail = billdetail & " and mh_code='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

            End If

            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = billdetail
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()
            dtBilldetail = dtClaim
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' An unmatched bill number gives an empty table, while Nothing marks a failure.
            dtBilldetail = Nothing
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        Return dtBilldetail
    End Function

    ''' <summary>
    ''' Counts the diagnosis codes recorded for this admission, visit or bill that appear in
    ''' schemeicdexclusion for scheme _dto.sccode. Diaslno holds the IP number for IPC and the visit
    ''' serial otherwise. The ICD version must also match, except on the Opbilldiagnosis path, which
    ''' matches on the code alone.
    ''' </summary>
    Public Function ExcludeIcd(ByVal _dto As EclaimResubmissionDto) As Integer
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim dsClaim As New DataSet
        Dim excludeicdcount As Integer
        Dim stExcludeIcd As String = ""
        Dim stCountIcd As String = ""


        Try
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()

            If _dto.Modules = "IPC" Then
                ' For IPC with Diaslno "&nbsp;" no query is built, so the empty command fails and
                ' 0 is returned.
                If _dto.Diaslno <> "&nbsp;" Then
                    stExcludeIcd += "SELECT COUNT(*) "
                    ' sClinicalUser is concatenated directly in front of the table name, with no
                    ' separator added between them.
                    stExcludeIcd += "FROM " & sClinicalUser & "Discharge_Diagnosis, "
                    stExcludeIcd += "  schemeicdexclusion,hospital "
                    stExcludeIcd += "WHERE Discharge_Diagnosis.ICD_CODE =schemeicdexclusion.ic_code "
                    stExcludeIcd += "AND Discharge_Diagnosis.ICD_VERSION=schemeicdexclusion.icc_version "
                    ' The outer join to hospital adds no filter, so diagnosis rows whose version
                    ' has no hospital entry are still counted.
                    stExcludeIcd += "AND Discharge_Diagnosis.ICD_VERSION=hospital.HOC_ICD_VERSION(+) "
                    stExcludeIcd += "AND Discharge_Diagnosis.Ipno       ='" & Replace(_dto.Diaslno, "'", "''") & "' "
                    stExcludeIcd += "AND schemeicdexclusion.SC_CODE     ='" & Replace(_dto.sccode, "'", "''") & "'"
                End If
            Else
                If _dto.Diaslno <> "&nbsp;" Then
                    stExcludeIcd += "SELECT COUNT(*) "
                    stExcludeIcd += "FROM " & sClinicalUser & "Opdiagnosis, "
                    stExcludeIcd += "  schemeicdexclusion,hospital "
                    stExcludeIcd += "WHERE Opdiagnosis.ICD_CODE =schemeicdexclusion.ic_code "
                    stExcludeIcd += "AND Opdiagnosis.ICC_VERSION=schemeicdexclusion.icc_version "
                    stExcludeIcd += "AND Opdiagnosis.ICC_VERSION=hospital.HOC_ICD_VERSION(+) "
                    stExcludeIcd += "AND Opdiagnosis.Vsc_Slno       ='" & Replace(_dto.Diaslno, "'", "''") & "' "
                    stExcludeIcd += "AND schemeicdexclusion.SC_CODE     ='" & Replace(_dto.sccode, "'", "''") & "'"
                Else
                    ' A non-IPC call with Diaslno "&nbsp;" falls back to diagnoses stored against
                    ' the bill itself. These are keyed by module code and bill serial, and their
                    ' version is not compared.
                    stExcludeIcd += "SELECT COUNT(*) "
                    stExcludeIcd += "FROM Opbilldiagnosis, "
                    stExcludeIcd += "  schemeicdexclusion "
                    stExcludeIcd += "WHERE Opbilldiagnosis.ICD_CODE =schemeicdexclusion.ic_code "
                    stExcludeIcd += "AND schemeicdexclusion.SC_CODE     ='" & Replace(_dto.sccode, "'", "''") & "' "
                    stExcludeIcd += "And Opbilldiagnosis.Modules = '" & Replace(_dto.Modules, "'", "''") & "' And Opbilldiagnosis.Moduleslno = '" & Replace(_dto.sBillno, "'", "''") & "' "
                End If
            End If
            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = stExcludeIcd
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()
            ' Val parses the leading number of the text and CInt converts it, so a cell of "4"
            ' gives 4. If the table has no rows, Rows(0) throws and the Catch returns 0. A caller
            ' therefore sees the same 0 for no match and for a failure.
            excludeicdcount = CInt(Val(dtClaim.Rows(0)(0).ToString()))
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            excludeicdcount = 0
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        Return excludeicdcount
    End Function


    ''' <summary>
    ''' Counts all diagnosis rows, excluded or not, for the same admission, visit or bill that
    ''' ExcludeIcd inspects, and uses the same Diaslno meanings per module.
    ''' </summary>
    Public Function GetIcdCount(ByVal _dto As EclaimResubmissionDto) As Integer
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim dsClaim As New DataSet
        Dim icdCount As Integer
        Dim strSqlicdCount As String = ""
        Dim icdCountText As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()
            ' Unlike ExcludeIcd, an empty Diaslno is treated like "&nbsp;". For IPC with an empty
            ' Diaslno, control reaches the Else branch and counts Opbilldiagnosis rows with
            ' Modules 'IPC'. For IPC with "&nbsp;", no query is built and 0 is returned.
            If _dto.Modules = "IPC" And _dto.Diaslno <> "" Then
                If _dto.Diaslno <> "&nbsp;" And _dto.Diaslno <> "" Then
                    strSqlicdCount += "SELECT COUNT(*) "
                    strSqlicdCount += "FROM " & sClinicalUser & "Discharge_Diagnosis,hospital "
                    strSqlicdCount += "WHERE  Discharge_Diagnosis.Ipno       ='" & Replace(_dto.Diaslno, "'", "''") & "' "
                    strSqlicdCount += "AND Discharge_Diagnosis.ICD_VERSION=hospital.HOC_ICD_VERSION(+) "
                End If
            Else
                If _dto.Diaslno <> "&nbsp;" And _dto.Diaslno <> "" Then
                    strSqlicdCount += "SELECT COUNT(*) "
                    strSqlicdCount += "FROM " & sClinicalUser & "Opdiagnosis,hospital "
                    strSqlicdCount += "where Opdiagnosis.Vsc_Slno       ='" & Replace(_dto.Diaslno, "'", "''") & "' "
                    strSqlicdCount += "AND Opdiagnosis.ICC_VERSION=hospital.HOC_ICD_VERSION(+) "
                Else
                    ' Unlike the Opdiagnosis path, there is no version join here; every
                    ' Opbilldiagnosis row for this module and bill serial is counted.
                    strSqlicdCount += "SELECT COUNT(*) "
                    strSqlicdCount += "FROM Opbilldiagnosis "
                    strSqlicdCount += "where Opbilldiagnosis.Modules = '" & Replace(_dto.Modules, "'", "''") & "' And Opbilldiagnosis.Moduleslno = '" & Replace(_dto.sBillno, "'", "''") & "' "
                End If

            End If
            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = strSqlicdCount
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()
            ' This uses the same conversion as ExcludeIcd, so 0 means either no diagnoses or a
            ' failure.
            icdCount = CInt(Val(dtClaim.Rows(0)(0).ToString()))
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            icdCount = 0
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        Return icdCount
    End Function

    ''' <summary>
    ''' Returns the policy number, member ID, insurer description, policy name, receiver ID and
    ''' policy payer ID for the patient insurance serial _dto.Insslno. All joins are inner, and the
    ''' policy must match both PO_CODE and IN_CODE. A patient insurance row without matching insurer
    ''' and policy master rows therefore yields an empty table.
    ''' </summary>
    Public Function GetInsslnoDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim dtInsslnoDetail As DataTable
        Dim ssql As String = ""
        Dim insdetail As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()
            ' When INC_RECEIVERID is null, Receiverid takes INC_PAYERID instead; for example, a
            ' null receiver and a payer of P1 give P1.
            insdetail = " Select A.Ins_Policyno,A.Inc_Memberid,Initcap(B.INC_DESC) INC_DESC, INITCAP (C.POC_NAME) POC_NAME,decode(B.INC_RECEIVERID ,null,B.INC_PAYERID,B.INC_RECEIVERID)  Receiverid,C.POC_PAYERID From Patinsurance A,Insurancemaster B,Policymaster C "
            insdetail = insdetail & " Where A.IN_CODE=B.IN_CODE AND A.PO_CODE=C.PO_CODE AND A.IN_CODE=C.IN_CODE AND A.Ins_Slno ='" & Replace(_dto.Insslno, "'", "''") & "'"
            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = insdetail
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()
            dtInsslnoDetail = dtClaim
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            dtInsslnoDetail = Nothing
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        Return dtInsslnoDetail
    End Function

    ''' <summary>
    ''' Returns two columns from the bill header: for OPC and PBL, the claim column and the
    ''' approval-code column; for IPC, the claim column and Ip_No. Only these three modules build a
    ''' query. For BIL, OPR or any other value, the text is empty, or only the mh_code clause, so
    ''' the call returns Nothing.
    ''' </summary>
    Public Function GetClaimAndApproval(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim appSettings As New AppSettings
        Dim conClaim As New OleDbConnection
        Dim cmdClaim As New OleDbCommand
        Dim dtClaim As New DataTable
        Dim stmulthoCode As String = ""
        Dim scntHOC As String = ""
        Dim dtclaimapprovalno As DataTable
        Dim insdetail As String = ""
        Dim strMulti As String
        strMulti = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then strMulti = "N"

        Try
            sClinicalUser = appSettings.GetClinicalUser
            conClaim.ConnectionString = appSettings.GetConnectionString()
            conClaim.Open()
            cmdClaim.Connection = conClaim
            ' CStr of a missing session value gives Nothing, which does not equal "Y", so no
            ' mh_code filter is added. This matches what BillDetails does with its Object
            ' comparison.
            scntHOC = CStr(HttpContext.Current.Session("CentralHospital"))
            If _dto.Modules = "OPC" Then
                insdetail = "Select Opc_Insclame,Ins_Opapprovalcode From Opbillmast Where Opc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
            ElseIf _dto.Modules = "IPC" Then
                insdetail = "Select Dmc_Insclaim,Ip_No From Disbillmast Where Dmc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
            ElseIf _dto.Modules = "PBL" Then
                insdetail = "Select Bmc_Insclame,Ins_Phapprovalcode From Pbillmast Where Bmc_Slno = '" & Replace(_dto.sBillno, "'", "''") & "'"
            End If
            If scntHOC = "Y" Then
                ' As in BillDetails, the clause is appended after the bill serial test, and quotes
                ' in hoCode are doubled.
                insdetail = insdetail & " and mh_code='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

            End If
            cmdClaim.Connection = conClaim
            cmdClaim.CommandText = insdetail
            Using drClaim As OleDbDataReader = cmdClaim.ExecuteReader
                dtClaim.Load(drClaim)
            End Using
            conClaim.Close()
            dtclaimapprovalno = dtClaim
        Catch exp As Exception
            appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            dtclaimapprovalno = Nothing
        Finally
            cmdClaim.Dispose()
            conClaim.Dispose()
        End Try
        Return dtclaimapprovalno
    End Function

End Class
