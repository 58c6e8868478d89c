' Saves a discharge prescription for an inpatient visit in one OleDb transaction against an
' Oracle-style database. It first creates or refreshes the discharge summary header and gets its
' serial number. It then rebuilds the summary's medicine, multi-dosage and other-advice rows from
' the incoming lists. When the prescription is sent to the pharmacy, it also inserts, updates or
' deletes the matching pharmacy request master and detail rows. Every statement shares one command
' and transaction, so one failure rolls back the whole save. Later steps rely on the summary
' serial number and order numbers set by earlier steps.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IPDischargeDAL

    ''' <summary>
    ''' Takes the prescription (patient, visit, doctor, medicine list and pharmacy flags) and the
    ''' consultation (CV/TR serials, advice, review date). The summary serial number comes back
    ''' through _DsslnoRtn only when the save commits. The function's return type is String, so the
    ''' Boolean results convert to the text "True" or "False".
    ''' </summary>
    Public Function SaveDischargePrescription(ByVal _IPprescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto, _
                                              Optional ByVal _OthAdvLst As List(Of OtherAdviceDetails) = Nothing, _
                                              Optional ByRef _DsslnoRtn As Long = Nothing) As String
        Dim _clsAppSettings As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim consultDto As New IPConsultDto
        Dim consultDal As New IPConsultDAL
        Dim cDb As New ClassDbFunctions
        Dim _HospitalSettings As New HospitalSettingsDto
        Dim _SettingsDal As New SettingsDAL
        Dim _doctorSettings As New DoctorSettingsDto
        Dim TransOK As String
        Dim sSql As String = ""
        Dim iSlno As Long
        Dim iOthItemSlno As Integer = 0
        Dim bTransStarted, bTransOk, bOk As Boolean
        Dim strprimgsecgrp = ""
        Dim reqNo, strItCode, strGenCode As String
        Dim nUomSlno, intItCode, strSaleReqd As Integer
        Dim qty As Integer = 0
        Dim strPhCode As String = ""
        Dim reqStatus As String = ""
        Dim STRIPNO As String
        Dim STROUCODE As String = ""
        Dim reqNo2 As String = ""
        Dim dtnew As New DataTable
        Dim ds As New DataTable
        ' sClinicalUser is put straight in front of the clinical table names, so any schema
        ' separator must already be part of its value.
        sClinicalUser = _clsAppSettings.GetClinicalUser()
        oconn.ConnectionString = _clsAppSettings.GetConnectionString
        oconn.Open()
        ocmd.Connection = oconn
        Dim otrans As OleDbTransaction
        ' The connection opens and the transaction starts before the Try. An exception here goes
        ' to the caller; it is not logged or turned into a False result.
        otrans = oconn.BeginTransaction()
        ocmd.Transaction = otrans

        Try

            ' The executable name comes from the first command-line argument and is stored only in
            ' DSC_MODULE of a newly inserted summary.
            Dim sAppPath As String = System.Environment.GetCommandLineArgs()(0)
            Dim sAppName As String = System.IO.Path.GetFileName(sAppPath)

            Dim isMedStock As Boolean = False

            ' Two hospital settings used below change behaviour: DrugScheduleQtyCheck (limit
            ' requests to the outstanding quantity) and SendDischargeMedReqToNS (add DRC_CANCEL to
            ' the request master).
            _HospitalSettings = _SettingsDal.GetHospitalSettings("")

            '---- Save main details in DISCHARGESUMMARY table

            Dim prescrDto = _IPprescrDto
            ' Looks up the patient's bed number and nursing-station alias through the admission
            ' record. Only the new-summary INSERT uses these values.
            sSql = " SELECT IPADMISS.BD_CODE, BED.BDC_NO, NURSTATION.NSC_ALIAS,NURSTATION.OU_CODE "
            sSql = sSql & "  FROM IPADMISS, BED, NURSTATION "
            sSql = sSql & " WHERE     IPADMISS.BD_CODE = BED.BD_CODE "
            sSql = sSql & "       AND BED.NS_CODE = NURSTATION.NS_CODE "
            sSql = sSql & "       AND IP_NO = '" & Replace(prescrDto.VisitNo, "'", "''") & "' "
            sSql = sSql & "       AND PT_NO = '" & Replace(prescrDto.PatientNo, "'", "''") & "' "
            ocmd.CommandText = sSql
            Dim dt As New DataTable
            Using reader As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(reader)
                reader.Close()
            End Using

            ' When no admission row matches, STRIPNO stays unassigned and STROUCODE stays empty,
            ' so the INSERT writes empty text into BDC_NO and NSC_ALIAS.
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    STRIPNO = dt.Rows(0)("BDC_NO").ToString
                    STROUCODE = dt.Rows(0)("NSC_ALIAS").ToString
                    reqNo2 = dt.Rows(0)("OU_CODE").ToString
                End If
            End If


            ' One existing summary for this visit, patient and CV/TR pair means "update and
            ' rebuild". No row means "insert a new header". Either way, iSlno ends up holding the
            ' summary serial that ties together all the rows below.
            ds = GetIpDischargeSummaryDt(_IPprescrDto.VisitNo, _IPprescrDto.PatientNo, "", _ipConsultDto.CVSlno, _ipConsultDto.TRSlno)
            If ds.Rows.Count > 0 Then
                iSlno = CLng(ds.Rows(0)("DS_SLNO"))

                '---- delete all  earlier record 
                sSql = "DELETE FROM  " & sClinicalUser & "DISCHARGEMULTIDOSAGE  "
                ' The child rows of the existing summary are wiped so the loops below can reinsert
                ' them from the current lists. The save is a full replace, not a merge.
                sSql += " WHERE "
                sSql = sSql & " DMN_DSSLNO = " & iSlno & " "
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()
                sSql = "DELETE FROM  " & sClinicalUser & "DISCHARGEMEDICINE  "
                sSql += " WHERE "
                sSql = sSql & " DS_SLNO = " & iSlno & " "
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()

                sSql = "DELETE FROM  DSOTHERADVICE  "
                sSql += " WHERE "
                sSql = sSql & " DS_SLNO = " & iSlno & " "
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()


                sSql = "UPDATE " & sClinicalUser & "DISCHARGESUMMARY SET "
                ' The advice text has its single quotes removed rather than doubled, so an
                ' apostrophe typed by the user is not saved.
                sSql = sSql & " DSC_ADVICE='" & _ipConsultDto.IPOthrAdvice.Replace("'", "") & "', "
                sSql = sSql & "US_CODE='" & prescrDto.UserCode & "',"
                sSql = sSql & "EDT_DATE=sysdate"
                ' ReviewDate is a Date, so comparing it with Nothing tests for the default value.
                ' An unset review date therefore writes NULL.
                If Not _ipConsultDto.ReviewDate = Nothing Then
                    sSql = sSql & ", REVIEWDATE=to_date('" & _ipConsultDto.ReviewDate.ToString("dd/MM/yyyy", _
                      System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                Else
                    sSql = sSql & ",REVIEWDATE = NULL "
                End If
                sSql = sSql & " WHERE IP_NO='" & Replace(prescrDto.VisitNo, "'", "''") & "' "
                sSql = sSql & " AND PT_NO='" & Replace(prescrDto.PatientNo, "'", "''") & "' "
                sSql = sSql & " AND DS_SLNO=" & iSlno & " "
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()
            Else
                '---- adding new record to DISCHARGESUMMARY table
                sSql = " LOCK TABLE " & sClinicalUser & "DISCHARGESUMMARY IN EXCLUSIVE MODE "
                ' The exclusive lock keeps other sessions from computing the same MAX+1 serial
                ' until this transaction commits or rolls back. For example, a highest DS_SLNO of
                ' 41 gives 42. An empty table gives NVL(NULL,0)+1 = 1.
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()
                sSql = " SELECT NVL (MAX (DS_SLNO), 0) + 1 MAXNO FROM " & sClinicalUser & "DISCHARGESUMMARY "
                ocmd.CommandText = sSql
                iSlno = CLng(ocmd.ExecuteScalar())

                sSql = "INSERT INTO " & sClinicalUser & "DISCHARGESUMMARY( "
                sSql += " DS_SLNO,IPD_DATE,IP_NO,PT_NO,DO_CODE, "
                sSql += " US_CODE,IPC_STATUS,BDC_NO,NSC_ALIAS,DSC_TERMINAL, "
                sSql += " DSC_OSUSER,DSC_MODULE,CV_SLNO,TR_SLNO,DSC_MHCODE,DSC_ADVICE,EDT_DATE,REVIEWDATE) "
                sSql += " VALUES( "
                ' The visit date is formatted with a 12-hour clock and an invariant AM/PM marker.
                ' This matches the Oracle mask HH12:MI:SS AM, so the hour is not misread.
                sSql = sSql & iSlno & ",TO_DATE('" & _ipConsultDto.VisitDate.ToString("dd/MM/yyyy hh:mm:ss tt",
                                      System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),'"
                sSql = sSql & Replace(prescrDto.VisitNo, "'", "''") & "','"
                sSql = sSql & Replace(prescrDto.PatientNo, "'", "''") & "','"
                sSql = sSql & prescrDto.Docode & "', "
                sSql = sSql & " '" & prescrDto.UserCode & "','N','"
                sSql = sSql & STRIPNO & "','"
                sSql = sSql & STROUCODE & "','" ' nsc_alias contains nursstation code
                ' Client IP, operating-system user and executable name are stored as audit columns
                ' for the new summary.
                sSql = sSql & _clsAppSettings.GetClientIPAddress() & "','"
                sSql = sSql & System.Environment.UserName & "','"
                sSql = sSql & sAppName & "', "
                sSql = sSql & " '" & _ipConsultDto.CVSlno & "','" & _ipConsultDto.TRSlno & "','" & prescrDto.MhCode & "','" & _ipConsultDto.IPOthrAdvice.Replace("'", "") & "',"
                sSql = sSql & "sysdate,"
                If Not _ipConsultDto.ReviewDate = Nothing Then
                    sSql = sSql & "to_date('" & _ipConsultDto.ReviewDate.ToString("dd/MM/yyyy",
                      System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'))"
                Else
                    sSql = sSql & "NULL)"
                End If
                ocmd.CommandText = sSql

                ocmd.ExecuteNonQuery()

                sSql = ""
                ' The admission moves from ADM to DSP only when the first summary is created. The
                ' ADM condition leaves any other current status untouched.
                sSql = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO='" & Replace(prescrDto.VisitNo, "'", "''") & "' " & _
                      " and IPC_CURSTATUS='ADM' "
                ocmd.CommandText = sSql
                ocmd.ExecuteNonQuery()
            End If
            '--------create,update,delete discharge prescription request to pharmacy
            Dim _samemedList = New List(Of IPPrescMedDto)
            ' Medicines flagged for the pharmacy and not removed. Both the stock check and the
            ' PATDRGREQDET insert loop below read this same list.
            _samemedList = (From m As IPPrescMedDto In _IPprescrDto.MedicineList
                                  Where m.RequestToPharmacy = True And Not m.Removed
                                   Select m).ToList()
            If _samemedList.Count > 0 Then
                If _IPprescrDto.RequestToPharmacy Then
                    ' The database function GEN_MED_REQ_SLNO returns the next request number for
                    ' the current year and MhCode. That number keys the new master row and all its
                    ' detail rows.
                    sSql = " SELECT  GEN_MED_REQ_SLNO("
                    sSql = sSql & DateTime.Now.Year & ",'" & prescrDto.MhCode & "') FROM DUAL "
                    ocmd.CommandText = sSql
                    reqNo = CStr(ocmd.ExecuteScalar())

                    ' A blank result falls back to the current year followed by "000001".
                    If reqNo.Trim = "" Then
                        reqNo = DateTime.Today.Year & "000001"
                    End If

                    ' With the schedule check on, isMedStock becomes True if at least one listed
                    ' medicine still has quantity to request. Items are not filtered here;
                    ' per-item filtering happens in the detail loop.
                    If _HospitalSettings.DrugScheduleQtyCheck = "Y" Then
                        For Each _new2MedDto In _samemedList
                            Dim reqdQty As Integer
                            Dim _balnceMedQty As Integer
                            ' The visit is matched through VisitSlNo, not VisitNo. ExecuteScalar
                            ' returns drn_qty from the first matching row only.
                            sSql = " select drn_qty from patdrgreqdet,patdrgreqmst where PATDRGREQMST.IP_NO='" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "'"
                            sSql = sSql & "  and patdrgreqdet.it_code='" & _new2MedDto.MedicineCode & "' "
                            sSql = sSql & "  and patdrgreqmst.dr_slno(+)=PATDRGREQDET.DR_SLNO "
                            ocmd.CommandText = sSql
                            ' When no earlier request exists, the scalar is Nothing and converts
                            ' to 0. The medicine then counts as needing its full quantity.
                            reqdQty = ocmd.ExecuteScalar
                            If reqdQty > 0 Then
                                Dim PharmacyDAL As New IPPrescriptionDAL
                                _balnceMedQty = PharmacyDAL.CheckBalnceMedQty(_ipConsultDto.VisitSlNo, _new2MedDto.MedicineCode)
                                ' An item counts only when its total exceeds the balance from
                                ' CheckBalnceMedQty. For example, 10 ordered against a balance of
                                ' 4 qualifies; 10 against 10 does not.
                                If (_new2MedDto.TotalQty - _balnceMedQty) > 0 Then
                                    isMedStock = True
                                End If
                            Else
                                isMedStock = True
                            End If

                        Next

                    Else
                        isMedStock = True
                    End If
                End If
                ' If RequestToPharmacy is off, isMedStock is never set, so no master row is
                ' created even when flagged medicines exist.
                If isMedStock = True Then
                    '-------- Save main details to PATDRGREQMST table

                    sSql = " insert into PATDRGREQMST( DR_SLNO,IP_NO,PT_NO, DRD_DATE, PH_CODE, DO_CODE,  OU_CODE, "
                    sSql += "  US_CODE, DRC_PRIORITY,DRC_DISCHARGEADVICE,DRC_VERIFY "
                    sSql += " ,CV_SLNO,DRC_TRSLNO,DRC_MHCODE,DRN_DSSLNO,DRC_MODULE "
                    ' The optional DRC_CANCEL column and its 'P' value are added under the same
                    ' setting, so the column list and the value list stay the same length.
                    If _HospitalSettings.SendDischargeMedReqToNS = "Y" Then
                        sSql += " ,DRC_CANCEL"
                    End If
                    sSql += " ) values( "
                    sSql = sSql & "  '" & reqNo & "',"
                    sSql = sSql & "'" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "',"
                    sSql = sSql & "  '" & Replace(_IPprescrDto.PatientNo, "'", "''") & "',"
                    sSql += " SYSDATE,"
                    sSql = sSql & "  '" & _IPprescrDto.PharmacyCode & "',"
                    sSql = sSql & "  '" & _IPprescrDto.Docode & "',"
                    ' The ordering unit is not taken from the DTO. It is read from the pharmacy
                    ' table for the chosen pharmacy code.
                    sSql = sSql & "  (select OU_CODE from pharmacy where PH_CODE='" & _IPprescrDto.PharmacyCode & "'),"
                    sSql = sSql & "  '" & _IPprescrDto.UserCode & "',"
                    ' Only the first letter of the priority is stored. An empty priority string
                    ' makes Substring throw, which rolls back the save.
                    sSql = sSql & "  '" & _IPprescrDto.RequestPriority.Substring(0, 1) & "',"
                    ' Marks the request as discharge advice ('Y') and not yet verified ('N').
                    sSql += " 'Y','N', "
                    sSql = sSql & "'" & _ipConsultDto.CVSlno & "',"
                    sSql = sSql & "'" & _ipConsultDto.TRSlno & "','" & prescrDto.MhCode & "',"
                    ' DRN_DSSLNO links the request to this summary. The update and removal queries
                    ' below find their rows through it, and 'DS' tags the module.
                    sSql = sSql & iSlno & ",'DS'"
                    If _HospitalSettings.SendDischargeMedReqToNS = "Y" Then
                        sSql += " ,'P'"
                    End If
                    sSql += ")"
                    ocmd.CommandText = sSql
                    ocmd.ExecuteNonQuery()
                End If
            End If


            '---- insert to DISCHARGEMEDICINE table
            Dim _ReqToPharmacy As String = ""
            ' The prescription-level pharmacy flag is copied onto every medicine row as
            ' DSC_ONLINEYESNO.
            If _IPprescrDto.RequestToPharmacy = True Then
                _ReqToPharmacy = "Y"
            Else
                _ReqToPharmacy = "N"
            End If

            ' ordslno counts only non-removed medicines. For example, [A, B removed, C] gives A=1
            ' and C=2. Each value is written back to OrderSlno for the multi-dosage rows.
            Dim ordslno As Integer = 1
            For Each _med As IPPrescMedDto In prescrDto.MedicineList
                With _med
                    If Not .Removed Then

                        sSql = "INSERT INTO " & sClinicalUser & "DISCHARGEMEDICINE( "
                        sSql += " DS_SLNO,IT_CODE,DSN_NUMBER,DSN_DAYS,DS_CODE,DSC_MEDICINE, "
                        sSql += " DSN_ORDER,BRAND_NAME,REMARKS,US_CODE,VSN_QTY,  "
                        sSql += " MR_CODE,ROUTEDESC,CV_SLNO,CM_CODE,DSC_UNCODE,DSC_PERIODTYPE,DSC_STRENGTH,DSN_RMCODE,DSN_ITNMRP,DSC_ONLINEYESNO,DMC_MHCODE,DMD_DATE "
                        ' The three multi-dosage columns are added only for multi-dosage
                        ' medicines. The matching values are appended in the same order further
                        ' down.
                        If .MultiDosageMark = "Y" Then
                            sSql += " ,DSC_MULTIDOSMARK,DSC_MULTIDOSAGE,DSN_MULTIDOSQTY "
                        End If
                        sSql += " ,INSULINDOSAGE)"
                        sSql += " VALUES( "
                        sSql = sSql & iSlno & ",'"
                        sSql = sSql & .MedicineCode & "',"
                        sSql = sSql & .TotalQty & ","
                        sSql = sSql & .Period & ",'"
                        sSql = sSql & .Frequency & "','"
                        sSql = sSql & Replace(.GenericName, "'", "''") & "', "
                        sSql = sSql & " " & ordslno & ",'" & Replace(.MedicineName, "'", "''") & "','" & Replace(.Remarks, "'", "''") & "','" _
                                & .UserCode & "'," & .Dosage & ", "
                        sSql = sSql & " '" & Replace(.Route, "'", "''") & "','" & Replace(.RouteDesc, "'", "''") & "','" & .CVSlno & "','" _
                                & .GenericCode & "','" _
                                & .UOM & "','" & .PeriodType & "','" & Replace(.Strength, "'", "''") & "','" & .RemarkCode & "'," & .Mrp & ",'" & _ReqToPharmacy & "','" & .MhCode & "',"
                        ' Prescription dates use a 24-hour format paired with the hh24 mask.
                        sSql = sSql & "to_date('" & .PrescDate.ToString("dd/MM/yyyy HH:mm:ss", _
                        System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                        If _med.MultiDosageMark = "Y" Then
                            sSql = sSql & ",'" & .MultiDosageMark & "','" & _
                                            .MultiDosageFreq & "'," & _
                                            .MultiDosageQty & ""
                        End If
                        ' INSULINDOSAGE holds the frequency description only when Frequency is 0,
                        ' otherwise empty text. IIf evaluates both branches, so
                        ' FrequencyDesc.Replace runs even when Frequency is not 0.
                        sSql = sSql & " ,'" & IIf(_med.Frequency = 0, _med.FrequencyDesc.Replace("'", "''"), "") & "')"
                        ocmd.CommandText = sSql
                        Dim iRowsInserted As Integer = ocmd.ExecuteNonQuery()
                        ' The order number is saved on the DTO only after the insert succeeds. The
                        ' next loop reads it as DMN_ORDER.
                        _med.OrderSlno = ordslno
                        ordslno += 1
                    End If
                End With
            Next

            ' The multi-dosage serial is not reset per medicine. For example, medicine A with two
            ' doses gets 1 and 2, and medicine B with three doses gets 3, 4 and 5.
            Dim iMultiDosSlno = 1

            For Each _med As IPPrescMedDto In prescrDto.MedicineList
                With _med
                    ' This loop must run after the DISCHARGEMEDICINE loop, because each dose row
                    ' takes its medicine's OrderSlno from there.
                    If Not .Removed And .MultiDosageMark = "Y" Then
                        If .lstDischargeMultiDosage.Count > 0 Then
                            For Each multiDose In .lstDischargeMultiDosage
                                sSql = " INSERT INTO " & sClinicalUser & "DISCHARGEMULTIDOSAGE (DMN_SLNO, "
                                sSql += "                                              DMN_DSSLNO, "
                                sSql += "                                              DMC_PTNO, "
                                sSql += "                                              DMC_DOCODE, "
                                sSql += "                                              DMC_ITCODE, "
                                sSql += "                                              DMN_DSCODE, "
                                sSql += "                                              DMC_PERIODTYPE, "
                                sSql += "                                              DMN_ORDER, "
                                sSql += "                                              DMC_MHCODE, "
                                sSql += "                                              DMC_IPNO, "
                                sSql += "                                              DMN_DAYS, "
                                sSql += "                                              DMN_DOSE) "
                                sSql += "     VALUES (" & iMultiDosSlno & ", "
                                sSql += "             " & iSlno & ", "
                                sSql += "             '" & Replace(_IPprescrDto.PatientNo, "'", "''") & "', "
                                sSql += "             '" & _IPprescrDto.Docode & "', "
                                sSql += "             '" & _med.MedicineCode & "', "
                                ' FreqCode and Period go in as bare numbers. PeriodDays is quoted.
                                sSql += "             " & multiDose.FreqCode & ", "
                                sSql += "             '" & multiDose.PeriodDays & "', "
                                sSql += "             " & _med.OrderSlno & ","
                                ' The hospital code comes from the web session. Outside a live
                                ' HTTP request, HttpContext.Current is Nothing, and the resulting
                                ' exception rolls back the save.
                                sSql += "           '" & HttpContext.Current.Session("hoCode") & "', "
                                sSql += "             '" & Replace(_IPprescrDto.VisitNo, "'", "''") & "', "
                                sSql += "             " & multiDose.Period & ", "
                                sSql += "             " & multiDose.Dose & ") "
                                ocmd.CommandText = sSql
                                ocmd.ExecuteNonQuery()

                                iMultiDosSlno = iMultiDosSlno + 1
                            Next
                        End If

                    End If
                End With
            Next
            ' Other advice is optional. Each row keeps the OthItemSlno supplied by the caller; no
            ' number is generated here.
            If IsNothing(_OthAdvLst) = False Then
                For Each _othAdvDto In _OthAdvLst
                    With _othAdvDto
                        sSql = "insert into DSOTHERADVICE (DS_SLNO,DON_ITEMNO,PT_NO,IP_NO,DO_CODE,DOC_MEDICINE,DON_DOSAGE,DON_FREQCODE,MR_CODE,DOC_REMARKS,DON_PERIOD,DOC_PERIODTYPE,US_CODE,DOD_EDDATE,MH_CODE) VALUES"
                        sSql = sSql & " (" & iSlno & "," & .OthItemSlno & ",'" & Replace(_IPprescrDto.PatientNo, "'", "''") & "','" & Replace(_IPprescrDto.VisitNo, "'", "''") & "','" & _IPprescrDto.Docode & "',"
                        ' The user and hospital codes come from the session, not from the DTOs.
                        sSql = sSql & "'" & Replace(.OthMedName, "'", "''") & "'," & .OthDosage & ",'" & .OthFreqCode & "','" & .OthRouteCode & "','" & Replace(.OthRemark, "'", "''") & "'," & .OthPeriod & ",'" & .OthPeriodType & "','" & HttpContext.Current.Session("UserCode") & "',sysdate,'" & HttpContext.Current.Session("HoCode") & "')"
                        ocmd.CommandText = sSql
                        ocmd.ExecuteNonQuery()
                    End With
                Next
            End If
            '---------- insert to PATDRGREQDET table
            If _IPprescrDto.RequestToPharmacy Then
                Dim itSlno As Integer = 1
                For Each _new3MedDto In _samemedList
                    ' The quantity starts as the full ordered amount. It is cut to the outstanding
                    ' part only when the schedule check finds an earlier request.
                    qty = _new3MedDto.TotalQty
                    isMedStock = False

                    If _HospitalSettings.DrugScheduleQtyCheck = "Y" Then
                        Dim reqdQty As Integer
                        sSql = " select drn_qty from patdrgreqdet,patdrgreqmst where PATDRGREQMST.IP_NO='" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "'"
                        sSql = sSql & "  and patdrgreqdet.it_code='" & _new3MedDto.MedicineCode & "' "
                        sSql = sSql & "  and patdrgreqmst.dr_slno(+)=PATDRGREQDET.DR_SLNO "
                        ocmd.CommandText = sSql
                        reqdQty = ocmd.ExecuteScalar
                        If reqdQty > 0 Then
                            Dim PharmacyDAL As New IPPrescriptionDAL
                            Dim _balnceMedQty As Integer
                            _balnceMedQty = PharmacyDAL.CheckBalnceMedQty(_ipConsultDto.VisitSlNo, _new3MedDto.MedicineCode)
                            If (_new3MedDto.TotalQty - _balnceMedQty) > 0 Then
                                ' For example, 10 ordered with a balance of 4 inserts a detail of
                                ' 6. A balance of 10 or more inserts nothing for this medicine.
                                qty = _new3MedDto.TotalQty - _balnceMedQty
                                isMedStock = True
                            End If
                        Else
                            qty = _new3MedDto.TotalQty
                            isMedStock = True
                        End If
                    Else
                        isMedStock = True
                    End If

                    ' Skipped medicines still advance itSlno below, so DRN_ORDER values can have
                    ' gaps.
                    If isMedStock = True Then
                        sSql = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE, DRN_QTY,"
                        sSql += " ITN_RATE, DOSAGE, REMARKS, DAYS, VSN_QTY,PERIOD_TYPE,VSC_STRENGTH,UN_CODE,DDC_MHCODE,MR_CODE,DRC_MODULE) "
                        sSql += " values( "
                        sSql = sSql & " '" & reqNo & "',"
                        sSql = sSql & " " & itSlno & ","
                        sSql = sSql & " '" & _new3MedDto.MedicineCode & "',"
                        sSql = sSql & " '" & _new3MedDto.GenericCode & "',"
                        sSql = sSql & " " & qty & ","
                        sSql = sSql & " " & _new3MedDto.Mrp & ","
                        If _new3MedDto.MultiDosageMark = "Y" Then
                            sSql = sSql & " '" & _new3MedDto.MultiDosageFreq & "',"
                        Else
                            sSql = sSql & " '" & _new3MedDto.FrequencyDesc.Replace("'", "''") & "',"
                        End If


                        sSql = sSql & " '" & Replace(_new3MedDto.Remarks, "'", "''") & "',"
                        sSql = sSql & " " & _new3MedDto.Period & ","
                        sSql = sSql & " " & _new3MedDto.Dosage & ","
                        sSql = sSql & " '" & _new3MedDto.PeriodType & "',"
                        sSql = sSql & " '" & Replace(_new3MedDto.Strength, "'", "''") & "',"
                        sSql = sSql & " '" & _new3MedDto.UOM & "','" & HttpContext.Current.Session("HoCode") & "', "
                        sSql = sSql & " '" & Replace(_new3MedDto.Route, "'", "''") & "','DS')"
                        ocmd.CommandText = sSql
                        ocmd.ExecuteNonQuery()
                    End If
                    itSlno = itSlno + 1
                Next
            End If
            '-------------prescription request--created a list for and loop through each medlist ; so for deleteing see removed from the list ;only thru medlist ; basing on that else part for remaining list how to compare same list for inserting to deleting other part as 
            '----loop thru sme list ;if removed not equals true ;update.else part.-------
            If _IPprescrDto.RequestToPharmacy Then
                Dim _new2medreqList = New List(Of IPPrescMedDto)
                ' Unlike _samemedList, this list also keeps removed medicines, so they can be
                ' deleted from the pharmacy request.
                _new2medreqList = (From m As IPPrescMedDto In _IPprescrDto.MedicineList
                                   Where m.RequestToPharmacy = True
                                  Select m).ToList()
                '----------update
                For Each _new2MedDto In _new2medreqList
                    Dim InProgressOrCompleted As Boolean = False
                    ' Reads the sale and cancel quantities of an existing marked detail in this
                    ' summary's request. A sold or cancelled line is treated as in progress or
                    ' completed and is left unchanged.
                    sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,"
                    sSql = sSql & " nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY"
                    sSql = sSql & " FROM PATDRGREQMST A, PATDRGREQDET B "
                    sSql = sSql & " where A.DR_SLNO=B.DR_SLNO and A.IP_NO ='" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "'"
                    sSql = sSql & " and B.DR_SLNO='" & _new2MedDto.DrgReqNo & "' "
                    sSql = sSql & " and A.DRN_DSSLNO=" & iSlno & " AND "
                    sSql = sSql & " B.IT_CODE='" & _new2MedDto.MedicineCode & "'"
                    sSql = sSql & " and B.DRC_MARK='Y'"
                    ocmd.CommandText = sSql

                    Using dtr As OleDbDataReader = ocmd.ExecuteReader()
                        If dtr.HasRows Then
                            dtr.Read()
                            ' A sold quantity above 0 blocks removal by throwing, which rolls back
                            ' the whole save. If the medicine is kept, its line is simply locked.
                            If dtr.GetValue(1) > 0 Then
                                If _new2MedDto.Removed = True Then
                                    Throw New Exception(_new2MedDto.GenericName & " (" & _new2MedDto.MedicineName & ") is already billed.")
                                End If
                                InProgressOrCompleted = True
                            End If
                            ' A cancelled quantity locks the line only when the medicine is kept.
                            ' A removed medicine with cancellations still goes on to deletion.
                            If dtr.GetValue(2) > 0 Then
                                If _new2MedDto.Removed = False Then
                                    InProgressOrCompleted = True
                                End If
                            End If
                        End If
                    End Using
                    If _new2MedDto.Removed = False And InProgressOrCompleted = False Then


                        ' The priority is updated on every master for this patient, visit, doctor
                        ' and CV/TR pair dated today, not only on the current request.
                        sSql = "UPDATE PATDRGREQMST SET DRC_PRIORITY='" & _IPprescrDto.RequestPriority.Substring(0, 1) & "' "
                        sSql = sSql & " WHERE "
                        sSql = sSql & " PT_NO='" & Replace(_ipConsultDto.PatientNo, "'", "''") & "' AND IP_NO='" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "'"
                        sSql = sSql & " AND DRD_DATE between TO_DATE('" & DateTime.Today.ToString("dd/MM/yyyy",
                                      System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and   "
                        sSql = sSql & " TO_DATE('" & DateTime.Today.ToString("dd/MM/yyyy",
                                      System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        sSql = sSql & " AND DO_CODE='" & _ipConsultDto.DoctorCode & "' "
                        sSql = sSql & " AND cv_slno='" & _ipConsultDto.CVSlno & "' "
                        sSql = sSql & " AND DRC_TRSLNO='" & _ipConsultDto.TRSlno & "' "
                        ocmd.CommandText = sSql
                        ocmd.ExecuteNonQuery()


                    End If

                    If _new2MedDto.Removed = True And InProgressOrCompleted = False Then
                        ' For a removed, unlocked medicine, this finds the request through the
                        ' summary serial and doctor. It deletes that medicine's detail, then
                        ' deletes the master once no detail rows remain.
                        sSql = "SELECT DR_SLNO FROM PATDRGREQDET WHERE "
                        sSql = sSql & "DR_SLNO IN (SELECT DR_SLNO FROM PATDRGREQMST WHERE"
                        sSql = sSql & " PT_NO='" & Replace(_ipConsultDto.PatientNo, "'", "''") & "' AND IP_NO='" & Replace(_ipConsultDto.VisitSlNo, "'", "''") & "'"
                        sSql = sSql & " AND DRN_DSSLNO=" & iSlno & "   "
                        sSql = sSql & " AND DO_CODE='" & _ipConsultDto.DoctorCode & "'"
                        sSql = sSql & ") AND IT_CODE='" & _new2MedDto.MedicineCode & "'"
                        Dim _DrNumber As String = ""

                        ocmd.CommandText = sSql
                        _DrNumber = CStr(ocmd.ExecuteScalar)

                        sSql = " delete from PATDRGREQDET where  DR_SLNO = "
                        sSql = sSql & " '" & _DrNumber & "'"
                        sSql = sSql & "   AND  IT_CODE= '" & _new2MedDto.MedicineCode & "' "
                        ocmd.CommandText = sSql
                        ocmd.ExecuteNonQuery()
                        Dim ireqrows As Integer
                        sSql = "SELECT COUNT(*) FROM PATDRGREQDET WHERE DR_SLNO='" & _DrNumber & "'"
                        ocmd.CommandText = sSql
                        ireqrows = CInt(ocmd.ExecuteScalar())

                        ' A count of 0 means the request has no lines left, so its master row goes
                        ' too.
                        If ireqrows <= 0 Then
                            sSql = "DELETE  FROM PATDRGREQMST WHERE DR_SLNO='" & _DrNumber & "'"
                            ocmd.CommandText = sSql
                            ocmd.ExecuteNonQuery()
                        End If


                    ElseIf InProgressOrCompleted = False Then


                        ' Kept, unlocked medicines have their detail overwritten from the DTO,
                        ' matched on the request number they already carry (DrgReqNo) and the item
                        ' code.
                        sSql = " update  PATDRGREQDET set  "
                        sSql = sSql & "IT_CODE='" & _new2MedDto.MedicineCode & "',"
                        sSql = sSql & "CM_CODE='" & _new2MedDto.GenericCode & "',"
                        sSql = sSql & " DRN_QTY=" & _new2MedDto.TotalQty & ","
                        sSql = sSql & " ITN_RATE=" & _new2MedDto.Mrp & ","
                        sSql = sSql & " DOSAGE='" & _new2MedDto.FrequencyDesc.Replace("'", "''") & "',"
                        sSql = sSql & " REMARKS='" & Replace(_new2MedDto.Remarks, "'", "''") & "',"
                        sSql = sSql & " DAYS=" & _new2MedDto.Period & ","
                        sSql = sSql & " VSN_QTY=" & _new2MedDto.Dosage & ","
                        sSql = sSql & " PERIOD_TYPE='" & _new2MedDto.PeriodType & "'  ,"
                        sSql = sSql & " VSC_STRENGTH='" & Replace(_new2MedDto.Strength, "'", "''") & "',"
                        sSql = sSql & " UN_CODE='" & _new2MedDto.UOM & "',"
                        sSql = sSql & " MR_CODE='" & Replace(_new2MedDto.Route, "'", "''") & "' "

                        sSql = sSql & " where  DR_SLNO ='" & _new2MedDto.DrgReqNo & "'  AND  "
                        sSql = sSql & " IT_CODE='" & _new2MedDto.MedicineCode & "'"
                        ocmd.CommandText = sSql
                        ocmd.ExecuteNonQuery()

                    End If

                Next
            End If

            ' Commit comes before Close. The Finally block only disposes.
            otrans.Commit()
            oconn.Close()

            ' The output serial is set only after the commit succeeds. On failure the caller's
            ' value is left as passed in.
            _DsslnoRtn = iSlno

            Return True


        Catch exp As Exception
            ' Rollback happens before logging. The log line reads Request.RawUrl, so it also needs
            ' a live HTTP context.
            otrans.Rollback()
            _clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message &
                                           " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " &
                                           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return False

        Finally
            ' Disposal runs on both paths. After a successful save the connection is already
            ' closed.
            ocmd.Dispose()
            oconn.Dispose()

        End Try
    End Function

End Class
