' Loads one patient assessment and its surgery, investigation and room lines from an Oracle-style
' database over OLE DB, and returns them as a single PAssessmentDto. The main assessment query
' joins PATIENTASSESSMENT to its lookup tables and to patient, then adds any extra filter built
' from the criteria. If that query produced a positive assessment code, three further queries fill
' the child lists, each keyed by that code. One connection and one command are reused for all four
' queries in order, and each reader is closed before the next runs. Any exception is logged and
' the method returns Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PAssessmentDAL


    ''' <summary>
    ''' Returns a populated PAssessmentDto, or Nothing if any step throws. The child lists are set
    ''' only when the header row yields an AssessmentCode above zero. Surgery rows are also priced
    ''' through GetSurgeryAmt, GetThatreAmount and GetAnesthesiaTYpe, using the header's SC_CODE and
    ''' MH_CODE.
    ''' </summary>
    Public Function GetPatientAssessment(ByVal _Criteria As Criteria) As PAssessmentDto
        ' Supplies the connection string and the error log used in the Catch block.
        Dim ObjAppsettings As New AppSettings
        Dim SqlConnection1 As New OleDbConnection
        Dim SqlCommand1 As New OleDbCommand
        Dim PAssessmentDto As PAssessmentDto
        Dim SurgeryDtoList As New Generic.List(Of AssessmentSurgeryDto)
        Dim AssessmentSurgeryDto As AssessmentSurgeryDto
        Dim InvestigationDtoList As New Generic.List(Of AssessmentInvestigationDto)
        Dim AssessmentInvestigationDto As AssessmentInvestigationDto
        Dim RoomsDtoList As New Generic.List(Of AssessmentRoomsDto)
        Dim AssessmentRoomsDto As AssessmentRoomsDto
        ' Built before the Try, so an exception from GetFilterConditions is not logged or turned
        ' into Nothing by this method's handler; it reaches the caller.
        Dim SpecialConditions As String = GetFilterConditions(_Criteria)
        Dim SqlQuery As String = ""
        Try
            ' The connection is opened once here and reused by every query below; the Finally
            ' block disposes it on both the success path and the error path.
            SqlConnection1.ConnectionString = ObjAppsettings.GetConnectionString()
            SqlConnection1.Open()
            SqlCommand1.Connection = SqlConnection1
            ' The order of the selected columns fixes the reader ordinals used below, from 0 for
            ' PAN_CODE to 70 for PAC_ASSMENTNO. Adding, removing or moving a column shifts every
            ' later GetValue index.
            SqlQuery = " SELECT  "
            SqlQuery = SqlQuery & "       A. PAN_CODE, "
            SqlQuery = SqlQuery & "       A. PT_NO, "
            SqlQuery = SqlQuery & "      A. IP_NO, "
            SqlQuery = SqlQuery & "       A.PAD_ADDDATE, "
            SqlQuery = SqlQuery & "      A. PAC_DOCODE, "
            SqlQuery = SqlQuery & "       A.PAC_ASSREASONCODE, "
            SqlQuery = SqlQuery & "       A.PAD_EXADMDATE, "
            SqlQuery = SqlQuery & "       A.PAC_ADMREASONCODE, "
            SqlQuery = SqlQuery & "       A.PAC_SPECIALIMPLANTS, "
            SqlQuery = SqlQuery & "       A.PAN_ESTIMPLANTSCOST, "
            SqlQuery = SqlQuery & "       A.PAC_SPECIALDISPOSABLES, "
            SqlQuery = SqlQuery & "       A.PAN_ESTDISPOSABLESCOST, "
            SqlQuery = SqlQuery & "       A.PAC_VENTILATOR, "
            SqlQuery = SqlQuery & "       A.PAC_SPECIALINVESTIGATION, "
            SqlQuery = SqlQuery & "       A.PAN_BLOODTRANSUNITS, "
            SqlQuery = SqlQuery & "       A.PAN_PNROOMDAYS, "
            SqlQuery = SqlQuery & "       A.PAN_ICUROOMDAYS, "
            SqlQuery = SqlQuery & "       A.PAC_MEDICASHLESS, "
            SqlQuery = SqlQuery & "       A.PAC_TPAINSCODE, "
            SqlQuery = SqlQuery & "       A.PAC_INSTYPE, "
            SqlQuery = SqlQuery & "       A.PAC_DOCTORREMARKS, "
            SqlQuery = SqlQuery & "       A.PAC_ASSESSMENTPENDING, "
            ' TRUNC drops the time part, so ASMTDATE arrives as a date at midnight.
            SqlQuery = SqlQuery & "       TRUNC(A.PAD_ASMTDATE) PAD_ASMTDATE, "
            SqlQuery = SqlQuery & "       A.PAC_PATIENTTYPE, "
            SqlQuery = SqlQuery & "       A.PAC_RINAME, "
            SqlQuery = SqlQuery & "       A.PAC_RELATION, "
            SqlQuery = SqlQuery & "       A.PAC_PROCCUPATIONCODE, "
            SqlQuery = SqlQuery & "       A.PAC_PRORGANISATIONCODE, "
            SqlQuery = SqlQuery & "       A.PAC_PAYCORPCR, "
            SqlQuery = SqlQuery & "       A.PAC_PAYCOMPANY, "
            SqlQuery = SqlQuery & "       A.PAC_PAYINSURANCE, "
            SqlQuery = SqlQuery & "       A.PAC_ASSTPAINSCODE, "
            SqlQuery = SqlQuery & "       A.PAC_ASSINSTYPE, "
            SqlQuery = SqlQuery & "       A.PAC_PAYCASH, "
            SqlQuery = SqlQuery & "       A.PAC_ROOMCATCODE, "
            SqlQuery = SqlQuery & "       A.PAN_IMPLANT, "
            SqlQuery = SqlQuery & "       A.PAN_SPECIALDISPOSABLES, "
            SqlQuery = SqlQuery & "       A.PAN_SURGERY, "
            SqlQuery = SqlQuery & "       A.PAN_SPECIALINVESTIGATION, "
            SqlQuery = SqlQuery & "       A.PAN_ROOM, "
            SqlQuery = SqlQuery & "       A.PAN_TOTAL, "
            SqlQuery = SqlQuery & "       A.PAN_ESTAMOUNT, "
            SqlQuery = SqlQuery & "       A.PAN_TOBEADVCOLLECTED, "
            SqlQuery = SqlQuery & "       A.PAN_PREVESTAMOUNT, "
            SqlQuery = SqlQuery & "       A.PAN_PREVADVCOLLECTED, "
            SqlQuery = SqlQuery & "       A.PAC_REMARKS, "
            SqlQuery = SqlQuery & "       B.DOC_NAME, "
            SqlQuery = SqlQuery & "       C.RCC_DESC,"
            SqlQuery = SqlQuery & "       D.RSC_DESC, "
            SqlQuery = SqlQuery & "       E.TPA_NAME TPADESC, "
            SqlQuery = SqlQuery & "       F.INC_DESC INCDESC, "
            SqlQuery = SqlQuery & "       G.TPA_NAME ASSTPA, "
            SqlQuery = SqlQuery & "       H.INC_DESC ASSINCDESC, "
            SqlQuery = SqlQuery & "       I.CUC_NAME, "
            SqlQuery = SqlQuery & "       J.OCC_DESC, "
            SqlQuery = SqlQuery & "       K.ORC_DESC,  "
            SqlQuery = SqlQuery & "         L.PTC_DESC,   "
            ' PAC_VRQ_SLNO is read at ordinal 57 into ADMNSLNO, not into a property named after
            ' the column.
            SqlQuery = SqlQuery & " A.PAC_VRQ_SLNO ,"
            SqlQuery = SqlQuery & " A.MH_CODE ,"
            SqlQuery = SqlQuery & " A.SC_CODE ,"
            SqlQuery = SqlQuery & " A.INS_SLNO, "
            ' NVL turns null costs into 0.0 on the database side, so ordinals 66 and 67 are not
            ' null for matched rows.
            SqlQuery = SqlQuery & " A.PAC_FINALASSESSMENT,A.PAN_APPROVALDAY,A.PAN_APPROVALAMT,A.PAC_DECLARATION,A.PAC_LETTERNO,nvl(PAN_INVESTIGATIONCOST,0.0) PAN_INVESTIGATIONCOST,nvl(PAN_MEDIANDOTHERCOST,0.0) PAN_MEDIANDOTHERCOST,  "
            ' The scalar subquery adds the salutation in front of the patient name, and INITCAP
            ' changes both to initial capitals. If the salutation lookup finds nothing, Oracle's
            ' || treats the null as empty, so only the name remains.
            SqlQuery = SqlQuery & " (select initcap(SALUTATION.SAC_DESC) from salutation where SALUTATION.SA_CODE=PT.SA_CODE) || initcap(PT.PTC_PTNAME) Ptname , A.PAC_ORGNISATION,A.PAC_ASSMENTNO "
            SqlQuery = SqlQuery & "  FROM PATIENTASSESSMENT A,DOCTOR B,roomcategory C,  "
            SqlQuery = SqlQuery & "  ADMNREASON D,TPAmaster E,insurancemaster F,TPAmaster G,"
            SqlQuery = SqlQuery & "insurancemaster H,CUSTOMER I,"
            SqlQuery = SqlQuery & "  OCCUPATION J ,ORGANISATION K ,PATTYPE L,patient PT "
            ' The (+) markers are Oracle outer joins, so a missing doctor, room category, reason,
            ' TPA, insurer, customer, occupation, organisation or patient type still returns the
            ' assessment, with a null description. The join to patient has no (+), so an
            ' assessment whose PT_NO has no patient row is not returned.
            SqlQuery = SqlQuery & " where  A. PAC_DOCODE=B.DO_CODE(+) AND A.PAC_ROOMCATCODE=C.RC_CODE(+) and  A.PT_NO=PT.PT_NO "
            SqlQuery = SqlQuery & "     AND A.PAC_ADMREASONCODE = D.RS_CODE (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_TPAINSCODE = E.TP_CODE  (+) "
            ' E and F are both joined on PAC_TPAINSCODE, one as a TPA code and one as an insurance
            ' code. Either can match, and INSTYPE later picks which description is used.
            SqlQuery = SqlQuery & "       AND A.PAC_TPAINSCODE = F.IN_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_ASSTPAINSCODE = G.TP_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_ASSTPAINSCODE = H.IN_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_PAYCOMPANY = I.CU_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_PROCCUPATIONCODE = J.OC_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_PRORGANISATIONCODE = K.OR_CODE  (+) "
            SqlQuery = SqlQuery & "       AND A.PAC_PATIENTTYPE=L.PT_CODE(+) "

            ' An empty filter appends nothing, so the query returns every assessment row the joins
            ' allow.
            If SpecialConditions.Length > 0 Then
                SqlQuery = SqlQuery + " AND " + SpecialConditions
            End If
            SqlCommand1.CommandText = SqlQuery

            ' One DTO is created before the loop and overwritten on each row, so when several rows
            ' match, it holds the last row read. The dates assigned only when non-null keep an
            ' earlier row's value if a later row has null there.
            PAssessmentDto = New PAssessmentDto
            ' The Using block closes the reader before SqlCommand1 is reused for the next query on
            ' the same connection.
            Using SqlReader As OleDbDataReader = SqlCommand1.ExecuteReader()
                While SqlReader.Read

                    ' Ordinals 0 and 5 are read without a DBNull check, unlike the other columns.
                    PAssessmentDto.AssessmentCode = SqlReader.GetValue(0)
                    ' IIf evaluates both branches, so GetValue runs even for null columns; it
                    ' returns DBNull there, and the IIf result is the default "" or 0 instead.
                    PAssessmentDto.Pt_No = IIf(SqlReader.IsDBNull(1), "", SqlReader.GetValue(1))

                    PAssessmentDto.Ip_No = IIf(SqlReader.IsDBNull(2), "", SqlReader.GetValue(2))
                    ' The dates at ordinals 3, 6 and 22 are left unassigned when null, so the DTO
                    ' keeps its initial value rather than getting a placeholder.
                    If Not SqlReader.IsDBNull(3) Then
                        PAssessmentDto.ADDDATE = SqlReader.GetValue(3)
                    End If
                    PAssessmentDto.DOCODE = IIf(SqlReader.IsDBNull(4), "", SqlReader.GetValue(4))
                    PAssessmentDto.ASSREASONCODE = SqlReader.GetValue(5)

                    If Not SqlReader.IsDBNull(6) Then
                        PAssessmentDto.EXADMDATE = SqlReader.GetValue(6)
                    End If

                    PAssessmentDto.ADMREASONCODE = IIf(SqlReader.IsDBNull(7), "", SqlReader.GetValue(7))
                    PAssessmentDto.SPECIALIMPLANTS = IIf(SqlReader.IsDBNull(8), "", SqlReader.GetValue(8))
                    PAssessmentDto.ESTIMPLANTSCOST = IIf(SqlReader.IsDBNull(9), 0, SqlReader.GetValue(9))
                    PAssessmentDto.SPECIALDISPOSABLES = IIf(SqlReader.IsDBNull(10), "", SqlReader.GetValue(10))
                    PAssessmentDto.ESTDISPOSABLESCOST = IIf(SqlReader.IsDBNull(11), 0, SqlReader.GetValue(11))
                    PAssessmentDto.VENTILATOR = IIf(SqlReader.IsDBNull(12), "", SqlReader.GetValue(12))
                    PAssessmentDto.SPECIALINVESTIGATION = IIf(SqlReader.IsDBNull(13), "", SqlReader.GetValue(13))
                    PAssessmentDto.BLOODTRANSUNITS = IIf(SqlReader.IsDBNull(14), 0, SqlReader.GetValue(14))
                    PAssessmentDto.PNROOMDAYS = IIf(SqlReader.IsDBNull(15), 0, SqlReader.GetValue(15))
                    PAssessmentDto.ICUROOMDAYS = IIf(SqlReader.IsDBNull(16), 0, SqlReader.GetValue(16))
                    PAssessmentDto.MEDICASHLESS = IIf(SqlReader.IsDBNull(17), "", SqlReader.GetValue(17))
                    PAssessmentDto.TPAINSCODE = IIf(SqlReader.IsDBNull(18), "", SqlReader.GetValue(18))
                    PAssessmentDto.INSTYPE = IIf(SqlReader.IsDBNull(19), "", SqlReader.GetValue(19))
                    PAssessmentDto.DOCTORREMARKS = IIf(SqlReader.IsDBNull(20), "", SqlReader.GetValue(20))
                    PAssessmentDto.ASSESSMENTPENDING = IIf(SqlReader.IsDBNull(21), "", SqlReader.GetValue(21))

                    If Not SqlReader.IsDBNull(22) Then
                        PAssessmentDto.ASMTDATE = SqlReader.GetValue(22)
                    End If

                    PAssessmentDto.PATIENTTYPE = IIf(SqlReader.IsDBNull(23), "", SqlReader.GetValue(23))
                    PAssessmentDto.RINAME = IIf(SqlReader.IsDBNull(24), "", SqlReader.GetValue(24))
                    PAssessmentDto.RELATION = IIf(SqlReader.IsDBNull(25), "", SqlReader.GetValue(25))
                    PAssessmentDto.PROCCUPATIONCODE = IIf(SqlReader.IsDBNull(26), "", SqlReader.GetValue(26))
                    PAssessmentDto.PRORGANISATIONCODE = IIf(SqlReader.IsDBNull(27), "", SqlReader.GetValue(27))
                    PAssessmentDto.PAYCORPCR = IIf(SqlReader.IsDBNull(28), "", SqlReader.GetValue(28))
                    PAssessmentDto.PAYCOMPANY = IIf(SqlReader.IsDBNull(29), "", SqlReader.GetValue(29))
                    PAssessmentDto.PAYINSURANCE = IIf(SqlReader.IsDBNull(30), "", SqlReader.GetValue(30))
                    PAssessmentDto.ASSTPAINSCODE = IIf(SqlReader.IsDBNull(31), "", SqlReader.GetValue(31))
                    PAssessmentDto.ASSINSTYPE = IIf(SqlReader.IsDBNull(32), "", SqlReader.GetValue(32))
                    PAssessmentDto.PAYCASH = IIf(SqlReader.IsDBNull(33), "", SqlReader.GetValue(33))
                    PAssessmentDto.ROOMCATCODE = IIf(SqlReader.IsDBNull(34), "", SqlReader.GetValue(34))
                    PAssessmentDto.IMPLANT_AMT = IIf(SqlReader.IsDBNull(35), 0, SqlReader.GetValue(35))
                    PAssessmentDto.SPECIALDISPOSABLES_AMT = IIf(SqlReader.IsDBNull(36), 0, SqlReader.GetValue(36))
                    PAssessmentDto.SURGERY_AMT = IIf(SqlReader.IsDBNull(37), 0, SqlReader.GetValue(37))
                    PAssessmentDto.SPECIALINVESTIGATION_AMT = IIf(SqlReader.IsDBNull(38), 0, SqlReader.GetValue(38))
                    PAssessmentDto.ROOM_AMT = IIf(SqlReader.IsDBNull(39), 0, SqlReader.GetValue(39))
                    PAssessmentDto.TOTAL_AMT = IIf(SqlReader.IsDBNull(40), 0, SqlReader.GetValue(40))
                    PAssessmentDto.ESTAMOUNT = IIf(SqlReader.IsDBNull(41), 0, SqlReader.GetValue(41))
                    PAssessmentDto.TOBEADVCOLLECTED = IIf(SqlReader.IsDBNull(42), 0, SqlReader.GetValue(42))
                    PAssessmentDto.PREVESTAMOUNT = IIf(SqlReader.IsDBNull(43), 0, SqlReader.GetValue(43))
                    PAssessmentDto.PREVADVCOLLECTED = IIf(SqlReader.IsDBNull(44), 0, SqlReader.GetValue(44))
                    PAssessmentDto.REMARKS = IIf(SqlReader.IsDBNull(45), "", SqlReader.GetValue(45))
                    PAssessmentDto.DOCNAME = IIf(SqlReader.IsDBNull(46), "", SqlReader.GetValue(46))
                    PAssessmentDto.ROOMCATEGORY = IIf(SqlReader.IsDBNull(47), "", SqlReader.GetValue(47))
                    PAssessmentDto.ADMREASON = IIf(SqlReader.IsDBNull(48), "", SqlReader.GetValue(48))
                    ' INSTYPE "T" takes E.TPA_NAME at ordinal 49; any other value, including "",
                    ' takes F.INC_DESC at ordinal 50. For example, "I" gives the insurance
                    ' description.
                    If PAssessmentDto.INSTYPE = "T" Then
                        PAssessmentDto.TPAINSDESC = IIf(SqlReader.IsDBNull(49), "", SqlReader.GetValue(49))
                    Else
                        PAssessmentDto.TPAINSDESC = IIf(SqlReader.IsDBNull(50), "", SqlReader.GetValue(50))
                    End If

                    ' Works the same way for the assessed payer: ASSINSTYPE "T" reads ordinal 51
                    ' (G.TPA_NAME), and any other value reads ordinal 52 (H.INC_DESC).
                    If PAssessmentDto.ASSINSTYPE = "T" Then
                        PAssessmentDto.ASSTPAINSDESC = IIf(SqlReader.IsDBNull(51), "", SqlReader.GetValue(51))
                    Else
                        PAssessmentDto.ASSTPAINSDESC = IIf(SqlReader.IsDBNull(52), "", SqlReader.GetValue(52))
                    End If

                    PAssessmentDto.PAYCOMPANYNAME = IIf(SqlReader.IsDBNull(53), "", SqlReader.GetValue(53))
                    PAssessmentDto.PROCCUPATIONDESC = IIf(SqlReader.IsDBNull(54), "", SqlReader.GetValue(54))
                    PAssessmentDto.PRORGANISATION = IIf(SqlReader.IsDBNull(55), "", SqlReader.GetValue(55))
                    PAssessmentDto.PATIENTTYPEDESC = IIf(SqlReader.IsDBNull(56), "", SqlReader.GetValue(56))
                    PAssessmentDto.ADMNSLNO = IIf(SqlReader.IsDBNull(57), "", SqlReader.GetValue(57))
                    PAssessmentDto.MH_CODE = IIf(SqlReader.IsDBNull(58), "", SqlReader.GetValue(58))
                    PAssessmentDto.SC_CODE = IIf(SqlReader.IsDBNull(59), "", SqlReader.GetValue(59))
                    PAssessmentDto.INS_SLNO = IIf(SqlReader.IsDBNull(60), "", SqlReader.GetValue(60))
                    ' A null final-assessment flag becomes "N", not "".
                    PAssessmentDto.FINAL_ASSESSMENT = IIf(SqlReader.IsDBNull(61), "N", SqlReader.GetValue(61))
                    PAssessmentDto.APPR_DAY = IIf(SqlReader.IsDBNull(62), 0.0, SqlReader.GetValue(62))
                    PAssessmentDto.APPR_AMT = IIf(SqlReader.IsDBNull(63), 0.0, SqlReader.GetValue(63))

                    PAssessmentDto.Declaration = IIf(SqlReader.IsDBNull(64), "", SqlReader.GetValue(64))
                    PAssessmentDto.LetterNo = IIf(SqlReader.IsDBNull(65), "", SqlReader.GetValue(65))
                    PAssessmentDto.InvestigationCost = IIf(SqlReader.IsDBNull(66), "", SqlReader.GetValue(66))
                    PAssessmentDto.MedicationAndOtherCharges = IIf(SqlReader.IsDBNull(67), "", SqlReader.GetValue(67))
                    PAssessmentDto.PtName = IIf(SqlReader.IsDBNull(68), "", SqlReader.GetValue(68))
                    PAssessmentDto.Organisation = IIf(SqlReader.IsDBNull(69), "", SqlReader.GetValue(69))
                    PAssessmentDto.AssessmentNo = IIf(SqlReader.IsDBNull(70), "", SqlReader.GetValue(70))


                End While
            End Using

            ' A positive code means the header query matched a row. The three child loads below
            ' each repeat this test and bind the code into their own query.
            If PAssessmentDto.AssessmentCode > 0 Then


                ' Surgery lines for the assessment, with outer joins to anaesthesia type, surgery
                ' master and room category, plus the surgeon's name through a scalar subquery. The
                ' inner join to patientassessment D drops lines whose PAN_CODE has no header row.
                SqlQuery = "SELECT A.AS_SLNO, "
                SqlQuery = SqlQuery & "       A.PAN_CODE, "
                SqlQuery = SqlQuery & "       A.AS_EXPTDATE, "
                SqlQuery = SqlQuery & "       A.SR_CODE, "
                SqlQuery = SqlQuery & "       A.ANATHESIATYPE, "
                SqlQuery = SqlQuery & "       A.TOTALAMT, "
                SqlQuery = SqlQuery & "       B.ANC_DESC, "
                SqlQuery = SqlQuery & "       C.SRC_DESC, "
                SqlQuery = SqlQuery & "       E.RCC_DESC, "
                SqlQuery = SqlQuery & "       A.RC_CODE ,"
                SqlQuery = SqlQuery & "  (select doc_name from doctor where DOCTOR.DO_CODE=A.DO_CODE) doc_name ,A.DO_CODE"

                SqlQuery = SqlQuery & "  FROM ASS_SURGERY A, ANESTYPE B, SURMAST C,patientassessment D, roomcategory E "
                ' The code is concatenated here as an unquoted number, while the investigation and
                ' room queries put it inside quotes.
                SqlQuery = SqlQuery & " WHERE     A.PAN_CODE = " & PAssessmentDto.AssessmentCode & " "
                SqlQuery = SqlQuery & " and D.PAN_CODE=A.PAN_CODE "
                SqlQuery = SqlQuery & " and A.RC_CODE=E.RC_CODE(+) "
                SqlQuery = SqlQuery & "       AND A.ANATHESIATYPE = B.AN_CODE(+) "
                SqlQuery = SqlQuery & "       AND A.SR_CODE = C.SR_CODE(+) "
                SqlCommand1.CommandText = SqlQuery
                Using SqlReader As OleDbDataReader = SqlCommand1.ExecuteReader()
                    While SqlReader.Read
                        ' A new DTO is created for each row, so every list entry is a separate
                        ' object.
                        AssessmentSurgeryDto = New AssessmentSurgeryDto()
                        AssessmentSurgeryDto.AssSurgerySlNo = IIf(SqlReader.IsDBNull(0), 0, SqlReader.GetValue(0))
                        AssessmentSurgeryDto.AssessmentCode = IIf(SqlReader.IsDBNull(1), 0, SqlReader.GetValue(1))
                        If Not SqlReader.IsDBNull(2) Then
                            AssessmentSurgeryDto.AssSurgeryExptDate = SqlReader.GetValue(2)
                        End If
                        AssessmentSurgeryDto.SurgeryCode = IIf(SqlReader.IsDBNull(3), "", SqlReader.GetValue(3))
                        AssessmentSurgeryDto.AnathesiaCode = IIf(SqlReader.IsDBNull(4), "", SqlReader.GetValue(4))
                        AssessmentSurgeryDto.TotalAmount = IIf(SqlReader.IsDBNull(5), 0, SqlReader.GetValue(5))
                        AssessmentSurgeryDto.AnathesiaType = IIf(SqlReader.IsDBNull(6), "", SqlReader.GetValue(6))
                        ' Joins the surgery description and the room category description. For
                        ' example, "Appendectomy" and "General" give "Appendectomy(General)"; when
                        ' both are null the result is "()".
                        AssessmentSurgeryDto.SurgeryDesc = IIf(SqlReader.IsDBNull(7), "", SqlReader.GetValue(7)) & "(" & IIf(SqlReader.IsDBNull(8), "", SqlReader.GetValue(8)) & ")"
                        AssessmentSurgeryDto.RoomCatCode = IIf(SqlReader.IsDBNull(9), "", SqlReader.GetValue(9))
                        AssessmentSurgeryDto.SurgName = IIf(SqlReader.IsDBNull(10), "", SqlReader.GetValue(10))
                        AssessmentSurgeryDto.SurgenCode = IIf(SqlReader.IsDBNull(11), "", SqlReader.GetValue(11))
                        Dim TbSurgeryAmt As New DataTable

                        ' Trim is called on each value. The header's SC_CODE and MH_CODE default
                        ' to "" when null, and the surgery's codes default to "" as well, so these
                        ' calls get empty strings, not Nothing, when the columns were null.
                        TbSurgeryAmt = GetSurgeryAmt(AssessmentSurgeryDto.SurgeryCode.Trim, AssessmentSurgeryDto.RoomCatCode.Trim, PAssessmentDto.SC_CODE.Trim, PAssessmentDto.MH_CODE.Trim)

                        If TbSurgeryAmt.Rows.Count > 0 Then

                            ' Only the first row's AMT column is used. If no row comes back,
                            ' SurgeryBalenceAmount stays as the new DTO set it.
                            AssessmentSurgeryDto.SurgeryBalenceAmount = CDbl(TbSurgeryAmt.Rows(0)("AMT"))

                        End If
                        ' The theatre charge is set on every line, whatever GetThatreAmount
                        ' returns for this surgery, room category and SC_CODE.
                        Dim ThetaEaterAmt As Double = 0
                        ThetaEaterAmt = GetThatreAmount(AssessmentSurgeryDto.SurgeryCode.Trim, AssessmentSurgeryDto.RoomCatCode.Trim, PAssessmentDto.SC_CODE.Trim)
                        AssessmentSurgeryDto.TheatreCharge = ThetaEaterAmt


                        Dim TbAnesthesiaCharge As New DataTable
                        ' The first argument is passed as "". The anaesthesia code read at ordinal
                        ' 4 selects the charge row.
                        TbAnesthesiaCharge = GetAnesthesiaTYpe("", AssessmentSurgeryDto.SurgeryCode.Trim, AssessmentSurgeryDto.RoomCatCode.Trim, PAssessmentDto.SC_CODE.Trim, AssessmentSurgeryDto.AnathesiaCode.Trim)

                        If TbAnesthesiaCharge.Rows.Count > 0 Then
                            ' A positive PercentAmount takes precedence over the flat AMT. For
                            ' example, PercentAmount 1500 with AMT 2000 gives 1500, while
                            ' PercentAmount 0 with AMT 2000 gives 2000.
                            If (TbAnesthesiaCharge.Rows(0)("PercentAmount")) > 0 Then
                                AssessmentSurgeryDto.AnesthesiaCharge = CDbl(TbAnesthesiaCharge.Rows(0)("PercentAmount"))
                            Else
                                AssessmentSurgeryDto.AnesthesiaCharge = CDbl(TbAnesthesiaCharge.Rows(0)("AMT"))
                            End If
                        End If

                        ' Lines are added in the order the reader returns them; the query has no
                        ' ORDER BY, so that order is whatever the database gives.
                        SurgeryDtoList.Add(AssessmentSurgeryDto)
                    End While
                End Using
                ' Set even when no surgery rows matched, so the DTO then gets an empty list rather
                ' than keeping its initial value.
                PAssessmentDto.AssSurgeryDtoList = SurgeryDtoList
            End If

            ' Investigation lines for the same assessment, with PRODESCRIPTION outer-joined so a
            ' line keeps its amount when no description exists.
            If PAssessmentDto.AssessmentCode > 0 Then


                SqlQuery = "    SELECT   "
                SqlQuery = SqlQuery & "A.AI_SLNO,A. PAN_CODE,A. TOTALAMT ,A.PD_CODE,B.PDC_DESC  "
                SqlQuery = SqlQuery & "FROM ASS_INVESTIGATIONS  A, PRODESCRIPTION B "
                ' The code is compared here as a quoted literal, so the database converts between
                ' text and number for this comparison.
                SqlQuery = SqlQuery & " where A. PAN_CODE = '" & PAssessmentDto.AssessmentCode & "' "
                SqlQuery = SqlQuery & " AND A.PD_CODE=B.PD_CODE(+) "
                SqlCommand1.CommandText = SqlQuery
                Using SqlReader As OleDbDataReader = SqlCommand1.ExecuteReader()
                    While SqlReader.Read
                        AssessmentInvestigationDto = New AssessmentInvestigationDto()
                        AssessmentInvestigationDto.AssInvestSlNo = IIf(SqlReader.IsDBNull(0), 0, SqlReader.GetValue(0))
                        AssessmentInvestigationDto.AssessmentCode = IIf(SqlReader.IsDBNull(1), 0, SqlReader.GetValue(1))
                        AssessmentInvestigationDto.TotalAmount = IIf(SqlReader.IsDBNull(2), 0, SqlReader.GetValue(2))
                        AssessmentInvestigationDto.InvestigationCode = IIf(SqlReader.IsDBNull(3), 0, SqlReader.GetValue(3))
                        AssessmentInvestigationDto.InvestigationDesc = IIf(SqlReader.IsDBNull(4), "", SqlReader.GetValue(4))

                        InvestigationDtoList.Add(AssessmentInvestigationDto)
                    End While
                End Using
                ' As with surgeries, an assessment with no investigation rows still gets an empty
                ' list.
                PAssessmentDto.AssInvestDtoList = InvestigationDtoList
            End If


            ' Room lines for the same assessment, with ROOMTYPE outer-joined for the description.
            If PAssessmentDto.AssessmentCode > 0 Then


                SqlQuery = "     SELECT A. AR_SLNO,A. PAN_CODE, A.ARN_ROOMDAYS,   "
                SqlQuery = SqlQuery & "    A.ARN_ROOMRATE, A.TOTALAMT ,B.RTC_DESC,A.RT_CODE  "
                SqlQuery = SqlQuery & " FROM ASS_ROOMS A ,ROOMTYPE B "
                ' Quoted the same way as the investigation filter.
                SqlQuery = SqlQuery & " where A. PAN_CODE  = '" & PAssessmentDto.AssessmentCode & "' "
                SqlQuery = SqlQuery & " AND  A.RT_CODE= B.RT_CODE(+) "
                SqlCommand1.CommandText = SqlQuery
                Using SqlReader As OleDbDataReader = SqlCommand1.ExecuteReader()
                    While SqlReader.Read
                        AssessmentRoomsDto = New AssessmentRoomsDto()
                        AssessmentRoomsDto.AssRoomSlNo = IIf(SqlReader.IsDBNull(0), 0, SqlReader.GetValue(0))
                        AssessmentRoomsDto.AssessmentCode = IIf(SqlReader.IsDBNull(1), 0, SqlReader.GetValue(1))
                        AssessmentRoomsDto.AssessmentRoomDays = IIf(SqlReader.IsDBNull(2), 0, SqlReader.GetValue(2))
                        AssessmentRoomsDto.AssessmentRoomRate = IIf(SqlReader.IsDBNull(3), 0, SqlReader.GetValue(3))
                        AssessmentRoomsDto.TotalAmount = IIf(SqlReader.IsDBNull(4), 0, SqlReader.GetValue(4))
                        ' Ordinal 5 is RTC_DESC, the room type description; it defaults to 0 when
                        ' null, not "", unlike the other text columns.
                        AssessmentRoomsDto.AssessmentRoomDet = IIf(SqlReader.IsDBNull(5), 0, SqlReader.GetValue(5))
                        AssessmentRoomsDto.AssessmentRoomCode = IIf(SqlReader.IsDBNull(6), "", SqlReader.GetValue(6))

                        RoomsDtoList.Add(AssessmentRoomsDto)
                    End While
                End Using
                ' Assigned after the reader closes, so the list is complete and possibly empty.
                PAssessmentDto.AssRoomDtoList = RoomsDtoList
            End If

            ' Closed explicitly on the success path only; on the error path, the Dispose in
            ' Finally releases it.
            SqlConnection1.Close()
            Return PAssessmentDto

        Catch ex As Exception
            ' Logs the declaring type and method name, the exception message and the raw URL of
            ' the current HTTP request. The method then returns Nothing, so callers see a missing
            ' result rather than the exception.
            ObjAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the return path and the exception path, after the Return value has been
            ' chosen.
            SqlCommand1.Dispose()
            SqlConnection1.Dispose()
        End Try
    End Function


End Class
