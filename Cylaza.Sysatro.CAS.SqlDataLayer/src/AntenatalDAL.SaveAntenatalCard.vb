' Saves an antenatal card and its related rows for one outpatient consultation in a single OleDb
' transaction on the configured connection. SaveAntenatalCard first finds or creates the
' consultation, then inserts or updates the ANTENATALNOTES row for its OPN_KEY. It also updates
' the consultation's diagnosis, rewrites the course entries and adds obstetrics remarks. Every
' statement shares one command and transaction, so a failure anywhere rolls all of them back.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class AntenatalDAL



    ''' <summary>
    ''' Returns True only after the commit succeeds. Any exception is logged, rolls back whatever
    ''' ran on the transaction, and returns False instead of propagating. The card is keyed by the
    ''' consultation's OPN_KEY, so saving again for the same visit replaces the card rather than
    ''' adding a second one.
    ''' </summary>
    Public Function SaveAntenatalCard(ByVal OpconsultDTO As OpConsultDto, ByVal CourseDto As AntenatalDTO) As Boolean


        Dim oconSelect As New System.Data.OleDb.OleDbConnection
        Dim ocmdSelect As New System.Data.OleDb.OleDbCommand
        Dim AppSettings As AppSettings = New AppSettings
        Dim opConsultDA As New OpConsultDAL
        Dim oltran As OleDbTransaction = Nothing
        Dim LocalOpnDto As New OpConsultDto

        Dim slno As Integer = 0
        Dim serial As Integer = 0
        Dim returnValue As Boolean
        Dim sTransactionname As String = ""
        Dim count As Integer = 0

        Try

            ' sClinicalUser is prefixed to every table name below, so it must be read before any
            ' SQL is built.
            sClinicalUser = AppSettings.GetClinicalUser

            ' This lookup runs before the connection opens, so it is not part of the transaction
            ' below.
            LocalOpnDto = opConsultDA.GetOpConsultation(OpconsultDTO.VisitSlNo, OpconsultDTO.PatientNo, OpconsultDTO.DoctorCode, "N")

            oconSelect.ConnectionString = AppSettings.GetConnectionString
            oconSelect.Open()
            ocmdSelect.Connection = oconSelect
            oltran = oconSelect.BeginTransaction
            ocmdSelect.Transaction = oltran

            ' An OpnKey of 0 means no stored consultation was found. Save is given this connection
            ' and transaction, so a new consultation is rolled back with the card if a later step
            ' fails.
            If LocalOpnDto.OpnKey = 0 Then
                OpconsultDTO = opConsultDA.Save(OpconsultDTO, oconSelect, oltran, "")
            Else
                ' The caller's DTO is replaced by the stored one. PatientNo, VisitSlNo, DoctorCode
                ' and VisitDate used below therefore come from the database row, not from the
                ' values passed in.
                OpconsultDTO = LocalOpnDto
            End If

            ' Every later statement filters or links on OpnKey, so a zero key aborts the whole
            ' save through the Catch block.
            If OpconsultDTO.OpnKey = 0 Then
                Throw New System.Exception("Failed to Save OpConsultation.")
            End If
            ' The row count chooses the branch: more than zero updates the existing card, zero
            ' inserts a new one.
            sTransactionname = "SELECT COUNT(*) FROM " & sClinicalUser & " ANTENATALNOTES WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
            ocmdSelect.CommandText = sTransactionname
            count = ocmdSelect.ExecuteScalar
            With CourseDto
                If count > 0 Then



                    ' Each text value has its single quotes doubled so the SQL literal stays
                    ' closed; for example O'Neil is written as 'O''Neil'. Dates are formatted as
                    ' dd/MM/yyyy with the invariant culture, and to_date reads them with the same
                    ' mask, so the server's culture does not change the stored date.
                    sTransactionname = "UPDATE " & sClinicalUser & " ANTENATALNOTES SET ANC_MATURITY='" + Replace(.ML, "'", "''") + "', MENSTRUAL='" + Replace(.PastMc, "'", "''") + "'," + " AND_PHYEXAMDATE= to_date('" & .UPT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," + " GRAVIDA='" + Replace(.Gravida, "'", "''") & "'" + " , PARA='" + Replace(.Para, "'", "''") & "'"
                    ' On update, a zero count is stored as NULL. The insert branch writes both
                    ' counts as plain numbers, so a zero is stored as 0 there.
                    If .TotalAbortions <> 0 Then
                        sTransactionname = sTransactionname + " , TOT_ABORTION=" & .TotalAbortions & ""
                    Else
                        sTransactionname = sTransactionname + " , TOT_ABORTION=NULL"
                    End If
                    If .TotallivBirth <> 0 Then
                        sTransactionname = sTransactionname + " , TOT_LIVE_BIRTH=" & .TotallivBirth & ""
                    Else
                        sTransactionname = sTransactionname + " , TOT_LIVE_BIRTH=NULL"
                    End If

                    sTransactionname = sTransactionname + " ,LMP=to_date('" & .LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," + " EDD=to_date('" & .EDD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

                    sTransactionname = sTransactionname + " , ANTE_EDDATE=SYSDATE "
                    sTransactionname = sTransactionname + " , US_CODE='" & HttpContext.Current.Session("USERCODE") & "'"
                    sTransactionname = sTransactionname + " , ANC_MHCODE='" & HttpContext.Current.Session("HOCODE") & "'"
                    ' When StartOpnKey equals its default value, this consultation is recorded as
                    ' the one where the card started.
                    If .StartOpnKey = Nothing Then
                        sTransactionname += " ,ANN_STARTOPNKEY=" & OpconsultDTO.OpnKey & ""
                    Else
                        sTransactionname += " ,ANN_STARTOPNKEY=" & .StartOpnKey & ""
                    End If
                    sTransactionname = sTransactionname & " ,BG_CODE='" & Replace(.BG_CODE, "'", "''") & "',ANC_ICT='" & Replace(.ICT, "'", "''") & "',ANC_MARITALHIST='" + Replace(.ANC_MARITALHIST, "'", "''") + "' "
                    sTransactionname = sTransactionname + ",US_FL='" + Replace(.USFL, "'", "''") + "'," + "ANC_USG1='" & Replace(.ANC_USG1, "'", "''") + "',ANC_USG2='" & Replace(.ANC_USG2, "'", "''") + "',ANC_USG3='" & Replace(.ANC_USG3, "'", "''") + "',ANC_USG4='" & Replace(.ANC_USG4, "'", "''") + "',ANC_USG5='" & Replace(.ANC_USG5, "'", "''") + "'," + "ANC_MEDICALHIST='" & Replace(.MedicalHistory, "'", "''") + "',ANC_PASTSURGICAL='" & Replace(.ANC_PASTSURGICAL, "'", "''") + "',ANC_ALLERGIES='" & Replace(.ANC_ALLERGIES, "'", "''") + "', " + "ANC_OTHERS='" & Replace(.DisccusionOthers, "'", "''") + "',DA_ANTENOTES='" & Replace(.AntenatalNotes, "'", "''") + "',ANC_REVIEW='" & Replace(.ANC_REVIEW, "'", "''") & "',ANC_HUSNAME='" & Replace(.HusName, "'", "''") & "' "
                    sTransactionname = sTransactionname & " WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                    ocmdSelect.CommandText = sTransactionname
                    ocmdSelect.ExecuteNonQuery()


                    ' Existing course rows and remarks for this consultation are deleted so the
                    ' lists below can re-insert the full current set. A new card has no such rows,
                    ' so the insert branch skips this step.
                    sTransactionname = "DELETE FROM " & sClinicalUser & " ANTENATALNOTES_COURSE WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                    ocmdSelect.CommandText = sTransactionname
                    ocmdSelect.ExecuteNonQuery()


                    sTransactionname = "DELETE FROM " & sClinicalUser & " OBSTETRICSREMARKS WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                    ocmdSelect.CommandText = sTransactionname
                    ocmdSelect.ExecuteNonQuery()
                Else
                    ' The column order here must match the order in which values are appended
                    ' below. IP_NO receives VisitSlNo, and ANT_DATE receives the consultation's
                    ' visit date.
                    sTransactionname = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES (OPN_KEY,PT_NO,IP_NO,DO_CODE,ANT_DATE,ANC_MATURITY,MENSTRUAL,AND_PHYEXAMDATE,GRAVIDA,PARA, "
                    sTransactionname += " TOT_ABORTION,TOT_LIVE_BIRTH,LMP,EDD,ANTE_EDDATE,US_CODE,ANC_MHCODE,ANN_STARTOPNKEY,BG_CODE,ANC_ICT,ANC_MARITALHIST,US_FL," & _
                   " ANC_USG1, ANC_USG2, ANC_USG3, ANC_USG4, ANC_USG5,ANC_MEDICALHIST,ANC_PASTSURGICAL,ANC_ALLERGIES,ANC_OTHERS,DA_ANTENOTES,ANC_REVIEW,ANC_HUSNAME "
                    sTransactionname += ")"
                    sTransactionname = sTransactionname & "  values(" & OpconsultDTO.OpnKey & ",'" & Replace(OpconsultDTO.PatientNo, "'", "''") & "','" & Replace(OpconsultDTO.VisitSlNo, "'", "''") & "',"
                    sTransactionname = sTransactionname & " '" & Replace(OpconsultDTO.DoctorCode, "'", "''") & "',to_date('" + OpconsultDTO.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') ,"
                    sTransactionname = sTransactionname & " '" & Replace(.ML, "'", "''") & "','" & Replace(.PastMc, "'", "''") & "',to_date('" + .UPT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') ,'" & Replace(.Gravida, "'", "''") & "','" & Replace(.Para, "'", "''") & "',"
                    sTransactionname = sTransactionname & "" & .TotalAbortions & "," & .TotallivBirth & ",to_date('" + .LMP.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),to_date('" + .EDD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),SYSDATE,'" & HttpContext.Current.Session("USERCODE") & "',"
                    sTransactionname = sTransactionname & " '" & HttpContext.Current.Session("HOCODE") & "',"
                    If .StartOpnKey = Nothing Then
                        sTransactionname += " " & OpconsultDTO.OpnKey & ""
                    Else
                        sTransactionname += " " & .StartOpnKey & ""
                    End If
                    sTransactionname = sTransactionname & ",'" & Replace(.BG_CODE, "'", "''") & "','" & Replace(.ICT, "'", "''") & "','" & Replace(.ANC_MARITALHIST, "'", "''") & "'"
                    sTransactionname = sTransactionname + ",'" + Replace(.USFL, "'", "''") + "',"
                    sTransactionname = sTransactionname & "'" & Replace(.ANC_USG1, "'", "''") & "','" & Replace(.ANC_USG2, "'", "''") & "','" & Replace(.ANC_USG3, "'", "''") & "','" & Replace(.ANC_USG4, "'", "''") & "','" & Replace(.ANC_USG5, "'", "''") & "','" & Replace(.MedicalHistory, "'", "''") & "',"
                    sTransactionname = sTransactionname & "'" & Replace(.ANC_PASTSURGICAL, "'", "''") & "','" & Replace(.ANC_ALLERGIES, "'", "''") & "','" & Replace(.DisccusionOthers, "'", "''") & "','" & Replace(.AntenatalNotes, "'", "''") & "','" & Replace(.ANC_REVIEW, "'", "''") & "','" & Replace(.HusName, "'", "''") & "' ) "
                    ocmdSelect.CommandText = sTransactionname
                    ocmdSelect.ExecuteNonQuery()


                End If


                ' This runs on both branches and writes the other diagnosis onto the consultation
                ' row.
                sTransactionname = " Update  " & sClinicalUser & "oppatientconsult set "
                sTransactionname += "OPC_DIAGN ='" & Replace(.sOtherDiagnosis, "'", "''") & "' "
                sTransactionname += " Where OPN_KEY='" & OpconsultDTO.OpnKey & "'"

                ocmdSelect.CommandText = sTransactionname
                ocmdSelect.ExecuteNonQuery()


                ' AC_SLNO numbers only the entries that are not removed, starting at 1. For
                ' example, a list of three with the second one removed is stored as 1 and 2.
                If .lstAntenatalcourse.Count > 0 Then

                    serial = 1

                    For Each dto As AntenatalCourseDTO In .lstAntenatalcourse

                        With dto

                            If Not .Removed Then

                                ' Field mapping: AC_COMM receives OnExamination, ACC_MHCODE
                                ' receives the session's HOCODE, and ACC_COMPLAINTS receives
                                ' Advice.
                                sTransactionname = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES_COURSE (PT_NO,OPN_KEY,IP_NO,DO_CODE,AC_DATE," & _
                                                       " AC_WEIGHT,AC_BP,ACC_UT,AC_SLNO,AC_PRESENTN," & _
                                                       " AC_FH,AC_COMM,ACC_MHCODE,ACC_COMPLAINTS" & _
                                                       " )"

                                sTransactionname = sTransactionname & " VALUES('" & Replace(OpconsultDTO.PatientNo, "'", "''") & "'," & OpconsultDTO.OpnKey & ",'" & Replace(OpconsultDTO.VisitSlNo, "'", "''") & "',"

                                sTransactionname = sTransactionname & " '" & Replace(OpconsultDTO.DoctorCode, "'", "''") & "',TO_DATE('" + .Coursedate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"

                                ' BP, UT, Presentation, FH and OnExamination use the
                                ' String.Replace instance method. If any of them is Nothing, the
                                ' call throws, so the whole save rolls back and returns False.
                                ' Weight is written without quotes, as a number.
                                sTransactionname = sTransactionname & " " & .Weight & ",'" & .BP.Replace("'", "''") & "','" & .UT.Replace("'", "''") & "'," & serial & ","

                                sTransactionname = sTransactionname & " '" & .Presentation.Replace("'", "''") & "','" & .FH.Replace("'", "''") & "',"

                                sTransactionname = sTransactionname & " '" & .OnExamination.Replace("'", "''") & "','" & HttpContext.Current.Session("HOCODE") & "','" & Replace(.Advice, "'", "''") & "')"
                                ocmdSelect.CommandText = sTransactionname
                                ocmdSelect.ExecuteNonQuery()

                                serial = serial + 1

                            End If

                        End With
                    Next

                End If


                ' The exclusive table lock is held until commit or rollback. Other sessions
                ' therefore cannot insert between the max+1 query and the insert that uses its
                ' result.
                If CourseDto.ObsterticsRemarksList.Count > 0 Then
                    Dim slno2 As Integer = 1
                    Dim dbORN_SLNO As Double
                    sTransactionname = "LOCK TABLE " & sClinicalUser & " OBSTETRICSREMARKS IN EXCLUSIVE MODE"
                    ocmdSelect.CommandText = sTransactionname
                    ocmdSelect.ExecuteNonQuery()
                    For Each dtoOR As ObstetricsRemarks In CourseDto.ObsterticsRemarksList
                        With dtoOR
                            If Not .Removed Then
                                ' Each remark takes the current highest ORN_SLNO across the whole
                                ' table plus one. If the highest is 41, the first remark gets 42.
                                ' The next query sees that uncommitted row in its own transaction
                                ' and gives 43.
                                sTransactionname = "select nvl(max(ORN_SLNO),0)+1 ORN_SLNO " & _
                                                   " from " & sClinicalUser & " OBSTETRICSREMARKS"
                                ocmdSelect.CommandText = sTransactionname
                                dbORN_SLNO = ocmdSelect.ExecuteScalar

                                sTransactionname = "INSERT INTO " & sClinicalUser & " OBSTETRICSREMARKS (ORN_SLNO, OPN_KEY, PT_NO, IP_NO, DO_CODE, ORC_MHCODE, US_CODE, " & _
                                              "ORD_ENTDATE, ORD_DATE, ORC_HAEMOGLOBIN,ORC_PLATELET,ORC_BT,ORC_CT, ORC_HBSAG, ORC_VRDL,ORC_HIV,ORC_TSH,ORC_GTT,  " & _
                                              " ORC_RBS)"
                                sTransactionname = sTransactionname & " VALUES("
                                ' OPN_KEY is written here as a quoted literal, while the other
                                ' inserts write it unquoted.
                                sTransactionname = sTransactionname & "" & dbORN_SLNO & ",'" & OpconsultDTO.OpnKey & "','" & Replace(OpconsultDTO.PatientNo, "'", "''") & "','" & Replace(OpconsultDTO.VisitSlNo, "'", "''") & "','" & Replace(OpconsultDTO.DoctorCode, "'", "''") & "','" & System.Web.HttpContext.Current.Session("HoCode") & "','" & System.Web.HttpContext.Current.Session("UserCode") & "',"
                                sTransactionname = sTransactionname & "sysdate,TO_DATE('" & .ORD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & Replace(.ORC_HAEMOGLOBIN, "'", "''") & "','" & Replace(.ORC_PLATELET, "'", "''") & "','" & Replace(.ORC_BT, "'", "''") & "','" & Replace(.ORC_CT, "'", "''") & "','" & Replace(.ORC_HBSAG, "'", "''") & "',"
                                sTransactionname = sTransactionname & " '" & Replace(.ORC_VRDL, "'", "''") & "','" & Replace(.ORC_HIV, "'", "''") & "','" & Replace(.ORC_TSH, "'", "''") & "','" & Replace(.ORC_GTT, "'", "''") & "','" & Replace(.ORC_RBS, "'", "''") & "')"

                                ocmdSelect.CommandText = sTransactionname
                                ocmdSelect.ExecuteNonQuery()
                                slno2 = slno2 + 1
                            End If
                        End With
                    Next
                End If

                ' The commit happens before the connection closes. The Finally block still runs
                ' after this Return and disposes the command, transaction and connection.
                oltran.Commit()
                oconSelect.Close()
                returnValue = True
                Return returnValue

            End With

        Catch ex As Exception
            ' oltran is Nothing when the failure came before BeginTransaction, for example in the
            ' consultation lookup or in Open. In that case nothing is rolled back, and the error
            ' is only logged with the method name and request URL.
            If oltran IsNot Nothing Then oltran.Rollback()
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            returnValue = False
        Finally
            ocmdSelect.Dispose()
            If oltran IsNot Nothing Then oltran.Dispose()
            oconSelect.Dispose()
        End Try

        ' This line is reached only after the Catch block has run, so it always returns False.
        Return returnValue

    End Function


End Class
