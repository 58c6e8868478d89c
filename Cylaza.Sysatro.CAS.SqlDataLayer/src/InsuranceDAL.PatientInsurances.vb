' Reads and clears patient insurance data through OleDb, using Oracle SQL syntax such as NVL, the
' (+) outer join, TRUNC and sysdate. GetInsurances returns all of a patient's insurance rows as a
' DataTable. SaveFilePath blanks stored file-path columns, deletes linked document rows and can
' reset a visit's claim-form flag, all inside one transaction. GetInsurancesByInsSlNo fills one
' InsuranceDto from a single insurance serial number. Each method opens and disposes its own
' connection and reads the session values "CentralHospital" and "HoCode" to narrow rows by
' hospital code. Every query uses positional "?" placeholders, so values must be added in the same
' order as the placeholders appear in the finished SQL text.
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Utility
Imports System.Net.Mail
Imports System.IO
Imports System.Web
Imports System.Configuration


Partial Public Class InsuranceDAL

#Region "Variables"
#End Region

#Region "Insurance Information"

#Region "GetInsurances : For Searching Records in INSURANCE table"
    '/// <summary>
    '/// This function gets all the insurances for the given patient
    '/// </summary>
    '/// <param name="PatientNo"></param>
    '/// <returns>List of Insurances</returns>
    '/// <remarks></remarks>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal ValidOnly As Boolean) As DataTable

        Dim ApplicationSettings As New AppSettings
        ' Each call creates its own connection. The Finally block disposes it on both the success
        ' path and the error path.
        Dim _cn As New OleDbConnection
        Dim sSql As String
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable

        Try
            sSql = ""
            Dim InsuranceDesc As String = ""
            Dim Multi As String = ""

            ' The connection is opened inside the Try, so a bad connection string or an
            ' unreachable server goes to the Catch, and the method returns Nothing.
            _cn.ConnectionString = ApplicationSettings.GetConnectionString()
            _cn.Open()
            sClinicalUser = ApplicationSettings.GetClinicalUser()

            ocmd.Connection = _cn

            ' The hospital filter at the end of the "N" branch is applied only when this session
            ' value equals "Y". When the value is missing, that comparison is false and the filter
            ' is skipped.
            Dim objValueNew As Object = HttpContext.Current.Session("CentralHospital")
            ' A missing "Multi" setting defaults to "N". Any value other than "N" takes the UNION
            ' branch. For example, "Y" gives the two-part query, and an absent setting gives the
            ' single query.
            Dim ts As String = ConfigurationManager.AppSettings("Multi")
            If (IsNothing(ts)) Then
                ts = "N"
            End If

            If ts = "N" Then
                ' In this single query, TPAMASTER is outer joined with (+). A patient insurance
                ' with no TPA code still comes back, with TPANAME and TPARECEIVERID null. The
                ' policy is matched on both IN_CODE and PO_CODE.
                sSql = " SELECT PT_NO PATIENTNO,TPAMASTER.TPA_NAME TPANAME, INSURANCEMASTER.INC_DESC INSURANCENAME,POLICYMASTER.POC_NAME POLICYNAME,POLICYMASTER.PO_CODE PO_CODE,INS_POLICYNO POLICYNUMBER,  " & _
                       "IND_PFDATE FROMDATE , IND_PTO TODATE, INS_SLNO INSURANCESERIALNO,  " & _
                       "POLICYMASTER.SC_CODE SCHEMECODE, SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION,  " & _
                       "OP_DEDUCTAMT OPDEDUCTAMT, OP_COPAYMENTPER OPCOPAYMENTPER,OPN_DEDUCTPER DEDUCTPER, PH_COPAYMENTPER PHCOPAYMENTPER,OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER,  " & _
                       "OP_COPAYFORALL OPCOPAYFORALL, OP_COPERBASEDON OPCOPERBASEDON, " & _
                       "TPAMASTER.TPC_RECEIVERID  TPARECEIVERID,INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, " & _
                       "INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, POLICYMASTER.POC_PAYERID POLICYPAYERID, NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID,INS_CARDFILENAME,PATINSURANCE.IN_CODE " & _
                       "FROM PATINSURANCE,INSURANCEMASTER,POLICYMASTER,SCHEMEMAST , TPAMASTER " & _
                       "WHERE   " & _
                       "PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE AND   " & _
                       "PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND   " & _
                       "PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE AND  " & _
                       "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND " & _
                       "POLICYMASTER.SC_CODE= SCHEMEMAST.SC_CODE AND   " & _
                       "PATINSURANCE.PT_NO =? "
                ' This value binds to the PT_NO placeholder, which is first in the text. Later
                ' placeholders are appended after it, so they must be added after it as well.
                ocmd.Parameters.AddWithValue("?", PatientNo)
                If ValidOnly = True Then
                    ' Comparing against TRUNC(sysdate) drops the time of day, so a policy whose
                    ' IND_PTO is today is still treated as valid.
                    sSql = sSql & " and IND_PTO>= trunc(sysdate) "
                End If
                ' In this filter, both placeholders take the same trimmed session HoCode. If that
                ' session value is missing, ToString throws, and the method logs the error and
                ' returns Nothing.
                If objValueNew = "Y" Then
                    sSql = sSql & "AND POLICYMASTER.MH_CODE = ? "
                    ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                    sSql = sSql & "AND PATINSURANCE.PTC_MHCODE=? "
                    ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
                ' Rows come back in serial number order. The UNION branch keeps the same order.
                sSql = sSql + "  order by INS_SLNO asc "
            Else
                ' The first half returns only insurances with no TPA (TP_CODE IS NULL). It selects
                ' empty strings for the two TPA columns so its column count and order line up with
                ' the second half, as UNION ALL requires.
                sSql = sSql & "SELECT PT_NO PATIENTNO, " & _
                                                   "  '' TPANAME, " & _
                                                   "  INSURANCEMASTER.INC_DESC INSURANCENAME, " & _
                                                   "  POLICYMASTER.POC_NAME POLICYNAME, " & _
                                                   "  POLICYMASTER.PO_CODE PO_CODE, " & _
                                                   "  INS_POLICYNO POLICYNUMBER, " & _
                                                   "  IND_PFDATE FROMDATE , " & _
                                                   "  IND_PTO TODATE, " & _
                                                   "  INS_SLNO INSURANCESERIALNO, " & _
                                                   "  POLICYMASTER.SC_CODE SCHEMECODE, " & _
                                                   "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, " & _
                                                   "  OP_DEDUCTAMT OPDEDUCTAMT, " & _
                                                   "  OP_COPAYMENTPER OPCOPAYMENTPER, " & _
                                                   "  OPN_DEDUCTPER DEDUCTPER, " & _
                                                   "  PH_COPAYMENTPER PHCOPAYMENTPER, " & _
                                                   "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, " & _
                                                   "  OP_COPAYFORALL OPCOPAYFORALL, " & _
                                                   "  OP_COPERBASEDON OPCOPERBASEDON, " & _
                                                   "  '' TPARECEIVERID, " & _
                                                   "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, " & _
                                                   "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, " & _
                                                   "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, " & _
                                                   "  POLICYMASTER.POC_PAYERID POLICYPAYERID, " & _
                                                   "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, " & _
                                                   "  INS_CARDFILENAME, " & _
                                                   "  PATINSURANCE.IN_CODE " & _
                                                   "FROM PATINSURANCE, " & _
                                                   "  INSURANCEMASTER, " & _
                                                   "  POLICYMASTER, " & _
                                                   "  SCHEMEMAST " & _
                                                   "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE " & _
                                                   "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE " & _
                                                   "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE " & _
                                                   "AND PATINSURANCE.TP_CODE   IS NULL " & _
                                                   "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE " & _
                                                    "AND PATINSURANCE.PT_NO      =? " & _
                                                "AND PATINSURANCE.PTC_MHCODE = ? " & _
                                                "AND POLICYMASTER.MH_CODE    = ? "
                ' These three values fill the first half's placeholders in text order: PT_NO, then
                ' PTC_MHCODE, then MH_CODE. In this branch HoCode is always required, whatever the
                ' CentralHospital session value is.
                ocmd.Parameters.AddWithValue("?", PatientNo)
                ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                If ValidOnly = True Then
                    ' This validity clause is appended before UNION ALL, so it limits only the
                    ' first half. The second half gets its own copy further down.
                    sSql = sSql & "AND IND_PTO         >= TRUNC(sysdate) "
                End If
                ' The second half returns only insurances that have a TPA. It matches the policy
                ' on PO_CODE and TP_CODE instead of IN_CODE. Because of the NULL and NOT NULL
                ' tests, no row can appear in both halves.
                sSql = sSql & "UNION ALL " & _
                                                   "SELECT PT_NO PATIENTNO, " & _
                                                   "  TPAMASTER.TPA_NAME TPANAME, " & _
                                                   "  INSURANCEMASTER.INC_DESC INSURANCENAME, " & _
                                                   "  POLICYMASTER.POC_NAME POLICYNAME, " & _
                                                   "  POLICYMASTER.PO_CODE PO_CODE, " & _
                                                   "  INS_POLICYNO POLICYNUMBER, " & _
                                                   "  IND_PFDATE FROMDATE , " & _
                                                   "  IND_PTO TODATE, " & _
                                                   "  INS_SLNO INSURANCESERIALNO, " & _
                                                   "  POLICYMASTER.SC_CODE SCHEMECODE, " & _
                                                   "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, " & _
                                                   "  OP_DEDUCTAMT OPDEDUCTAMT, " & _
                                                   "  OP_COPAYMENTPER OPCOPAYMENTPER, " & _
                                                   "  OPN_DEDUCTPER DEDUCTPER, " & _
                                                   "  PH_COPAYMENTPER PHCOPAYMENTPER, " & _
                                                   "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, " & _
                                                   "  OP_COPAYFORALL OPCOPAYFORALL, " & _
                                                   "  OP_COPERBASEDON OPCOPERBASEDON, " & _
                                                   "  TPAMASTER.TPC_RECEIVERID TPARECEIVERID, " & _
                                                   "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, " & _
                                                   "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, " & _
                                                   "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, " & _
                                                   "  POLICYMASTER.POC_PAYERID POLICYPAYERID, " & _
                                                   "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, " & _
                                                   "  INS_CARDFILENAME, " & _
                                                   "  PATINSURANCE.IN_CODE " & _
                                                   "FROM PATINSURANCE, " & _
                                                   "  INSURANCEMASTER, " & _
                                                   "  POLICYMASTER, " & _
                                                   "  SCHEMEMAST , " & _
                                                   "  TPAMASTER " & _
                                                   "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE " & _
                                                   "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE " & _
                                                   "AND PATINSURANCE.TP_CODE    = POLICYMASTER.TP_CODE " & _
                                                   "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE " & _
                                                   "AND PATINSURANCE.TP_CODE   IS NOT NULL " & _
                                                   "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE " & _
                                                    "AND PATINSURANCE.PT_NO      =? " & _
                                                "AND PATINSURANCE.PTC_MHCODE = ? " & _
                                                "AND POLICYMASTER.MH_CODE    = ? "
                ' These values are appended after the first three, matching the six placeholders
                ' in order: patient, hospital, hospital for each half.
                ocmd.Parameters.AddWithValue("?", PatientNo)
                ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                ocmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                If ValidOnly = True Then
                    sSql = sSql & "AND IND_PTO         >= TRUNC(sysdate) "
                End If
                ' In a UNION the ORDER BY sorts the combined result, so it names the output alias
                ' INSURANCESERIALNO instead of the INS_SLNO column.
                sSql = sSql & "ORDER BY INSURANCESERIALNO ASC"


            End If
            ocmd.CommandText = sSql

            ' DataTable.Load reads every row, and the Using block closes the reader before the
            ' connection is closed. When no rows match, the table still has its columns but holds
            ' no rows.
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(dr)

            End Using
            _cn.Close()
            Return odt
        Catch ex As Exception
            ' The log entry records the type name, method name, exception message and request URL.
            ' Callers get Nothing, which is different from an empty table.
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            _cn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Type picks the target. "R", "S" and "P" blank a path column in INSPROCREQMST, THEATBOOK or
    ''' INSPREREQMST. "A" deletes an INS_FILEDETL row. "T" runs only the document delete. For "R",
    ''' "S" and "P", Flag must be "C" (claim form) or "A" (approval); otherwise the SET list is
    ''' empty, the statement fails, the work rolls back and the method returns False.
    ''' </summary>
    Public Function SaveFilePath(ByVal Slno As String, ByVal Type As String, Optional ByVal _Billtype As String = "OP", Optional ByVal Patslno As String = "", Optional ByVal Flag As String = "", Optional ByVal Flagtype As String = "", Optional ByVal qseq As String = "") As Object
        Dim ApplicationSettings As New AppSettings
        Dim _cn As New OleDbConnection
        Dim sSql As String
        Dim objTrans As OleDbTransaction
        Dim odt As New DataTable
        Dim objCommand As New OleDbCommand
        ' retval stays Nothing unless one of the three UPDATE statements runs. It then holds that
        ' statement's affected row count, which decides the branch below.
        Dim retval
        Try
            _cn.ConnectionString = ApplicationSettings.GetConnectionString()
            _cn.Open()
            objCommand.Connection = _cn
            ' Every statement below runs on this one transaction. Either all of them commit
            ' together, or the Catch rolls them all back.
            objTrans = _cn.BeginTransaction
            objCommand.Transaction = objTrans
            objCommand.Parameters.Clear()
            Dim objValueNew As Object = HttpContext.Current.Session("CentralHospital")

            If (Type = "R") Then
                sSql = " UPDATE INSPROCREQMST  SET "

                If Flag = "C" Then
                    sSql = sSql & "  INC_CLAIMFORMPATH='' "
                ElseIf Flag = "A" Then
                    sSql = sSql & "   INC_APPRFILEPATH='' "
                End If
                sSql = sSql + " WHERE INC_SLNO = ? "
                objCommand.Parameters.AddWithValue("?", Slno)
                objCommand.CommandText = sSql

                ' ExecuteNonQuery returns the number of rows updated. Zero means no request row
                ' matched Slno.
                retval = objCommand.ExecuteNonQuery()


            ElseIf Type = "S" Then

                sSql = " UPDATE THEATBOOK  SET "
                If Flag = "C" Then
                    sSql = sSql & "   TBC_CLAIMFORMPATH='' "
                ElseIf Flag = "A" Then
                    sSql = sSql & "   TBC_APPRFILEPATH='' "
                End If
                sSql = sSql + " WHERE TB_SLNO = ? "
                objCommand.Parameters.AddWithValue("?", Slno)
                objCommand.CommandText = sSql

                retval = objCommand.ExecuteNonQuery()

            ElseIf Type = "P" Then
                sSql = " UPDATE INSPREREQMST  SET  "
                If Flag = "C" Then
                    sSql = sSql & "   INC_SENDFILEPATH='' "
                ElseIf Flag = "A" Then
                    sSql = sSql & "   INC_APPROVFILEPATH='' "
                End If
                sSql = sSql + " WHERE INSPRE_SLNO = ? "
                objCommand.Parameters.AddWithValue("?", Slno)
                objCommand.CommandText = sSql

                retval = objCommand.ExecuteNonQuery()

            ElseIf Type = "A" Then
                ' For "A", Patslno is matched to IDN_SEQUENCE and qseq to IDN_QUERYSEQUENCE. The
                ' row count is not stored in retval, so control reaches the Else branch, which
                ' does nothing more for "A".
                sSql = "Delete from INS_FILEDETL where IQC_SLNO=? and IDN_SEQUENCE=? and IDN_QUERYSEQUENCE=?"
                objCommand.Parameters.AddWithValue("?", Slno)
                objCommand.Parameters.AddWithValue("?", Patslno)
                objCommand.Parameters.AddWithValue("?", qseq)
                objCommand.CommandText = sSql
                objCommand.ExecuteNonQuery()

            End If

            ' The comparison is late-bound, so a retval of Nothing counts as 0. For example, "R"
            ' updating one row gives 1 and deletes documents. "T", "A", or an update that matched
            ' nothing, goes to the Else branch.
            If retval <> 0 Then

                objCommand.Parameters.Clear()
                ' The WHERE clause is built in pieces, with placeholder values added in the same
                ' order. For "R" and "S" it starts with a patient lookup ending in "and". For "P"
                ' that lookup is skipped, and the clause starts at the IP_NO or VSC_SLNO test.
                sSql = "delete from patdocumentdetl  where "

                If (Type = "R") Then
                    sSql = sSql & " PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO=?) and "
                    objCommand.Parameters.AddWithValue("?", Slno)
                ElseIf (Type = "S") Then
                    sSql = sSql & " PT_NO=(select Pt_no from  TheatBook where  TB_SLNO=?) and "
                    objCommand.Parameters.AddWithValue("?", Slno)
                End If
                ' For "IP" bills, documents are matched on the admission number in Patslno.
                ' Otherwise they are matched on the visit serial read from INSPROCREQMST by Slno,
                ' plus PDN_SLNO equal to Patslno.
                If _Billtype = "IP" Then
                    sSql = sSql & " IP_NO=? "
                    objCommand.Parameters.AddWithValue("?", Patslno)
                Else
                    sSql = sSql & " patdocumentdetl.VSC_SLNO = (select inc_vscslno from INSPROCREQMST where INC_SLNO=?) "
                    objCommand.Parameters.AddWithValue("?", Slno)
                    If Type = "R" Then
                        sSql = sSql & "  and PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO=?)  "
                        objCommand.Parameters.AddWithValue("?", Slno)
                    End If
                    sSql = sSql & "  and PDN_SLNO=?  "
                    objCommand.Parameters.AddWithValue("?", Patslno)
                End If

                If objValueNew = "Y" Then
                    sSql = sSql & " and  MH_CODE=?  "
                    objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                End If
                ' Only documents whose ID_CODE equals the claim document code configured in
                ' insuranceparam for the session hospital are deleted. This condition uses the
                ' session hospital code even when CentralHospital is not "Y".
                sSql = sSql & " and ID_CODE=(select INC_CLAIMIDCODE from insuranceparam where MH_CODE=?) "
                objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                objCommand.CommandText = sSql
                objCommand.ExecuteNonQuery()

                ' Only a claim-form clear on an "R" request resets the visit. It sets
                ' VSC_INSCLAIMFORM to 'N' on the visit that INSPROCREQMST links to Slno.
                If Flag = "C" Then
                    If (Type = "R") Then

                        objCommand.Parameters.Clear()
                        sSql = "Update visitdetl set VSC_INSCLAIMFORM='N' where "
                        sSql = sSql & " PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO=?) and  "
                        objCommand.Parameters.AddWithValue("?", Slno)
                        If objValueNew = "Y" Then
                            sSql = sSql & "  MH_CODE= ? and  "
                            objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                        End If
                        sSql = sSql & "  VSC_SLNO=(select inc_vscslno from INSPROCREQMST where INC_SLNO=?)"
                        objCommand.Parameters.AddWithValue("?", Slno)
                        objCommand.CommandText = sSql

                        objCommand.ExecuteNonQuery()


                    End If
                End If

            Else

                ' "T" never sets retval, so it always arrives here. The patient is looked up in
                ' patsurreqmast by SR_SLNO. Without an "IP" bill there is no IP_NO condition, so
                ' every claim-code document for that patient, limited by hospital when central, is
                ' deleted.
                If Type = "T" Then

                    objCommand.Parameters.Clear()
                    sSql = "delete from patdocumentdetl  where "
                    If (Type = "T") Then
                        sSql = sSql & " PT_NO=(select Pt_no from patsurreqmast where SR_SLNO=?)  "
                        objCommand.Parameters.AddWithValue("?", Slno)
                    End If
                    If _Billtype = "IP" Then
                        sSql = sSql & " and IP_NO=?  "
                        objCommand.Parameters.AddWithValue("?", Patslno)
                    End If
                    If objValueNew = "Y" Then
                        sSql = sSql & " and MH_CODE=?  "
                        objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                    End If
                    sSql = sSql & " and ID_CODE=(select INC_CLAIMIDCODE from insuranceparam where MH_CODE=?) "
                    objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                    objCommand.CommandText = sSql
                    objCommand.ExecuteNonQuery()
                    If Flag = "C" Then

                        objCommand.Parameters.Clear()
                        sSql = "Update visitdetl set VSC_INSCLAIMFORM='N' where "
                        ' The visit reset for "T" finds its patient and visit through
                        ' INSPROCREQMST, keyed by the same Slno.
                        sSql = sSql & " PT_NO=(select Pt_no from INSPROCREQMST where INC_SLNO=?)  and  "
                        objCommand.Parameters.AddWithValue("?", Slno)
                        If objValueNew = "Y" Then
                            sSql = sSql & "  MH_CODE= ? and "
                            objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE").ToString.Trim)
                        End If
                        sSql = sSql & "  VSC_SLNO=(select inc_vscslno from INSPROCREQMST where INC_SLNO=?)"
                        objCommand.Parameters.AddWithValue("?", Slno)
                        objCommand.CommandText = sSql
                        objCommand.ExecuteNonQuery()

                    End If
                End If
            End If
            ' The commit comes only after all statements have succeeded. Any exception before this
            ' point leaves nothing applied.
            objTrans.Commit()
            _cn.Close()
            Return True
        Catch ex As Exception
            ' objTrans is checked because the connection can fail before BeginTransaction runs,
            ' and then there is nothing to roll back.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            _cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a new InsuranceDto filled from the matching row. If no row matches, the DTO keeps
    ''' its default values. If any error occurs, the method returns Nothing.
    ''' </summary>
    Public Function GetInsurancesByInsSlNo(ByVal InsuranceSerialNo As String) As InsuranceDto

        Dim ApplicationSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim sSql As String
        Dim cn As New OleDbConnection
        Dim oResult As New InsuranceDto
        Dim Multi As String
        Dim Flag As Object
        Dim strSql As String
        Try
            ' Only "Y" changes the query. With "Y", the policy is matched on PO_CODE plus the
            ' patient's hospital code. With any other value, it is matched on IN_CODE plus
            ' PO_CODE.
            Multi = ConfigurationManager.AppSettings("Multi")
            If Not IsNothing(Multi) Then
            Else
                Multi = "N"
            End If
            cn.ConnectionString = ApplicationSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = ApplicationSettings.GetClinicalUser()

            oCmd.Connection = cn

            ' NVL replaces nulls with ' ' in text columns and 0 in numeric ones, so the GetString
            ' and GetValue calls below do not hit DBNull. The two date columns and the last six
            ' columns are not wrapped, so those are read with IsDBNull checks or must be non-null.
            sSql = " SELECT PT_NO PATIENTNO, "
            sSql = sSql & "       NVL(INSURANCEMASTER.INC_DESC,' ') INSURANCENAME, "
            sSql = sSql & "       NVL(POLICYMASTER.POC_NAME,' ') POLICYNAME, "
            sSql = sSql & "       NVL(INS_POLICYNO,' ')  POLICYNUMBER, "
            sSql = sSql & "       IND_PFDATE FROMDATE, "
            sSql = sSql & "       IND_PTO TODATE, "
            sSql = sSql & "       NVL(INS_SLNO,' ')  INSURANCESERIALNO, "
            sSql = sSql & "       NVL(POLICYMASTER.SC_CODE,' ')  SCHEMECODE, "
            sSql = sSql & "       NVL(SCHEMEMAST.SCC_DESC,' ')  SCHEMEDISCRIPTION, "
            sSql = sSql & "       NVL(OP_DEDUCTAMT,0)  OPDEDUCTAMT, "
            sSql = sSql & "       NVL(OP_COPAYMENTPER,0)  OPCOPAYMENTPER, "
            sSql = sSql & "       NVL(PH_COPAYMENTPER,0)  PHCOPAYMENTPER, "
            sSql = sSql & "       NVL(OP_CONCOPAYMENTPER,0)  OPCONSULTCOPAYMENTPER, "
            sSql = sSql & "       NVL(OP_COPAYFORALL,0)  OPCOPAYFORALL, "
            sSql = sSql & "       NVL(OP_COPERBASEDON,0)  OPCOPERBASEDON, "
            sSql = sSql & "       NVL(TPAMASTER.TPC_RECEIVERID,' ')  TPARECEIVERID, "
            sSql = sSql & "       NVL(INSURANCEMASTER.INC_PAYERID,' ')  INSURANCEPAYERID, "
            sSql = sSql & "       NVL(INSURANCEMASTER.INC_RECEIVERID,' ')  INSURANCERECEIVERID, "
            sSql = sSql & "       NVL(POLICYMASTER.POC_PAYERID ,' ') POLICYPAYERID, "
            sSql = sSql & "       NVL (PATINSURANCE.INC_MEMBERID, ' ') INSURANCEMEMBERID,  "
            sSql = sSql & "       PATINSURANCE.IN_CODE,  "
            sSql = sSql & "       PATINSURANCE.PO_CODE,  "
            sSql = sSql & "       PATINSURANCE.TP_CODE, PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, PATINSURANCE.IND_IPMAXLIMIT IND_IPMAXLIMIT,TPA_NAME  "
            sSql = sSql & "  FROM PATINSURANCE, "
            sSql = sSql & "       INSURANCEMASTER, "
            sSql = sSql & "       POLICYMASTER, "
            sSql = sSql & "       SCHEMEMAST, "
            sSql = sSql & "       TPAMASTER "
            sSql = sSql & " WHERE     PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            If Multi <> "Y" Then
                sSql = sSql & "       AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
            End If

            sSql = sSql & "       AND PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
            ' This is an outer join, so a patient insurance without a TPA still matches, with
            ' TPA_NAME and the TPA receiver null.
            sSql = sSql & "       AND PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+) "
            sSql = sSql & "       AND POLICYMASTER.SC_CODE = SCHEMEMAST.SC_CODE "
            sSql = sSql & "       AND PATINSURANCE.INS_SLNO = ? "
            If Multi = "Y" Then
                sSql = sSql & "     AND PATINSURANCE.PTC_MHCODE= POLICYMASTER.MH_CODE "

            End If
            strSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oCmd.CommandText = strSql
            ' The scalar query runs on this same command before any parameter is added, because it
            ' has no placeholder. The serial number is added only afterwards. The first row
            ' returned decides the flag. With no row or a null flag, Flag is empty and the filter below
            ' is skipped.
            Flag = Convert.ToString(oCmd.ExecuteScalar)
            ' The serial number is added first because its placeholder comes before the hospital
            ' one in the text. The hospital placeholder is appended only when Flag is "Y".
            oCmd.Parameters.AddWithValue("?", InsuranceSerialNo)
            If (Flag = "Y") Then
                sSql = sSql & "      AND PATINSURANCE.PTC_MHCODE=?"
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            oCmd.CommandText = sSql

            ' Columns are read by position 0 to 25, so the SELECT list order must not change. If
            ' more than one row matches, each row overwrites the DTO, and the last row wins.
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                While dr.Read
                    If Not dr.IsDBNull(0) Then oResult.PatientNo = dr.GetString(0)
                    oResult.InsuranceName = dr.GetString(1)
                    oResult.PolicyName = dr.GetString(2)
                    oResult.PolicyNumber = dr.GetString(3)
                    ' The dates are read without a null check. A null IND_PFDATE or IND_PTO
                    ' throws, so the method returns Nothing.
                    oResult.FromDate = dr.GetDateTime(4)
                    oResult.ToDate = dr.GetDateTime(5)
                    oResult.InsuranceSerialNo = dr.GetString(6)
                    oResult.SchemeCode = dr.GetString(7)
                    oResult.SchemeDiscription = dr.GetString(8)
                    ' GetValue returns Object. These properties are filled by implicit conversion
                    ' from the numeric column values, which NVL has already turned to 0 when null.
                    oResult.OPDeductAmt = dr.GetValue(9)
                    oResult.OPCoPaymentPer = dr.GetValue(10)
                    oResult.PHCoPaymentPer = dr.GetValue(11)
                    oResult.OPConsultCoPaymentPer = dr.GetValue(12)
                    oResult.OPCopayForAll = dr.GetValue(13)
                    oResult.OPCoPerBasedOn = dr.GetValue(14)
                    oResult.TPAReceiverID = dr.GetString(15)
                    oResult.InsurancePayerID = dr.GetString(16)
                    oResult.InsuranceReceiverID = dr.GetString(17)
                    oResult.PolicyPayerID = dr.GetString(18)
                    oResult.InsuranceMemberID = dr.GetString(19)
                    If Not dr.IsDBNull(20) Then oResult.InsuranceCode = dr.GetString(20)
                    If Not dr.IsDBNull(21) Then oResult.PolicyCode = dr.GetString(21)
                    If Not dr.IsDBNull(22) Then oResult.TPACode = dr.GetString(22)
                    If Not dr.IsDBNull(23) Then oResult.MaxLimit_OP = dr.GetValue(23)
                    If Not dr.IsDBNull(24) Then oResult.IpMaxLimit = dr.GetValue(24)

                    ' TPA_NAME is null when the outer join found no TPA, so the DTO's TPAName is
                    ' left unset in that case.
                    If Not dr.IsDBNull(25) Then oResult.TPAName = dr.GetValue(25)

                End While
            End Using
            Return oResult

        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The Finally block still disposes the command and connection after this Return.
            Return Nothing
        Finally
            oCmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region


End Class
