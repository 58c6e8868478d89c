' Writes a consultation's prescription and its ER infusion orders to the database. Each public
' save opens its own connection and transaction. Save deletes the consultation's medicine and
' multi-dosage rows and inserts them again. When a pharmacy request is wanted, Save passes its
' open command to SavePharmacyRequest, so the request rows join the same transaction.
' SaveERINfusions replaces only the infusion rows not yet given. Every statement reuses one
' command with "?" markers, so each block clears the parameters and adds its values in marker
' order, after sClinicalUser has been read for the table-name prefix.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class PrescriptionDAL

    ''' <summary>
    ''' Saves the prescription of one consultation (_opConsultDto.OpnKey) in one transaction. The
    ''' medicines not marked Removed replace the consultation's rows in OPMEDICINEPRESC, or in
    ''' OPMEDICINE_APPROVAL when ReqApproval is set (the two tables LoadPrescription reads), with
    ''' their OPMULTIDOSAGE rows. With RequestToPharmacy (and no approval pending) the medicines
    ''' with an item code are also sent to the pharmacy as an outpatient drug request
    ''' (PATDRGREQMST/PATDRGREQDET, DRC_MODULE 'PO', DRN_ORDER = VSN_ORDER), as SaveERMedication
    ''' does for ER. SchemeCode is not used. Throws "Failed to Save Prescription." on failure.
    ''' </summary>
    Public Function Save(ByVal _prescrDto As PrescriptionDto, ByVal _opConsultDto As OpConsultDto, Optional ByVal SchemeCode As String = "") As Boolean
        Dim myCmd As New OleDbCommand
        Dim ConSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection
        Dim optrans As OleDbTransaction = Nothing
        Dim sQry As String
        Dim sTable As String
        Dim OpnKey As Long = _opConsultDto.OpnKey
        ' If(a, b) takes the prescription's value and falls back to the consultation's only when
        ' it is Nothing, so an empty string from the prescription is kept as it is.
        Dim sVisitNo As String = If(_prescrDto.VisitNo, _opConsultDto.VisitSlNo)
        Dim sPtNo As String = If(_prescrDto.PatientNo, _opConsultDto.PatientNo)
        Dim sDoCode As String = If(_prescrDto.Docode, _opConsultDto.DoctorCode)
        Try
            ' sClinicalUser is read before any table name is built from it.
            sClinicalUser = ConSettings.GetClinicalUser()
            cn.ConnectionString = ConSettings.GetConnectionString
            cn.Open()
            myCmd.Connection = cn
            ' The command carries this transaction, so every delete and insert below, including
            ' those in SavePharmacyRequest, commits or rolls back as one unit.
            optrans = cn.BeginTransaction()
            myCmd.Transaction = optrans

            ' Only the table chosen by ReqApproval is cleared, so rows of the other table stay as
            ' they are.
            sTable = sClinicalUser & If(_prescrDto.ReqApproval, "OPMEDICINE_APPROVAL", "OPMEDICINEPRESC")
            ' Multi-dosage rows are cleared for the whole consultation, so the loop below must
            ' write them again for every kept medicine.
            For Each sDel As String In New String() {sTable, sClinicalUser & "OPMULTIDOSAGE"}
                myCmd.Parameters.Clear()
                myCmd.CommandText = "DELETE FROM " & sDel & " WHERE OPN_KEY=?"
                AddParameter(myCmd, OpnKey)
                myCmd.ExecuteNonQuery()
            Next

            For Each med As PrescMedDto In _prescrDto.MedicineList
                ' The old rows were deleted above, so skipping a removed medicine drops it from
                ' the saved prescription.
                If med.Removed Then Continue For
                myCmd.Parameters.Clear()
                sQry = "INSERT INTO " & sTable & " (OPN_KEY,VSN_ORDER,VSC_SLNO,PT_NO,DO_CODE,IT_CODE,CM_CODE,VSC_MEDICINE,BRAND_NAME,VSC_STRENGTH,"
                sQry &= "VSN_QTY,UN_CODE,DS_CODE,INSULINDOSAGE,MR_CODE,REMARKS,RM_CODE,VSN_DAYS,PERIOD_TYPE,VSN_NUMBER,OMN_MULTIDOSQTY,OMC_MULTIDOSMARK,"
                sQry &= "OMC_MULTIDOSAGE,EMN_CODE,US_CODE,APPROVAL"
                If Not _prescrDto.ReqApproval Then
                    sQry &= ",ITN_MRP,PH_CODE,ONLINEYESNO,EP_CODE,OMC_DISCMEDICINE,OMC_DRAFT"
                End If
                ' APPROVAL is the literal 'N', so 25 markers plus it fill the 26 columns. Without
                ' approval, 6 more markers match the 6 extra columns.
                sQry &= ") VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'N'"
                If Not _prescrDto.ReqApproval Then
                    sQry &= ",?,?,?,?,?,?"
                End If
                sQry &= ")"
                myCmd.CommandText = sQry
                AddParameter(myCmd, OpnKey)
                AddParameter(myCmd, med.ItemSlno)
                AddParameter(myCmd, sVisitNo)
                AddParameter(myCmd, sPtNo)
                AddParameter(myCmd, sDoCode)
                AddParameter(myCmd, med.MedicineCode)
                AddParameter(myCmd, med.GenericCode)
                AddParameter(myCmd, med.GenericName)
                AddParameter(myCmd, med.MedicineName)
                AddParameter(myCmd, med.Strength)
                AddParameter(myCmd, med.Dosage)
                AddParameter(myCmd, med.UOM)
                ' CObj keeps Nothing as a null. Without it, If would type the result as the
                ' numeric Frequency and turn Nothing into 0. A Frequency of 3 stores 3 in DS_CODE
                ' and null in INSULINDOSAGE. A Frequency of 0 stores null there and puts
                ' FrequencyDesc in INSULINDOSAGE, which LoadPrevPrescriptions reads back through
                ' nvl as Frequency.
                AddParameter(myCmd, If(med.Frequency = 0, Nothing, CObj(med.Frequency)))
                AddParameter(myCmd, If(med.Frequency = 0, med.FrequencyDesc, Nothing))
                AddParameter(myCmd, med.Route)
                AddParameter(myCmd, med.Remarks)
                AddParameter(myCmd, med.RmrkCode)
                AddParameter(myCmd, med.Period)
                ' An empty period type is stored as 'D', the same default LoadPrevPrescriptions
                ' applies when reading.
                AddParameter(myCmd, If(String.IsNullOrEmpty(med.PeriodType), "D", med.PeriodType))
                AddParameter(myCmd, med.TotalQty)
                AddParameter(myCmd, med.MultiDosageQty)
                AddParameter(myCmd, If(String.IsNullOrEmpty(med.MultiDosageMark), "N", med.MultiDosageMark))
                AddParameter(myCmd, med.MultiDosageFreq)
                AddParameter(myCmd, If(med.ExternalMedicineCode = 0, Nothing, CObj(med.ExternalMedicineCode)))
                ' The user code comes from the session, so this needs a current HTTP request with
                ' session state.
                AddParameter(myCmd, HttpContext.Current.Session("UserCode"))
                If Not _prescrDto.ReqApproval Then
                    AddParameter(myCmd, med.Mrp)
                    ' A medicine without its own pharmacy code takes the prescription's pharmacy.
                    AddParameter(myCmd, If(String.IsNullOrEmpty(med.PharmacyCode), _prescrDto.PharmacyCode, med.PharmacyCode))
                    ' ONLINEYESNO records whether this save also sends the medicines to the
                    ' pharmacy.
                    AddParameter(myCmd, If(_prescrDto.RequestToPharmacy, "Y", "N"))
                    AddParameter(myCmd, med.ExternalPharmacyCode)
                    AddParameter(myCmd, If(med.IsDischargeMedicine, "Y", "N"))
                    AddParameter(myCmd, If(String.IsNullOrEmpty(_prescrDto.PrescDraft), "N", _prescrDto.PrescDraft))
                End If
                myCmd.ExecuteNonQuery()

                ' Each dose row stores med.ItemSlno in VSN_ORDER, which ties it to its medicine
                ' row. A dose without an item code takes the medicine's code.
                If med.lstMultiDosage IsNot Nothing Then
                    For Each md As MultiDosage In med.lstMultiDosage
                        myCmd.Parameters.Clear()
                        myCmd.CommandText = "INSERT INTO " & sClinicalUser & "OPMULTIDOSAGE (OPN_KEY,VSC_SLNO,PT_NO,IT_CODE,OMN_SLNO,DS_CODE,IMN_DOSAGE,OMN_DAYS,PERIOD_TYPE,EMN_CODE,VSN_ORDER,OMC_REMARKS) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                        AddParameter(myCmd, OpnKey)
                        AddParameter(myCmd, sVisitNo)
                        AddParameter(myCmd, sPtNo)
                        AddParameter(myCmd, If(md.ItemCode, med.MedicineCode))
                        AddParameter(myCmd, md.OMNSlNo)
                        AddParameter(myCmd, md.DosageCode)
                        AddParameter(myCmd, md.Dose)
                        AddParameter(myCmd, md.OMNDays)
                        AddParameter(myCmd, md.PeriodType)
                        AddParameter(myCmd, If(md.ExternalMedCode = 0, Nothing, CObj(md.ExternalMedCode)))
                        AddParameter(myCmd, med.ItemSlno)
                        AddParameter(myCmd, md.MultiRemarks)
                        myCmd.ExecuteNonQuery()
                    Next
                End If
            Next

            ' The same command and transaction are passed on, so a failing pharmacy request also
            ' undoes the prescription rows written above.
            If _prescrDto.RequestToPharmacy AndAlso Not _prescrDto.ReqApproval Then
                SavePharmacyRequest(myCmd, _prescrDto, sVisitNo, sPtNo, sDoCode)
            End If

            ' Commit comes only after every step has succeeded, so a partly written prescription
            ' is never kept.
            optrans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' optrans is still Nothing when the failure came before BeginTransaction, for example
            ' when the connection did not open.
            If optrans IsNot Nothing Then optrans.Rollback()
            ConSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception goes along as the inner exception, while callers see one
            ' fixed message.
            Throw New Exception("Failed to Save Prescription.", ex)
        Finally
            ' Finally runs after the Return and after the Throw, so the command and connection are
            ' disposed on both paths.
            myCmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the visit's 'PO' drug request header for the prescription's pharmacy
    ''' (serial from gen_med_req_slno), drops its lines not yet sold and adds one line per medicine
    ''' with an item code whose order is not on the request yet.
    ''' </summary>
    Private Sub SavePharmacyRequest(ByVal myCmd As OleDbCommand, ByVal _prescrDto As PrescriptionDto, ByVal sVisitNo As String, ByVal sPtNo As String, ByVal sDoCode As String)
        Dim DrSlno As String
        ' The session hospital code keys the header lookup, feeds the serial function and is
        ' stored on both header and lines.
        Dim hoCode As Object = HttpContext.Current.Session("hoCode")
        myCmd.Parameters.Clear()
        ' One 'PO' header exists per patient, doctor, visit, hospital and pharmacy, so saving
        ' again reuses it instead of creating a second one.
        myCmd.CommandText = "SELECT DR_SLNO FROM PATDRGREQMST WHERE PT_NO=? and DO_CODE=? AND VSC_SLNO =? and DRC_MHCODE=? and PH_CODE=? and DRC_MODULE='PO'"
        AddParameter(myCmd, sPtNo)
        AddParameter(myCmd, sDoCode)
        AddParameter(myCmd, sVisitNo)
        AddParameter(myCmd, hoCode)
        AddParameter(myCmd, _prescrDto.PharmacyCode)
        ' When no row matches, ExecuteScalar gives Nothing, and & "" turns it into "", which
        ' signals that a header must be created.
        DrSlno = myCmd.ExecuteScalar() & ""
        If DrSlno = "" Then
            myCmd.Parameters.Clear()
            myCmd.CommandText = "Select gen_med_req_slno(?,?) from dual"
            AddParameter(myCmd, Date.Today.Year.ToString())
            AddParameter(myCmd, hoCode)
            DrSlno = myCmd.ExecuteScalar() & ""
            If DrSlno = "" Then
                ' When the function gives nothing, the serial is the four-digit year followed by
                ' "000001".
                DrSlno = Date.Today.Year & "" & "000001"
            End If
            myCmd.Parameters.Clear()
            myCmd.CommandText = "insert into PATDRGREQMST (DR_SLNO,PT_NO,VSC_SLNO,DRD_DATE,PH_CODE,DO_CODE,OU_CODE,US_CODE,DRC_PRIORITY,DRC_MHCODE,DRC_MODULE) " &
                                "values (?,?,?,SYSDATE,?,?,(select OU_CODE from pharmacy where PH_CODE=?),?,?,?,'PO')"
            AddParameter(myCmd, DrSlno)
            AddParameter(myCmd, sPtNo)
            AddParameter(myCmd, sVisitNo)
            AddParameter(myCmd, _prescrDto.PharmacyCode)
            AddParameter(myCmd, sDoCode)
            AddParameter(myCmd, _prescrDto.PharmacyCode)
            AddParameter(myCmd, HttpContext.Current.Session("UserCode"))
            ' Only the first character of the priority is stored. An empty priority gives 'L'.
            AddParameter(myCmd, If(String.IsNullOrEmpty(_prescrDto.RequestPriority), "L", _prescrDto.RequestPriority.Substring(0, 1)))
            AddParameter(myCmd, hoCode)
            myCmd.ExecuteNonQuery()
        End If

        myCmd.Parameters.Clear()
        ' Only lines with no quantity sold are deleted. Sold lines stay, because the pharmacy has
        ' already acted on them.
        myCmd.CommandText = "DELETE FROM PATDRGREQDET WHERE DR_SLNO=? AND NVL(DRN_SALEQTY,0)=0"
        AddParameter(myCmd, DrSlno)
        myCmd.ExecuteNonQuery()

        For Each med As PrescMedDto In _prescrDto.MedicineList
            ' Medicines without an item code are saved in the prescription but never sent to the
            ' pharmacy.
            If med.Removed OrElse String.IsNullOrEmpty(med.MedicineCode) Then Continue For
            myCmd.Parameters.Clear()
            myCmd.CommandText = "SELECT COUNT(*) FROM PATDRGREQDET WHERE DR_SLNO=? AND DRN_ORDER=?"
            AddParameter(myCmd, DrSlno)
            AddParameter(myCmd, med.ItemSlno)
            ' Any line still found here is a sold line kept by the delete above, so the medicine
            ' is skipped rather than requested twice.
            If CInt(myCmd.ExecuteScalar()) > 0 Then Continue For
            myCmd.Parameters.Clear()
            myCmd.CommandText = "insert into PATDRGREQDET (DR_SLNO,DRN_ORDER,IT_CODE,CM_CODE,DRN_QTY,ITN_RATE,REMARKS,DAYS,PERIOD_TYPE,VSC_STRENGTH,UN_CODE,MR_CODE,DDC_MHCODE,DRC_MODULE,US_CODE,DRD_ENTDATE) " &
                                "values (?,?,?,?,?,?,?,?,?,?,?,?,?,'PO',?,SYSDATE)"
            AddParameter(myCmd, DrSlno)
            AddParameter(myCmd, med.ItemSlno)
            AddParameter(myCmd, med.MedicineCode)
            AddParameter(myCmd, med.GenericCode)
            AddParameter(myCmd, med.TotalQty)
            ' The per-medicine MRP is stored as the request rate.
            AddParameter(myCmd, med.Mrp)
            AddParameter(myCmd, med.Remarks)
            AddParameter(myCmd, med.Period)
            AddParameter(myCmd, If(String.IsNullOrEmpty(med.PeriodType), "D", med.PeriodType))
            AddParameter(myCmd, med.Strength)
            AddParameter(myCmd, med.UOM)
            AddParameter(myCmd, med.Route)
            AddParameter(myCmd, hoCode)
            AddParameter(myCmd, HttpContext.Current.Session("UserCode"))
            myCmd.ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Saves a visit's ER infusion orders: the consultation's ERFLUIDMEDICINE rows not yet given
    ''' are replaced by the listed entries that are neither removed nor given (the rows
    ''' LoadERInfusions and LoadPendingERInfusion read), in one transaction. Throws on failure,
    ''' as SaveERGivenInfusion does.
    ''' </summary>
    Public Function SaveERINfusions(ByVal _ERInfList As List(Of ERInfusionDto), Optional ByVal OpnKey As String = "") As Boolean
        Dim myCmd As New OleDbCommand
        Dim ConSettings As AppSettings = New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection
        Dim optrans As OleDbTransaction = Nothing
        Dim sQry As String
        Try
            sClinicalUser = ConSettings.GetClinicalUser()
            cn.ConnectionString = ConSettings.GetConnectionString
            cn.Open()
            myCmd.Connection = cn
            optrans = cn.BeginTransaction()
            myCmd.Transaction = optrans

            ' Rows with EFC_GIVENBY set are kept, because they record infusions already given.
            myCmd.CommandText = " DELETE from " & sClinicalUser & "ERFLUIDMEDICINE where OPN_KEY=? and EFC_GIVENBY IS NULL "
            AddParameter(myCmd, OpnKey)
            myCmd.ExecuteNonQuery()

            For Each obj As ERInfusionDto In _ERInfList
                ' Given entries are skipped because their rows survived the delete, and inserting
                ' them would duplicate them.
                If obj.Removed OrElse Not String.IsNullOrEmpty(obj.GivenBY) Then Continue For
                myCmd.Parameters.Clear()
                sQry = " insert into " & sClinicalUser & "ERFLUIDMEDICINE (OPN_KEY,VSN_ORDER,VSC_SLNO,PT_NO,DO_CODE,EFD_DATE,EFD_TIME,FTN_CODE,"
                sQry &= "EFC_INFUSIONTIME,FTC_ADDITIVES,EFC_ORDERBY,US_CODE,MH_CODE,EFD_EDDATE) values (?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE)"
                myCmd.CommandText = sQry
                ' The entry's own OpnKey wins. Only an entry with 0 takes the argument.
                AddParameter(myCmd, If(obj.OpnKey = 0, CObj(OpnKey), obj.OpnKey))
                AddParameter(myCmd, obj.SlNo)
                AddParameter(myCmd, obj.VSC_SLNO)
                AddParameter(myCmd, obj.PT_NO)
                AddParameter(myCmd, obj.DO_CODE)
                ' Date.MinValue means the date was not set, so it becomes today. A set date keeps
                ' only its date part.
                AddParameter(myCmd, If(obj.OrderDate = Date.MinValue, Date.Today, obj.OrderDate.Date))
                AddParameter(myCmd, If(obj.OrderTime = Date.MinValue, Now, obj.OrderTime))
                AddParameter(myCmd, obj.FluidCode)
                AddParameter(myCmd, obj.InfTime)
                AddParameter(myCmd, obj.Additives)
                ' Each Nothing falls back in turn: the ordering doctor to the entry's doctor, the
                ' user to the session user, and the hospital to the session hospital.
                AddParameter(myCmd, If(obj.OrderedDR, obj.DO_CODE))
                AddParameter(myCmd, If(obj.UserCode, HttpContext.Current.Session("UserCode")))
                AddParameter(myCmd, If(obj.Mhcode, HttpContext.Current.Session("HoCode")))
                myCmd.ExecuteNonQuery()
            Next
            ' The delete and all inserts commit together, so a failed insert also restores the
            ' deleted pending rows.
            optrans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If optrans IsNot Nothing Then optrans.Rollback()
            ConSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("PrescriptionDAL Failed to SaveERINfusions", ex)
        Finally
            myCmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
