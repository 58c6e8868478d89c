' Saves an operation note through OleDb, using Oracle SQL functions such as to_date, NVL and
' sysdate, together with its surgeon, assistant, scrub nurse, circulating nurse, anaesthesia,
' wound closure, implant, procedure and image lists. SaveOperationNotes either updates the note
' row for a given code, or allocates the next code and inserts one. It then deletes and rewrites
' every child table keyed by that code, inside one transaction that is committed once at the end.
' The two private helpers each add a positional OleDb parameter and return the "?" placeholder, so
' a statement's text and its parameter list are built together and must be cleared before the next
' statement. Notes whose OPIP is "IP" first make sure a consultation record exists through
' IPConsultDAL.
Imports System.Data.SqlClient

Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OperationNotesDAL
    ''' <summary>
    ''' Returns the note code that was written, or 0 when any step throws. A nonzero OTNote_Code
    ''' updates that note, and leaving it 0 inserts a new note under a newly allocated code. Either
    ''' way every child list is written in full from the DTO, so a list the caller leaves empty ends
    ''' with no rows for that code. TblFrom changes only which column receives the anaesthesia type
    ''' code. Session is read for every insert that writes hoCode, and Request.RawUrl on failure, so
    ''' the method expects a current web request with session state.
    ''' </summary>
    Public Function SaveOperationNotes(ByVal OPnotesDto As OperationNotesDto, Optional ByVal OTNote_Code As Long = 0, Optional ByVal TblFrom As String = "") As Long
        ' Supplies the connection string, the clinical user prefix and the error log writer used
        ' below.
        Dim AppSettings As New AppSettings
        Dim OleDbTran As OleDb.OleDbTransaction
        Dim OlecommandPRES As New OleDbCommand
        Dim OLEconnection As New OleDbConnection()
        ' S is reused for every statement. Each new statement is assigned to it from scratch
        ' before it becomes CommandText.
        Dim S As String = ""
        Dim n As Integer = 0
        ' cnt counts the surgeon rows written and then supplies the slno for each assistant row,
        ' so assistant numbering continues from the surgeon count.
        Dim cnt As Integer = 0
        Try
            'changes For fetch Ipconsult slno -start
            If OPnotesDto.OPIP = "IP" Then
                Dim objOPConsult As New OpConsultDAL
                Dim pIPonsultDto As New Cylaza.Sysatro.CAS.Core.IPConsultDto
                Dim pIPonsultDtoOut As New Cylaza.Sysatro.CAS.Core.IPConsultDto
                Dim IPonsultDAL = New IPConsultDAL()
                pIPonsultDto.DoctorCode = OPnotesDto.DO_CODE
                pIPonsultDto.VisitSlNo = OPnotesDto.IP_NO
                pIPonsultDto.PatientNo = OPnotesDto.PT_NO
                pIPonsultDto.CVSlno = OPnotesDto.CvSlno
                pIPonsultDto.TRSlno = OPnotesDto.TrSlno
                pIPonsultDto.VisitDate = Date.Today
                ' PrevEntDate is passed as it stands on a new DTO, since nothing above sets it.
                pIPonsultDtoOut = IPonsultDAL.GetIPConsultation(pIPonsultDto.VisitSlNo, pIPonsultDto.PatientNo, pIPonsultDto.DoctorCode, pIPonsultDto.VisitDate, pIPonsultDto.CVSlno, pIPonsultDto.TRSlno, pIPonsultDto.PrevEntDate)
                ' An OpnKey of 0 is treated as no consultation found, so Save creates one;
                ' otherwise the found record is kept.
                If pIPonsultDtoOut.OpnKey = 0 Then
                    pIPonsultDto = IPonsultDAL.Save(pIPonsultDto, Nothing, Nothing)
                Else
                    pIPonsultDto = pIPonsultDtoOut
                End If
            End If
            'changes For fetch Ipconsult slno -End

            OLEconnection.ConnectionString = AppSettings.GetConnectionString
            ' One connection and one command object carry every statement below, so all of them
            ' share the same transaction.
            OLEconnection.Open()
            OlecommandPRES.Connection = OLEconnection

            ' Every later statement runs in this transaction. Commit at the end makes the header,
            ' child rows and images visible together, and the Catch rolls all of them back.
            OleDbTran = OLEconnection.BeginTransaction()
            OlecommandPRES.Transaction = OleDbTran
            ' The clinical user value is prefixed to each table name below except PATIENTFILES and
            ' patient.
            sClinicalUser = AppSettings.GetClinicalUser
            With OPnotesDto
                ' A nonzero code takes the update path for an existing note. Zero takes the insert
                ' path, which assigns the code.
                If OTNote_Code <> 0 Then
                    ' Each AddTextParameter or AddValueParameter call adds a positional parameter
                    ' and returns "?". VB evaluates the concatenation left to right, so parameter
                    ' order matches placeholder order. Dates are spliced in as text literals and
                    ' add no parameters. Reordering the SET items is safe only if each call moves
                    ' together with its placeholder.
                    S = " UPDATE " & sClinicalUser & "OPERATIONNOTES SET Dept_code = " & AddTextParameter(OlecommandPRES, .DEPT_CODE) & ",Pt_no = " & AddTextParameter(OlecommandPRES, .PT_NO) & ",Ip_no = " & AddTextParameter(OlecommandPRES, .IP_NO) & ",Ot_date = to_date('" & Format(.OT_DATE, "dd/MM/yyyy") & "','dd/mm/yyyy'),"
                    S = S & "POSTOPER=" & AddTextParameter(OlecommandPRES, .POSTOPER) & ",Otstarttime= "
                    If Not IsNothing(.OTSTARTTIME) Then
                        ' The invariant format always writes AM/PM designators, so a 14:05:09
                        ' start is written as 02:05:09 PM and read back by the HH12 mask as
                        ' 14:05:09.
                        S = S & "TO_DATE('" & .OTSTARTTIME.Value.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    Else
                        ' With no start time, an empty literal is written in place of the TO_DATE
                        ' call, and no parameter is added.
                        S = S & "'',"
                    End If

                    S = S & "Otendtime= "
                    If Not IsNothing(.OTENDTIME) Then
                        S = S & "TO_DATE('" & .OTENDTIME.Value.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    Else
                        S = S & "'',"
                    End If

                    ' Blood loss, transfused units and later OT_code, drain count, tourniquet
                    ' duration and sponge count go through the value helper, so a zero is stored
                    ' as zero rather than turned into NULL.
                    S = S & "EstBloodLoss=" & AddValueParameter(OlecommandPRES, .ESTBLOODLOSS) & ",BloodTrUnits=" & AddValueParameter(OlecommandPRES, .BLOODTRUNITS) & ",Bg_Alias=" & AddTextParameter(OlecommandPRES, .BG_ALIAS) & ",Speci_code=" & AddTextParameter(OlecommandPRES, .SPECI_CODE) & ",prep_by=" & AddTextParameter(OlecommandPRES, .PREP_BY) & ",OPRPROCEDURE=" & AddTextParameter(OlecommandPRES, .OPRPROCEDURE) & ", "

                    S = S & "SentoBiopsyYesNo = " & AddTextParameter(OlecommandPRES, .SENTOBIOPSYYESNO) & ",FROZENSECTIONYESNO  = " & AddTextParameter(OlecommandPRES, .FROZENSECTIONYESNO) & ",CULTUREYESNO = " & AddTextParameter(OlecommandPRES, .CULTUREYESNO) & ",intra_code=" & AddTextParameter(OlecommandPRES, .INTRA_CODE) & ",TOURNIQUET=" & AddTextParameter(OlecommandPRES, .TOURNIQUET) & ","

                    ' Date.MinValue marks an unset tourniquet start. When the start is set, both
                    ' start and end are written from the DTO. When it is not, both columns are set
                    ' to NULL whatever the end value holds.
                    If .STARTTOUNIQUET <> Date.MinValue Then
                        S = S & "StartTouniquet= to_date( '" & .STARTTOUNIQUET.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'),"
                        S = S & "EndTourniquet= to_date( '" & .ENDTOURNIQUET.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'),"
                    Else
                        S = S & "StartTouniquet= NULL,"
                        S = S & "EndTourniquet= NULL,"
                    End If

                    S = S & "OT_code=" & AddValueParameter(OlecommandPRES, .OtTableCode) & ",Pos_code=" & AddTextParameter(OlecommandPRES, .POS_CODE) & ",APPROACHINCISION=" & AddTextParameter(OlecommandPRES, .APPROACHINCISION) & ",Desc_proc=" & AddTextParameter(OlecommandPRES, .DESC_PROC) & ","
                    S = S & "Oper_findings=" & AddTextParameter(OlecommandPRES, .OPER_FINDINGS) & ",Dres_code=" & AddTextParameter(OlecommandPRES, .DRES_CODE) & ",draintype_code=" & AddTextParameter(OlecommandPRES, .DRAINTYPE_CODE) & ",Drain_no=" & AddValueParameter(OlecommandPRES, .DRAIN_NO) & ",SuturedtoSkinYesNo = " & AddTextParameter(OlecommandPRES, .SUTUREDTOSKINYESNO) & ",SpongeCheckYesNo = " & AddTextParameter(OlecommandPRES, .SPONGECHECKYESNO) & ","
                    S = S & "Recover_code=" & AddTextParameter(OlecommandPRES, .RECOVER_CODE) & ",rt_code =" & AddTextParameter(OlecommandPRES, .RT_CODE) & ",DO_CODE=" & AddTextParameter(OlecommandPRES, .DO_CODE) & ",Remarks=" & AddTextParameter(OlecommandPRES, .REMARKS) & ",FATPAD=" & AddTextParameter(OlecommandPRES, .FATPAD) & ",FATPADDN=" & AddTextParameter(OlecommandPRES, .FATPADDN) & ",KLEBISH=" & AddTextParameter(OlecommandPRES, .KLEBISH) & ",KLEBISHDN=" & AddTextParameter(OlecommandPRES, .KLEBISHDN) & ",PATELLAR=" & AddTextParameter(OlecommandPRES, .PATELLAR) & ","
                    S = S & "PATELLARDN=" & AddTextParameter(OlecommandPRES, .PATELLARDN) & ",LATERALREL=" & AddTextParameter(OlecommandPRES, .LATERALREL) & ",LATERALRELDN=" & AddTextParameter(OlecommandPRES, .LATERALRELDN) & ",GUTTERS=" & AddTextParameter(OlecommandPRES, .GUTTERS) & ",GUTTERSDN=" & AddTextParameter(OlecommandPRES, .GUTTERSDN) & ",ACL=" & AddTextParameter(OlecommandPRES, .ACL) & ",ACLDN=" & AddTextParameter(OlecommandPRES, .ACLDN) & ",LATERALMENI=" & AddTextParameter(OlecommandPRES, .LATERALMENI) & ",LATERALMENIDN=" & AddTextParameter(OlecommandPRES, .LATERALMENIDN) & ","
                    S = S & "LOOSE=" & AddTextParameter(OlecommandPRES, .LOOSE) & ",LOOSEDN=" & AddTextParameter(OlecommandPRES, .LOOSEDN) & ",OPIP=" & AddTextParameter(OlecommandPRES, .OPIP) & ",TOURNIQUETDURN=" & AddValueParameter(OlecommandPRES, .TOURNIQUETDURN) & ",ADMBED=" & AddTextParameter(OlecommandPRES, .ADMBED) & ",PREOPER=" & AddTextParameter(OlecommandPRES, .PREOPER) & ",US_CODE=" & AddTextParameter(OlecommandPRES, .US_CODE) & ",COURSESURG=" & AddTextParameter(OlecommandPRES, .COURSESURG) & ","
                    ' edt_date records the application server's current time at save. The WHERE
                    ' clause splices the Long code in as a number, so it adds no parameter.
                    ' ONC_MHCODE and ONC_ENTRYFROM are not touched on update.
                    S = S & "edt_date= to_date( '" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'),ONN_SpongeCount=" & AddValueParameter(OlecommandPRES, .SpongeCount) & ",ONC_SpongeWhome=" & AddTextParameter(OlecommandPRES, .SpongeWhome) & ",ONC_POSTOPINSTRUCTIONS=" & AddTextParameter(OlecommandPRES, .PostOPInstructions) & " Where OtNote_code =" & OTNote_Code
                Else

                    ' NVL makes the first note code 1 on an empty table. For example, a current
                    ' maximum of 41 gives 42. No parameters have been added yet, so the scalar
                    ' query runs with an empty collection.
                    ' The table lock is held until this transaction commits or rolls back, so
                    ' concurrent saves read the maximum one at a time.
                    S = "LOCK TABLE " & sClinicalUser & "OPERATIONNOTES IN EXCLUSIVE MODE"
                    ' Runs with an empty parameter collection, as does the scalar query that
                    ' follows.
                    OlecommandPRES.CommandText = S
                    OlecommandPRES.ExecuteNonQuery()
                    S = "SELECT NVL(MAX(OtNote_code),0)+1  MaxSlNo  FROM " & sClinicalUser & "OPERATIONNOTES"
                    OlecommandPRES.CommandText = S
                    ' ExecuteScalar returns an Object that is converted to Long on assignment.
                    ' From here on OTNote_Code holds the new key that every child row and the
                    ' return value use.
                    OTNote_Code = OlecommandPRES.ExecuteScalar


                    ' Column order here differs from the UPDATE above; for example,
                    ' FROZENSECTIONYESNO and CULTUREYESNO come after the sponge check. VALUES must
                    ' therefore follow this list, not the SET clause.
                    S = "INSERT INTO " & sClinicalUser & "OPERATIONNOTES (OtNote_code, Pt_no, Ip_no, Dept_code, Ot_date,POSTOPER,Otstarttime,Otendtime,EstBloodLoss,BloodTrUnits,Bg_Alias,Speci_code,"
                    S = S & "SentoBiopsyYesNo,intra_code,TOURNIQUET,StartTouniquet,EndTourniquet,OT_code,Pos_code, APPROACHINCISION,Desc_proc,Oper_findings,Dres_code,"
                    S = S & "Draintype_code,Drain_no,SuturedtoSkinYesNo,SpongeCheckYesNo,FROZENSECTIONYESNO,CULTUREYESNO,Recover_code,rt_code,prep_by,"
                    S = S & "OPRPROCEDURE,DO_CODE,REMARKS,FATPAD,FATPADDN,KLEBISH,KLEBISHDN,PATELLAR,PATELLARDN,LATERALREL,LATERALRELDN,GUTTERS,GUTTERSDN,"
                    S = S & "ACL,ACLDN,LATERALMENI,LATERALMENIDN,LOOSE,LOOSEDN,OPIP,TOURNIQUETDURN,ADMBED,PREOPER,US_CODE,COURSESURG,edt_date,ONC_MHCODE,ONN_SpongeCount,ONC_SpongeWhome,ONC_ENTRYFROM,ONC_POSTOPINSTRUCTIONS) VALUES("
                    ' The code itself is spliced in as a number literal, so the first parameter
                    ' bound is PT_NO.
                    S = S & "" & OTNote_Code & "," & AddTextParameter(OlecommandPRES, .PT_NO) & "," & AddTextParameter(OlecommandPRES, .IP_NO) & "," & AddTextParameter(OlecommandPRES, .DEPT_CODE) & ",to_date('" & .OT_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & AddTextParameter(OlecommandPRES, .POSTOPER) & ","

                    If Not IsNothing(.OTSTARTTIME) Then
                        S = S & "TO_DATE('" & .OTSTARTTIME.Value.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    Else
                        S = S & "'',"
                    End If

                    If Not IsNothing(.OTENDTIME) Then
                        S = S & "TO_DATE('" & .OTENDTIME.Value.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    Else
                        S = S & "'',"
                    End If

                    S = S & "" & AddValueParameter(OlecommandPRES, .ESTBLOODLOSS) & "," & AddValueParameter(OlecommandPRES, .BLOODTRUNITS) & "," & AddTextParameter(OlecommandPRES, .BG_ALIAS) & "," & AddTextParameter(OlecommandPRES, .SPECI_CODE) & ","
                    S = S & "" & AddTextParameter(OlecommandPRES, .SENTOBIOPSYYESNO) & "," & AddTextParameter(OlecommandPRES, .INTRA_CODE) & "," & AddTextParameter(OlecommandPRES, .TOURNIQUET) & ", "

                    If .STARTTOUNIQUET <> Date.MinValue Then
                        S = S & " to_date( '" & .STARTTOUNIQUET.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'),"
                        S = S & " to_date( '" & .ENDTOURNIQUET.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'),"
                    Else
                        S = S & "NULL,NULL,"
                    End If
                    S = S & " " & AddValueParameter(OlecommandPRES, .OtTableCode) & "," & AddTextParameter(OlecommandPRES, .POS_CODE) & "," & AddTextParameter(OlecommandPRES, .APPROACHINCISION) & "," & AddTextParameter(OlecommandPRES, .DESC_PROC) & ", "
                    S = S & "" & AddTextParameter(OlecommandPRES, .OPER_FINDINGS) & "," & AddTextParameter(OlecommandPRES, .DRES_CODE) & "," & AddTextParameter(OlecommandPRES, .DRAINTYPE_CODE) & "," & AddValueParameter(OlecommandPRES, .DRAIN_NO) & "," & AddTextParameter(OlecommandPRES, .SUTUREDTOSKINYESNO) & "," & AddTextParameter(OlecommandPRES, .SPONGECHECKYESNO) & "," & AddTextParameter(OlecommandPRES, .FROZENSECTIONYESNO) & "," & AddTextParameter(OlecommandPRES, .CULTUREYESNO) & ","
                    S = S & "" & AddTextParameter(OlecommandPRES, .RECOVER_CODE) & "," & AddTextParameter(OlecommandPRES, .RT_CODE) & "," & AddTextParameter(OlecommandPRES, .PREP_BY) & "," & AddTextParameter(OlecommandPRES, .OPRPROCEDURE) & ", "
                    S = S & "" & AddTextParameter(OlecommandPRES, .DO_CODE) & "," & AddTextParameter(OlecommandPRES, .REMARKS) & "," & AddTextParameter(OlecommandPRES, .FATPAD) & "," & AddTextParameter(OlecommandPRES, .FATPADDN) & "," & AddTextParameter(OlecommandPRES, .KLEBISH) & "," & AddTextParameter(OlecommandPRES, .KLEBISHDN) & "," & AddTextParameter(OlecommandPRES, .PATELLAR) & "," & AddTextParameter(OlecommandPRES, .PATELLARDN) & ","
                    S = S & "" & AddTextParameter(OlecommandPRES, .LATERALREL) & "," & AddTextParameter(OlecommandPRES, .LATERALRELDN) & "," & AddTextParameter(OlecommandPRES, .GUTTERS) & "," & AddTextParameter(OlecommandPRES, .GUTTERSDN) & "," & AddTextParameter(OlecommandPRES, .ACL) & ","
                    S = S & "" & AddTextParameter(OlecommandPRES, .ACLDN) & "," & AddTextParameter(OlecommandPRES, .LATERALMENI) & "," & AddTextParameter(OlecommandPRES, .LATERALMENIDN) & "," & AddTextParameter(OlecommandPRES, .LOOSE) & "," & AddTextParameter(OlecommandPRES, .LOOSEDN) & "," & AddTextParameter(OlecommandPRES, .OPIP) & "," & AddValueParameter(OlecommandPRES, .TOURNIQUETDURN) & ","
                    ' This edt_date uses a 24-hour mask, unlike the 12-hour form in the update.
                    ' ONC_MHCODE takes the session's hoCode and is set only on insert.
                    S = S & "" & AddTextParameter(OlecommandPRES, .ADMBED) & "," & AddTextParameter(OlecommandPRES, .PREOPER) & "," & AddTextParameter(OlecommandPRES, .US_CODE) & "," & AddTextParameter(OlecommandPRES, .COURSESURG) & ",to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ", "
                    ' ONC_ENTRYFROM is written only here; the update path leaves it as stored.
                    S = S & "" & AddValueParameter(OlecommandPRES, .SpongeCount) & "," & AddTextParameter(OlecommandPRES, .SpongeWhome) & "," & AddTextParameter(OlecommandPRES, .ONC_ENTRYFROM) & "," & AddTextParameter(OlecommandPRES, .PostOPInstructions) & ")"
                End If

            End With
            OlecommandPRES.CommandText = S
            n = OlecommandPRES.ExecuteNonQuery
            ' Clearing is required because parameters bind by position. Without it, the header's
            ' parameters would shift every "?" in the child statements.
            OlecommandPRES.Parameters.Clear()
            ' Child tables are replaced, not merged: all rows for the code are deleted and the DTO
            ' lists are inserted again. On a new note the delete matches nothing.
            S = "delete from " & sClinicalUser & "opera_asst where otnote_Code =" & OTNote_Code & ""
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            ' Surgeons and assistants share opera_asst. Surgeons keep the slno from their DTO, and
            ' SURGASST comes from each item.
            For Each X As Core.OPNotesSurgeonDto In OPnotesDto.OPNotesSurgeonList
                S = " INSERT INTO " & sClinicalUser & "opera_asst (otnote_code, slno,  pt_no, ip_no, asst_code,  asst_name, DO_CODE, SURGASST, edt_date, us_code,OTC_MHCODE) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.asst_code) & "," & AddTextParameter(OlecommandPRES, X.asst_name) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ", " & AddValueParameter(OlecommandPRES, X.SURGASST) & ", "
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                ' Each insert clears its parameters after running, so the next row's "?" list
                ' starts empty.
                OlecommandPRES.Parameters.Clear()
                cnt = cnt + 1
            Next
            For Each X As Core.OPNotesAssistDto In OPnotesDto.OPNotesAssistList
                S = " INSERT INTO " & sClinicalUser & "opera_asst (otnote_code, slno,  pt_no, ip_no, asst_code,  asst_name, DO_CODE, SURGASST, edt_date, us_code,OTC_MHCODE) "
                ' Assistants take cnt as their slno, spliced in as a literal. With two surgeons
                ' cnt is 2, so assistants get 2, 3 and so on. With no surgeons they start at 0.
                S = S + " VALUES (" & OTNote_Code & "," & CStr(cnt) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.asst_code) & "," & AddTextParameter(OlecommandPRES, X.asst_name) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ", " & AddValueParameter(OlecommandPRES, X.SURGASST) & ", "
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
                cnt = cnt + 1
            Next

            ' Scrub nurse rows are replaced the same way, each keeping its own slno from the DTO.
            S = "delete from " & sClinicalUser & "OPERA_SCRUBNURSE where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesScrubDto In OPnotesDto.OPNotesScrubList
                S = " INSERT INTO " & sClinicalUser & "OPERA_SCRUBNURSE (otnote_code, slno, pt_no,ip_no,SCRUBNURSECODE, SCRUBNURSENAME, DO_CODE, edt_date, us_code,ONC_MHCODE) "
                S = S + "VALUES (" & OTNote_Code & ",  " & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ",  " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.SCRUBNURSECODE) & ", " & AddTextParameter(OlecommandPRES, X.SCRUBNURSENAME) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ", "
                S = S & "to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next


            ' Circulating nurse rows follow the same delete-then-insert pattern, keyed by the note
            ' code.
            S = "delete from " & sClinicalUser & "OPERA_CIRCULATINGNURSE where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesCircDto In OPnotesDto.OPNotesCircList
                S = " INSERT INTO " & sClinicalUser & "OPERA_CIRCULATINGNURSE (otnote_code,  slno, pt_no, ip_no, CIRCULATINGCODE, CIRCULATINGENAME, DO_CODE, edt_date, us_code,OCC_MHCODE) "
                S = S + "VALUES (" & OTNote_Code & ",  " & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ",  " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ","
                S = S & "" & AddTextParameter(OlecommandPRES, X.CIRCULATINGCODE) & ", " & AddTextParameter(OlecommandPRES, X.CIRCULATINGENAME) & "," & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ", to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next

            ' Anaesthetist rows follow the same pattern, with code and name taken from each item.
            S = "delete from " & sClinicalUser & "opera_anesthesia where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesAnasthDto In OPnotesDto.OPNotesanasthList
                S = " INSERT INTO " & sClinicalUser & "opera_anesthesia (otnote_code, slno,  pt_no, ip_no, aneasth_code,  aneasth_name, DO_CODE,  edt_date, us_code,OAC_MHCODE) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.aneasth_code) & "," & AddTextParameter(OlecommandPRES, X.aneasth_name) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ","
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next

            S = "delete from " & sClinicalUser & "OPERA_ANAESTHESIATYPE where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesAnasthTypeDto In OPnotesDto.OPNotesAnasthTypeList
                S = " INSERT INTO " & sClinicalUser & "OPERA_ANAESTHESIATYPE (otnote_code, slno,  pt_no, ip_no,"
                ' TblFrom = "Y" sends the code to AN_CODE, and any other value, including the
                ' default argument, sends it to AS_CODE. The value is X.AS_CODE in both cases. The
                ' column name adds no parameter, so the bound order is the same either way.
                If TblFrom = "Y" Then
                    S = S & " AN_CODE,"
                Else
                    S = S & " AS_CODE,"
                End If
                S = S & " DO_CODE,edt_date, us_code,OTC_MHCODE) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.AS_CODE) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ","
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next

            ' Wound closure rows are replaced in the same way, each carrying its WO_CODE and
            ' SM_CODE pair.
            S = "delete from " & sClinicalUser & "OPERA_WOUNDCLOSURE where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesWoundDto In OPnotesDto.OPNotesWoundList
                S = " INSERT INTO " & sClinicalUser & "OPERA_WOUNDCLOSURE (otnote_code, slno,  pt_no, ip_no, WO_CODE ,SM_CODE, DO_CODE,  edt_date, us_code,OWC_MHCODE) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.WO_CODE) & "," & AddTextParameter(OlecommandPRES, X.SM_CODE) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ","
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next

            S = "delete from " & sClinicalUser & "OPERA_IMPLANTS where otnote_Code =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            For Each X As Core.OPNotesImplantsDto In OPnotesDto.OPNotesImplantsList
                S = " INSERT INTO " & sClinicalUser & "OPERA_IMPLANTS (otnote_code, slno,  pt_no, ip_no, IMPLANT_CODE ,TOTALNO,itc_desc, DO_CODE, SIZES, edt_date, us_code,OIC_MHCODE) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.slno) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                ' TOTALNO is filled from ImpalntsNo and bound as text, like SIZES.
                S = S & AddTextParameter(OlecommandPRES, X.IMPLANT_CODE) & "," & AddTextParameter(OlecommandPRES, X.ImpalntsNo) & "," & AddTextParameter(OlecommandPRES, X.itc_desc) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ", " & AddTextParameter(OlecommandPRES, X.SIZES) & ", "
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next

            'insert procedures' started here
            S = "delete from " & sClinicalUser & "OPERA_PROCEDURE where OTNOTE_CODE =" & OTNote_Code
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()
            ' Procedure rows take opn_SLNO from each item and also carry SR_SLNO, which is bound
            ' as text in the last position.
            For Each X As Core.OPProceduresDto In OPnotesDto.OPProcedureList
                S = " INSERT INTO " & sClinicalUser & "OPERA_PROCEDURE (OTNOTE_CODE ,  opn_SLNO ,  PT_NO ,  IP_NO,  SR_CODE,  DO_CODE ,  EDT_DATE ,  US_CODE ,  OpC_MHCODE,SR_SLNO) "
                S = S + " VALUES (" & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.opn_SLNO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & ", " & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ", "
                S = S & AddTextParameter(OlecommandPRES, X.SR_CODE) & "," & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE) & ","
                S = S & " to_date('" & Format(Date.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                S = S & " " & AddTextParameter(OlecommandPRES, X.us_code) & "," & AddTextParameter(OlecommandPRES, HttpContext.Current.Session("hoCode")) & ", "
                S = S & " " & AddTextParameter(OlecommandPRES, X.SR_SLNO) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next
            'insert procedures' end here

            'Patient images' started here
            ' Held until commit or rollback, so two saves cannot read the same highest PFID.
            ' Taken before the delete below, so no save holds a row lock while waiting for it.
            If OPnotesDto.OpImageList.Count > 0 Then
                S = "LOCK TABLE PATIENTFILES IN EXCLUSIVE MODE"
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
            End If
            ' Runs even when the image list is empty, so saving a note without images removes any
            ' images previously stored for its code.
            S = "delete from PATIENTFILES where OTNOTE_CODE=" & OTNote_Code & ""
            OlecommandPRES.CommandText = S
            OlecommandPRES.ExecuteNonQuery()

            Dim PhySlno As Integer = 0
            ' The image category is found by description regardless of case. A missing row gives
            ' Nothing, and concatenating it with a string gives text that Val reads as 0.
            S = "Select PHY_SLNO FROM " & sClinicalUser & "PHYCATEGORYMAST where upper(PHY_DESC)='OPERATIONIMAGES'"
            OlecommandPRES.CommandText = S
            PhySlno = Val(OlecommandPRES.ExecuteScalar & "")

            ' When no category exists, one is created with the next number, and that number also
            ' becomes its RANK: a current maximum of 7 gives 8 for both. This runs even when no
            ' images are being saved.
            If PhySlno = 0 Then
                S = "Select nvl(max(PHY_SLNO),0) PHY_SLNO FROM " & sClinicalUser & "PHYCATEGORYMAST"
                OlecommandPRES.CommandText = S
                PhySlno = Val(OlecommandPRES.ExecuteScalar & "") + 1


                S = "insert into " & sClinicalUser & "PHYCATEGORYMAST(PHY_SLNO, PHY_DESC, PHY_STATUS, US_CODE, RANK) values(" & PhySlno & ",'OPERATIONIMAGES','Y'," & AddTextParameter(OlecommandPRES, OPnotesDto.US_CODE) & "," & PhySlno & ")"
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()

            End If

            ' Each image reads the highest PFID again. The previous insert is already visible
            ' inside the same transaction, so a maximum of 100 gives 101 to the first image and
            ' 102 to the second.
            For Each X As Core.OPImageDto In OPnotesDto.OpImageList
                Dim Tempn As Int64 = 0
                S = " select nvl(max(PFID),0)+1 MaxSlNo from PATIENTFILES "
                OlecommandPRES.CommandText = S
                Tempn = OlecommandPRES.ExecuteScalar
                S = " Insert Into  PATIENTFILES  "
                S = S & " ( PFID,"
                S = S & " FILENAME, "
                S = S & " DESCRIPTION , "
                S = S & " DOCDATE , "
                S = S & " DO_CODE , "
                S = S & " US_CODE, "
                S = S & " VSC_SLNO  ,  "
                S = S & " IP_NO  , "
                S = S & " ED_DATE, "
                S = S & "  filesize , "
                S = S & "  filetype,phy_slno,PT_NO,FTP_FILENAME,OTNOTE_CODE,OIN_SLNO ) "
                ' PFID goes in as a quoted literal, not a parameter. The image path is bound
                ' twice, for FILENAME and later for FTP_FILENAME, and IP_NO is bound for both
                ' VSC_SLNO and IP_NO, so there are more parameters than distinct DTO values.
                S = S & "  values('" & Tempn & "'," & AddTextParameter(OlecommandPRES, X.imagePath) & ",'Operation note image"
                ' DOCDATE is today's date on the application server, while ED_DATE uses the
                ' database's sysdate.
                S = S & "',to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy ')," & AddTextParameter(OlecommandPRES, OPnotesDto.DO_CODE)
                S = S & "," & AddTextParameter(OlecommandPRES, OPnotesDto.US_CODE) & "," & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO)
                S = S & "," & AddTextParameter(OlecommandPRES, OPnotesDto.IP_NO) & ",sysdate," & AddTextParameter(OlecommandPRES, X.PatientFileSize)
                S = S & "," & AddTextParameter(OlecommandPRES, X.PatientFileType) & "," & PhySlno & ","
                S = S & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO) & "," & AddTextParameter(OlecommandPRES, X.imagePath) & "," & OTNote_Code & "," & AddValueParameter(OlecommandPRES, X.imageSlno) & ") "
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()
            Next
            ' The patient is flagged as scanned only when at least one image row was written in
            ' this save. The flag is not cleared when images are removed.
            If OPnotesDto.OpImageList.Count > 0 Then
                S = " update patient set PTC_SCANNED='Y' where pt_no=" & AddTextParameter(OlecommandPRES, OPnotesDto.PT_NO)
                OlecommandPRES.CommandText = S
                OlecommandPRES.ExecuteNonQuery()
                OlecommandPRES.Parameters.Clear()

            End If

            'Patient images' ended here

            OleDbTran.Commit()
            ' Close follows Commit, and Dispose in Finally still runs afterwards.
            OLEconnection.Close()

            ' Returns either the code passed in or the one allocated on insert.
            Return OTNote_Code

        Catch ex As Exception
            ' OleDbTran is still Nothing if the failure came before BeginTransaction, for example
            ' in the consultation step or while opening the connection, so the rollback is skipped
            ' then.
            If OleDbTran IsNot Nothing Then OleDbTran.Rollback()
            ' The log entry names the class and method and the request's raw URL. The exception is
            ' not rethrown.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' 0 is the failure signal to callers, who see no exception.
            Return 0
        Finally
            ' Disposing the connection also releases it when an exception skipped Close.
            OlecommandPRES.Dispose()
            OLEconnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Binds any value as text. Convert.ToString turns Nothing into an empty string, and an empty
    ''' result is stored as DBNull, so blank fields become NULL in the database. The name "?" is
    ''' only a label, since OleDb binds by position; that is why callers must add parameters in
    ''' placeholder order.
    ''' </summary>
    Private Shared Function AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(text), CObj(DBNull.Value), CObj(text)))
        Return "?"
    End Function

    ''' <summary>
    ''' Passes the value through unchanged, letting AddWithValue infer its type, and maps only
    ''' Nothing to DBNull. Unlike the text helper, 0 or any other non-Nothing value is stored as
    ''' given. For example, DRAIN_NO 0 is written as 0, while an empty REMARKS becomes NULL.
    ''' </summary>
    Private Shared Function AddValueParameter(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        cmd.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
        Return "?"
    End Function
End Class
