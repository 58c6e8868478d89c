' Saves an antenatal course for one consultation inside a single OleDb transaction. It first makes
' sure the consultation row exists by loading it, or by saving it through OpConsultDAL on the same
' connection. It then updates or inserts the ANTENATALNOTES row keyed by the consultation's
' OPN_KEY and writes the diagnosis back to the consultation row. Finally it inserts the course
' entries and obstetric remarks; on the update path the old rows for that key are deleted first.
' User and hospital codes come from the web session, and any exception rolls back every statement,
' logs the error and returns False.
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class AntenatalDAL
       ''' <summary>
       ''' Returns True only after the commit. Any exception gives a rollback, a log entry and
       ''' False, and nothing is rethrown, so callers must check the result.
       ''' </summary>
       Public Function SaveAntenatalCourse(ByVal OpconsultDTO As OpConsultDto, ByVal CourseDto As AntenatalDTO) As Boolean
           Dim appconfig As New AppSettings
           Dim sqlCon As New OleDb.OleDbConnection
           Dim sqlCmd As New OleDb.OleDbCommand
           Dim sWrSql As String = ""
           Dim sqlTrans As OleDb.OleDbTransaction = Nothing
           Dim lcount As Integer = 0
           Dim lopConsultDto As New OpConsultDto
           Dim opConsultDAL As New OpConsultDAL
           Dim slNo As Integer = 0
           Try
               sClinicalUser = appconfig.GetClinicalUser()
               ' This lookup runs before the connection opens, so it reads outside the
               ' transaction. An OpnKey of 0 in the result means no stored consultation matched
               ' the visit, patient and doctor.
               lopConsultDto = opConsultDAL.GetOpConsultation(OpconsultDto.VisitSlNo, OpconsultDto.PatientNo, OpconsultDto.DoctorCode, "N")
               sqlCon.ConnectionString = appconfig.GetConnectionString
               sqlCon.Open()
               sqlCmd.Connection = sqlCon
               ' The transaction begins before the consultation save below, so a newly saved visit
               ' row and all the antenatal writes commit or roll back together.
               sqlTrans = sqlCon.BeginTransaction
               sqlCmd.Transaction = sqlTrans
               If lopConsultDto.OpnKey = 0 Then
                   ' Save is given this connection and transaction, so the new consultation row is
                   ' visible to the count and the inserts that follow.
                   OpconsultDto = opConsultDAL.Save(OpconsultDto, sqlCon, sqlTrans, "")
               Else
                   ' The caller's DTO is replaced by the stored row. From here on, PatientNo,
                   ' VisitSlNo, DoctorCode and VisitDate come from the database rather than from
                   ' the caller.
                   OpconsultDto = lopConsultDto
               End If

               ' A consultation still without a key goes to the Catch block through this throw,
               ' which rolls back and returns False.
               If OpconsultDto.OpnKey = 0 Then
                   Throw New Exception("Failed to Save OpConsultation.")
               End If

               ' The row count for this OPN_KEY decides between the update branch and the insert
               ' branch.
               sWrSql = "SELECT COUNT(*) FROM " & sClinicalUser & " ANTENATALNOTES WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
               sqlCmd.CommandText = sWrSql
               ' The scalar result is converted implicitly to Integer.
               lcount = sqlCmd.ExecuteScalar

               With CourseDto

                   If lcount > 0 Then
                       sWrSql = "UPDATE " & sClinicalUser & " ANTENATALNOTES SET GRAVIDA='" & Replace(.Gravida, "'", "''") & "'"
                       sWrSql = sWrSql & " , PARA='" & Replace(.Para, "'", "''") & "'"
                       ' In the update, a total of 0 counts as not entered and is stored as NULL.
                       ' For example, TotalStillbirths 0 gives TOT_STILLBIRTH=NULL and 2 gives
                       ' TOT_STILLBIRTH=2. The insert branch writes these totals as plain numbers,
                       ' so a 0 there is stored as 0.
                       If .TotalStillbirths <> 0 Then sWrSql = sWrSql & " , TOT_STILLBIRTH=" & .TotalStillbirths & "" Else sWrSql = sWrSql & " , TOT_STILLBIRTH=NULL"
                       If .TotallivBirth <> 0 Then sWrSql = sWrSql & " , TOT_LIVE_BIRTH=" & .TotallivBirth & "" Else sWrSql = sWrSql & " , TOT_LIVE_BIRTH=NULL"
                       If .TotalEctopic <> 0 Then sWrSql = sWrSql & " , TOT_ECTOPIC=" & .TotalEctopic & "" Else sWrSql = sWrSql & " , TOT_ECTOPIC=NULL"
                       If .TotalAbortions <> 0 Then sWrSql = sWrSql & " , TOT_ABORTION=" & .TotalAbortions & "" Else sWrSql = sWrSql & " , TOT_ABORTION=NULL"
                       ' ANTE_EDDATE takes the database server's clock at save time, not the visit
                       ' date.
                       sWrSql = sWrSql & " , ANTE_EDDATE=SYSDATE "
                       ' USERCODE and HOCODE are read from the current web session, so this method
                       ' needs a live HttpContext.
                       sWrSql = sWrSql & " , US_CODE='" & HttpContext.Current.Session("USERCODE") & "'"
                       sWrSql = sWrSql & " , ANC_MHCODE='" & HttpContext.Current.Session("HOCODE") & "'"
                       ' Without a start key, the current consultation's key marks the start of
                       ' this antenatal record. A non-zero key from earlier visits is passed
                       ' through unchanged.
                       If .StartOpnKey = 0 Then
                           sWrSql = sWrSql & " ,ANN_STARTOPNKEY=" & OpconsultDto.OpnKey & ""
                       Else
                           sWrSql = sWrSql & " ,ANN_STARTOPNKEY=" & .StartOpnKey & ""
                       End If
                       sWrSql = sWrSql & " ,ANC_PATOCCUPATION='" & Replace(.sPatOccupation, "'", "''") & "',ANC_HUSOCCUPATION='" & Replace(.sHusOccupation, "'", "''") & "',ANC_HUSBANDBG='" & Replace(.sHusBloodGroup, "'", "''") & "' "
                       sWrSql = sWrSql & ",ANC_REVIEW='" & Replace(.ANC_REVIEW, "'", "''") & "',"
                       ' CDate turns the field into a Date, and comparing a Date with Nothing
                       ' tests against the default date value. An unset vaccination date is
                       ' therefore stored as NULL instead of that default. The same check repeats
                       ' for each of the five vaccination dates.
                       If CDate(.AND_TD1) <> Nothing Then
                           ' The date is formatted with the invariant culture and read back with
                           ' the same mask, so neither side's culture can swap day and month. For
                           ' example, day 5 of month 3 becomes '05/03/...', read as dd/MM/yyyy.
                           sWrSql = sWrSql & "AND_TD1=to_date('" & CDate(.AND_TD1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "AND_TD1=NULL,"
                       End If
                       If CDate(.AND_TD2) <> Nothing Then
                           sWrSql = sWrSql & "AND_TD2=to_date('" & CDate(.AND_TD2).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "AND_TD2=NULL,"
                       End If
                       If CDate(.AND_TDAP) <> Nothing Then
                           sWrSql = sWrSql & "AND_TDAP=to_date('" & CDate(.AND_TDAP).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "AND_TDAP=NULL,"
                       End If
                       If CDate(.AND_ANTID) <> Nothing Then
                           sWrSql = sWrSql & "AND_ANTID=to_date('" & CDate(.AND_ANTID).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "AND_ANTID=NULL,"
                       End If
                       If CDate(.AND_INFLUVAC) <> Nothing Then
                           sWrSql = sWrSql & "AND_INFLUVAC=to_date('" & CDate(.AND_INFLUVAC).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "AND_INFLUVAC=NULL,"
                       End If
                       ' Each text value has its single quotes doubled before it is placed inside
                       ' a string literal. For example, it's becomes it''s.
                       sWrSql = sWrSql & "ANC_USG1='" & Replace(.ANC_USG1, "'", "''") & "',ANC_USG2='" & Replace(.ANC_USG2, "'", "''") & "',ANC_USG3='" & Replace(.ANC_USG3, "'", "''") & "',ANC_USG4='" & Replace(.ANC_USG4, "'", "''") & "',ANC_USG5='" & Replace(.ANC_USG5, "'", "''") & "',ANC_USG6='" & Replace(.ANC_USG6, "'", "''") & "',"
                       sWrSql = sWrSql & "ANC_THERAPEUTICDIET='" & Replace(.ANC_THERAPEUTICDIET, "'", "''") & "',ANC_POSTNATALDIET='" & Replace(.ANC_POSTNATALDIET, "'", "''") & "',ANC_LOWSODIUM='" & Replace(.ANC_LOWSODIUM, "'", "''") & "',ANC_LOWCHOLESTROL='" & Replace(.ANC_LOWCHOLESTROL, "'", "''") & "',ANC_PCOSDIET='" & Replace(.ANC_PCOSDIET, "'", "''") & "',ANC_FOLLOWUP='" & Replace(.ANC_FOLLOWUP, "'", "''") & "', "
                       sWrSql = sWrSql & "ACC_NIPT='" & Replace(.ACC_NIPT, "'", "''") & "',ANC_DIABETICDIET='" & Replace(.ANC_DIABETICDIET, "'", "''") & "',ANC_ANTENATALDIET='" & Replace(.ANC_ANTENATALDIET, "'", "''") & "',ANC_IRONRICHDIET='" & Replace(.ANC_IRONRICHDIET, "'", "''") & "',ANC_COUNSELING='" & Replace(.ANC_COUNSELING, "'", "''") & "',ANC_HIGHPROTEIN='" & Replace(.ANC_HIGHPROTEIN, "'", "''") & "', "
                       sWrSql = sWrSql & "ANC_NORMALDIET='" & Replace(.ANC_NORMALDIET, "'", "''") & "', "
                       ' The last SET item has no trailing comma, because the WHERE clause follows
                       ' directly.
                       sWrSql = sWrSql & "ANC_OBSTETRICSCHART='" & Replace(.ANC_OBSTETRICSCHART, "'", "''") & "' "
                       sWrSql = sWrSql & " WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                       sqlCmd.CommandText = sWrSql
                       sqlCmd.ExecuteNonQuery()
                       ' On update, the existing course rows for this key are deleted so that the
                       ' loop below writes the complete list again. Without this step, each save
                       ' would add a second copy of the entries.
                       sWrSql = "DELETE FROM " & sClinicalUser & " ANTENATALNOTES_COURSE WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                       sqlCmd.CommandText = sWrSql
                       sqlCmd.ExecuteNonQuery()
                       ' Obstetric remarks for this key are cleared for the same reason before the
                       ' remarks loop reinserts them.
                       sWrSql = "DELETE FROM " & sClinicalUser & " OBSTETRICSREMARKS WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                       sqlCmd.CommandText = sWrSql
                       sqlCmd.ExecuteNonQuery()
                   Else
                       ' The column names here and the values below must stay in the same order
                       ' and number. A column added to the update branch needs a matching entry in
                       ' both lists.
                       sWrSql = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES (OPN_KEY,PT_NO,IP_NO,DO_CODE,ANT_DATE,GRAVIDA,PARA,"
                       sWrSql = sWrSql & " TOT_STILLBIRTH,TOT_LIVE_BIRTH,TOT_ECTOPIC,TOT_ABORTION,ANTE_EDDATE,US_CODE,ANC_MHCODE,ANN_STARTOPNKEY,ANC_PATOCCUPATION,ANC_HUSOCCUPATION,ANC_HUSBANDBG,"
                       sWrSql = sWrSql & " ANC_REVIEW, AND_TD1, AND_TD2, AND_TDAP, AND_ANTID, AND_INFLUVAC, ANC_USG1, ANC_USG2, ANC_USG3, ANC_USG4, ANC_USG5, ANC_USG6, "
                       sWrSql = sWrSql & "ANC_THERAPEUTICDIET, ANC_POSTNATALDIET, ANC_LOWSODIUM, ANC_LOWCHOLESTROL, ANC_PCOSDIET, ANC_FOLLOWUP,ACC_NIPT, ANC_DIABETICDIET, ANC_ANTENATALDIET, ANC_IRONRICHDIET, ANC_COUNSELING,ANC_HIGHPROTEIN,ANC_OBSTETRICSCHART,ANC_NORMALDIET)"
                       ' IP_NO receives the visit serial number from the consultation.
                       sWrSql = sWrSql & "  values(" & OpconsultDto.OpnKey & ",'" & Replace(OpconsultDto.PatientNo, "'", "''") & "','" & Replace(OpconsultDto.VisitSlNo, "'", "''") & "',"


                       ' ANT_DATE is the consultation's visit date, formatted in the same
                       ' invariant dd/MM/yyyy form as the other dates.
                       sWrSql = sWrSql & " '" & Replace(OpconsultDto.DoctorCode, "'", "''") & "',to_date('" & OpconsultDto.VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"

                       sWrSql = sWrSql & " '" & Replace(.Gravida, "'", "''") & "','" & Replace(.Para, "'", "''") & "'," & .TotalStillbirths & "," & .TotallivBirth & ","
                       sWrSql = sWrSql & "" & .TotalEctopic & "," & .TotalAbortions & ",SYSDATE,'" & HttpContext.Current.Session("USERCODE") & "',"
                       sWrSql = sWrSql & " '" & HttpContext.Current.Session("HOCODE") & "',"
                       ' The start key follows the same rule as in the update: 0 falls back to the
                       ' current consultation's key.
                       If .StartOpnKey = 0 Then sWrSql = sWrSql & " " & OpconsultDto.OpnKey & "" Else sWrSql = sWrSql & " " & .StartOpnKey & ""
                       sWrSql = sWrSql & ",'" & Replace(.sPatOccupation, "'", "''") & "','" & Replace(.sHusOccupation, "'", "''") & "','" & Replace(.sHusBloodGroup, "'", "''") & "'"
                       sWrSql = sWrSql & ",'" & Replace(.ANC_REVIEW, "'", "''") & "',"
                       If CDate(.AND_TD1) <> Nothing Then
                           sWrSql = sWrSql & "to_date('" & CDate(.AND_TD1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "NULL,"
                       End If
                       If CDate(.AND_TD2) <> Nothing Then
                           sWrSql = sWrSql & "to_date('" & CDate(.AND_TD2).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "NULL,"
                       End If
                       If CDate(.AND_TDAP) <> Nothing Then
                           sWrSql = sWrSql & "to_date('" & CDate(.AND_TDAP).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "NULL,"
                       End If
                       If CDate(.AND_ANTID) <> Nothing Then
                           sWrSql = sWrSql & "to_date('" & CDate(.AND_ANTID).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "NULL,"
                       End If
                       If CDate(.AND_INFLUVAC) <> Nothing Then
                           sWrSql = sWrSql & "to_date('" & CDate(.AND_INFLUVAC).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                       Else
                           sWrSql = sWrSql & "NULL,"
                       End If
                       sWrSql = sWrSql & "'" & Replace(.ANC_USG1, "'", "''") & "','" & Replace(.ANC_USG2, "'", "''") & "','" & Replace(.ANC_USG3, "'", "''") & "','" & Replace(.ANC_USG4, "'", "''") & "','" & Replace(.ANC_USG5, "'", "''") & "','" & Replace(.ANC_USG6, "'", "''") & "',"
                       sWrSql = sWrSql & "'" & Replace(.ANC_THERAPEUTICDIET, "'", "''") & "','" & Replace(.ANC_POSTNATALDIET, "'", "''") & "','" & Replace(.ANC_LOWSODIUM, "'", "''") & "','" & Replace(.ANC_LOWCHOLESTROL, "'", "''") & "','" & Replace(.ANC_PCOSDIET, "'", "''") & "','" & Replace(.ANC_FOLLOWUP, "'", "''") & "',"
                       sWrSql = sWrSql & "'" & Replace(.ACC_NIPT, "'", "''") & "','" & Replace(.ANC_DIABETICDIET, "'", "''") & "','" & Replace(.ANC_ANTENATALDIET, "'", "''") & "','" & Replace(.ANC_IRONRICHDIET, "'", "''") & "','" & Replace(.ANC_COUNSELING, "'", "''") & "','" & Replace(.ANC_HIGHPROTEIN, "'", "''") & "','" & Replace(.ANC_OBSTETRICSCHART, "'", "''") & "','" & Replace(.ANC_NORMALDIET, "'", "''") & "')"
                       sqlCmd.CommandText = sWrSql
                       sqlCmd.ExecuteNonQuery()
                   End If
                   ' The other-diagnosis text goes onto the consultation row itself. This runs on
                   ' both the insert path and the update path.
                   sWrSql = " Update  " & sClinicalUser & "oppatientconsult set "
                   sWrSql = sWrSql & "OPC_DIAGN ='" & Replace(.sOtherDiagnosis, "'", "''") & "' "
                   sWrSql = sWrSql & " Where OPN_KEY='" & OpconsultDTO.OpnKey & "'"
                   sqlCmd.CommandText = sWrSql
                   sqlCmd.ExecuteNonQuery()

                   If .lstAntenatalcourse.Count > 0 Then
                       ' Serial numbers restart at 1 for each save and advance only for kept
                       ' entries, so removed entries leave no gaps. For example, entries kept,
                       ' removed, kept get 1 and 2.
                       slNo = 1
                       For Each AntenatalCourse As AntenatalCourseDTO In .lstAntenatalcourse
                           With AntenatalCourse
                               ' Entries flagged Removed are skipped. On the update path their old
                               ' rows were already deleted, so they drop out of the stored course.
                               If Not .Removed Then
                                   sWrSql = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES_COURSE (PT_NO,OPN_KEY,IP_NO,DO_CODE,"
                                   sWrSql = sWrSql & " AC_WEIGHT,AC_URINESUG,AC_SLNO,AC_SIGN,AND_RETVISIT,AC_PRESENTN,AC_ODEMAFT,"
                                   sWrSql = sWrSql & " AC_HRISK,AC_HB,AC_GESTAGEU,AC_GESTAGE,AC_FUNDALHT,AC_FH,AC_DATE,"
                                   sWrSql = sWrSql & " AC_COMM,AC_BP,ACC_MHCODE,ACC_LIQUORSTATE,ACC_COMPLAINTS)"

                                   sWrSql = sWrSql & " VALUES('" & Replace(OpconsultDto.PatientNo, "'", "''") & "'," & OpconsultDto.OpnKey & ",'" & Replace(OpconsultDto.VisitSlNo, "'", "''") & "',"

                                   ' Weight is written unquoted as a number, while the other
                                   ' course fields are quoted text.
                                   sWrSql = sWrSql & " '" & Replace(OpconsultDto.DoctorCode, "'", "''") & "'," & .Weight & ",'" & .UrineSugar.Replace("'", "''") & "'," & slNo & ","
                                   sWrSql = sWrSql & " '" & .Signature.Replace("'", "''") & "',"
                                   ' An unset return-visit date, the default Date value, is stored
                                   ' as NULL.
                                   If CDate(.ReturnVisit) = Nothing Then
                                       sWrSql = sWrSql & " NULL,"
                                   Else
                                       sWrSql = sWrSql & " TO_DATE('" & CDate(.ReturnVisit).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                                   End If

                                   sWrSql = sWrSql & " '" & .Presentation.Replace("'", "''") & "','" & .OdemaFT.Replace("'", "''") & "',"

                                   sWrSql = sWrSql & " '" & .HighRisk.Replace("'", "''") & "','" & .HB.Replace("'", "''") & "','" & .GestAgeU.Replace("'", "''") & "','" & .GestageD.Replace("'", "''") & "',"

                                   ' The course date has no unset check and is always written, so
                                   ' a default value is sent as 01/01/0001.
                                   sWrSql = sWrSql & " '" & .fundalht.Replace("'", "''") & "','" & .FH.Replace("'", "''") & "',TO_DATE('" & CDate(.Coursedate).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"

                                   ' The hospital code for each course row comes from the session,
                                   ' not from the DTO.
                                   sWrSql = sWrSql & " '" & .Comments.Replace("'", "''") & "','" & .BP.Replace("'", "''") & "','" & HttpContext.Current.Session("HOCODE") & "','" & .Liquorstate.Replace("'", "''") & "','" & Replace(.Complaints, "'", "''") & "')"

                                   sqlCmd.CommandText = sWrSql

                                   sqlCmd.ExecuteNonQuery()
                                   slNo += 1
                               End If
                           End With
                       Next
                   End If

                   If .ObsterticsRemarksList.Count > 0 Then
                       slNo = 1
                       For Each Obstetrics As ObstetricsRemarks In .ObsterticsRemarksList
                           With Obstetrics
                               If Not .Removed Then
                                   ' The exclusive lock is held until the transaction commits or
                                   ' rolls back. No other session can insert a remark between
                                   ' reading the maximum and inserting the new row.
                                   sWrSql = "LOCK TABLE " & sClinicalUser & " OBSTETRICSREMARKS IN EXCLUSIVE MODE"
                                   sqlCmd.CommandText = sWrSql
                                   sqlCmd.ExecuteNonQuery()
                                   ' The next number is table-wide, not per consultation. An empty
                                   ' table gives nvl(NULL,0)+1 = 1, and a current maximum of 41
                                   ' gives 42.
                                   sWrSql = "select nvl(max(ORN_SLNO),0)+1 ORN_SLNO  from " & sClinicalUser & " OBSTETRICSREMARKS"
                                   sqlCmd.CommandText = sWrSql
                                   Dim lnextSlNo As Double = sqlCmd.ExecuteScalar
                                   sWrSql = "INSERT INTO " & sClinicalUser & " OBSTETRICSREMARKS (ORN_SLNO, OPN_KEY, PT_NO, IP_NO, DO_CODE, ORC_MHCODE, US_CODE, "
                                   sWrSql = sWrSql & "ORD_ENTDATE, ORD_DATE, ORC_BLOODGROUP, ORC_HAEMOGLOBIN, ORC_URINE, ORC_RBS, ORC_GCT, ORC_GTT, ORC_HBSAG, "
                                   sWrSql = sWrSql & "ORC_HIV, ORC_VRDL, ORC_TSH, ORC_PLATELET, ORC_HCV, ORC_HBA1C, ORC_FBS, ORC_PPBS)"
                                   sWrSql = sWrSql & " VALUES("
                                   sWrSql = sWrSql & "" & lnextSlNo & ",'" & OpconsultDto.OpnKey & "','" & Replace(OpconsultDto.PatientNo, "'", "''") & "','" & Replace(OpconsultDto.VisitSlNo, "'", "''") & "','" & Replace(OpconsultDto.DoctorCode, "'", "''") & "','" & HttpContext.Current.Session("HoCode") & "','" & HttpContext.Current.Session("UserCode") & "',"
                                   ' ORD_ENTDATE uses the server clock, and ORD_DATE is always
                                   ' written with no unset check.
                                   sWrSql = sWrSql & "sysdate,TO_DATE('" & .ORD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & Replace(.ORC_BLOODGROUP, "'", "''") & "','" & Replace(.ORC_HAEMOGLOBIN, "'", "''") & "','" & Replace(.ORC_URINE, "'", "''") & "','" & Replace(.ORC_RBS, "'", "''") & "','" & Replace(.ORC_GCT, "'", "''") & "','" & Replace(.ORC_GTT, "'", "''") & "','" & Replace(.ORC_HBSAG, "'", "''") & "',"
                                   sWrSql = sWrSql & "'" & Replace(.ORC_HIV, "'", "''") & "','" & Replace(.ORC_VRDL, "'", "''") & "','" & Replace(.ORC_TSH, "'", "''") & "','" & Replace(.ORC_PLATELET, "'", "''") & "','" & Replace(.ORC_HCV, "'", "''") & "','" & Replace(.ORC_HBA1C, "'", "''") & "','" & Replace(.ORC_FBS, "'", "''") & "','" & Replace(.ORC_PPBS, "'", "''") & "')"
                                   sqlCmd.CommandText = sWrSql
                                   sqlCmd.ExecuteNonQuery()

                                   slNo += 1
                               End If
                           End With
                       Next
                   End If

               End With

               ' The commit runs only after every statement above has succeeded, so the
               ' consultation, notes, course and remarks are stored together.
               sqlTrans.Commit()
               sqlCon.Close()
               Return True
           Catch ex As Exception
               ' The rollback also undoes a consultation saved earlier in this call and restores
               ' any course or remark rows deleted on the update path.
               If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
               ' The log entry includes the request URL, which again needs HttpContext. The
               ' exception object goes to the logger along with the message.
               appconfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return False
           Finally
               ' Finally runs on both the True and False returns, so the command, transaction and
               ' connection are always disposed.
               sqlCmd.Dispose()
               If sqlTrans IsNot Nothing Then sqlTrans.Dispose()
               sqlCon.Dispose()
           End Try
       End Function


End Class
