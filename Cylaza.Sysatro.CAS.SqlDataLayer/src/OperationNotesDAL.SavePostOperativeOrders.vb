' Saves the post-operative medicine orders of an operation note in one database transaction and,
' when the prescription asks for it, raises or amends the matching pharmacy drug request.
' SavePostOperativeOrders first reads the patient's bed and nursing station. It then deletes the
' note's earlier OTPOSTORDERS rows and rewrites them from the prescription's medicine list, so
' each save replaces the whole order set. Medicines the pharmacy does not yet hold go into a new
' PATDRGREQMST header with PATDRGREQDET lines, while medicines already requested are updated or
' withdrawn unless the pharmacy has sold or cancelled them. The note's other-advice text is
' written last, then everything commits together or is rolled back on any exception.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class OperationNotesDAL
    ''' <summary>
    ''' Returns the text "True" after commit and "False" after rollback, because the Boolean results
    ''' are converted to the String return type. OtCode selects the note whose orders are replaced
    ''' and is written back only when dsSlno is above zero. Both DTOs must be non-null, and
    ''' HttpContext.Current must exist because the session and the request are read.
    ''' </summary>
    Public Function SavePostOperativeOrders(ByVal _IPprescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto, ByRef OtCode As Int64) As String

        Dim cAppSettings As New AppSettings
        Dim sQuery As String = ""

        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim trnMain As OleDbTransaction

        Dim bFlag As Boolean
        Dim _IPConsultDal As New IPConsultDAL
        Dim _StrDrgReqSlno As String
        Dim _DrgReqDtlsSlno As Integer
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim _HospitalSettingsDto As New HospitalSettingsDto
        Dim _SettingsDAL As New SettingsDAL
        Dim _DoctorSettingsDto As New DoctorSettingsDto
        Dim Nsalias As String
        Dim dsSlno As Int64 = 0
        Dim ItemDacdName As String
        Dim ItemDacmName As String
        Dim ItemDaocName As String
        Dim DcmName As Integer
        Dim Appt_Slno As String = ""
        Dim ItemGeName As String
        Dim ItemBrName As String
        Dim FpdAmount As Double
        Dim BalnceQty As Integer
        Dim ItemFrName As String
        Dim UnitCode As String
        Dim drgdtlstrnslno As String
        Dim dstrnslno As Int64 = 0
        Dim sDrgDue, sinsertcol, sinsertval, sHourAbbr As String
        Dim iDrgDue, iOTNoteCode As Integer
        Dim sPriceCode As String
        Dim MaxbillNo As String
        Dim iBedQty, Days As Integer
        Dim DtQty As New DataTable
        Dim Dret As Integer
        Dim Dammount As Double
        Dim MoveStatus As Boolean = False
        Dim hocode As String
        Dim MaxDrno As String = ""
        Dim ItemFreq As String = ""
        Dim ItemItemName As String = ""
        Dim DosageQty As Integer = 0
        Dim freqno As Integer = 0
        Dim Maxfreqno As Integer = 1
        Dim dtipadmiss As New DataTable
        Dim dtclinicinfo As New DataTable
        Dim sRequestToPharmacy As String
        Dim IsMarkApply As Boolean = False

        ' sClinicalUser is set here and prefixed to the OTPOSTORDERS and OPERATIONNOTES table
        ' names. The connection and transaction open before the Try, so a failure at this point
        ' reaches the caller instead of returning "False".
        sClinicalUser = cAppSettings.GetClinicalUser
        con.ConnectionString = cAppSettings.GetConnectionString
        con.Open()
        cmd.Connection = con
        ' Every command below runs through cmd on this one transaction, so either all inserts,
        ' updates and deletes persist at Commit or none do.
        trnMain = con.BeginTransaction()
        cmd.Transaction = trnMain
        Try
            Dim ApplicationPath As String = System.Environment.GetCommandLineArgs()(0)
            Dim AppName As String = System.IO.Path.GetFileName(ApplicationPath)


            bFlag = False
            Dim _patphyexam As IPPrescriptionDto
            _patphyexam = _IPprescrDto

            ' Joins admission, bed and nursing station for this visit and patient. When no row
            ' matches, Appt_Slno stays empty and the other two variables stay unset.
            sQuery = " SELECT IPADMISS.BD_CODE, BED.BDC_NO, NURSTATION.NSC_ALIAS,NURSTATION.OU_CODE "
            sQuery = sQuery & "  FROM IPADMISS, BED, NURSTATION "
            sQuery = sQuery & " WHERE     IPADMISS.BD_CODE = BED.BD_CODE "
            sQuery = sQuery & "       AND BED.NS_CODE = NURSTATION.NS_CODE "
            sQuery = sQuery & "       AND IP_NO = '" & _patphyexam.VisitNo & "' "
            sQuery = sQuery & "       AND PT_NO = '" & _patphyexam.PatientNo & "' "

            cmd.CommandText = sQuery
            Dim dt As New DataTable
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
                reader.Close()
            End Using
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                Appt_Slno = dt.Rows(0)("BDC_NO").ToString
                ItemGeName = dt.Rows(0)("NSC_ALIAS").ToString
                hocode = dt.Rows(0)("OU_CODE").ToString
            End If

            ' Clearing all orders of the note first means the insert loop below writes the
            ' complete new list; a medicine dropped by the user is simply not reinserted.
            sQuery = "DELETE FROM  " & sClinicalUser & "OTPOSTORDERS  "
            sQuery &= " WHERE "
            sQuery &= " OTNOTE_CODE = " & OtCode & " "
            cmd.CommandText = sQuery
            cmd.ExecuteNonQuery()

            Dim MedicineList As New List(Of IPPrescMedDto)
            ' Only medicines with IsPharMedExists False can start a new drug request; the others
            ' are handled by the update block further down.
            MedicineList = (From med In _IPprescrDto.MedicineList Where med.IsPharMedExists = False Select med).ToList

            If MedicineList.Count > 0 AndAlso _IPprescrDto.RequestToPharmacy Then
                ' The database function GEN_MED_REQ_SLNO receives the current year and MhCode, and
                ' its scalar result becomes the request number shared by the header and every
                ' detail line.
                sQuery = " SELECT  GEN_MED_REQ_SLNO(" & Date.Now.Year & ",'" & _patphyexam.MhCode & "') FROM DUAL "
                cmd.CommandText = sQuery
                MaxDrno = CStr(cmd.ExecuteScalar())

                ' A blank result falls back to the current year followed by 000001.
                If (MaxDrno.Trim = "") Then
                    MaxDrno = Date.Today.Year & "000001"
                End If
                For Each _IPPrescMedDto As IPPrescMedDto In MedicineList
                    ' Reads the quantity from the first earlier request line for this visit and
                    ' item. With no row, ExecuteScalar returns Nothing, which converts to 0 and
                    ' counts as a fresh request.
                    sQuery = " select drn_qty from patdrgreqdet,patdrgreqmst where PATDRGREQMST.IP_NO='" & _ipConsultDto.VisitSlNo & "'"
                    sQuery &= "  and patdrgreqdet.it_code='" & _IPPrescMedDto.MedicineCode & "' "
                    sQuery &= "  and patdrgreqmst.dr_slno(+)=PATDRGREQDET.DR_SLNO "
                    cmd.CommandText = sQuery
                    Dim Qty As Integer = cmd.ExecuteScalar
                    If (Qty > 0) Then


                        Dim IPPrescriptionDAL As New IPPrescriptionDAL
                        ' Compares the ordered quantity with what is already billed. Ordering 12
                        ' with 10 billed leaves 2 and sets the mark; ordering 10 with 10 billed
                        ' leaves 0 and does not. IsMarkApply is never reset, so one qualifying
                        ' medicine is enough.
                        Dim TotalBillItemQty As Integer = IPPrescriptionDAL.CheckBalnceMedQty(_ipConsultDto.VisitSlNo, _IPPrescMedDto.MedicineCode)
                        If _IPPrescMedDto.TotalQty - TotalBillItemQty > 0 Then
                            IsMarkApply = True
                        End If
                    Else
                        IsMarkApply = True
                    End If
                Next

                If IsMarkApply Then
                    ' Inserts one header row per save. OU_CODE comes from the pharmacy row for
                    ' PharmacyCode, and DRD_DATE comes from the database clock.
                    sQuery = " insert into PATDRGREQMST( DR_SLNO,IP_NO,PT_NO, DRD_DATE, PH_CODE, DO_CODE,  OU_CODE, "
                    sQuery &= "  US_CODE, DRC_PRIORITY,DRC_DISCHARGEADVICE,DRC_VERIFY "
                    sQuery &= " ,CV_SLNO,DRC_TRSLNO,DRC_MHCODE,DRN_DSSLNO) "
                    sQuery &= "  values( "

                    sQuery &= "  '" & MaxDrno & "',"
                    sQuery &= "'" & _ipConsultDto.VisitSlNo & "',"
                    sQuery &= "  '" & _IPprescrDto.PatientNo & "',"
                    sQuery &= " SYSDATE,"
                    sQuery &= "  '" & _IPprescrDto.PharmacyCode & "',"
                    sQuery &= "  '" & _IPprescrDto.Docode & "',"
                    sQuery &= "  (select OU_CODE from pharmacy where PH_CODE='" & _IPprescrDto.PharmacyCode & "'),"
                    sQuery &= "  '" & _IPprescrDto.UserCode & "',"
                    ' Only the first character of RequestPriority is stored, so the value must not
                    ' be empty; otherwise Substring throws and the whole save rolls back.
                    sQuery &= "  '" & _IPprescrDto.RequestPriority.Substring(0, 1) & "',"
                    sQuery &= " 'Y','N', "

                    sQuery &= "'" & _ipConsultDto.CVSlno & "',"
                    sQuery &= "'" & _ipConsultDto.TRSlno & "','" & _patphyexam.MhCode & "'," & dsSlno & ")"

                    cmd.CommandText = sQuery
                    cmd.ExecuteNonQuery()
                End If
            End If


            If _IPprescrDto.RequestToPharmacy Then
                sRequestToPharmacy = "Y"
            Else
                sRequestToPharmacy = "N"
            End If

            ' orderslno numbers only the kept medicines, in list order, and is written back to
            ' each DTO. For example, kept A, removed B and kept C get 1 and 2.
            Dim orderslno As Integer = 1
            For Each _IpPresDto As IPPrescMedDto In _patphyexam.MedicineList
                With _IpPresDto
                    If .Removed = False Then

                        'Insert
                        sQuery = "INSERT INTO " & sClinicalUser & "OTPOSTORDERS( "
                        sQuery &= " OTNOTE_CODE,PT_NO,DO_CODE,IT_CODE,VSN_NUMBER,VSN_DAYS,DS_CODE,VSC_MEDICINE, "
                        sQuery &= " VSN_ORDER,BRAND_NAME,REMARKS,US_CODE,VSN_QTY,  "
                        sQuery &= " MR_CODE,ROUTEDESC,CM_CODE,UN_CODE,OTC_PERIODTYPE,OTC_STRENGTH,RM_CODE,ORC_MHCODE,EDT_DATE) "
                        sQuery &= " VALUES( "
                        ' Text values have their single quotes doubled so they stay inside their
                        ' SQL literals. TotalQty goes to VSN_NUMBER and Dosage goes to VSN_QTY.
                        sQuery &= "" & OtCode & ",'" & Replace(_IPprescrDto.PatientNo, "'", "''") & "','" & Replace(_IPprescrDto.Docode, "'", "''") & "','" & Replace(.MedicineCode, "'", "''") & "'," & .TotalQty & "," & .Period & ",'" & Replace(CStr(.Frequency), "'", "''") & "','" & Replace(.GenericName, "'", "''") & "', "
                        sQuery &= " " & orderslno & ",'" & Replace(.MedicineName, "'", "''") & "','" & Replace(.Remarks, "'", "''") & "','" & Replace(.UserCode, "'", "''") & "'," & .Dosage & ", "
                        sQuery &= " '" & Replace(.Route, "'", "''") & "','" & Replace(.RouteDesc, "'", "''") & "','" & Replace(.GenericCode, "'", "''") & "','" & Replace(.UOM, "'", "''") & "','" & Replace(.PeriodType, "'", "''") & "','" & Replace(.Strength, "'", "''") & "','" & Replace(.RemarkCode, "'", "''") & "','" & Replace(.MhCode, "'", "''") & "',"
                        sQuery &= "sysdate"
                        sQuery &= ")"

                        cmd.CommandText = sQuery
                        Dim Retres As Integer = cmd.ExecuteNonQuery
                        .OrderSlno = orderslno
                        orderslno += 1

                    End If
                End With
            Next

            ' Detail lines go under MaxDrno only when the header above was inserted. Once
            ' IsMarkApply is set, every medicine in MedicineList gets a line, not just the ones
            ' that qualified.
            If _IPprescrDto.RequestToPharmacy Then
                For Each _IpPresDto As IPPrescMedDto In MedicineList
                    With _IpPresDto
                        ' DRN_QTY takes the total quantity, while DAYS takes the period and
                        ' VSN_QTY takes the dosage, as in the orders table.
                        freqno = .TotalQty
                        If IsMarkApply Then
                            sQuery = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE, DRN_QTY,"
                            sQuery &= " ITN_RATE, DOSAGE, REMARKS, DAYS, VSN_QTY,PERIOD_TYPE,VSC_STRENGTH,UN_CODE,DDC_MHCODE,MR_CODE) "
                            sQuery &= " values( "

                            sQuery &= " '" & MaxDrno & "',"
                            sQuery &= " " & .ItemSlno & ","
                            sQuery &= " '" & Replace(.MedicineCode, "'", "''") & "',"
                            sQuery &= " '" & Replace(.GenericCode, "'", "''") & "',"
                            sQuery &= " " & freqno & ","
                            sQuery &= " " & .Mrp & ","
                            ' Medicines with MultiDosageMark "Y" store their multi-dose frequency
                            ' in DOSAGE; the others store the frequency description.
                            If .MultiDosageMark = "Y" Then
                                sQuery &= " '" & Replace(.MultiDosageFreq, "'", "''") & "',"
                            Else
                                sQuery &= " '" & Replace(.FrequencyDesc, "'", "''") & "',"
                            End If
                            sQuery &= " '" & Replace(.Remarks, "'", "''") & "',"
                            sQuery &= " " & .Period & ","
                            sQuery &= " " & .Dosage & ","
                            sQuery &= " '" & Replace(.PeriodType, "'", "''") & "',"
                            sQuery &= " '" & Replace(.Strength, "'", "''") & "',"
                            ' DDC_MHCODE comes from the web session's HoCode value, not from the
                            ' DTO's MhCode.
                            sQuery &= " '" & Replace(.UOM, "'", "''") & "','" & HttpContext.Current.Session("HoCode") & "', "

                            sQuery &= " '" & Replace(.Route, "'", "''") & "' )"
                            cmd.CommandText = sQuery
                            cmd.ExecuteNonQuery()
                        End If

                    End With

                Next
            End If


            _patphyexam = Nothing

            If _IPprescrDto.RequestToPharmacy Then
                'Update
                Dim MedList As New List(Of IPPrescMedDto)
                ' Medicines already present in the pharmacy request are updated, removed or left
                ' untouched, depending on how far the pharmacy has processed them.
                MedList = (From med In _IPprescrDto.MedicineList Where med.IsPharMedExists = True Select med).ToList
                For Each _IPPrescMedDto As IPPrescMedDto In MedList
                    Dim bFlagCancelgrn As Boolean = False
                    ' Looks for the item's marked detail line on its own request number, and reads
                    ' only the first row. nvl turns missing sale and cancel quantities into 0 so
                    ' the comparisons below work.
                    sQuery = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,"
                    sQuery &= " nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY"
                    sQuery &= " FROM PATDRGREQMST A, PATDRGREQDET B "
                    sQuery &= " where A.DR_SLNO=B.DR_SLNO and A.IP_NO ='" & _ipConsultDto.VisitSlNo & "'"
                    sQuery &= " and B.DR_SLNO='" & _IPPrescMedDto.DrgReqNo & "' "
                    sQuery &= " and A.DRN_DSSLNO=" & dsSlno & " AND "
                    sQuery &= " B.IT_CODE='" & _IPPrescMedDto.MedicineCode & "'"
                    sQuery &= " and B.DRC_MARK='Y'"

                    cmd.CommandText = sQuery
                    Using reader As OleDbDataReader = cmd.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            ' Column 1 is DRN_SALEQTY. A sold item cannot be removed, and the
                            ' exception rolls back every change made so far; a sold item that is
                            ' kept is left as it is.
                            If reader.GetValue(1) > 0 Then
                                If _IPPrescMedDto.Removed = True Then
                                    Throw New Exception(_IPPrescMedDto.GenericName & " (" & _IPPrescMedDto.MedicineName & ") is already billed.")
                                End If
                                bFlagCancelgrn = True
                            End If

                            ' Column 2 is DRN_CANCELQTY, which is handled the same way as a sale.
                            If reader.GetValue(2) > 0 Then
                                If _IPPrescMedDto.Removed = True Then
                                    Throw New Exception(_IPPrescMedDto.GenericName & " (" & _IPPrescMedDto.MedicineName & ") is already Cancelled from Pharmacy.")
                                End If
                                bFlagCancelgrn = True
                            End If


                        End If
                    End Using
                    ' Changes the priority of every request header raised today for this patient,
                    ' visit, doctor, CV_SLNO and DRC_TRSLNO, not only the medicine's own request.
                    ' The day runs from 00:00:00 to 23:59:59, with dates built as dd/MM/yyyy in
                    ' the invariant culture so they match the TO_DATE mask.
                    If _IPPrescMedDto.Removed = False And bFlagCancelgrn = False Then

                        sQuery = "UPDATE PATDRGREQMST SET DRC_PRIORITY='" & _IPprescrDto.RequestPriority.Substring(0, 1) & "' "
                        sQuery &= " WHERE "
                        sQuery &= " PT_NO='" & _ipConsultDto.PatientNo & "' AND IP_NO='" & _ipConsultDto.VisitSlNo & "'"

                        sQuery &= " AND DRD_DATE between TO_DATE('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and   "
                        sQuery &= " TO_DATE('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                        sQuery &= " AND DO_CODE='" & _ipConsultDto.DoctorCode & "' "
                        sQuery &= " AND cv_slno='" & _ipConsultDto.CVSlno & "' "
                        sQuery &= " AND DRC_TRSLNO='" & _ipConsultDto.TRSlno & "' "
                        cmd.CommandText = sQuery
                        cmd.ExecuteNonQuery()
                    End If
                    If _IPPrescMedDto.Removed = True And bFlagCancelgrn = False Then

                        ' Finds the request number holding this item for the patient, visit,
                        ' dsSlno and doctor. With several matches, ExecuteScalar returns the
                        ' first.
                        sQuery = "SELECT DR_SLNO FROM PATDRGREQDET WHERE "
                        sQuery &= "DR_SLNO IN (SELECT DR_SLNO FROM PATDRGREQMST WHERE"
                        sQuery &= " PT_NO='" & _ipConsultDto.PatientNo & "' AND IP_NO='" & _ipConsultDto.VisitSlNo & "'"
                        sQuery &= " AND DRN_DSSLNO=" & dsSlno & "   "
                        sQuery &= " AND DO_CODE='" & _ipConsultDto.DoctorCode & "'"
                        sQuery &= ") AND IT_CODE='" & _IPPrescMedDto.MedicineCode & "'"

                        Dim drgslno As String = ""

                        cmd.CommandText = sQuery
                        drgslno = CStr(cmd.ExecuteScalar)

                        sQuery = " delete from PATDRGREQDET where  DR_SLNO = "
                        sQuery &= " '" & drgslno & "'"
                        sQuery = sQuery & "   AND  IT_CODE= '" & _IPPrescMedDto.MedicineCode & "' "

                        cmd.CommandText = sQuery
                        cmd.ExecuteNonQuery()

                        ' After the line is deleted, a header with no lines left is deleted too,
                        ' so no empty request remains.
                        sQuery = "SELECT COUNT(*) FROM PATDRGREQDET WHERE DR_SLNO='" & drgslno & "'"
                        cmd.CommandText = sQuery
                        Dim iCount As Integer = cmd.ExecuteScalar

                        If iCount <= 0 Then
                            sQuery = "DELETE  FROM PATDRGREQMST WHERE DR_SLNO='" & drgslno & "'"
                            cmd.CommandText = sQuery
                            cmd.ExecuteNonQuery()
                        End If

                    ElseIf bFlagCancelgrn = False Then
                        ' Reached for a kept medicine that the pharmacy has not sold or cancelled.
                        ' The line is rewritten in place from the DTO, keyed by its request number
                        ' and item code.
                        sQuery = " update  PATDRGREQDET set  "
                        sQuery = sQuery & "IT_CODE='" & Replace(_IPPrescMedDto.MedicineCode, "'", "''") & "',"
                        sQuery = sQuery & "CM_CODE='" & Replace(_IPPrescMedDto.GenericCode, "'", "''") & "',"
                        sQuery = sQuery & " DRN_QTY=" & _IPPrescMedDto.TotalQty & ","
                        sQuery = sQuery & " ITN_RATE=" & _IPPrescMedDto.Mrp & ","
                        sQuery = sQuery & " DOSAGE='" & Replace(_IPPrescMedDto.FrequencyDesc, "'", "''") & "',"
                        sQuery = sQuery & " REMARKS='" & Replace(_IPPrescMedDto.Remarks, "'", "''") & "',"
                        sQuery = sQuery & " DAYS=" & _IPPrescMedDto.Period & ","
                        sQuery = sQuery & " VSN_QTY=" & _IPPrescMedDto.Dosage & ","
                        sQuery = sQuery & " PERIOD_TYPE='" & Replace(_IPPrescMedDto.PeriodType, "'", "''") & "'  ,"
                        sQuery = sQuery & " VSC_STRENGTH='" & Replace(_IPPrescMedDto.Strength, "'", "''") & "',"
                        sQuery = sQuery & " UN_CODE='" & Replace(_IPPrescMedDto.UOM, "'", "''") & "',"
                        sQuery = sQuery & " MR_CODE='" & Replace(_IPPrescMedDto.Route, "'", "''") & "' "
                        sQuery = sQuery & " where  DR_SLNO ='" & _IPPrescMedDto.DrgReqNo & "'  AND  "
                        sQuery = sQuery & " IT_CODE='" & Replace(_IPPrescMedDto.MedicineCode, "'", "''") & "'"

                        cmd.CommandText = sQuery
                        cmd.ExecuteNonQuery()
                    End If

                Next
            End If

            ' The note's other-advice text is saved in the same transaction, just before Commit.
            sQuery = "Update " & sClinicalUser & "OPERATIONNOTES set OTHERADV='" & Replace(_ipConsultDto.IPOthrAdvice, "'", "''") & "' where OtNote_code='" & OtCode & "'"
            cmd.CommandText = sQuery
            cmd.ExecuteNonQuery()
            trnMain.Commit()
            con.Close()
            ' OtCode is passed by reference, so a positive dsSlno replaces the caller's value.
            If dsSlno > 0 Then OtCode = dsSlno
            Return True

        Catch ex As Exception
            ' Any failure undoes all the deletes, inserts and updates, and the caller receives
            ' "False". The log line records the method name and the current request's RawUrl.
            trnMain.Rollback()
            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The command and connection are disposed on both paths; on success the connection was
            ' already closed.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
