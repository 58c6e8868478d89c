' Reads pharmacy and diagnosis data. Each public function opens its own OLE DB connection from the
' AppSettings connection string, runs one parameterised query and disposes the command and
' connection in Finally. The scalar lookups return one string from a bill, customer or barcode
' row. The Load and Get functions fill a DataTable with ICD codes, ePrescription diagnoses,
' medicine lines, a request header or category matches. No state is kept between calls, so they
' can run in any order. Every function catches any exception, logs the method name, message and
' the current request's RawUrl through AppSettings, and returns Nothing instead of a result.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.BusinessProperties

Partial Public Class PharmacyDAL


    ''' <summary>
    ''' Returns BMC_CACR for the bill matching the serial number and code, or "" when that column is
    ''' NULL. It returns Nothing on error and also when no bill row matches, because ExecuteScalar
    ''' then yields Nothing, which IsDBNull does not count as DBNull.
    ''' </summary>
    Public Function GetPaymentMode(ByVal bmcslno As String, ByVal mhcode As String) As String
        Dim cnn As New OleDbConnection()
         Dim cmd As New OleDbCommand()
         Dim objTran As OleDbTransaction
         Dim objAppSetting As New AppSettings
         Dim cuVal As String
         Dim cucode As String = ""
         cuVal = ""
        Try
            cnn.ConnectionString = objAppSetting.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            ' From here on the connection has a pending local transaction, and OLE DB refuses to
            ' execute a command on it unless the command carries that transaction; that is why it
            ' is assigned straight away.
            objTran = cnn.BeginTransaction
            cmd.Transaction = objTran

            cucode = "select BMC_CACR from billmast where bmc_slno=? and mh_code= ? "

            cmd.CommandText = cucode
            ' OLE DB binds ? markers by position, not by name, so values must be added in the
            ' order the markers appear; If(...,"") sends an empty string in place of Nothing.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The query is executed twice: first only to test for DBNull, then again to read the
            ' value into cuVal.
            If Not IsDBNull(cmd.ExecuteScalar()) Then
                cuVal = cmd.ExecuteScalar()
            End If
            Return cuVal
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                         " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                         " , Exception: " + ex.Message + " Exception Path : " + _
                                         System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ' Disposing the connection closes it, and an uncommitted transaction is rolled back at
            ' that point; only a SELECT ran, so nothing is undone.
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns CUC_INSURANCE for the customer code, counting only rows with CUC_STATUS 'Y'. An
    ''' inactive or unknown code gives Nothing, and a NULL column gives "".
    ''' </summary>
    Public Function GetInsuredCustomer(ByVal cucode As String) As String
        Dim cnn As New OleDbConnection()
         Dim cmd As New OleDbCommand()
         Dim objTran As OleDbTransaction
         Dim objAppSetting As New AppSettings
         Dim cuVal As String
         Dim ptno As String = ""
         cuVal = ""
        Try
            cnn.ConnectionString = objAppSetting.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            ' Same pattern as the bill lookup: the command must carry the connection's pending
            ' transaction before it can execute.
            objTran = cnn.BeginTransaction
            cmd.Transaction = objTran

            ptno = "SELECT CUC_INSURANCE FROM customer WHERE CU_CODE=? AND CUC_STATUS='Y'  "

            cmd.CommandText = ptno
            cmd.Parameters.AddWithValue("?", If(cucode, ""))
            If Not IsDBNull(cmd.ExecuteScalar()) Then
                cuVal = cmd.ExecuteScalar()
            End If
            Return cuVal
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                         " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                         " , Exception: " + ex.Message + " Exception Path : " + _
                                         System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns PDN_BARCODE for the item, narrowed by document type, document number and item serial
    ''' only when those arguments are non-empty. It returns Nothing on error or when no row matches.
    ''' </summary>
    Public Function GetBarCodeByMedicine(ByVal itcode As String, ByVal doctype As String, ByVal docno As String, ByVal itcslno As String) As String
        Dim cnn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim objTran As OleDbTransaction
        Dim objAppSetting As New AppSettings
        Dim barCode As String
        Dim strSql As String = ""
        barCode = ""
        Try
            cnn.ConnectionString = objAppSetting.GetConnectionString()
            cnn.Open()

            cmd.Connection = cnn
            objTran = cnn.BeginTransaction
            cmd.Transaction = objTran
            ' The item-code marker always comes first, so its value is bound before the optional
            ' ones; this keeps markers and parameters in the same positional order.
            strSql = "SELECT nvl(PDN_BARCODE,'')PDN_BARCODE FROM PSTBARCODE WHERE IT_CODE=?  "
            cmd.Parameters.AddWithValue("?", If(itcode, ""))
            ' In VB a Nothing string compares equal to "", so Nothing also skips a filter.
            ' Example: doctype "X", docno "" and itcslno "3" give "... IT_CODE=? AND ITC_DOCTYPE=?
            ' AND ITC_SLNO=?", with three values bound as item, type, serial.
            If doctype <> "" Then
                strSql += "AND ITC_DOCTYPE=? "
                cmd.Parameters.AddWithValue("?", doctype)
            End If
            If docno <> "" Then
                strSql += "AND ITC_DOCNO=? "
                cmd.Parameters.AddWithValue("?", docno)
            End If
            If itcslno <> "" Then
                strSql += "AND ITC_SLNO=? "
                cmd.Parameters.AddWithValue("?", itcslno)
            End If
            cmd.CommandText = strSql
            ' When several rows match, ExecuteScalar takes the first column of the first row
            ' returned, and no ORDER BY decides which row that is.
            If Not IsDBNull(cmd.ExecuteScalar()) Then
                barCode = cmd.ExecuteScalar()
            End If
            Return barCode
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                         " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                         " , Exception: " + ex.Message + " Exception Path : " + _
                                         System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmd.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient's billed diagnoses for the session hospital code. Each row carries the
    ''' description, ICD version, exclusion flag, the doctor's favourite flag and whether the
    ''' outpatient diagnosis was verified.
    ''' </summary>
    Public Function LoadDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ByVal ModuleName As String, ByVal ModuleNo As String, ByVal BillNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim BCVerify As String = ""
        Dim clincialUser As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()
            ' The clinical user value is concatenated into the SQL text in front of OPDIAGNOSIS
            ' rather than bound as a parameter.
            clincialUser = objAppSettings.GetClinicalUser()
            cmd.Connection = cnOLEDB
            ' Missing report and principal flags both default to 2, and the rows are ordered by
            ' that principal level at the end.
            sSQL = " Select DISTINCT A.ICD_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,nvl(A.ODN_PRINCIPAL,2) ICD_LEVEL, "
            sSQL += " B.ICC_DESC ICD_DESC,B.ICC_VERSION ICD_VERSION,decode(DR.do_code,null,'N','Y') favourite,NVL(B.ICC_ICDEXCLUDE,'N') IcdExcluded, "
            ' The verification flag is read from the first OPDIAGNOSIS row (ROWNUM = 1) for the
            ' same patient and code, and is 'N' when there is none.
            sSQL += " NVL((SELECT OPC_VERIFY FROM " + clincialUser + " OPDIAGNOSIS C WHERE PT_NO = ? AND C.ICD_CODE = A.ICD_CODE AND ROWNUM = 1),'N') AS OPC_VERIFY "
            sSQL += " from OPBillDiagnosis A,ICDSCODES B,DRICD DR "
            sSQL += " where A.PT_NO = ?"
            sSQL += " AND A.ICD_CODE = B.IC_CODE "
            ' DRICD is outer-joined on the code and the doctor, so favourite is 'Y' when DoCode
            ' has the code among his favourites and 'N' when he has not. DISTINCT folds the
            ' duplicates that several DRICD rows would create.
            sSQL += " AND A.ICD_CODE = DR.IC_CODE(+) "
            sSQL += " AND DR.DO_CODE(+) = ? "
            sSQL += " AND A.ODC_MHCODE = ? "
            sSQL += " order by ICD_LEVEL "
            cmd.CommandText = sSQL
            ' Four markers take four values in marker order: the patient number for the
            ' verification subquery, the patient number again for the main filter, the trimmed
            ' doctor code for the DRICD outer join, and the session hoCode for ODC_MHCODE.
            cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmd.Parameters.AddWithValue("?", If(DoCode, "").Trim)
            ' CStr of a missing session entry gives Nothing, and appending "" turns it into an
            ' empty string before binding.
            cmd.Parameters.AddWithValue("?", CStr(System.Web.HttpContext.Current.Session("hoCode")) & "")
            ' DataTable.Load reads every row and builds the columns from the reader schema, so
            ' callers see the SQL aliases as column names.
            Using objReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(objReader)
            End Using
            cnOLEDB.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''' ''''''''''''''''''''''''''''''''''''''''''Diagnosis''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function LoadDiagnosis(ByVal drslno As String) As DataTable
        ' Lists the preauthorisation diagnoses of one drug request, primary first, each with its
        ' ICD description. It also builds a count of uploaded ePrescription diagnoses with the
        ' same code, plus constant state columns for the caller's grid.
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim BCVerify As String = ""
        Dim clincialUser As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()
            clincialUser = objAppSettings.GetClinicalUser()
            cmd.Connection = cnOLEDB

            sSQL = "SELECT ICDSCODES.ICC_DESC, "
            sSQL += "  ERXPREAUTHDIAGNOSIS.DIA_CODE, "
            sSQL += "  ERXPREAUTHDIAGNOSIS.DIA_TYPE, "
            sSQL += "  ERXPREAUTHDIAGNOSIS.DR_SLNO, "
            sSQL += "  NVL( "
            ' COUNT(*) always returns a number. DIA_COUNT is 0 when no ERXDIAGNOSIS row of this
            ' code belongs to an upload whose reference number matches a request with this
            ' DR_SLNO.
            sSQL += "  (SELECT NVL(COUNT(*),0) "
            sSQL += "  FROM ERXDIAGNOSIS, "
            sSQL += "    ERXUPLOADMAST, "
            sSQL += "    PATDRGREQMST "
            sSQL += "  WHERE ERXPREAUTHDIAGNOSIS.DIA_CODE = ERXDIAGNOSIS.DIA_CODE "
            sSQL += "  AND ERXDIAGNOSIS.ERXUPID          = ERXUPLOADMAST.ERXUPID "
            sSQL += "  AND PATDRGREQMST.ERXREFNO        = ERXUPLOADMAST.ERXREFNO "
            sSQL += "  AND PATDRGREQMST.DR_SLNO          = ? "
            sSQL += "  ),0) DIA_COUNT, "
            ' DIA_TYPE 1 is labelled PRIMARY, and any other value, NULL included, is labelled
            ' SECONDARY. Saved '1', Removed '0' and Edited '1' are constants. ROWNUM is assigned
            ' before ORDER BY, so ItemSlno numbers rows in fetch order, not necessarily in the
            ' sorted order.
            sSQL += "  case when ERXPREAUTHDIAGNOSIS.DIA_TYPE =1 then 'PRIMARY' ELSE 'SECONDARY'  end as DIA_TYPEDESC,'1' Saved,'0' Removed,'1' Edited,(rownum) ItemSlno ,'' ProMastSlNo "
            sSQL += "FROM ERXPREAUTHDIAGNOSIS, "
            sSQL += "  ICDSCODES "
            sSQL += "WHERE ( ERXPREAUTHDIAGNOSIS.DIA_CODE = ICDSCODES.IC_CODE ) "
            sSQL += "AND ( ERXPREAUTHDIAGNOSIS.DR_SLNO    = ? ) "
            sSQL += "ORDER BY ERXPREAUTHDIAGNOSIS.DIA_TYPE ASC"
            cmd.CommandText = sSQL
            ' The first value binds the request serial inside the DIA_COUNT subquery; the second
            ' binds the one in the outer WHERE.
            cmd.Parameters.AddWithValue("?", If(drslno, ""))
            cmd.Parameters.AddWithValue("?", If(drslno, ""))
            Using objReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(objReader)
            End Using
            cnOLEDB.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the medicine lines of one drug request with item and category names, dosage,
    ''' quantities, rate, discounts and prescriber flag. Lines whose item has no MEDDESC row, or
    ''' whose category has no MEDCATEGORY row, are dropped by the inner joins.
    ''' </summary>
    Public Function LoadERXMedicineDetails(ByVal drslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim BCVerify As String = ""
        Dim clincialUser As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()
            clincialUser = objAppSettings.GetClinicalUser()
            cmd.Connection = cnOLEDB

            sSQL = "SELECT PATDRGREQDET.CM_CODE CM_CODE,NVL(MEDCATEGORY.MCC_ALIAS,'')MCC_ALIAS,MEDCATEGORY.MC_CODE, "
            sSQL += "  nvl(meddesc.itc_desc,'')itc_desc, nvl(meddesc.ITC_ALIAS,'')ITC_ALIAS, "
            sSQL += "  PATDRGREQDET.IT_CODE, "
            sSQL += "  nvl(PATDRGREQDET.DOSAGE,'')DOSAGE, "
            sSQL += "  nvl(PATDRGREQDET.DURATION,'0')DURATION, "
            sSQL += "  nvl(PATDRGREQDET.DRN_QTY,0)DRN_QTY , "
            ' Subtracts the ePrescription deducted quantity, read as 0 when NULL. For example,
            ' DRN_QTY 10 with 3 deducted gives 7. A NULL DRN_QTY makes this column NULL, even
            ' though the DRN_QTY column itself shows 0.
            sSQL += "  PATDRGREQDET.DRN_QTY - (NVL(ptn_erx_deductqty,0)) DRNQTY_ORIGINAL, "
            sSQL += "  nvl(PATDRGREQDET.ITN_RATE,0)ITN_RATE, "
            sSQL += "  PATDRGREQDET.INSTRUCTION, "
            sSQL += "  PATDRGREQDET.DR_SLNO , "
            ' doctor_prescription is 'Y' whenever clinician holds any value other than NULL or
            ' 'N'.
            sSQL += "  DECODE(NVL(clinician,'N'),'N','N','Y') doctor_prescription, "
            ' qoh is always 0 and sel always 'Y'. The query computes neither value; it only gives
            ' the table these columns.
            sSQL += "  0 qoh, "
            sSQL += "  ptn_erx_deductqty, "
            sSQL += "  ptc_erx_modifyuscode, "
            sSQL += "  DRC_MARK, "
            sSQL += "  'Y' sel , "
            sSQL += "  Patdrgreqdet.remarks remarks, "
            sSQL += "  PATDRGREQDET.vsn_qty, "
            sSQL += "  nvl(PATDRGREQDET.days,0)days , "
            sSQL += "  nvl(PATDRGREQDET.ptn_disamt,0) ptn_disamt, "
            sSQL += "  nvl(PATDRGREQDET.ptn_disper,0) ptn_disper, "
            sSQL += "  nvl(act_code,'') act_code "
            ' The doubled quotes put a quoted identifier into the SQL. In Oracle a quoted
            ' all-uppercase name refers to the same table as the unquoted name.
            sSQL += "FROM ""PATDRGREQDET"" , "
            sSQL += "  MEDDESC,MEDCATEGORY "
            sSQL += "WHERE ""PATDRGREQDET"".IT_CODE = MEDDESC.IT_CODE AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE  "
            sSQL += "AND patdrgreqdet.dr_slno       = ? "
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("?", If(drslno, ""))
            Using objReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(objReader)
            End Using
            cnOLEDB.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the header of one drug request: the salutation and patient or stored name, doctor
    ''' and doctor name, formatted date, priority, cancel flag, ePrescription reference, member and
    ''' Emirates IDs. It also returns the insurance customer, scheme code and customer name derived
    ''' from the request's insurance serial.
    ''' </summary>
    Public Function LoadERXPatientDetails(ByVal drslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim BCVerify As String = ""
        Dim clincialUser As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()
            clincialUser = objAppSettings.GetClinicalUser()
            cmd.Connection = cnOLEDB

            sSQL = "SELECT PATDRGREQMST.PT_NO, "
            ' The request's own salutation code overrides the patient's, and the same NVL feeds
            ' the salutation lookup.
            sSQL += "  NVL(PATDRGREQMST.drc_sacode, patient.sa_code) SA_CODE, "
            sSQL += "  (SELECT sac_alias "
            sSQL += "  FROM salutation "
            sSQL += "  WHERE sa_code= NVL(PATDRGREQMST.drc_sacode, patient.sa_code) "
            sSQL += "  ) "
            sSQL += "  || ' ' "
            ' With no PT_NO the request's stored name is used, otherwise the registered patient's
            ' name. Oracle's || treats a NULL salutation as empty, which leaves a leading space.
            sSQL += "  || DECODE(NVL(PATDRGREQMST.pt_no, 'N'),'N', PATDRGREQMST.drc_PTNAME, PATIENT.PTC_PTNAME ) PTC_PTNAME, "
            sSQL += "  PATDRGREQMST.DO_CODE, "
            ' The date comes back as text, day/month/year on a 12-hour clock with AM/PM, so
            ' callers receive a string, not a date.
            sSQL += "  TO_CHAR(PATDRGREQMST.DRD_DATE,'dd/mm/yyyy hh:mi:ss AM')DRD_DATE, "
            sSQL += "  PATDRGREQMST.PH_CODE, "
            sSQL += "  PATDRGREQMST.DRC_PRIORITY, "
            sSQL += "  PATDRGREQMST.IP_NO, "
            sSQL += "  PATDRGREQMST.DR_SLNO, "
            sSQL += "  PATDRGREQMST.DRC_CANCEL, "
            sSQL += "  PATDRGREQMST.OU_CODE, "
            sSQL += "  PATDRGREQMST.US_CODE, "
            ' This column has no alias, so its DataTable column is named after the expression
            ' Oracle reports.
            sSQL += "  NVL(PATDRGREQMST.BMC_SLNO,'N'), "
            sSQL += "  PATDRGREQMST.ERXREFNO , "
            sSQL += "  PATDRGREQMST.MEMBERID , "
            sSQL += "  PATDRGREQMST.EMIRATESID , "
            ' The customer is the TPA's when a TPA is linked to the insurance row, otherwise the
            ' insurer's. Each scalar subquery must return at most one row; otherwise Oracle raises
            ' an error, which the Catch turns into Nothing.
            sSQL += "  (SELECT NVL(tpamaster.cu_code, INSURANCEMASTER.CU_CODE) "
            sSQL += "  FROM PATINSURANCE, "
            sSQL += "    INSURANCEMASTER, "
            sSQL += "    tpamaster "
            sSQL += "  WHERE PATINSURANCE.tp_CODE=tpamaster.tp_CODE(+) "
            sSQL += "  AND PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
            sSQL += "  AND PATINSURANCE.INS_SLNO = PATDRGREQMST.INS_SLNO "
            sSQL += "  ) cu_code , "
            ' The scheme code comes from the TPA when INC_SCHEMEBASEDON is 'T'. Any other value,
            ' with NULL read as 'P', takes sc_code from the policy join.
            sSQL += "  (SELECT DECODE(NVL(PATINSURANCE.INC_SCHEMEBASEDON,'P'),'T', tpamaster.tpa_sccode,sc_code) "
            sSQL += "  FROM PATINSURANCE, "
            sSQL += "    POLICYMASTER , "
            sSQL += "    TPAMASTER "
            sSQL += "  WHERE PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+) "
            sSQL += "  AND PATINSURANCE.PO_CODE   =POLICYMASTER.PO_CODE "
            sSQL += "  AND PATINSURANCE.IN_CODE   =POLICYMASTER.in_code "
            sSQL += "  AND PATINSURANCE.INS_SLNO  = PATDRGREQMST.INS_SLNO "
            sSQL += "  ) SC_CODE, "
            sSQL += "  PATDRGREQMST.INS_SLNO, "
            sSQL += "  (SELECT doc_name "
            sSQL += "  FROM doctor "
            ' The doctor subquery also filters on the request serial, so it takes the first bound
            ' value; the second goes to the outer WHERE.
            sSQL += "  WHERE do_code = NVL(PATDRGREQMST.DO_CODE,'') and PATDRGREQMST.DR_SLNO  = ? "
            sSQL += "  )doc_name, "
            sSQL += "  (SELECT NVL(customer.CUC_NAME, '') "
            sSQL += "  FROM PATINSURANCE, "
            sSQL += "    INSURANCEMASTER, "
            sSQL += "    tpamaster,customer "
            sSQL += "  WHERE PATINSURANCE.tp_CODE=tpamaster.tp_CODE(+) "
            sSQL += "  AND PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
            sSQL += "  AND PATINSURANCE.INS_SLNO = PATDRGREQMST.INS_SLNO "
            sSQL += "  AND INSURANCEMASTER.cu_code = customer.cu_code "
            sSQL += "  ) CUC_NAME  "
            sSQL += "FROM patient, "
            sSQL += "  PATDRGREQMST, "
            sSQL += "  PATINSURANCE "
            ' Both outer joins keep the request row when no patient or insurance record exists, so
            ' such requests still return one header row.
            sSQL += "WHERE ( PATDRGREQMST.PT_NO  = PATIENT.PT_NO(+) ) "
            sSQL += "AND ( PATDRGREQMST.INS_SLNO = PATINSURANCE.INS_SLNO(+)) "
            sSQL += "AND ( PATDRGREQMST.DR_SLNO  = ?)"

            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("?", If(drslno, ""))
            cmd.Parameters.AddWithValue("?", If(drslno, ""))
            Using objReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(objReader)
            End Using
            cnOLEDB.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Searches ICD codes, matching filter against the description and codefilter against the code,
    ''' and returns at most 50 rows.
    ''' </summary>
    Public Function GetItems(ByVal DoCode As String, ByVal PtNo As String, ByVal sMode As String, ByVal OPIP As String, Optional ByVal EntryMode As String = "", Optional ByVal filter As String = "", Optional ByVal codefilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim BCVerify As String = ""
        Dim clincialUser As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()
            clincialUser = objAppSettings.GetClinicalUser()
            cmd.Connection = cnOLEDB

            sSQL = "SELECT   IC_CODE, "
            sSQL += "  ICC_DESC, "
            sSQL += "  ICC_ALIAS, "
            sSQL += "  IT_CODE, "
            sSQL += "  ICC_STATUS, "
            sSQL += "  ICC_VERSION, "
            sSQL += "  ICC_ORGICDCODE, "
            sSQL += "  ICC_ICDEXCLUDE "
            sSQL += "FROM ICDSCODES "
            sSQL += "WHERE "
            ' 1=1 lets the word filters below start with AND. The wrap after the sort keeps the
            ' first 50 matches alphabetically.
            sSQL += " 1=1"

            ' Each space-separated word must occur somewhere in the upper-cased description, in
            ' any order. Example: filter "acute otitis" appends " AND (upper(ICC_DESC) like ? and
            ' upper(ICC_DESC) like ?) " bound to "%ACUTE%" and "%OTITIS%". Two spaces in a row
            ' give an empty word, whose "%%" matches any non-null description. A Nothing filter
            ' throws on Length, so the method returns Nothing.
            If filter.Length > 0 Then
                Dim words() As String = filter.ToUpper.Split(" "c)
                For i As Integer = 0 To words.Length - 1
                    sSQL = sSQL & If(i = 0, " AND (", " and ") & "upper(ICC_DESC) like ?"
                    cmd.Parameters.AddWithValue("?", "%" & words(i) & "%")
                Next
                sSQL = sSQL & ") "
            End If
            ' Code words work the same way against IC_CODE and are ANDed with the description
            ' words. Their values are added after the description values, matching marker order.
            ' With both filters empty, the first 50 codes by description are returned.
            If codefilter.Length > 0 Then
                Dim words() As String = codefilter.ToUpper.Split(" "c)
                For i As Integer = 0 To words.Length - 1
                    sSQL = sSQL & If(i = 0, " AND (", " and ") & "upper(IC_CODE) like ?"
                    cmd.Parameters.AddWithValue("?", "%" & words(i) & "%")
                Next
                sSQL = sSQL & ") "
            End If
            sSQL += " order by ICC_DESC "
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            cmd.CommandText = sSQL
            Using objReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(objReader)
            End Using
            cnOLEDB.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active medicine categories whose alias contains Searchval, the first 50 by alias.
    ''' </summary>
    Public Function GetMedicineListAias(Optional ByVal Searchval As String = "") As DataTable
        ' Unlike the ICD search, the alias match is not upper-cased, so the search compares
        ' MCC_ALIAS as stored.
        Dim objDt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cnOLEDB As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim strSql As String = ""
        Try
            cnOLEDB.ConnectionString = objAppSettings.GetConnectionString()
            cnOLEDB.Open()

            cmd.Connection = cnOLEDB

            strSql = "SELECT MCC_ALIAS, MC_CODE, "
            strSql += "  MCC_DESC "
            strSql += "FROM MEDCATEGORY "
            strSql += "WHERE MCC_STATUS='Y' "
            strSql &= "AND (MCC_ALIAS LIKE ?)"
            strSql += "  ORDER BY MCC_ALIAS ASC "
            ' The sort must stay inside the subquery, because ROWNUM at the same level is assigned
            ' before ORDER BY.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            cmd.CommandText = strSql
            ' An empty or Nothing Searchval yields "%%", which matches every non-null alias, so
            ' the call then lists the first 50 active categories.
            cmd.Parameters.AddWithValue("?", "%" & Searchval & "%")
            Using ObjReader As OleDbDataReader = cmd.ExecuteReader
                objDt.Load(ObjReader)
            End Using
            cnOLEDB.Close()

            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + _
                                          " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                          " , Exception: " + ex.Message + " Exception Path : " + _
                                          System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cnOLEDB.Dispose()
        End Try

    End Function
End Class
