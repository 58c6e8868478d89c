' Reads and updates insurance e-authorisation data and receipt-collection batch records in an
' Oracle database through OleDb. Each public method opens its own connection from
' AppSettings.GetConnectionString and disposes the command and connection in Finally. Caller
' values are concatenated into the SQL text with their single quotes doubled. EauthFlag and
' GetEauthDetails read the CentralHospital and HoCode session values to pick tables or filters,
' and every error log reads the request URL, so these methods expect a live HttpContext. Every
' method logs an exception through SaveTextToFile and returns Nothing instead of rethrowing it.
Imports System.Reflection
Imports System.Web
Imports System.Configuration

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns the CURRENCYNOTATION column of the hospital table as a string. It returns Nothing if
    ''' the query or connection fails.
    ''' </summary>
    Public Function GetCurrencyNot() As String
        Dim objAppSettings As New AppSettings
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim raDr As OleDb.OleDbDataReader
        Dim oraSTR As String = ""
        Dim objValue As String
        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection

                oraSTR = "select CURRENCYNOTATION from hospital"

                oracmd.CommandText = oraSTR
                ' ExecuteScalar takes only the first column of the first row, so if the hospital
                ' table held several rows, only the first one read would be used.
                objValue = oracmd.ExecuteScalar()
                Return objValue
            End With

        Catch ex As Exception
            ' The log line joins the declaring type name, the method name, the exception message
            ' and the raw request URL, then passes the exception object along.
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the clinic, insurance and TPA e-authorisation flags in one InsEAuthorsation object.
    ''' Insurance and TPA default to empty; in Oracle an empty literal is NULL, so those lookups
    ''' find no row and their flags fall back to 'N'.
    ''' </summary>
    Public Function EauthFlag(ByVal Cliniccode As String, Optional ByVal Insurance As String = "", Optional ByVal TPA As String = "") As InsEAuthorsation
        Dim objAppSettings As New AppSettings
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim objclasses As New InsEAuthorsation
        Dim oraSTR As String = ""
        Dim dt As New DataTable()


        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection
                Dim centralhosp As Object = HttpContext.Current.Session("CentralHospital")
                ' A missing "Multi" app setting is treated as "N", which selects the master tables
                ' below.
                Dim ModuleMulti As String = ConfigurationManager.AppSettings("Multi")
                If IsNothing(ModuleMulti) Then ModuleMulti = "N"
                ' Each flag is a scalar subquery wrapped in NVL, so a code with no matching row
                ' gives 'N' rather than NULL.
                oraSTR = " select NVL((select INC_EAUTH from insuranceparam where mh_code='" & Replace(Cliniccode, "'", "''") & "'),'N') clinicflg"

                ' Only when the session marks a central hospital and Multi is "Y" are the
                ' insurance and TPA flags read per clinic (insurance_multi, tpa_multi keyed by
                ' mh_code). Otherwise they come from the shared master tables, whatever the
                ' clinic.
                If centralhosp = "Y" And ModuleMulti = "Y" Then
                    oraSTR = oraSTR & ", nvl((select inc_eauth from insurance_multi where in_code='" & Replace(Insurance, "'", "''") & "' and mh_code='" & Replace(Cliniccode, "'", "''") & "'),'N') insflg"
                    oraSTR = oraSTR & ",nvl((select tpc_eauth from tpa_multi where tp_code='" & Replace(TPA, "'", "''") & "' and mh_code='" & Replace(Cliniccode, "'", "''") & "'),'N') tpaflg  "
                Else
                    oraSTR = oraSTR & ", nvl((select inc_eauth from insurancemaster where in_code='" & Replace(Insurance, "'", "''") & "' ),'N') insflg"
                    oraSTR = oraSTR & ",nvl((select tpc_eauth from tpamaster where tp_code='" & Replace(TPA, "'", "''") & "' ),'N') tpaflg  "

                End If
                ' Selecting from dual makes the statement return exactly one row, so the loop
                ' below runs once.
                oraSTR = oraSTR & " from dual "

                oracmd.CommandText = oraSTR
                Using raDr = oracmd.ExecuteReader
                    While raDr.Read()

                        ' Column order is fixed by the SELECT: 0 clinic, 1 insurance, 2 TPA.
                        objclasses.ClinicFlag = IIf(IsDBNull(raDr.GetString(0)), "N", raDr.GetString(0))
                        objclasses.InsuranceFlag = IIf(IsDBNull(raDr.GetString(1)), "N", raDr.GetString(1))
                        objclasses.TPAFlag = IIf(IsDBNull(raDr.GetString(2)), "N", raDr.GetString(2))

                    End While
                End Using

                oraconnection.Close()
                Return objclasses

            End With

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gathers the e-authorisation request data for one visit and doctor into an InsEauthDetails:
    ''' encounter type, payer ID, comments and request date, a member ID taken from the insurance
    ''' record, patient identity, and the diagnosis list.
    ''' </summary>
    Public Function GetEauthDetails(ByVal VisitNo As String, ByVal inc_slno As String, ByVal DoCode As String) As InsEauthDetails
        Dim objAppSettings As New AppSettings
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim objclasses As New InsEauthDetails
        Dim oratran As oledb.OleDbTransaction
        Dim oraSTR As String = ""
        Dim strErrMsg As String = ""
        Dim dt As New DataTable()
        Dim ptno As String = ""
        Dim insslno As String
        Dim dtInsurance As New InsuranceDto
        Dim strClaimNo As String = ""
        Dim objCriteria As New Criteria()
        Dim objPatientDto As New PatientDto()

        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection

                Dim centralhosp As Object = HttpContext.Current.Session("CentralHospital")

                ' All reads below run inside this transaction on the one command; the Catch block
                ' rolls it back on error.
                oratran = oraconnection.BeginTransaction()
                oracmd.Transaction = oratran

                oraSTR = "SELECT ENCOUNTERTYPE.ECC_VALUE,ENCOUNTERTYPE.ECC_DESC,visitdetl.sc_code "
                oraSTR &= "FROM visitdetl, "
                oraSTR &= "  ENCOUNTERTYPE "
                ' The (+) outer join keeps the visit row even when it has no encounter type, in
                ' which case ECC_DESC is NULL and becomes "" below.
                oraSTR &= " WHERE ENCOUNTERTYPE.EC_CODE(+)=visitdetl.vsc_eccode "
                oraSTR = oraSTR & " AND visitdetl.vsc_slno     ='" & Replace(VisitNo, "'", "''") & "'"
                oraSTR = oraSTR & "AND visitdetl.DO_CODE   ='" & Replace(DoCode, "'", "''") & "' "
                oracmd.CommandText = oraSTR

                Using raDr = oracmd.ExecuteReader()

                    dt.Load(raDr)
                End Using

                If dt.Rows.Count > 0 Then

                    ' If several rows match, each pass overwrites EncounterType, so the last row
                    ' read wins.
                    For Each oRow As DataRow In dt.Select()
                        objclasses.EncounterType = Iif(IsDBNull(oRow("ECC_DESC")), "", oRow("ECC_DESC"))
                    Next

                End If
                dt.Reset()
                Dim ddt As New DataTable
                ' INS_DATE is formatted by Oracle as dd/MM/yyyy text, so ReqDate holds a string
                ' such as "05/03/2024" and not a date value.
                oraSTR = " select  inC_eAuthIDPAYER,ins_slno,pt_no,inc_eauthcomment,to_char(INS_DATE,'dd/MM/yyyy')INS_DATE from INSPROCREQMST where "
                oraSTR = oraSTR & " INSPROCREQMST.INC_VSCSLNO = '" & Replace(VisitNo, "'", "''") & "' "
                oraSTR = oraSTR & " and DO_CODE='" & Replace(DoCode, "'", "''") & "' "
                ' In a central hospital, the request is also narrowed to the hospital code held in
                ' the HoCode session value.
                If centralhosp = "Y" Then
                    oraSTR = oraSTR & " and INC_MHCODE= '" & Replace(HttpContext.Current.Session("HoCode").ToString.Trim, "'", "''") & "'  "

                End If

                oracmd.CommandText = oraSTR
                Using raDr = oracmd.ExecuteReader()

                    ddt.Load(raDr)
                End Using

                ' Only the first matching request row is used; any others are ignored.
                If ddt.Rows.Count > 0 Then

                    objclasses.IDPayer = IIf(IsDBNull(ddt.Rows(0).Item("inC_eAuthIDPAYER")), "", ddt.Rows(0).Item("inC_eAuthIDPAYER"))
                    insslno = IIf(IsDBNull(ddt.Rows(0).Item("ins_slno")), "", ddt.Rows(0).Item("ins_slno"))
                    ptno = IIf(IsDBNull(ddt.Rows(0).Item("pt_no")), "", ddt.Rows(0).Item("pt_no"))
                    objclasses.Comments = IIf(IsDBNull(ddt.Rows(0).Item("inc_eauthcomment")), "", ddt.Rows(0).Item("inc_eauthcomment"))
                    objclasses.ReqDate = IIf(IsDBNull(ddt.Rows(0).Item("INS_DATE")), "", ddt.Rows(0).Item("INS_DATE"))


                End If
                ' When no request row was found, insslno is still Nothing, and VB treats Nothing
                ' as equal to "", so the insurance lookup is skipped.
                If Not insslno = "" Then
                    dtInsurance = GetInsurancesByInsSlNo(insslno)
                    ' Member ID preference: the insurance member ID, else the policy number, else
                    ' the literal "SelfPay". For example, a blank member ID and policy "P-77" give
                    ' "P-77".
                    If dtInsurance.InsuranceMemberID.Trim.Length > 0 Then
                        objclasses.MemberID = dtInsurance.InsuranceMemberID
                    ElseIf dtInsurance.PolicyNumber.Trim.Length > 0 Then
                        objclasses.MemberID = dtInsurance.PolicyNumber
                    Else
                        objclasses.MemberID = "SelfPay"
                    End If
                End If


                ' Looks up the patient by the request's patient number and takes the first result
                ' from GetPatient.
                objCriteria.Add("PtNo", "=", ptno, "")
                Dim objPatientDAl As New PatientDAL
                objPatientDto = objPatientDAl.GetPatient(objCriteria)(0)
                ' A blank civil card number is replaced by the fixed string "999-9999-9999999-9".
                objclasses.EmiratesID = IIf(objPatientDto.PtCivilCardNo.Trim.Length > 0, objPatientDto.PtCivilCardNo.Trim, "999-9999-9999999-9")
                objclasses.PatientName = objPatientDto.PtFullName
                objclasses.Ptno = ptno



                Dim dts As New DataTable
                oraSTR = "SELECT OPDIAGNOSIS.ICC_VERSION,Icdscodes.icc_desc, "
                oraSTR = oraSTR & "  OPDIAGNOSIS.ICD_CODE,OPDIAGNOSIS.PRIMARY ICD_LEVEL, "
                ' DECODE labels PRIMARY 1 as Principal and 2 as Secondary; any other value gives a
                ' NULL LevelType.
                oraSTR = oraSTR & "  DECODE(OPDIAGNOSIS.PRIMARY,1,'Principal',2,'Secondary') AS LevelType "
                ' sClinicalUser is placed directly before the table name to qualify OPDIAGNOSIS.
                oraSTR = oraSTR & "FROM " & sClinicalUser & " OPDIAGNOSIS,Icdscodes "
                oraSTR = oraSTR & "WHERE OPDIAGNOSIS.vsc_slno='" & Replace(VisitNo, "'", "''") & "' "
                oraSTR = oraSTR & "AND OPDIAGNOSIS.DO_CODE   ='" & Replace(DoCode, "'", "''") & "' "
                ' This is an inner join, so a diagnosis whose ICD code is missing from Icdscodes
                ' is left out of dtDiagnosis.
                oraSTR = oraSTR & "AND OPDIAGNOSIS.ICD_CODE   =Icdscodes.ic_code "
                oracmd.CommandText = oraSTR

                Using raDr = oracmd.ExecuteReader()

                    objclasses.dtDiagnosis.Load(raDr)
                End Using
                oraconnection.Close()
                Return objclasses
            End With

        Catch ex As Exception
            If oratran IsNot Nothing Then oratran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, how many open, uncancelled collection batches with this receipt number
    ''' still have money left to allocate. The result is normally "0" or a positive count, or
    ''' Nothing on error.
    ''' </summary>
    Public Function CheckCountMultipleBatch(ByVal recNo As String) As Object
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim raDr As OleDb.OleDbDataReader
        Dim oraSTR As String = ""
        Dim objValue As Object
        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection

                oraSTR = "Select Count(*) From Recpcollectionmast "
                oraSTR &= " Where Nvl(Rcc_Cancel,'N') = 'N' "
                oraSTR &= " And Nvl(Rcc_Finish,'N') = 'N' "
                ' The receipt number is trimmed and left-padded with zeros to six characters, so
                ' "123" matches Rc_No "000123".
                oraSTR &= " And Rc_No = '" & Replace(recNo.Trim.PadLeft(6, "0"), "'", "''") & "' "
                ' Remaining = (cash + cheque + DD + card + NEFT received) minus (cash, cheque, DD
                ' and card refunded) minus the sum of Rcn_Amount + Rcn_Extamt over the batch's
                ' uncancelled detail rows. For example, 1000 cash + 500 card - 200 refunded - 1000
                ' allocated = 300, which is > 0, so the batch counts.
                oraSTR &= " And ((Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + NVL(RCN_NEFT,0) ) - "
                oraSTR &= " (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0))) - "
                oraSTR &= " (Nvl((Select Sum(Nvl(Rcn_Amount,0)+Nvl(Rcn_Extamt,0)) Balance "
                oraSTR &= " From Recpcollectiondetl Where Rcc_Slno = Recpcollectionmast.Rcc_Slno "
                oraSTR &= " And Nvl(Rcc_Cancel,'N') = 'N' ),0)) > 0"

                oracmd.CommandText = oraSTR
                ' Concatenating with "" turns the scalar count into a string.
                Dim itm = oracmd.ExecuteScalar & ""

                objValue = itm
                Return objValue
            End With

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs one of three detail-table queries chosen by mode and returns the rows as a DataTable
    ''' typed as Object. A mode other than EB, CE or EM leaves the SQL empty, and executing an empty
    ''' command throws, so the method then returns Nothing.
    ''' </summary>
    Public Function CheckMultipleBatch(ByVal recNo As String, ByVal mode As String, Optional ByVal modulslno As String = "", Optional ByVal modul As String = "", Optional ByVal invNo As String = "", Optional ByVal rcnslno As String = "") As Object
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim oraSTR As String = ""
        Dim objValue As Object
        Dim oratran As oledb.OleDbTransaction
        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection

                ' EB: the total already allocated (amount plus extra amount) across the batch's
                ' uncancelled detail rows, returned as a single-row Balance column.
                If mode = "EB" Then

                    oraSTR = "Select Sum(Nvl(Rcn_Amount,0) + Nvl(Rcn_Extamt,0)) Balance "
                    oraSTR = oraSTR & "      From Recpcollectiondetl Where Rcc_Slno = '" & Replace(recNo, "'", "''") & "' "
                    oraSTR = oraSTR & "     And Nvl(Rcc_Cancel,'N') = 'N'"

                ElseIf mode = "CE" Then
                    Dim subQry As String
                    ' CE: finds detail rows for a module, matched by module serial when one is
                    ' given, otherwise by bill number padded to six digits with zeros.
                    If modulslno.Length > 0 Then
                        subQry = "And Moduleslno = '" & Replace(modulslno, "'", "''") & "' And Modules = '" & Replace(modul, "'", "''") & "'"
                    Else
                        subQry = "And Billno = '" & Replace(invNo.PadLeft(6, "0"), "'", "''") & "' And Modules = '" & Replace(modul, "'", "''") & "'"
                    End If
                    oraSTR = "Select * From Recpcollectiondetl Where Nvl(Rcc_Cancel,'N') = 'N' "
                    ' An optional detail serial narrows the CE result to one line.
                    If rcnslno.Length > 0 Then
                        oraSTR &= " And Rcn_Sl = '" & Replace(rcnslno, "'", "''") & "'"
                    End If
                    oraSTR &= "And Rcc_Slno = '" & Replace(recNo, "'", "''") & "'  " & subQry
                ElseIf mode = "EM" Then
                    oraSTR = " SELECT  NVL(RCN_AMOUNT,0) RCN_AMOUNT,"
                    oraSTR &= "  NVL(RCN_EXTAMT,0) RCN_EXTAMT,"
                    oraSTR &= "  NVL(RCN_PENDAMT,0) RCN_PENDAMT,"
                    oraSTR &= "  NVL(RCN_DISPUT,0) RCN_DISPUT,"
                    oraSTR &= "  NVL(RDN_DISCOUNT,0) RDN_DISCOUNT,"
                    oraSTR &= "    RCC_CLAIMNO,"
                    oraSTR &= "    RJC_CODE,"
                    oraSTR &= "    RJC_REASON,"
                    oraSTR &= "    RCC_REMARKS "
                    oraSTR &= "   FROM RECPCOLLECTIONDETL"
                    oraSTR &= " WHERE NVL(RCC_CANCEL,'N') = 'N' "
                    If recNo.Length > 0 Then
                        oraSTR &= " AND RCC_SLNO ='" & Replace(recNo, "'", "''") & "'"
                    End If
                    If invNo.Length > 0 Then
                        ' In this mode invNo is matched against RCN_SL without padding, unlike the
                        ' Billno match in CE.
                        oraSTR &= " AND RCN_SL ='" & Replace(invNo, "'", "''") & "'"
                    End If

                End If
                oracmd.CommandText = oraSTR

                Using raDr = oracmd.ExecuteReader()
                    dt.Load(raDr)
                End Using

                oraconnection.Close()
                objValue = dt

                Return objValue
            End With

        Catch ex As Exception
            If oratran IsNot Nothing Then oratran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns batch header rows joined to the customer name, with net amounts per payment
    ''' instrument. Mode selects the filter: Rc matches an open batch by padded receipt number, Rcc
    ''' an open batch by serial, and E a finished batch by serial. Any other mode adds no filter
    ''' beyond "not cancelled".
    ''' </summary>
    Public Function CheckBatchEntry(ByVal recNo As String, ByVal mode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim oraSTR As String = ""
        Dim objValue As Object
        Dim oratran As oledb.OleDbTransaction
        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection

                ' Amount is the net received: receipts over five instruments minus refunds over
                ' four, since NEFT has no refund column.
                oraSTR = "Select Rc_No,Rcc_Slno,((Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + NVL(RCN_NEFT,0) ) - "
                oraSTR &= " (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0))) Amount,Rcc_Chqddno, "
                oraSTR &= " (NVL(RCN_CASH,0) - NVL(RFN_CASH,0)) CASH, (NVL(RCN_CHK,0)  - NVL(RFN_CHK,0)) CHEQUE,"
                oraSTR &= " (NVL(RCN_DD,0)   - NVL(RFN_DD,0)) DD,(NVL(RCN_CARD,0) - NVL(RFN_CARD,0)) CARD, "
                oraSTR &= " (NVL(RCN_NEFT,0) ) bank,RCC_NEFTREFNO bankNo, "
                oraSTR &= " Nvl(Rcn_Balamt,0) Balance,Rcc_Finish,Rcc_Finyear,Initcap(Cuc_Name) Cuc_Name "
                oraSTR &= " From Recpcollectionmast,Customer "
                ' Because Customer is inner-joined, a batch whose Cu_Code has no customer row is
                ' not returned.
                oraSTR &= " Where Recpcollectionmast.Cu_Code = Customer.Cu_Code And Nvl(Rcc_Cancel,'N') = 'N' "
                If mode = "Rc" Then
                    oraSTR &= " And Nvl(Rcc_Finish,'N') = 'N' "
                    ' Padding mirrors CheckCountMultipleBatch, so both methods look up the same
                    ' Rc_No for a given input.
                    oraSTR &= " And Rc_No = '" & Replace(recNo.Trim.PadLeft(6, "0"), "'", "''") & "'"
                ElseIf mode = "Rcc" Then
                    oraSTR &= " And Nvl(Rcc_Finish,'N') = 'N' "
                    oraSTR &= " And Rcc_Slno = '" & Replace(recNo, "'", "''") & "'"
                ElseIf mode = "E" Then
                    oraSTR &= " And Nvl(Rcc_Finish,'N') = 'Y' "
                    oraSTR &= " And Rcc_Slno = '" & Replace(recNo, "'", "''") & "'"
                End If

                oracmd.CommandText = oraSTR

                Using raDr = oracmd.ExecuteReader()
                    dt.Load(raDr)
                End Using

                oraconnection.Close()
                Return dt
            End With

        Catch ex As Exception
            If oratran IsNot Nothing Then oratran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets Rcn_Balamt on the batch with the given serial inside a transaction. The function is
    ''' declared Boolean, so the Nothing returned on failure reaches the caller as False.
    ''' </summary>
    Public Function UpdateCollectnBalnc(ByVal balAmount As String, ByVal rccSlno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim oraconnection As New OleDb.OleDbConnection
        Dim oracmd As New OleDb.OleDbCommand
        Dim raDr As OleDb.OleDbDataReader
        Dim str As String = ""
        Dim oraSTR As String = ""
        Dim strErrMsg As String = ""
        Dim oratran As oledb.OleDbTransaction
        Try
            With objAppSettings

                oraconnection.ConnectionString = .GetConnectionString()
                oraconnection.Open()
                oracmd.Connection = oraconnection
                oratran = oraconnection.BeginTransaction()
                oracmd.Transaction = oratran

                ' balAmount is parsed with invariant culture and Float style, so "150.5" and
                ' "1.505e2" both work. A thousands separator such as "1,000" is rejected, which
                ' makes Parse throw and ends in the Catch block. The decimal is written back with
                ' "." so Oracle reads the literal as a number.
                str = "Update Recpcollectionmast Set Rcn_Balamt = " & Decimal.Parse(balAmount, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
                str = str & " Where Rcc_Slno = '" & Replace(rccSlno, "'", "''") & "'"
                oracmd.CommandText = str
                oracmd.ExecuteNonQuery()

                ' The update becomes permanent only here; any exception before this point rolls it
                ' back in Catch.
                oratran.Commit()
                oraconnection.Close()
                Return True
            End With

        Catch ex As Exception
            If oratran IsNot Nothing Then oratran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconnection.Dispose()
        End Try
    End Function

End Class
