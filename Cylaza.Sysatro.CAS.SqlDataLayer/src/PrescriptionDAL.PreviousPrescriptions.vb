' Reads a patient's earlier medicine prescriptions into DataTables for reuse.
' LoadPreviousPrescription works in two steps: it first finds the single newest source, either an
' inpatient discharge or an outpatient consultation that has medicines. It then loads that
' source's medicine lines through OleDb, or through an OracleClient connection when
' regional-language frequency text is wanted. LoadLastPrescriptions instead returns every
' outpatient medicine line for the patient within a date range, newest consultation first, and
' uses only the OracleClient connection. Both methods set the shared sClinicalUser value before
' building SQL, because it is concatenated in front of several table names.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient

Partial Public Class PrescriptionDAL

    ''' <summary>
    ''' Returns an empty DataTable when the patient has no earlier discharge or outpatient
    ''' prescription. Otherwise the rows come from the OP or the IP detail query, chosen by the type
    ''' the first query found.
    ''' </summary>
    Function LoadPreviousPrescription(ByVal PT_NO As String, ByVal Do_Code As String, Optional ByVal OpnKey As Long = 0, Optional ByVal _RegionalLang As String = "N", Optional ByVal pharmcywisemed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim LastMedDate As Date
        Dim cmd As New OleDbCommand
        ' The Oracle objects are created on every call but opened only for regional language. The
        ' Finally block disposes them either way.
        Dim oraCon As New OracleClient.OracleConnection
        Dim oraCmd As New OracleClient.OracleCommand
        Dim DtLoad As New DataTable
        Dim TrnsType As String = ""
        Dim OpId As String = ""
        Dim Query As String = ""
        Try

            ' This must run before any query text is built, since its value prefixes the clinical
            ' table names.
            sClinicalUser = appSettings.GetClinicalUser()

            con.ConnectionString = appSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' The OracleClient connection is needed only for the OP detail query in
            ' regional-language mode, which binds named :DoCode and :PhCode parameters.
            If _RegionalLang = "Y" Then
                oraCon.ConnectionString = appSettings.GetConnectionStringForFunc()
                oraCon.Open()
                oraCmd.Connection = oraCon
            End If

            ' The inner union lists discharge dates of admissions and entry dates of consultations
            ' that have prescription rows. The middle level sorts them newest first, and the outer
            ' rownum=1 keeps one row. The filter sits outside the sort because Oracle numbers rows
            ' before ORDER BY at the same level.
            Query = " Select LastMedDate,Type,ID, rownum from ( "
            Query &= "Select LastMedDate,Type,ID from "
            Query &= "( "
            Query &= "Select IPD_DISC LastMedDate,'IP' Type,IP_NO ID from ipadmiss where pt_no=? " & _
                    " and IPD_DISC is not null "
            Query &= "union all "
            Query &= "Select ENT_DATE LastMedDate,'OP' Type,to_char(A.OPN_KEY) ID from " & sClinicalUser & _
                     "oppatientconsult A," & sClinicalUser & "opmedicinepresc  B where A.OPN_KEY=B.OPN_KEY and " & _
                     "A.pt_no=? and A.Do_Code=? and A.ENT_DATE is not  null "

            ' Only consultations with a smaller key are candidates. For example, OpnKey 1050 skips
            ' consultation 1050 and later ones. Admissions are not filtered by this.
            If OpnKey > 0 Then
                Query &= " and A.OPN_KEY<" & OpnKey
            End If
            Query &= ") order by LastMedDate desc "
            Query &= ") where rownum=1 "

            cmd.CommandText = Query
            ' OleDb binds by position, not by name, so these must follow the ? order: ipadmiss
            ' pt_no, consult pt_no, then do_code. A Nothing patient number is sent as "".
            cmd.Parameters.AddWithValue("@PtNo", If(PT_NO, ""))
            cmd.Parameters.AddWithValue("@PtNo2", If(PT_NO, ""))
            cmd.Parameters.AddWithValue("@DoCode", If(Do_Code, ""))
            ' With no rows, OpId stays "" and the detail queries are skipped, so DtLoad is
            ' returned empty.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                If dr.HasRows = True Then
                    dr.Read()

                    LastMedDate = dr.GetValue(0)

                    TrnsType = dr.GetValue(1)

                    ' For OP rows the ID is OPN_KEY converted with to_char, so it arrives as text
                    ' like IP_NO.
                    OpId = dr.GetValue(2)

                End If
            End Using

            If OpId.Length > 0 Then

                If TrnsType = "OP" Then
                    ' OracleClient needs named placeholders while OleDb uses ?, so the same SQL
                    ' text is built for either provider.
                    Dim DoCodeMark As String = If(_RegionalLang = "Y", ":DoCode", "?")
                    Dim PhCodeMark As String = If(_RegionalLang = "Y", ":PhCode", "?")

                    ' OrderDate is the date found by the first query, written with the invariant
                    ' culture. The dd/MM/yyyy text then matches the to_date mask whatever the
                    ' thread culture is, and the time of day is dropped.
                    Query = "  Select 'OP' Mod, to_date('" & LastMedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') OrderDate, " &
                              "A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "

                    Query &= " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName, "
                    Query &= " A.IT_CODE ItemCode, "


                    Query &= " A.VSC_STRENGTH Strength, "
                    Query &= " A.VSN_QTY Dosage, "
                    Query &= "  A.OMN_MULTIDOSQTY multidosageqty, "
                    ' MultipleFreq comes back as the text 'true' or 'false', not a boolean.
                    Query &= "  decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                    Query &= "  A.OMC_MULTIDOSAGE MultiDosage, "
                    Query &= " C.UNC_ALIAS UOM, "
                    Query &= " C.UN_CODE UOMCode, "
                    ' Regional text comes from DSC_DOSAGEREGLANG. It falls back to INSULINDOSAGE
                    ' when that is null or no DosageMast row matched the outer join.
                    If _RegionalLang = "Y" Then
                        Query &= " nvl(B.DSC_DOSAGEREGLANG,A.INSULINDOSAGE) Frequency, "
                    Else
                        Query &= " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
                    End If
                    Query &= " A.DS_CODE FrequencyCode, "
                    Query &= " D.MR_DESC Route, "
                    Query &= " A.mr_code  RouteCode, "
                    Query &= " A.REMARKS Remarks, "
                    Query &= " A.VSN_DAYS Period, "
                    Query &= " A.opn_key opnKey, "
                    Query &= " A.VSN_NUMBER Total_Qty, "
                    Query &= " nvl(A.PERIOD_TYPE,'D') PeriodType, "
                    ' A null or unknown code maps to 'Days', which agrees with the 'D' default of
                    ' PeriodType.
                    Query &= " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','T','to be continued','Days') PeriodTypeDesc, "
                    If SortWithMaxDays <> "" AndAlso SortWithMaxDays = "Y" Then
                        ' TotalD converts the period to days: 48 hours gives 2, 3 weeks gives 21,
                        ' 2 months gives 60. Code 'T' or a null type gives null. The trailing
                        ' comma is needed because the MRP column follows.
                        Query &= " Decode(A.PERIOD_TYPE,'H', A.VSN_DAYS/24,'D',A.VSN_DAYS,'W',A.VSN_DAYS*7,'M',A.VSN_DAYS*30,'Y',A.VSN_DAYS*365) TotalD,"
                    End If
                    ' MRP is a unit price. Type 'N' keeps ITN_MRP as it is. Type 'B' divides by
                    ' strip and pack, so MRP 120, strip 10, pack 2 gives 6. Any other type divides
                    ' by strip only, giving 12. Null strip or pack counts as 1.
                    Query &= "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), " _
                            & "round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, " _
                            & "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,Doc_Name,G.do_code "
                    ' favourite is 'Y' when drmedicine lists the item for the DoCode doctor with
                    ' consult type 'O'. The (+) on DR.DO_CODE keeps that condition inside the
                    ' outer join, so non-favourite lines are still returned.
                    Query &= "        ,decode(DR.do_code,null,'N','Y') favourite "
                    Query &= "  ,A.rm_code RemarkCode,E.ITC_CAT_TYPE CATEGORY,NVL(E.ITC_BLOCK,'N') ITC_BLOCK,NVL(E.ITC_STATUS,'N') ITC_STATUS,initcap(mhc_desc) mhc_desc  "
                    Query &= "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
                    Query &= "         EXTMEDICINE F,Doctor G,Multihospital "
                    Query &= "       ,drmedicine DR "
                    ' When pharmacy-wise filtering is on, PHAMEDDETL is inner-joined below. Only
                    ' medicines listed for the outlet of the given pharmacy remain.
                    If pharmcywisemed = True Then
                        Query &= " ,PHAMEDDETL"
                    End If
                    ' OpId is the consultation key found by the first query, placed directly into
                    ' the text.
                    Query &= " where A.opn_key=" & OpId

                    Query &= " and A.do_code=G.do_code "
                    Query &= " and A.DS_CODE=B.DS_CODE (+) "
                    Query &= " and A.UN_CODE=C.UN_CODE(+) "
                    Query &= " and A.MR_CODE=D.MR_CODE(+)  "
                    Query &= " and A.IT_CODE=E.IT_CODE(+)  "
                    Query &= " AND A.EMN_CODE = F.EMN_CODE(+) "
                    ' This is an inner join, so lines without a matching hospital code are left
                    ' out.
                    Query &= " AND A.opc_MHCODE = Multihospital.MH_CODE"
                    Query &= "    AND A.IT_CODE=DR.IT_CODE(+)"
                    Query &= "    AND DR.DO_CODE(+)=" & DoCodeMark
                    Query &= "     AND DR.CONSULT_TYPE(+)='O'   "
                    If pharmcywisemed = True Then
                        ' The subquery must yield a single ou_code for the pharmacy code.
                        Query &= " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code=" & PhCodeMark & ")"
                        Query &= " AND PHAMEDDETL.it_code = A.it_code "
                    End If
                    ' With SortWithMaxDays "Y", the longest courses come first. Otherwise the
                    ' lines keep their prescribed order.
                    If SortWithMaxDays <> "" AndAlso SortWithMaxDays = "Y" Then
                        Query &= " order by  TotalD DESC"
                    Else
                        Query &= " order by  A.VSN_ORDER "
                    End If

                    If _RegionalLang = "Y" Then
                        oraCmd.CommandText = Query
                        ' OracleClient binds by name, so the order of these parameters does not
                        ' matter here.
                        oraCmd.Parameters.AddWithValue("DoCode", Do_Code.Trim())
                        If pharmcywisemed = True Then
                            oraCmd.Parameters.AddWithValue("PhCode", If(PharmacyCode, ""))
                        End If
                        Using dr As OracleClient.OracleDataReader = oraCmd.ExecuteReader
                            DtLoad.Load(dr)
                        End Using
                        oraCon.Close()
                    Else
                        cmd.CommandText = Query
                        ' The three parameters of the first query are cleared before the command
                        ' is reused. The new ones then follow the ? order: DoCode, then PhCode.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@DoCode", Do_Code.Trim())
                        If pharmcywisemed = True Then
                            cmd.Parameters.AddWithValue("@PhCode", If(PharmacyCode, ""))
                        End If
                        Using dr As OleDbDataReader = cmd.ExecuteReader
                            DtLoad.Load(dr)
                        End Using
                    End If

                Else
                    ' The IP branch reads discharge medicines of the admission's discharge
                    ' summaries. It uses the OP column names and fills constants where discharge
                    ' data has no field: empty Strength and UOM, MRP 0, ExternalMedicine 'N',
                    ' ITC_STATUS 'Y'. It always runs through OleDb, so Frequency uses DSC_ALIAS
                    ' even in regional-language mode.
                    Query = " Select 'IP' Mod, to_date('" & LastMedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') OrderDate, " & _
                                "A.DSN_ORDER Slno,A.DSC_MEDICINE GenericName,  "

                    Query &= " meddesc.CM_CODE GenericCode,A.BRAND_NAME MedicineName,  "
                    Query &= " A.IT_CODE ItemCode,  "
                    Query &= " '' Strength,  "
                    Query &= " A.VSN_QTY Dosage,  "
                    Query &= " '' UOM, "
                    Query &= " null UOMCode, "
                    Query &= " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency,  "
                    Query &= " 'false' MultipleFreq, '' MultiDosage,"
                    Query &= " A.DS_CODE FrequencyCode,  "
                    Query &= " D.MR_DESC Route,  "
                    Query &= " A.mr_code  RouteCode,  "
                    Query &= " A.REMARKS Remarks,  "
                    Query &= " A.DSN_DAYS Period,  "
                    Query &= " A.DSN_NUMBER Total_Qty,  "
                    Query &= " nvl(A.DSC_PERIODTYPE,'D') PeriodType, "
                    Query &= "  Decode(A.DSC_PERIODTYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','T','to be continued','Days') PeriodTypeDesc,0 MRP,'N' ExternalMedicine, '' ExternalMedicineCode,F.Doc_Name,f.do_code "
                    Query &= "        ,decode(DR.do_code,null,'N','Y') favourite,'' RemarkCode,'N' ITC_BLOCK,'' CATEGORY,'Y' ITC_STATUS,initcap(mhc_desc) mhc_desc  "
                    Query &= "  from " & sClinicalUser & "dischargemedicine A," & sClinicalUser & "DosageMast B,MedRoute D," & sClinicalUser & "dischargesummary E,Doctor F,Multihospital "
                    Query &= "       ,drmedicine DR,meddesc "
                    If pharmcywisemed = True Then
                        Query &= " ,PHAMEDDETL"
                    End If
                    Query &= " where A.DS_SLNO=E.DS_SLNO "
                    ' This is an inner join to meddesc, so discharge lines whose item code has no
                    ' meddesc row are dropped.
                    Query &= " and A.IT_code=meddesc.it_code"
                    ' Doctor is outer-joined, so lines are kept even when the summary's doctor has
                    ' no Doctor row.
                    Query &= " and E.do_code=F.Do_code (+)   "
                    Query &= " and A.DS_CODE=B.DS_CODE (+)   "
                    Query &= " and A.MR_CODE=D.MR_CODE(+)   "
                    Query &= " and E.IP_NO=?"
                    Query &= " AND A.DMC_MHCODE = Multihospital.MH_CODE"
                    Query &= "    AND A.IT_CODE=DR.IT_CODE(+)"
                    Query &= "    AND DR.DO_CODE(+)=?"
                    Query &= "     AND DR.CONSULT_TYPE(+)='O'   "
                    If pharmcywisemed = True Then
                        Query &= " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code=?)"
                        Query &= " AND PHAMEDDETL.it_code = A.it_code "
                    End If

                    Query &= " order by  A.DSN_ORDER  "
                    Query &= "  "
                    cmd.CommandText = Query
                    cmd.Parameters.Clear()
                    ' The positional order matches the ? marks: IP number, favourite doctor, then
                    ' pharmacy code.
                    cmd.Parameters.AddWithValue("@IpNo", OpId)
                    cmd.Parameters.AddWithValue("@DoCode", If(Do_Code, "").Trim())
                    If pharmcywisemed = True Then
                        cmd.Parameters.AddWithValue("@PhCode", If(PharmacyCode, ""))
                    End If

                    Using dr As OleDbDataReader = cmd.ExecuteReader
                        DtLoad.Load(dr)
                    End Using
                End If

            End If
            con.Close()


            Return DtLoad

        Catch ex As Exception
            ' The log records the class and method name, the message and the request URL. The
            ' error is then rethrown with the original as its inner exception.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                    & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load PreviousPrescription" & ex.Message, ex)
        Finally
            ' Runs on success and on failure, and disposes the Oracle objects even when they were
            ' never opened.
            cmd.Dispose()
            con.Dispose()
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all outpatient medicine lines of the patient's consultations between FDate and
    ''' TDate, optionally limited to one doctor and to keys below OpnKey. Do_Fav chooses the doctor
    ''' whose favourites set the favourite column.
    ''' </summary>
    Function LoadLastPrescriptions(ByVal PT_NO As String, ByVal Do_Code As String, _
                                ByVal FDate As Date, ByVal TDate As Date, _
                                Optional ByVal OpnKey As Long = 0, Optional ByVal Do_Fav As String = "", _
                                   Optional ByVal Pharmacywisemed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable

        Dim appSettings As New AppSettings
        Dim oraCon As New OracleClient.OracleConnection
        Dim oraCmd As New OracleClient.OracleCommand
        Dim DtLoad As New DataTable
        Dim TrnsType As String = ""
        Dim OpId As String = ""
        Dim Query As String = ""
        Try
            ' Only the OracleClient provider is used here, so every placeholder is a named
            ' :parameter.
            oraCon.ConnectionString = appSettings.GetConnectionStringForFunc()
            oraCon.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            oraCmd.Connection = oraCon

            ' OrderDate here is each consultation's own VSD_DATE, not one date for all rows.
            Query = "  Select 'OP' Mod, G.VSD_DATE OrderDate, " & _
                      "A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "

            Query &= " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName, "
            Query &= " A.IT_CODE ItemCode, "
            Query &= " A.VSC_STRENGTH Strength, "
            Query &= " A.VSN_QTY Dosage, "
            Query &= "  A.OMN_MULTIDOSQTY multidosageqty, "
            Query &= "  decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            Query &= "  A.OMC_MULTIDOSAGE MultiDosage, "
            Query &= " C.UNC_ALIAS UOM, "
            Query &= " C.UN_CODE UOMCode, "
            Query &= " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
            Query &= " A.DS_CODE FrequencyCode, "
            Query &= " D.MR_DESC Route, "
            Query &= " A.mr_code  RouteCode, "
            Query &= " A.REMARKS Remarks, "
            Query &= " A.VSN_DAYS Period, "
            Query &= " A.VSN_NUMBER Total_Qty, "
            Query &= " A.opn_key opnKey, "
            Query &= " nvl(A.PERIOD_TYPE,'D') PeriodType, "
            Query &= " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','T','To be continued','Days') PeriodTypeDesc, "
            If SortWithMaxDays <> "" AndAlso SortWithMaxDays = "Y" Then
                Query &= " Decode(A.PERIOD_TYPE,'H', A.VSN_DAYS/24,'D',A.VSN_DAYS,'W',A.VSN_DAYS*7,'M',A.VSN_DAYS*30,'Y',A.VSN_DAYS*365) TotalD,"
            End If
            Query &= "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), " _
                    & "round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, " _
                    & "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,H.Doc_Name   "
            Query &= "        ,decode(DR.do_code,null,'N','Y') favourite "
            Query &= "  ,A.rm_code RemarkCode,  E.ITC_CAT_TYPE CATEGORY,NVL(E.ITC_BLOCK,'N') ITC_BLOCK,NVL(E.ITC_STATUS,'N') ITC_STATUS,initcap(MHC_DESC) MHC_DESC "
            Query &= "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "

            Query &= "  EXTMEDICINE F," & sClinicalUser & "oppatientconsult G,doctor H,multihospital  "

            Query &= "       ,drmedicine DR "
            ' A PharmacyCode of "0" turns the pharmacy filter off even when the flag is set. The
            ' same test guards the join condition below, so the two stay in step.
            If Pharmacywisemed = True And PharmacyCode <> "0" Then
                Query &= " ,PHAMEDDETL"
            End If
            Query &= " where A.opn_key =G.OPN_KEY  "
            ' Only consultations with a key below OpnKey are returned. Zero means no limit.
            If OpnKey <> 0 Then
                Query &= " AND G.OPN_KEY<'" & OpnKey & "' "
            End If

            ' The range covers whole days: .Date drops the time, then the bounds become 00:00:00
            ' on FDate and 23:59:59 on TDate. For example, FDate at 14:30 still includes that
            ' morning.
            Query &= " AND G.VSD_DATE BETWEEN TO_DATE('" & _
                     FDate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
            Query &= " AND TO_DATE('" & _
                TDate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            Query &= " AND G.PT_NO=:PtNo "
            ' Parameters are added as the matching text is appended. Binding by name means their
            ' order does not need to follow the SQL.
            oraCmd.Parameters.AddWithValue("PtNo", If(PT_NO, ""))
            ' In Visual Basic a Nothing string equals "", so both an empty and a missing doctor
            ' code leave out the doctor filter and return all doctors' consultations.
            If Do_Code <> "" Then
                Query &= " AND G.DO_CODE=:DoCode "
                oraCmd.Parameters.AddWithValue("DoCode", Do_Code)
            End If

            Query &= " and G.do_code=H.Do_code "
            Query &= " and A.DS_CODE=B.DS_CODE (+) "
            Query &= " and A.UN_CODE=C.UN_CODE(+) "
            Query &= " and A.MR_CODE=D.MR_CODE(+)  "
            Query &= " and A.IT_CODE=E.IT_CODE(+)  "
            Query &= " AND A.EMN_CODE = F.EMN_CODE(+) "
            Query &= " AND A.IT_CODE=DR.IT_CODE(+)"
            Query &= " and A.opc_mhcode=multihospital.mh_code "
            ' Do_Fav is separate from the doctor filter: it marks items favoured by that doctor,
            ' whichever doctor wrote the prescription.
            Query &= " AND DR.DO_CODE(+)=:DoFav"
            oraCmd.Parameters.AddWithValue("DoFav", Do_Fav.Trim())
            Query &= " AND DR.CONSULT_TYPE(+)='O'   "


            If Pharmacywisemed = True And PharmacyCode <> "0" Then
                Query &= " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code=:PhCode)"
                oraCmd.Parameters.AddWithValue("PhCode", If(PharmacyCode, ""))
                Query &= " AND PHAMEDDETL.it_code = A.it_code "
            End If
            ' Newest consultations come first. Within each one, lines are ordered by total days or
            ' by prescribed order.
            If SortWithMaxDays <> "" AndAlso SortWithMaxDays = "Y" Then
                Query &= " order by  G.VSD_DATE DESC, TotalD DESC"
            Else
                Query &= " order by  G.VSD_DATE DESC, A.VSN_ORDER "
            End If

            oraCmd.CommandText = Query
            Using dr As OracleClient.OracleDataReader = oraCmd.ExecuteReader
                DtLoad.Load(dr)
            End Using

            oraCon.Close()

            Return DtLoad

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                    & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception after it has been logged.
            Throw New Exception("Failed to Load LoadLastPrescriptions:" & ex.Message, ex)
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try

    End Function

End Class
