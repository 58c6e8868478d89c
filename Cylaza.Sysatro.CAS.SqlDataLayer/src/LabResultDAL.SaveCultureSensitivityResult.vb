' Saves a CultureSensitivityResult as one MICROMAST master row plus MICRODETL detail rows, then
' marks the matching TESTRESULT row as entered, all inside one OleDb transaction. A blank MRCSlno
' selects the insert path, which draws a new serial and MR_NO from database functions before
' inserting. Otherwise the master row keyed by MRCSlno is updated, and each detail entry is
' inserted, updated or deleted according to its Saved and Remove/Removed flags. Detail rows from
' AntibioticsList carry MRC_ANTITAKEN 'Y' and rows from AntibioticResultList carry 'N'. Both paths
' then read the TESTRESULT row for the bill, count and PdCode, and if it is already checked the
' whole transaction is rolled back. The result is reported through ReturnStatus on the returned
' object: "T" after commit, "C" when blocked by the check, and "F" after an exception.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports system.Reflection
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
Partial Public Class LabResultDAL


#Region "CULTER SENSITIVITY"

    ''' <summary>
    ''' Returns the same CSResultDTO it receives, with ReturnStatus set and, on the insert path,
    ''' MRCSlno and MR_NO filled in. Opening the connection and starting the transaction happen
    ''' before Try, so a failure there propagates to the caller instead of producing status "F".
    ''' </summary>
    Function SaveCultruSesitvityResult(ByVal CSResultDTO As CultureSensitivityResult)


        ' AppSettings supplies the connection string and is also used to write the error log in
        ' the catch.
        Dim appSetting As New AppSettings
        Dim oleConn As OleDbConnection
        ' One command object serves every statement below. Each step replaces CommandText and
        ' clears Parameters before binding. OleDb binds ? markers by position, so parameters left
        ' over from the previous statement would be bound to the wrong markers.
        Dim oleSlMax As OleDbCommand = New OleDbCommand()
        Dim Sqlinsert As String = ""
        oleConn = New OleDbConnection()
        Dim oTrans As OleDbTransaction
        oleConn.ConnectionString = appSetting.GetConnectionString
        oleConn.Open()
        oleSlMax.Connection = oleConn
        ' The transaction is attached to the shared command, so every statement below runs inside
        ' it, including the TESTRESULT read. That read therefore sees rows written earlier in the
        ' same call.
        oTrans = oleConn.BeginTransaction()
        oleSlMax.Transaction = oTrans
        ' From here on, any exception reaches the catch, which rolls back the transaction, so a
        ' failure at any step leaves neither master nor detail rows behind.
        Try
            With CSResultDTO
                ' A blank or whitespace-only MRCSlno means the record has no serial yet and takes
                ' the insert path. A null MRCSlno throws here and ends in the catch with status
                ' "F".
                If .MRCSlno.Trim.Length <= 0 Then

                    ' The current year is written into the SQL as a four-digit literal formatted
                    ' with the invariant culture, so the thread culture cannot change its digits
                    ' or calendar. The hospital code is the only bound parameter. The returned
                    ' value becomes MRCSlno and keys every MICROMAST and MICRODETL row written
                    ' later in this call.
                    Sqlinsert = " select GEN_MICROSLNO(" & Date.Now.ToString("yyyy", CultureInfo.InvariantCulture) & ",?)  from dual "
                    oleSlMax.CommandText = Sqlinsert
                    oleSlMax.Parameters.Clear()
                    oleSlMax.Parameters.AddWithValue("", DirectCast(CSResultDTO, DTO).MultiHospitalCode.Trim)
                    .MRCSlno = oleSlMax.ExecuteScalar

                    Sqlinsert = ""
                    ' MR_NO comes from a second database function that takes no arguments. Both
                    ' generated values are stored back on the DTO, so the caller receives the keys
                    ' of the new row.
                    Sqlinsert = " select  GEN_MICRONO from dual "
                    oleSlMax.CommandText = Sqlinsert
                    oleSlMax.Parameters.Clear()
                    .MR_NO = oleSlMax.ExecuteScalar

                    Sqlinsert = ""
                    ' The insert names 32 columns but binds 29 parameters. MRD_RECEIPT and
                    ' MRD_COLLDATE are built into the text with to_date, and MRD_DATE takes
                    ' sysdate. Adding or moving a column means moving its AddWithValue call to the
                    ' matching position below.
                    Sqlinsert = " INSERT INTO MICROMAST (SM_CODE, "
                    Sqlinsert &= "                         MI_CODE, "
                    Sqlinsert &= "                         MRC_SMEAR, "
                    Sqlinsert &= "                         MRD_RECEIPT, "
                    Sqlinsert &= "                         OR_CODE1, "
                    Sqlinsert &= "                         OR_CODE2, "
                    Sqlinsert &= "                         OR_CODE3, "
                    Sqlinsert &= "                         OR_CODE4, "
                    Sqlinsert &= "                         GR_CODE1, "
                    Sqlinsert &= "                         GR_CODE2, "
                    Sqlinsert &= "                         GR_CODE3, "
                    Sqlinsert &= "                         GR_CODE4, "
                    Sqlinsert &= "                         MRC_DONE, "
                    Sqlinsert &= "                         OU_CODE, "
                    Sqlinsert &= "                         BMC_SLNO, "
                    Sqlinsert &= "                         PD_CODE, "
                    Sqlinsert &= "                         US_CODE, "
                    Sqlinsert &= "                         MRC_CANCEL, "
                    Sqlinsert &= "                         MRC_PRINTED, "
                    Sqlinsert &= "                         MRC_SLNO, "
                    Sqlinsert &= "                         MR_NO, "
                    Sqlinsert &= "                         MRD_DATE, "
                    Sqlinsert &= "                         MRC_LABNO, "
                    Sqlinsert &= "                         CLINICAL_DETL, "
                    Sqlinsert &= "                         MRC_DIAGNOSIS, "
                    Sqlinsert &= "                         MRC_SITE, "
                    Sqlinsert &= "                         MRD_COLLDATE, "
                    Sqlinsert &= "                         CENTRALLINE, "
                    Sqlinsert &= "                         NOSOCOMIAL, "
                    Sqlinsert &= "                         MRC_OPINION, "
                    Sqlinsert &= "                         BMC_CNT,MRC_MHCODE) "
                    Sqlinsert &= "     VALUES (?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    ' Only the date part of ReceiptDate is kept. The .NET mask dd/MM/yyyy and the
                    ' SQL mask dd/MM/yyyy must stay in step, or to_date will reject or misread the
                    ' text.
                    Sqlinsert &= "             to_date('" & .ReceiptDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "          sysdate, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "     ?, "
                    Sqlinsert &= "      ?, "
                    Sqlinsert &= "       ?, "
                    ' The collection time is formatted in 12-hour form with an AM/PM marker; for
                    ' example, 14:30 becomes 02:30:00 PM. The SQL mask hh:mi:ss AM reads it back,
                    ' using mi for minutes where the .NET mask uses mm.
                    Sqlinsert &= "            to_date('" & .CllectedDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "             ?, "
                    Sqlinsert &= "        ?, "
                    Sqlinsert &= "             ?, ?) "
                    oleSlMax.CommandText = Sqlinsert
                    oleSlMax.Parameters.Clear()
                    ' Each string property is trimmed before binding. If any of them is null, a
                    ' NullReferenceException is raised, which rolls back and returns "F".
                    oleSlMax.Parameters.AddWithValue("", .SpecimenCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .InvestigationCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Smear.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode1.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode2.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode3.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode4.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth1.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth2.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth3.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth4.Trim)
                    ' EntryDone fills MRC_DONE here and is reused for LT_CODE in the TESTRESULT
                    ' update at the end.
                    oleSlMax.Parameters.AddWithValue("", .EntryDone.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OuCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .BillNo.Trim)
                    oleSlMax.Parameters.AddWithValue("", .PdCode.Trim)
                    ' UserCode and MultiHospitalCode are read through the DTO type. The user is
                    ' recorded only on insert, since the update path leaves US_CODE alone.
                    oleSlMax.Parameters.AddWithValue("", CType(CSResultDTO, DTO).UserCode.Trim)
                    ' These values are turned into text with CStr, so the bound value is a string
                    ' whatever the property's declared type. The same holds for CenterLine,
                    ' NosoComial and the ZONE values below.
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.MRC_Cancel))
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.MRC_Printed))
                    ' MRCSlno and MR_NO are the values just generated above, bound at the MRC_SLNO
                    ' and MR_NO positions.
                    oleSlMax.Parameters.AddWithValue("", .MRCSlno.Trim)
                    oleSlMax.Parameters.AddWithValue("", .MR_NO.Trim)
                    oleSlMax.Parameters.AddWithValue("", .LabNo.Trim)
                    ' The long text fields (clinical details, diagnosis, opinion) get an explicit
                    ' LongVarChar parameter type instead of the one AddWithValue would infer from
                    ' the string. MrcSite is bound as plain VarChar.
                    Dim cmdparam As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparam.Value = .ClinicalDetails.Trim
                    oleSlMax.Parameters.Add(cmdparam)
                    Dim cmdparamd As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparamd.Value = .DiagnosisDetails.Trim
                    oleSlMax.Parameters.Add(cmdparamd)
                    Dim cmdiste As New System.Data.OleDb.OleDbParameter("", OleDbType.VarChar)
                    cmdiste.Value = .MrcSite.Trim
                    oleSlMax.Parameters.Add(cmdiste)
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.CenterLine))
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.NosoComial))
                    Dim cmdparamo As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparamo.Value = .Openion.Trim
                    oleSlMax.Parameters.Add(cmdparamo)
                    ' A null BmcCnt is bound as an empty string here rather than throwing.
                    oleSlMax.Parameters.AddWithValue("", If(.BmcCnt, ""))
                    ' The hospital code is stored upper-cased but not trimmed. The serial function
                    ' above received it trimmed but not upper-cased.
                    oleSlMax.Parameters.AddWithValue("", CType(CSResultDTO, DTO).MultiHospitalCode.ToUpper)
                    Dim Savessn As Integer
                    Savessn = oleSlMax.ExecuteNonQuery()
                    ' Detail rows are written only when the master insert reports at least one
                    ' affected row. With zero, the details are skipped, but the TESTRESULT check
                    ' and update still run.
                    If Savessn > 0 Then

                        ' Antibiotic entries already marked Saved are skipped on this path. Every
                        ' other entry becomes a MICRODETL row with MRC_ANTITAKEN 'Y' under the new
                        ' MRCSlno, and Removed is not consulted.
                        For Each antobio As Antibiotics In .AntibioticsList
                            With antobio
                                If .Saved = False Then
                                    Sqlinsert = " INSERT INTO MICRODETL (MRC_SLNO, "
                                    Sqlinsert &= "                       AN_CODE, "
                                    Sqlinsert &= "                       DOZE, "
                                    Sqlinsert &= "                       DURATION, "
                                    Sqlinsert &= "                       MRC_ANTITAKEN) "
                                    Sqlinsert &= "     VALUES (?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    ' MRC_ANTITAKEN is written as the literal 'Y', so this
                                    ' statement binds four parameters: serial, antibiotic code,
                                    ' dose and duration.
                                    Sqlinsert &= "             'Y') "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .AntibioticCode.Trim)
                                    ' Single quotes are stripped from dose and duration after
                                    ' trimming, so a dose entered as 5' is stored as 5. The values
                                    ' are still passed as parameters.
                                    oleSlMax.Parameters.AddWithValue("", .Doze.Trim.Replace("'", ""))
                                    oleSlMax.Parameters.AddWithValue("", .Duration.Trim.Replace("'", ""))
                                    Dim Savessn2 As Integer
                                    Savessn2 = oleSlMax.ExecuteNonQuery()
                                End If
                            End With
                        Next
                        ' Result entries become MICRODETL rows with MRC_ANTITAKEN 'N' and
                        ' MRD_EDDATE set to sysdate. Entries already Saved or flagged Remove are
                        ' skipped, so on a new record a removed entry simply writes nothing.
                        For Each cultersensi As AntibioticResult In .AntibioticResultList
                            With cultersensi
                                If .Saved = False AndAlso .Remove = False Then

                                    ' Here MRC_SLNO and AN_CODE come last in the column list. The
                                    ' bound parameters therefore end with the serial and then the
                                    ' antibiotic code, unlike the 'Y' insert, where the serial
                                    ' comes first.
                                    Sqlinsert = "INSERT INTO MICRODETL (MRC_MIC1, "
                                    Sqlinsert &= "                         MRC_MIC2, "
                                    Sqlinsert &= "                         MRC_MIC3, "
                                    Sqlinsert &= "                         MRC_MIC4, "
                                    Sqlinsert &= "                         MRC_SEN1, "
                                    Sqlinsert &= "                         MRC_SEN2, "
                                    Sqlinsert &= "                         MRC_SEN3, "
                                    Sqlinsert &= "                         MRC_SEN4, "
                                    Sqlinsert &= "                         MRC_SEN5, "
                                    Sqlinsert &= "                         MRN_ZONE1, "
                                    Sqlinsert &= "                         MRN_ZONE2, "
                                    Sqlinsert &= "                         MRN_ZONE3, "
                                    Sqlinsert &= "                         MRN_ZONE4, "
                                    Sqlinsert &= "                         MRC_SLNO, "
                                    Sqlinsert &= "                         AN_CODE, "
                                    Sqlinsert &= "                         MRC_ANTITAKEN, "
                                    Sqlinsert &= "                         MRD_EDDATE) "
                                    Sqlinsert &= "     VALUES (?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             'N', "
                                    Sqlinsert &= "             sysdate) "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", .MIC1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI5.Trim)
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE1))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE2))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE3))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE4))
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .AntibioCode.Trim)
                                    oleSlMax.ExecuteNonQuery()
                                End If
                            End With
                        Next
                    End If
                Else
                    ' The update rewrites the master row matched by MRCSlno. It leaves OU_CODE,
                    ' US_CODE, MRC_CANCEL, MRC_PRINTED, MR_NO and MRC_MHCODE as the insert stored
                    ' them. Its 22 SET markers plus the key make 23 parameters, bound in the order
                    ' listed.
                    Sqlinsert = " UPDATE MICROMAST "
                    Sqlinsert &= "   SET SM_CODE= ?, "
                    Sqlinsert &= "       MI_CODE= ?, "
                    Sqlinsert &= "       MRC_SMEAR= ?, "
                    Sqlinsert &= "       MRD_RECEIPT= to_date('" & .ReceiptDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    Sqlinsert &= "       OR_CODE1= ?, "
                    Sqlinsert &= "       OR_CODE2= ?, "
                    Sqlinsert &= "       OR_CODE3= ?, "
                    Sqlinsert &= "       OR_CODE4= ?, "
                    Sqlinsert &= "       GR_CODE1= ?, "
                    Sqlinsert &= "       GR_CODE2= ?, "
                    Sqlinsert &= "       GR_CODE3= ?, "
                    Sqlinsert &= "       GR_CODE4= ?, "
                    Sqlinsert &= "       MRC_DONE= ?, "
                    Sqlinsert &= "       BMC_SLNO= ?, "
                    Sqlinsert &= "       PD_CODE= ?, "
                    ' MRD_DATE is reset to the database time on every save. The receipt and
                    ' collection dates come from the DTO, as on insert.
                    Sqlinsert &= "       MRD_DATE= sysdate, "
                    Sqlinsert &= "       MRC_LABNO= ?, "
                    Sqlinsert &= "       CLINICAL_DETL= ?, "
                    Sqlinsert &= "       MRC_DIAGNOSIS= ?, "
                    Sqlinsert &= "       MRC_SITE= ?, "
                    ' This mask is written DD/MM/YYYY in upper case. to_date reads format elements
                    ' without regard to case, so it parses the same text as the insert path.
                    Sqlinsert &= "       MRD_COLLDATE= to_date('" & .CllectedDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','DD/MM/YYYY hh:mi:ss AM'), "
                    Sqlinsert &= "       CENTRALLINE= ?, "
                    Sqlinsert &= "       NOSOCOMIAL= ?, "
                    Sqlinsert &= "       MRC_OPINION= ?, "
                    Sqlinsert &= "       BMC_CNT= ? "
                    Sqlinsert &= " WHERE MRC_SLNO= ?  "
                    oleSlMax.CommandText = Sqlinsert
                    oleSlMax.Parameters.Clear()
                    oleSlMax.Parameters.AddWithValue("", .SpecimenCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .InvestigationCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Smear.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode1.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode2.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode3.Trim)
                    oleSlMax.Parameters.AddWithValue("", .OrgCode4.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth1.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth2.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth3.Trim)
                    oleSlMax.Parameters.AddWithValue("", .Growth4.Trim)
                    oleSlMax.Parameters.AddWithValue("", .EntryDone.Trim)
                    ' BillNo is null-coalesced but not trimmed on this path. BmcCnt, near the end
                    ' of the list, is trimmed and throws on null.
                    oleSlMax.Parameters.AddWithValue("", If(.BillNo, ""))
                    oleSlMax.Parameters.AddWithValue("", .PdCode.Trim)
                    oleSlMax.Parameters.AddWithValue("", .LabNo.Trim)
                    Dim cmdparam As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparam.Value = .ClinicalDetails.Trim
                    oleSlMax.Parameters.Add(cmdparam)
                    Dim cmdparamd As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparamd.Value = .DiagnosisDetails.Trim
                    oleSlMax.Parameters.Add(cmdparamd)
                    oleSlMax.Parameters.AddWithValue("", .MrcSite.Trim)
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.CenterLine))
                    oleSlMax.Parameters.AddWithValue("", CStr(CSResultDTO.NosoComial))
                    Dim cmdparamo As New System.Data.OleDb.OleDbParameter("", OleDbType.LongVarChar)
                    cmdparamo.Value = .Openion.Trim
                    oleSlMax.Parameters.Add(cmdparamo)
                    oleSlMax.Parameters.AddWithValue("", .BmcCnt.Trim)
                    ' The last parameter fills the WHERE marker, so it must stay after all SET
                    ' values.
                    oleSlMax.Parameters.AddWithValue("", .MRCSlno.Trim)
                    Dim Savessn As Integer = oleSlMax.ExecuteNonQuery()
                    ' If no MICROMAST row has this MRCSlno, the count is zero and detail changes
                    ' are skipped. Control still falls through to the TESTRESULT step.
                    If Savessn > 0 Then
                        ' Each antibiotic entry is inserted when not yet Saved, updated when Saved
                        ' and not Removed, and deleted when Saved and Removed. An unsaved entry is
                        ' inserted whatever its Removed flag.
                        For Each antobio As Antibiotics In .AntibioticsList
                            With antobio
                                If .Saved = False Then
                                    Sqlinsert = " INSERT INTO MICRODETL (MRC_SLNO, "
                                    Sqlinsert &= "                       AN_CODE, "
                                    Sqlinsert &= "                       DOZE, "
                                    Sqlinsert &= "                       DURATION, "
                                    Sqlinsert &= "                       MRC_ANTITAKEN) "
                                    Sqlinsert &= "     VALUES (?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             'Y') "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .AntibioticCode.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .Doze.Trim.Replace("'", ""))
                                    oleSlMax.Parameters.AddWithValue("", .Duration.Trim.Replace("'", ""))
                                    Dim Savessn1 As Integer = oleSlMax.ExecuteNonQuery()
                                Else
                                    If .Removed = False Then
                                        Sqlinsert = " UPDATE MICRODETL "
                                        ' MRC_SLNO is set to the same value it is matched on, so
                                        ' only DOZE and DURATION actually change. The 'Y' filter
                                        ' keeps 'N' result rows under the same AN_CODE untouched.
                                        ' Dose and duration are not trimmed here, unlike on
                                        ' insert.
                                        Sqlinsert &= "   SET MRC_SLNO = ?, MRC_ANTITAKEN = 'Y',DOZE=?,DURATION=? "
                                        Sqlinsert &= " WHERE     MRC_SLNO = ? "
                                        Sqlinsert &= "       AND AN_CODE = ? "
                                        Sqlinsert &= "       AND MRC_ANTITAKEN = 'Y' "
                                        oleSlMax.CommandText = Sqlinsert
                                        oleSlMax.Parameters.Clear()
                                        oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                        oleSlMax.Parameters.AddWithValue("", .Doze.Replace("'", ""))
                                        oleSlMax.Parameters.AddWithValue("", .Duration.Replace("'", ""))
                                        oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                        ' A null AntibioticCode binds an empty string rather than
                                        ' throwing.
                                        oleSlMax.Parameters.AddWithValue("", If(.AntibioticCode, ""))
                                        Dim Savessn2 As Integer = oleSlMax.ExecuteNonQuery()
                                    Else
                                        ' The delete is limited to 'Y' rows. An 'N' row for the
                                        ' same AN_CODE therefore survives when only the
                                        ' AntibioticsList entry is removed.
                                        Sqlinsert = " DELETE FROM MICRODETL "
                                        Sqlinsert &= " WHERE     MRC_SLNO = ? "
                                        Sqlinsert &= "       AND AN_CODE = ? "
                                        Sqlinsert &= "       AND MRC_ANTITAKEN = 'Y' "
                                        oleSlMax.CommandText = Sqlinsert
                                        oleSlMax.Parameters.Clear()
                                        oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                        oleSlMax.Parameters.AddWithValue("", If(.AntibioticCode, ""))
                                        Dim Savessn2 As Integer = oleSlMax.ExecuteNonQuery()
                                    End If
                                End If
                            End With
                        Next
                        For Each cultersensi As AntibioticResult In .AntibioticResultList
                            With cultersensi
                                ' Saved results not flagged Remove are updated in place. Otherwise a
                                ' result flagged Remove is deleted, and the rest are inserted as new 'N' rows.
                                If .Saved = True AndAlso .Remove = False Then
                                    ' Updates the 'N' row for this antibiotic code and serial in
                                    ' place and refreshes MRD_EDDATE. The WHERE markers take
                                    ' AN_CODE before MRC_SLNO, the reverse of the order used in
                                    ' the deletes.
                                    Sqlinsert = " UPDATE MICRODETL  set "
                                    Sqlinsert &= "   MRC_MIC1=  ?, "
                                    Sqlinsert &= "   MRC_MIC2   =    ?, "
                                    Sqlinsert &= "   MRC_MIC3 =    ?, "
                                    Sqlinsert &= "   MRC_MIC4     =    ?, "
                                    Sqlinsert &= "   MRC_SEN1    =    ?, "
                                    Sqlinsert &= "   MRC_SEN2   =    ?, "
                                    Sqlinsert &= "   MRC_SEN3     =    ?, "
                                    Sqlinsert &= "   MRC_SEN4   =    ?, "
                                    Sqlinsert &= "   MRC_SEN5    =    ?, "
                                    Sqlinsert &= "   MRN_ZONE1    =    ?, "
                                    Sqlinsert &= "   MRN_ZONE2    =    ?, "
                                    Sqlinsert &= "   MRN_ZONE3    =    ?, "
                                    Sqlinsert &= "   MRN_ZONE4  =    ?, "
                                    Sqlinsert &= "   MRC_ANTITAKEN   =    'N', "
                                    Sqlinsert &= "   MRD_EDDATE     =    sysdate "
                                    Sqlinsert &= "   where   "
                                    Sqlinsert &= "   AN_CODE     =    ? "
                                    Sqlinsert &= "   and MRC_ANTITAKEN   =    'N'"
                                    Sqlinsert &= "  and   MRC_SLNO     =    ? "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", .MIC1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI5.Trim)
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE1))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE2))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE3))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE4))
                                    oleSlMax.Parameters.AddWithValue("", .AntibioCode.Trim)
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    Dim Savessn2 As Integer = oleSlMax.ExecuteNonQuery()
                                ' This branch runs for any entry flagged Remove, whether Saved or
                                ' not. It deletes whatever 'N' row is stored under this serial and
                                ' AN_CODE.
                                ElseIf .Remove = True Then
                                    Sqlinsert = " DELETE FROM MICRODETL "
                                    Sqlinsert &= " WHERE     MRC_SLNO = ? "
                                    Sqlinsert &= "       AND AN_CODE = ? "
                                    Sqlinsert &= "       AND MRC_ANTITAKEN = 'N' "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .AntibioCode.Trim)
                                    Dim Savessn2 As Integer = oleSlMax.ExecuteNonQuery()
                                Else
                                    ' Unsaved, unremoved results are inserted exactly as on the
                                    ' insert path, with the same parameter order ending in serial
                                    ' and antibiotic code.
                                    Sqlinsert = "INSERT INTO MICRODETL (     MRC_MIC1, "
                                    Sqlinsert &= "                         MRC_MIC2, "
                                    Sqlinsert &= "                         MRC_MIC3, "
                                    Sqlinsert &= "                         MRC_MIC4, "
                                    Sqlinsert &= "                         MRC_SEN1, "
                                    Sqlinsert &= "                         MRC_SEN2, "
                                    Sqlinsert &= "                         MRC_SEN3, "
                                    Sqlinsert &= "                         MRC_SEN4, "
                                    Sqlinsert &= "                         MRC_SEN5, "
                                    Sqlinsert &= "                         MRN_ZONE1, "
                                    Sqlinsert &= "                         MRN_ZONE2, "
                                    Sqlinsert &= "                         MRN_ZONE3, "
                                    Sqlinsert &= "                         MRN_ZONE4, "
                                    Sqlinsert &= "                         MRC_SLNO, "
                                    Sqlinsert &= "                         AN_CODE, "
                                    Sqlinsert &= "                         MRC_ANTITAKEN, "
                                    Sqlinsert &= "                         MRD_EDDATE ) "
                                    Sqlinsert &= "     VALUES (?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             ?, "
                                    Sqlinsert &= "             'N', "
                                    Sqlinsert &= "             sysdate) "
                                    oleSlMax.CommandText = Sqlinsert
                                    oleSlMax.Parameters.Clear()
                                    oleSlMax.Parameters.AddWithValue("", .MIC1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .MIC4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI1.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI2.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI3.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI4.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .SENSI5.Trim)
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE1))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE2))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE3))
                                    oleSlMax.Parameters.AddWithValue("", CStr(.ZONE4))
                                    oleSlMax.Parameters.AddWithValue("", CSResultDTO.MRCSlno.Trim)
                                    oleSlMax.Parameters.AddWithValue("", .AntibioCode.Trim)
                                    Dim Savessn2 As Integer = oleSlMax.ExecuteNonQuery()
                                End If
                            End With
                        Next


                    End If
                End If
                ' The check runs after the master and detail writes, inside the same transaction.
                ' A blocked save is therefore undone by the rollback below rather than prevented.
                Dim webDt As New DataTable
                ' NVL turns a null tsc_checked into 'N', so only an explicit 'Y' blocks the save.
                ' The row is found by BillNo, BmcCnt and PdCode, the same keys the TESTRESULT
                ' update uses.
                Sqlinsert = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                Sqlinsert &= "  Prodescription.Pdc_Desc "
                Sqlinsert &= "FROM testresult, "
                Sqlinsert &= "  Prodescription "
                Sqlinsert &= "WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                Sqlinsert &= " and  BMC_SLNO=? AND BMC_CNT=? AND TSC_PDCODESUB=?"

                oleSlMax.CommandText = Sqlinsert
                oleSlMax.Parameters.Clear()
                ' Null keys are bound as empty strings instead of throwing.
                oleSlMax.Parameters.AddWithValue("", If(.BillNo, ""))
                oleSlMax.Parameters.AddWithValue("", If(.BmcCnt, ""))
                oleSlMax.Parameters.AddWithValue("", If(.PdCode, ""))
                ' The reader is loaded into a DataTable and closed by Using before the next
                ' command runs on the same connection.
                Using webReader As OleDbDataReader = oleSlMax.ExecuteReader
                    webDt.Load(webReader)
                End Using
                ' Only the first returned row is examined. If the query returns no rows, Rows(0)
                ' throws and the catch rolls back and returns "F".
                If webDt.Rows(0).Item("tsc_checked") = "Y" Then
                    ' Status "C", with Returnremark set to the Pdc_Desc text, reports that the
                    ' test row is already checked. On the insert path the DTO still holds the
                    ' MRCSlno and MR_NO drawn above, even though the rows using them are rolled
                    ' back.
                    CSResultDTO.ReturnStatus = "C"
                    CSResultDTO.Returnremark = webDt.Rows(0).Item("Pdc_Desc")
                    oTrans.Rollback()
                    oleConn.Dispose()
                    Return CSResultDTO
                End If
                Sqlinsert = ""
                ' Marks the test row as entered. TSC_CHECKED takes ProvisionalResult, LT_CODE
                ' takes EntryDone, TSC_RESULTHIDE takes HideResult, TSC_ENTERED is fixed at 'Y',
                ' TSC_PREPUSCODE records the user, and TSD_ENTDATE comes from the database clock.
                ' Zero matching rows is not treated as an error.
                Sqlinsert = "UPDATE TESTRESULT SET TSC_CHECKED=?,LT_CODE=?,TSC_RESULTHIDE=?,TSC_ENTERED='Y',TSD_ENTDATE=SYSDATE, "
                Sqlinsert &= "TSC_PREPUSCODE = ? "
                Sqlinsert &= " WHERE BMC_SLNO=? AND BMC_CNT=? AND TSC_PDCODESUB=?"
                oleSlMax.CommandText = Sqlinsert
                oleSlMax.Parameters.Clear()
                oleSlMax.Parameters.AddWithValue("", If(.ProvisionalResult, ""))
                oleSlMax.Parameters.AddWithValue("", If(.EntryDone, ""))
                oleSlMax.Parameters.AddWithValue("", If(.HideResult, ""))
                oleSlMax.Parameters.AddWithValue("", If(CType(CSResultDTO, DTO).UserCode, ""))
                oleSlMax.Parameters.AddWithValue("", If(.BillNo, ""))
                oleSlMax.Parameters.AddWithValue("", If(.BmcCnt, ""))
                oleSlMax.Parameters.AddWithValue("", If(.PdCode, ""))
                Dim iRetTest As Integer = oleSlMax.ExecuteNonQuery()
            End With


            ' The commit runs only after every statement above has succeeded, so the master row,
            ' detail rows and TESTRESULT change become visible together.
            oTrans.Commit()
            oleConn.Close()
            ' Status "T" is set only after a successful commit.
            CSResultDTO.ReturnStatus = "T"
            Return CSResultDTO

        Catch ex As Exception
            ' Rolling back here undoes every statement run in this call, including a master insert
            ' that had already succeeded.
            oTrans.Rollback()
            ' The log line names the declaring class and method, the exception message and the raw
            ' URL of the current HTTP request, and it passes the exception itself to
            ' SaveTextToFile.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
           " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is not rethrown; the caller learns of the failure only through status
            ' "F".
            CSResultDTO.ReturnStatus = "F"
            Return CSResultDTO
        Finally
            ' The command and connection are disposed on every exit from Try, including the early
            ' return with status "C".
            oleSlMax.Dispose()

            oleConn.Dispose()

        End Try

    End Function

#End Region

End Class
