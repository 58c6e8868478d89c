' Prescription data access for a web session: it reads booking tokens, external pharmacies, past
' visits and past prescription lines, and writes prescription templates and consultation review
' dates. Each method opens its own connection from AppSettings, refreshes the shared sClinicalUser
' value that prefixes clinical table names, and on an exception logs through
' AppSettings.SaveTextToFile and returns a sentinel instead of throwing. Writes run inside one
' transaction per call. SaveReviewdt hands its connection and transaction to OpConsultDAL so a
' newly created consultation and its review date commit together. NullToEmpty is applied to most
' bound values so Nothing is never passed as a parameter.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Globalization


Partial Public Class PrescriptionDAL


#Region "Public Function GetToken(string DoCode, string ptno, DateTime ReviewDate)"

    ''' <summary>
    ''' Returns the DON_TOKEN booked for a doctor and patient on a given day, or an empty string
    ''' when no row matches or the query fails.
    ''' </summary>
    Public Function GetToken(DoCode As String, ptno As String, ReviewDate As DateTime) As String

        Dim method As String = ""
        Dim AppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()

        ' The nested Using blocks dispose the command and connection on every exit, including both
        ' Return statements.
        Using conn
            Using cmd
                Try

                    conn.ConnectionString = AppSettings.GetConnectionString()
                    conn.Open()
                    cmd.Connection = conn
                    sClinicalUser = AppSettings.GetClinicalUser

                    ' The date is written with the invariant culture in dd/MM/yyyy, which matches
                    ' the to_date mask, so the server culture cannot change how the day is read.
                    method = "SELECT DON_TOKEN FROM ADVBOOKBLCK WHERE PTD_DATE=to_date('" & ReviewDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                    method &= "AND DO_CODE=? and pt_no=?"
                    cmd.CommandText = method
                    ' OleDb binds ? placeholders by position, so DoCode must be added before ptno
                    ' to match DO_CODE=? and pt_no=?.
                    cmd.Parameters.AddWithValue("DoCode", NullToEmpty(DoCode))
                    cmd.Parameters.AddWithValue("ptno", NullToEmpty(ptno))

                    ' ExecuteScalar yields the first column of the first row; with no row it gives
                    ' Nothing, and concatenating that with "" gives "".
                    Return cmd.ExecuteScalar & ""

                Catch ex As Exception
                    ' A failure and a missing token both reach the caller as an empty string.
                    AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    Return ""
                End Try
            End Using
        End Using

    End Function
#End Region

