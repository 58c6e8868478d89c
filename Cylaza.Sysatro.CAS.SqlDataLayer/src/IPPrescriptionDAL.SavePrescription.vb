' Writes one inpatient prescription inside a single OLE DB transaction. The path runs through an
' optional consultation save, then a loop that discontinues, rewrites or adds each medicine line,
' then an optional pharmacy request. dNow, sTable and bVerbal are fixed once before the loop, and
' every row written in this call shares them. The table lock and the transaction are taken before
' any SLNO is read and stay held until the commit or rollback at the end.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IPPrescriptionDAL

    ''' <summary>
    ''' Saves an inpatient prescription in one transaction, in the rows LoadPrescription reads back.
    ''' With VonSlno set the medicines go to the verbal order (IPMEDICINEPRESC_VERBALORDER, keyed by
    ''' VON_SLNO and IP_NO); otherwise the consultation is saved when it has no key yet and the
    ''' medicines go to IPMEDICINEPRESC under its OPN_KEY and the admission (VSC_SLNO). A medicine
    ''' without a SerialNo is added with the next SLNO, an edited one is rewritten under its SLNO
    ''' and a removed one is discontinued (IMC_STATUS / VOC_STATUS 'N'). With RequestToPharmacy the
    ''' added medicines also go to the pharmacy as one PATDRGREQMST/DET request, whose number is
    ''' put in DrgReqNo. Returns True, or False after a logged error.
    ''' </summary>
    Public Function Save(ByVal _prescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto,
                         Optional ByVal PageFrom As String = "", Optional ByVal VonSlno As Long = 0,
                         Optional ByVal _IpverbalDto As IPVerbalOrderDto = Nothing, Optional ByVal Mode As String = "N") As Boolean
        Dim AppSettingsclass As New AppSettings
        Dim conobj As New OleDbConnection
        Dim comm As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Dim bVerbal As Boolean = VonSlno > 0
        ' These initializers run before the Try, so a missing HttpContext throws to the caller
        ' instead of returning False. A null session value becomes an empty string through the &
        ' "".
        Dim sUser As String = HttpContext.Current.Session("UserCode") & ""
        ' A non-empty MhCode on the DTO wins; otherwise the session hospital code is used for the
        ' request number and its rows.
        Dim sHoCode As String = If(_prescrDto.MhCode & "" <> "", _prescrDto.MhCode, HttpContext.Current.Session("HoCode") & "")
        Dim sTable, sCols, sMarks As String
        Dim dNow As DateTime
        Dim lSlno As Long
        Dim lstNew As New List(Of IPPrescMedDto)
        Try
            sClinicalUser = AppSettingsclass.GetClinicalUser()
            conobj.ConnectionString = AppSettingsclass.GetConnectionString()
            conobj.Open()
            comm.Connection = conobj
            trans = conobj.BeginTransaction()
            comm.Transaction = trans
            ' Only a regular save with no consultation key creates one. The returned DTO replaces
            ' the argument, so its OpnKey and VisitSlNo feed every insert and update below.
            If Not bVerbal AndAlso _ipConsultDto.OpnKey = 0 Then
                _ipConsultDto = New IPConsultDAL().Save(_ipConsultDto, conobj, trans)
            End If
            ' The database clock is read once, so the discontinue dates, default dates and request
            ' date of this save all match, and the request number takes its year from it.
            dNow = CDate(OPBillDAL.OpBillSql(comm, "select sysdate from dual").ExecuteScalar())
            sTable = If(bVerbal, "IPMEDICINEPRESC_VERBALORDER", sClinicalUser & "IPMEDICINEPRESC")
            ' Locked until the commit, so that two saves at once do not take the same next SLNO below.
            OPBillDAL.OpBillSql(comm, "LOCK TABLE " & sTable & " IN EXCLUSIVE MODE").ExecuteNonQuery()

            For Each oMed As IPPrescMedDto In _prescrDto.MedicineList
                With oMed
                    ' A removed line that was never saved has no row to update, so it is skipped
                    ' without a write. Continue For keeps removed lines out of the insert below.
                    If .Removed Then
                        If .SerialNo > 0 AndAlso bVerbal Then
                            OPBillDAL.OpBillSql(comm, "update " & sTable & " set VOC_STATUS = 'N', VOC_REMOVEREM = ? where SLNO = ? and VON_SLNO = ?",
                                      .RemoveRemarks, .SerialNo, VonSlno).ExecuteNonQuery()
                        ElseIf .SerialNo > 0 Then
                            ' An empty DiscontinueReason falls back to RemoveRemarks, so the
                            ' reason column repeats the remark.
                            OPBillDAL.OpBillSql(comm, "update " & sTable & " set IMC_STATUS = 'N', IMC_REMOVEREM = ?, IMC_DISCONTINUEDREASON = ?, IMC_DISCONTINUEDBY = 'D', " &
                                      "IMC_DISCONTUSCODE = ?, IMD_DISCONTINUEDDATE = ? where SLNO = ? and VSC_SLNO = ?",
                                      .RemoveRemarks, If(.DiscontinueReason & "" <> "", .DiscontinueReason, .RemoveRemarks), sUser, dNow, .SerialNo, _ipConsultDto.VisitSlNo).ExecuteNonQuery()
                        End If
                        Continue For
                    End If
                    ' Saved lines that are not edited are left untouched. Edited ones are deleted
                    ' and inserted again under the same SLNO, so their number stays stable.
                    If .SerialNo > 0 Then
                        If Not (.Edited Or .SavedAndEdited) Then Continue For
                        lSlno = .SerialNo
                        OPBillDAL.OpBillSql(comm, "delete from " & sTable & " where SLNO = ?", lSlno).ExecuteNonQuery()
                    Else
                        ' The next number is taken over the whole table, and an empty table gives
                        ' 1. For example, a highest SLNO of 41 gives 42. Writing it back to
                        ' SerialNo lets the caller see it, and lstNew keeps only added lines for
                        ' the pharmacy request.
                        lSlno = CLng(OPBillDAL.OpBillSql(comm, "select nvl(max(SLNO),0)+1 from " & sTable).ExecuteScalar())
                        .SerialNo = lSlno
                        lstNew.Add(oMed)
                    End If

                    ' These 28 columns match the 28 marks and the first 28 values in order. Any
                    ' column added here needs a mark and a value at the same position.
                    sCols = "SLNO, VSN_ORDER, DO_CODE, VSC_MEDICINE, CM_CODE, BRAND_NAME, IT_CODE, VSC_STRENGTH, VSN_QTY, VSD_DATE, PH_SCH_GEN, IMC_ONCEONLY, UN_CODE, DS_CODE, MR_CODE, " &
                            "REMARKS, RM_CODE, VSN_DAYS, ADV_STATUS, STARTTIME, VSN_NUMBER, PERIOD_TYPE, VSC_CATG, EMN_CODE, ITN_MRP, PH_CODE, ONLINEYESNO, US_CODE"
                    sMarks = "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?"
                    ' A Date.MinValue PrescDate means unset and becomes dNow. An unset
                    ' ScheduleTime stores null as STARTTIME, and an ExternalMedicineCode of 0
                    ' stores null.
                    Dim values As New List(Of Object) From {lSlno, .ItemSlno, If(.Docode & "" <> "", .Docode, _prescrDto.Docode), .GenericName, .GenericCode, .MedicineName, .MedicineCode,
                        .Strength, .Dosage, If(.PrescDate = Date.MinValue, dNow, .PrescDate), If(.IsSchedGeneration = "Y", "Y", "N"), If(.OnceOnly = "Y", "Y", "N"), .UOM,
                        .Frequency, .Route, .Remarks, .RemarkCode, .Period, .Status, If(.ScheduleTime = Date.MinValue, CObj(DBNull.Value), .ScheduleTime), .TotalQty,
                        .PeriodType, .VSCCatagory, If(.ExternalMedicineCode = 0, CObj(DBNull.Value), .ExternalMedicineCode), .Mrp, _prescrDto.PharmacyCode,
                        If(_prescrDto.RequestToPharmacy, "Y", "N"), sUser}
                    If bVerbal Then
                        sCols &= ", VON_SLNO, IP_NO, VOC_STATUS, VOD_PRESCSTARTDATE, VOD_PRESCENDDATE"
                        ' The status is the literal 'Y', so it takes no value. The start and end
                        ' dates are the last two marks, and both branches fill them after the If.
                        sMarks &= ",?,?,'Y',?,?"
                        values.AddRange(New Object() {VonSlno, _prescrDto.VisitNo})
                    Else
                        sCols &= ", OPN_KEY, VSC_SLNO, PT_NO, CV_SLNO, TR_SLNO, IPN_MULTIDOSQTY, IPC_MULTIDOSMARK, IPC_MULTIDOSAGE, IMC_SCHEME, IMC_PRESCTYPE, " &
                                 "IMC_BROUGHTDRUG, IMC_ITEMDUPLICATEREASON, IMC_STATUS, IMD_PRESCSTARTDATE, IMD_PRESCENDDATE"
                        sMarks &= ",?,?,?,?,?,?,?,?,?,?,?,?,'Y',?,?"
                        ' BroughtDrug is 'Y' when either the line or the whole prescription is
                        ' flagged.
                        values.AddRange(New Object() {_ipConsultDto.OpnKey, _ipConsultDto.VisitSlNo, _ipConsultDto.PatientNo, _ipConsultDto.CVSlno, _ipConsultDto.TRSlno,
                                        .MultiDosageQty, If(.MultiDosageMark = "Y", "Y", "N"), .MultiDosageFreq, .Scheme, .PrescType,
                                        If(.BroughtDrug = "Y" Or _prescrDto.BroughtDrug, "Y", "N"), .ActMedRptReason})
                    End If
                    ' An unset ScheduleTime gives dNow as the start date, although STARTTIME above
                    ' stored null for it.
                    values.Add(If(.ScheduleTime = Date.MinValue, dNow, .ScheduleTime))
                    values.Add(If(.PrescEndDate = Date.MinValue, CObj(DBNull.Value), .PrescEndDate))
                    OPBillDAL.OpBillSql(comm, "insert into " & sTable & " (" & sCols & ") values (" & sMarks & ")", values.ToArray()).ExecuteNonQuery()
                End With
            Next

            ' Only lines added in this call are requested. Edited lines and verbal orders never
            ' reach the pharmacy.
            If _prescrDto.RequestToPharmacy AndAlso Not bVerbal AndAlso lstNew.Count > 0 Then
                Dim sDrSlno As String = OPBillDAL.OpBillSql(comm, "SELECT GEN_MED_REQ_SLNO(?,?) FROM DUAL", dNow.Year.ToString(), sHoCode).ExecuteScalar() & ""
                ' A blank number falls back to the year followed by 000001.
                If sDrSlno.Trim = "" Then sDrSlno = dNow.Year & "000001"
                ' OU_CODE is looked up from the pharmacy inside the insert, and the priority is
                ' cut to its first character.
                OPBillDAL.OpBillSql(comm, "insert into PATDRGREQMST (DR_SLNO, IP_NO, PT_NO, DRD_DATE, PH_CODE, DO_CODE, OU_CODE, US_CODE, DRC_PRIORITY, CV_SLNO, DRC_TRSLNO, DRC_MHCODE, DRC_MODULE) " &
                          "values (?,?,?,?,?,?,(select OU_CODE from pharmacy where PH_CODE = ?),?,?,?,?,?,'NS')",
                          sDrSlno, _ipConsultDto.VisitSlNo, _prescrDto.PatientNo, dNow, _prescrDto.PharmacyCode, _prescrDto.Docode, _prescrDto.PharmacyCode, sUser,
                          Left(_prescrDto.RequestPriority & "", 1), _ipConsultDto.CVSlno, _ipConsultDto.TRSlno, sHoCode).ExecuteNonQuery()
                ' DRN_ORDER counts from 1 in the order the new lines were added.
                Dim iOrder As Integer = 0
                For Each oMed As IPPrescMedDto In lstNew
                    iOrder += 1
                    OPBillDAL.OpBillSql(comm, "insert into PATDRGREQDET (DR_SLNO, DRN_ORDER, IT_CODE, CM_CODE, DRN_QTY, ITN_RATE, DDC_MHCODE) values (?,?,?,?,?,?,?)",
                              sDrSlno, iOrder, oMed.MedicineCode, oMed.GenericCode, oMed.TotalQty, oMed.Mrp, sHoCode).ExecuteNonQuery()
                    oMed.DrgReqNo = sDrSlno
                Next
                _prescrDto.DrgReqNo = sDrSlno
            End If

            ' Everything written since BeginTransaction, including the consultation saved above,
            ' becomes visible only here.
            trans.Commit()
            conobj.Close()
            Return True
        Catch ex As Exception
            ' trans is still Nothing when the failure happened before BeginTransaction, such as
            ' when the connection fails to open.
            If trans IsNot Nothing Then trans.Rollback()
            AppSettingsclass.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            comm.Dispose()
            conobj.Dispose()
        End Try
    End Function

End Class