#Region "SavePrescriptionTemplate"
    ''' <summary>
    ''' Saves a named prescription template and returns "A" if the name already exists, "S" on
    ''' success and "E" on any exception. An empty medicine list commits an empty transaction and
    ''' still returns "S" without writing anything.
    ''' </summary>
    Public Function SavePrescriptionTemplate(_MedicineDtoList As List(Of MedicineDto), sTemplateName As String, Optional _sDocode As String = "") As String
        Dim AppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim DbFunctions As New ClassDbFunctions()
        Dim MasterNo As Integer
        Dim TransactionStart As OleDbTransaction
        Dim ClassDbFunctions As New ClassDbFunctions()
        Dim Sno As Integer = 0
        Dim strSql, retval As String
        Dim MedicineDto As MedicineDto
        strSql = ""
        retval = ""
        Using conn
            Using cmd
                Try
                    sClinicalUser = AppSettings.GetClinicalUser()
                    conn.ConnectionString = AppSettings.GetConnectionString()

                    conn.Open()
                    cmd.Connection = conn
                    ' Every statement below shares this transaction, so the header, detail and
                    ' link rows are committed or discarded as one unit.
                    TransactionStart = conn.BeginTransaction()
                    cmd.Transaction = TransactionStart
                    If _MedicineDtoList.Count() > 0 Then

                        strSql = "Select count(Co_Code) from Commonmedicinemast where Coc_Desc='" & Replace(sTemplateName.Trim().ToUpper(), "'", "''") & "'"
                        cmd.CommandText = strSql
                        MasterNo = cmd.ExecuteScalar()
                        ' Only a SELECT has run at this point, so returning "A" leaves nothing
                        ' written.
                        If MasterNo > 0 Then
                            Return "A"
                        End If

                        ' retval is the new template code. It is reused as Co_Code and as the
                        ' alias in this header and in every detail and link row below.
                        retval = ClassDbFunctions.GetMasterMaxNo(sTemplateName, "COMMONMEDICINEMAST", "CO_CODE", 4, "")

                        strSql = "Insert Into Commonmedicinemast (Co_Code,Coc_Desc,Coc_Alias,Coc_Status,Coc_Mhcode,Us_Code,Cod_Eddate,COC_PRIVATEDOCODE) "
                        strSql &= "Values('" & retval & "','" & Replace(sTemplateName.Trim().ToUpper(), "'", "''") & "', "
                        strSql &= "'" & retval & "','Y',?, "
                        strSql &= "?,sysdate,?)"
                        cmd.CommandText = strSql
                        ' The same command object is reused for each statement, so old parameters
                        ' must be cleared or the positional ? bindings would shift.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("HoCode", NullToEmpty(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("UserCode", NullToEmpty(HttpContext.Current.Session("UserCode")))
                        cmd.Parameters.AddWithValue("DoCode", NullToEmpty(_sDocode))
                        cmd.ExecuteNonQuery()

                        ' One detail row per medicine. Sno numbers them 1, 2, 3 in list order, so
                        ' the third medicine gets con_sortorder 3.
                        For Each MedicineDto In _MedicineDtoList

                            Sno = Sno + 1
                            strSql = "Insert Into Commonmedicinedetl (Co_Code,It_Code,Con_Qty,Cod_Eddate,Con_Dscode, "
                            strSql &= "Con_Mrcode,Con_Rmcode,Con_Cmcode,Con_Mccode,Insulindosage, "
                            strSql &= "Con_Number,Con_Days,Con_Mhcode,con_uncode,con_sortorder) Values('" & retval & "',?, "
                            strSql &= "?,sysdate, "
                            strSql &= "?,?,?,?,'', "
                            ' Qty is written inline as Con_Number and also bound as Con_Qty. The
                            ' nine ? placeholders map in order to ItCode, ConQty, DsCode, MrCode,
                            ' RmCode, CmCode, ConDays, HoCode and UnCode, with the two empty
                            ' literals filling Con_Mccode and Insulindosage.
                            strSql &= "''," & MedicineDto.Qty & ",?,?,?," & Sno & ")"

                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("ItCode", NullToEmpty(MedicineDto.MedicineCode))
                            cmd.Parameters.AddWithValue("ConQty", MedicineDto.Qty)
                            cmd.Parameters.AddWithValue("DsCode", NullToEmpty(MedicineDto.FrequencyCode))
                            cmd.Parameters.AddWithValue("MrCode", NullToEmpty(MedicineDto.DefaultRouteCode))
                            cmd.Parameters.AddWithValue("RmCode", NullToEmpty(MedicineDto.RemarksCode))
                            cmd.Parameters.AddWithValue("CmCode", NullToEmpty(MedicineDto.GenericCode))
                            cmd.Parameters.AddWithValue("ConDays", NullToEmpty(MedicineDto.Period))
                            cmd.Parameters.AddWithValue("HoCode", NullToEmpty(HttpContext.Current.Session("HoCode")))
                            cmd.Parameters.AddWithValue("UnCode", NullToEmpty(MedicineDto.UnCode))
                            cmd.ExecuteNonQuery()
                        Next


                        ' Registers the template for the session's hospital (HoCode) as active.
                        strSql = "Insert Into Commonmedicinemast_Multi(Co_Code,Mh_Code,Mh_Status,Us_Code,Co_Eddate) "
                        strSql &= "Values('" & retval & "',?,'Y',?,sysdate) "
                        cmd.CommandText = strSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("HoCode", NullToEmpty(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("UserCode", NullToEmpty(HttpContext.Current.Session("UserCode")))
                        cmd.ExecuteNonQuery()

                        ' Links the template to the session's DoCode. The header's
                        ' COC_PRIVATEDOCODE instead takes the _sDocode argument.
                        strSql = "Insert Into PrescTemplateDocWise(Co_Code,Mh_Code,Do_Code,pdc_Status,Us_Code,pdd_Eddate) "
                        strSql &= "Values('" & retval & "',?,?, "
                        strSql &= "'Y',?, sysdate)"
                        cmd.CommandText = strSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("HoCode", NullToEmpty(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("DoCode", NullToEmpty(HttpContext.Current.Session("DoCode")))
                        cmd.Parameters.AddWithValue("UserCode", NullToEmpty(HttpContext.Current.Session("UserCode")))
                        cmd.ExecuteNonQuery()

                    End If
                    ' The commit runs only after all four kinds of insert succeed. Any exception
                    ' jumps to the rollback, so a header is never kept without its details.
                    TransactionStart.Commit()
                    conn.Close()
                    Return "S"
                Catch ex As Exception
                    If TransactionStart IsNot Nothing Then
                        If TransactionStart IsNot Nothing Then TransactionStart.Rollback()
                    End If
                    AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    Return "E"
                End Try
            End Using
        End Using

    End Function
#End Region

#Region "GetExternalPharmacy"
    ''' <summary>
    ''' Lists active external pharmacies sorted by description, optionally narrowed to one code;
    ''' returns Nothing on error. A null EPC_STATUS counts as 'N', so such rows are excluded.
    ''' </summary>
    Public Function GetExternalPharmacy(EPcode As String) As DataTable
        Dim AppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim dt As New DataTable()
        Dim method As String = ""

        Try
            conn.ConnectionString = AppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = AppSettings.GetClinicalUser
            cmd.Connection = conn
            method = "select EP_CODE, EPC_DESC, EPC_ALIAS, EPC_ADDRESS, EPC_EMAIL  "
            method &= " from EXTPHARMACY where nvl(EPC_STATUS,'N')='Y'  "
            ' In VB a Nothing string compares equal to "", so both Nothing and "" skip the filter
            ' and return every active pharmacy.
            If EPcode <> "" Then
                method &= " AND EP_CODE=? "
                ' The parameter is added only when its placeholder is appended, keeping the
                ' placeholder and parameter counts equal.
                cmd.Parameters.AddWithValue("EPcode", EPcode)
            End If
            method &= " order by EPC_DESC "
            cmd.CommandText = method
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' With no Using here, the Finally block is what releases the command and connection on
            ' both the success and error paths.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "LoadLastvisitdate"
    ''' <summary>
    ''' Lists one patient's consultations in a date range that have at least one prescription line,
    ''' newest first, using the Oracle provider with named :parameters.
    ''' </summary>
    Public Function LoadLastvisitdate(PT_NO As String, Do_Code As String, FDate As Date, TDate As Date) As DataTable
        Dim AppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim method As String = ""
        Dim cmd As New OracleCommand()
        Dim conn As New OracleConnection()

        Try
            conn.ConnectionString = AppSettings.GetConnectionStringForFunc()
            conn.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            cmd.Connection = conn
            ' Joining to OPMEDICINEPRESC repeats a consultation once per medicine line. The GROUP
            ' BY collapses these back to one row per visit, taking the highest VSC_SLNO.
            method = "  Select A.OPN_KEY, Max(A.VSC_SLNO) VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate,A.US_CODE UserCode,A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality,A.OPC_DISPOSAL,MHC_DESC,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,A.opc_mhcode from  "
            method &= " " & sClinicalUser & "oppatientconsult A,Doctor B,Speciality C,MULTIHOSPITAL D,salutation E," & sClinicalUser & "OPMEDICINEPRESC G where   "
            method &= "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and B.SA_CODE=E.SA_CODE(+) and "
            method &= "  A.opn_key =G.OPN_KEY  and "
            method &= "A.opc_mhcode=D.mh_code and "
            ' Drops doctors hidden for that hospital in doctorHideSettings unless the hidden
            ' doctor is the caller, so a doctor always sees their own visits.
            method &= " A.do_code not in(select do_code from " & sClinicalUser & "doctorHideSettings where do_code<>:DoCode1 and dhc_mhcode=A.opc_mhcode) and "
            ' Hidden consultations appear only when they belong to the requesting doctor.
            method &= " (NVL(OPC_HIDDENCONSULTATION,'N')='N' or A.do_code=:DoCode2) and "
            ' trunc drops the time from VSD_DATE and both bounds are inclusive, so a visit late in
            ' the evening of TDate is still returned.
            method &= "  trunc(A.VSD_DATE) BETWEEN TO_DATE('" & FDate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')   "
            method &= " AND TO_DATE('" & TDate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and  "
            method &= "A.PT_NO=:PtNo "
            method &= " Group By A.OPN_KEY,A.PT_NO,A.DO_CODE,A.VSD_DATE,A.US_CODE,A.ENT_DATE,INITCAP(B.DOC_NAME),INITCAP(C.SPC_DESC),A.OPC_DISPOSAL,MHC_DESC,NVL(E.SAC_ALIAS,'Dr'),A.OPC_MHCODE "
            method &= " order by A.VSD_DATE desc,opn_key Desc "
            cmd.CommandText = method
            ' Do_Code is bound once for each named placeholder, :DoCode1 and :DoCode2.
            cmd.Parameters.AddWithValue("DoCode1", NullToEmpty(Do_Code))
            cmd.Parameters.AddWithValue("DoCode2", NullToEmpty(Do_Code))
            cmd.Parameters.AddWithValue("PtNo", NullToEmpty(PT_NO))
            Using dr As OracleDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "LoadPrevPrescriptions"
    ''' <summary>
    ''' Returns the prescription lines of one consultation (OpnKey) with names, units, frequency,
    ''' route, price and a favourite flag. With _RegionalLang "Y" it queries through OracleClient
    ''' and shows the regional-language frequency text; otherwise it uses OleDb.
    ''' </summary>
    Public Function LoadPrevPrescriptions(PT_NO As String, Do_Code As String, Optional OpnKey As Long = 0,
                                          Optional _RegionalLang As String = "N", Optional pharmcywisemed As Boolean = False,
                                          Optional PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim strSql As String = ""

        Dim method As String = ""
        Dim PrevCode As String = ""
        Dim cmdR As New OracleCommand()
        Dim connR As New OracleConnection()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        ' The placeholder syntax must match the provider chosen below: named :parameters for
        ' OracleClient, positional ? for OleDb.
        Dim DoCodeParam As String = If(_RegionalLang = "Y", ":DoCode", "?")
        Dim PharmacyCodeParam As String = If(_RegionalLang = "Y", ":PharmacyCode", "?")

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            If _RegionalLang = "Y" Then
                connR.ConnectionString = AppSettings.GetConnectionStringForFunc()
                connR.Open()
                cmdR.Connection = connR
            End If
            method = "  Select 'OP' Mod, oppatientconsult.VSD_DATE OrderDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
            method &= " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName, "
            method &= " A.IT_CODE ItemCode, "
            method &= " A.VSC_STRENGTH Strength, "
            method &= " A.VSN_QTY Dosage, "
            method &= "  A.OMN_MULTIDOSQTY multidosageqty, "
            ' The multi-dose mark becomes the strings 'true' or 'false', with a null mark treated
            ' as 'N' and so 'false'.
            method &= "  decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            method &= "  A.OMC_MULTIDOSAGE MultiDosage, "
            method &= " C.UNC_ALIAS UOM, "
            method &= " C.UN_CODE UOMCode, "
            If _RegionalLang = "Y" Then
                method &= " nvl(B.DSC_DOSAGEREGLANG,A.INSULINDOSAGE) Frequency, "
            Else
                method &= " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
            End If
            method &= " A.DS_CODE FrequencyCode, "
            method &= " D.MR_DESC Route, "
            method &= " A.mr_code  RouteCode, "
            method &= " A.REMARKS Remarks, "
            method &= " A.VSN_DAYS Period, "
            method &= " A.opn_key opnKey, "
            method &= " A.VSN_NUMBER Total_Qty, "
            method &= " nvl(A.PERIOD_TYPE,'D') PeriodType, "
            ' Period letters are turned into words. A null or unknown letter shows as Days,
            ' matching the 'D' default in PeriodType.
            method &= " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','T','to be continued','Days') PeriodTypeDesc, "
            If SortWithMaxDays <> "" Then
                If SortWithMaxDays = "Y" Then
                    ' TotalD converts each period to days: 2 weeks give 14, 3 months give 90 and
                    ' 48 hours give 2. 'T' or a null type has no branch and yields null.
                    method &= " Decode(A.PERIOD_TYPE,'H', A.VSN_DAYS/24,'D',A.VSN_DAYS,'W',A.VSN_DAYS*7,'M',A.VSN_DAYS*30,'Y',A.VSN_DAYS*365) TotalD,"
                End If
            End If
            ' MRP per unit: type 'N' keeps ITN_MRP, 'B' divides by strip and pack, and anything
            ' else divides by strip only, rounded to 4 places. For example, MRP 100, strip 10 and
            ' pack 2 give 5 for 'B' and 10 otherwise. A null strip or pack counts as 1.
            method &= "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
            method &= "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,Doc_Name,G.do_code "
            ' favourite is 'Y' when the item is in drmedicine for this doctor with CONSULT_TYPE
            ' 'O'.
            method &= "        ,decode(DR.do_code,null,'N','Y') favourite "
            method &= "  ,A.rm_code RemarkCode,E.ITC_CAT_TYPE CATEGORY,NVL(E.ITC_BLOCK,'N') ITC_BLOCK,NVL(E.ITC_STATUS,'N') ITC_STATUS,initcap(mhc_desc) mhc_desc  "
            method &= "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
            method &= "         EXTMEDICINE F,Doctor G,Multihospital," & sClinicalUser & "oppatientconsult "
            method &= "       ,drmedicine DR "

            If pharmcywisemed = True Then
                method &= " ,PHAMEDDETL"
            End If

            ' OpnKey is written inline. With the default of 0 the query only matches a
            ' consultation keyed 0.
            method &= " where A.opn_key=" & OpnKey

            method &= " and A.do_code=G.do_code and a.opn_key=oppatientconsult.opn_key "
            method &= " and A.DS_CODE=B.DS_CODE (+) "
            method &= " and A.UN_CODE=C.UN_CODE(+) "
            method &= " and A.MR_CODE=D.MR_CODE(+)  "
            method &= " and A.IT_CODE=E.IT_CODE(+)  "
            method &= " AND A.EMN_CODE = F.EMN_CODE(+) "
            method &= " AND A.opc_MHCODE = Multihospital.MH_CODE"

            method &= "    AND A.IT_CODE=DR.IT_CODE(+)"
            ' The (+) on every DR condition keeps the join outer, so medicines that are not
            ' favourites are still returned with favourite 'N'.
            method &= "    AND DR.DO_CODE(+)=" & DoCodeParam
            method &= "     AND DR.CONSULT_TYPE(+)='O'   "

            If pharmcywisemed = True Then
                ' The PHAMEDDETL join is inner, so in pharmacy mode only items listed for that
                ' pharmacy's outlet are returned. This placeholder comes after the DoCode one,
                ' which is the order the parameters are added.
                method &= " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code=" & PharmacyCodeParam & ")"
                method &= " AND PHAMEDDETL.it_code = A.it_code "

            End If
            If SortWithMaxDays <> "" AndAlso SortWithMaxDays = "Y" Then
                method &= " order by  TotalD DESC"
            Else
                method &= " order by  A.VSN_ORDER "
            End If
            If _RegionalLang = "Y" Then
                cmdR.CommandText = method
                ' If Do_Code is Nothing, Trim throws; the catch logs it and the method returns
                ' Nothing.
                cmdR.Parameters.AddWithValue("DoCode", Do_Code.Trim)
                If pharmcywisemed = True Then
                    cmdR.Parameters.AddWithValue("PharmacyCode", NullToEmpty(PharmacyCode))
                End If
                Using dr As OracleDataReader = cmdR.ExecuteReader()
                    dt.Load(dr)
                End Using
                connR.Close()
            Else
                cmd.CommandText = method
                cmd.Parameters.AddWithValue("DoCode", Do_Code.Trim)
                If pharmcywisemed = True Then
                    cmd.Parameters.AddWithValue("PharmacyCode", NullToEmpty(PharmacyCode))
                End If
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If

            ' The OleDb connection is opened in both branches, so it is closed here whichever
            ' provider ran the query.
            conn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' All four objects are disposed, including the Oracle pair that stays unopened when
            ' _RegionalLang is not "Y".
            cmd.Dispose()
            conn.Dispose()
            cmdR.Dispose()
            connR.Dispose()
        End Try

    End Function
#End Region

#Region "Public Function SaveReviewdt(ByVal _opConsultDto As OpConsultDto) As Boolean"

    ''' <summary>
    ''' Sets or clears the review date on a patient's consultation, creating the consultation first
    ''' if it does not exist, and returns True once committed.
    ''' </summary>
    Public Function SaveReviewdt(_opConsultDto As OpConsultDto) As Boolean

        Dim AppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim TransactionStart As OleDbTransaction

        Dim _opConsultDal As OpConsultDAL
        Dim consultdto As New OpConsultDto()
        Dim sunique As Integer = 0
        Dim _ReviewDate As DateTime
        Dim strSql As String = ""
        Dim method, strQry As String

        Using conn
            Using cmd
                Try

                    sClinicalUser = AppSettings.GetClinicalUser

                    _ReviewDate = _opConsultDto.ReviewDate
                    _opConsultDal = New OpConsultDAL()
                    ' The lookup runs before this method's connection opens, so it is outside the
                    ' transaction that follows.
                    consultdto = _opConsultDal.GetOpConsultation(_opConsultDto.VisitSlNo, _opConsultDto.PatientNo, _opConsultDto.DoctorCode, "N")

                    conn.ConnectionString = AppSettings.GetConnectionString()
                    conn.Open()
                    cmd.Connection = conn
                    TransactionStart = conn.BeginTransaction
                    cmd.Transaction = TransactionStart


                    ' An OpnKey of 0 means no consultation was found. Save is given this
                    ' connection and transaction, so the new consultation and the review-date
                    ' update commit or roll back together.
                    If consultdto.OpnKey = 0 Then
                        _opConsultDto = _opConsultDal.Save(_opConsultDto, conn, TransactionStart, "")
                        ' Throwing sends control to the catch block, which rolls back the partial
                        ' save.
                        If _opConsultDto.OpnKey = 0 Then
                            Throw New System.Exception("Failed to Save OpConsultation.")
                        End If
                    Else
                        _opConsultDto = consultdto
                    End If

                    method = "Update " & sClinicalUser & "oppatientconsult set  "

                    ' #12:00:00 AM# equals DateTime's default value, so an unset ReviewDate clears
                    ' the column. Oracle stores '' as NULL.
                    If _ReviewDate <> #12:00:00 AM# Then
                        method &= " opd_reviewdate=to_date('" & _ReviewDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                    Else
                        method &= " opd_reviewdate='' "
                    End If

                    ' OpnKey comes from either the newly saved or the existing consultation, so
                    ' the update always targets a real key.
                    method &= " where OPN_KEY = " & _opConsultDto.OpnKey

                    cmd.CommandText = method
                    cmd.ExecuteNonQuery()


                    TransactionStart.Commit()
                    conn.Close()
                    Return True
                Catch ex As Exception
                    If TransactionStart IsNot Nothing Then
                        If TransactionStart IsNot Nothing Then TransactionStart.Rollback()
                    End If
                    AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                End Try

            End Using
        End Using

    End Function
#End Region

    ''' <summary>
    ''' Replaces Nothing with "" so bound parameters always carry a value. Empty strings,
    ''' DBNull.Value and every other object are returned unchanged.
    ''' </summary>
    Private Shared Function NullToEmpty(value As Object) As Object
        If value Is Nothing Then
            Return ""
        End If
        Return value
    End Function

End Class
