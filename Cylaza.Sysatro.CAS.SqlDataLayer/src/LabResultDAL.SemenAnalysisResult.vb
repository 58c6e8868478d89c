' Saves and reads semen analysis lab results in an Oracle database over OLE DB, as one part of the
' partial LabResultDAL class. SaveSemenAnalysisResult inserts or updates a SEMENANALYSIS row. In
' the same transaction it reads the matching TESTRESULT row and, unless that row is already
' checked, updates its entry, provisional and hide flags; the caller learns the outcome from
' ReturnStatus on the DTO it passed in. GetExistingSemenAnalysisResult reads saved rows back by
' bill, count and test code, and GetLabTechFromCode turns a technician code into its description.
' Every method builds SQL by concatenation, passes string values through EscapeSqlText, opens and
' disposes its own connection, and logs failures through AppSettings.SaveTextToFile before
' returning a failure value.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class LabResultDAL

#Region " Semen Analysis - select, insert, update "

    ''' <summary>
    ''' RequiredAction "I" inserts a new row and "U" updates the row keyed by SerialNo. Any other
    ''' non-empty value skips the semen row but still runs the TESTRESULT check and update.
    ''' ReturnStatus ends as "T" after commit, as "C" when the test result is already checked, with
    ''' ReturnRemark set to the test description, or as "F" after any exception inside the Try. The
    ''' same DTO instance is returned in every case.
    ''' </summary>
    Public Function SaveSemenAnalysisResult(ByVal _SemenAnalysisParameters As SemenAnalysisDto, ByVal RequiredAction As String) As SemenAnalysisDto
        Dim db As New AppSettings
        Dim dbcon As New OleDbConnection
        Dim dbcom As New OleDbCommand
        ' One transaction covers the semen row write and the TESTRESULT update. Both are undone
        ' together on the "C" path or on an error, so neither is ever saved alone.
        Dim trn As OleDbTransaction
        Dim sql As String = ""
        Dim sSerialNo As String = ""

        Dim dt As DataTable
        Dim exdr As OleDb.OleDbDataReader

        ' The connection is opened and the transaction begun before the Try. A failure here
        ' reaches the caller as an exception rather than as ReturnStatus "F".
        dbcon.ConnectionString = db.GetConnectionString
        dbcon.Open()

        dbcom.Connection = dbcon
        trn = dbcon.BeginTransaction
        dbcom.Transaction = trn

        Try

            ' Len returns 0 for Nothing as well as for an empty string. A missing action therefore
            ' throws, and the Catch rolls back and returns "F".
            If Len(RequiredAction) <= 0 Then Throw New Exception("Unable to continue save action")

            With _SemenAnalysisParameters

                If RequiredAction.Trim = "I" Then


                    ' EntryDate is set only on insert, and only its year is used, as the first
                    ' argument of the serial generator. The SMN_DATE column itself is filled from
                    ' the database sysdate.
                    .EntryDate = System.DateTime.Now
                    ' gen_semen_slno is a database function called with the year and the
                    ' upper-cased hospital code; substr(...,-8) keeps the last eight characters of
                    ' what it returns. For example, a result ending in "00000123" with hospital
                    ' code "ab" becomes serial "AB00000123" in the next two lines.
                    sql = "select substr(gen_semen_slno('" & Year(.EntryDate) & "', '" & EscapeSqlText(.MultiHospitalCode.ToUpper) & "'),-8) from dual"
                    dbcom.CommandText = sql

                    ' ExecuteScalar returns an Object that VB converts implicitly to String. A
                    ' Nothing result converts to Nothing, which the concatenation below treats as
                    ' an empty string.
                    sSerialNo = dbcom.ExecuteScalar
                    sSerialNo = .MultiHospitalCode.ToUpper & sSerialNo
                    ' The hospital prefix is added before this check. The length test therefore
                    ' fails only when both the prefix and the generated part are empty.
                    If Len(sSerialNo) > 0 Then
                        .SerialNo = sSerialNo.Trim
                    Else
                        Throw New Exception("Unable to continue save action")
                    End If

                    ' The column list and the VALUES list below are matched by position only. A
                    ' new column must be added at the same place in both lists, or values land in
                    ' the wrong columns.
                    sql = "INSERT INTO SEMENANALYSIS (SMN_SLNO, "
                    sql = sql & "OU_CODE, "
                    sql = sql & "SMN_DATE, "
                    sql = sql & "PD_CODE, "
                    sql = sql & "BMC_SLNO, "
                    sql = sql & "PROV_DIAG, "
                    sql = sql & "SMN_COLLCTDT, "
                    sql = sql & "SMN_EXAMNDT, "
                    sql = sql & "COLOUR, "
                    sql = sql & "ODOUR, "
                    sql = sql & "LIQUIFICATION, "
                    sql = sql & "VOLUME, "
                    sql = sql & "VISCOSITY, "
                    sql = sql & "REACTION, "
                    sql = sql & "ACT_MOTLE_FIRST, "
                    sql = sql & "ACT_MOTLE_SECOND, "
                    sql = sql & "SLUG_MOTLE_FIRST, "
                    sql = sql & "SLUG_MOTLE_SECOND, "
                    sql = sql & "NON_MOTLE_FIRST, "
                    sql = sql & "NON_MOTLE_SECOND, "
                    sql = sql & "NORMAL_FORMS, "
                    sql = sql & "NORMFROM_RANGE, "
                    sql = sql & "ABNORMAL_FORMS, "
                    sql = sql & "ABNORMFROM_RANGE, "
                    sql = sql & "GIANT_HEAD, "
                    sql = sql & "DOUBLE_HEAD, "
                    sql = sql & "MICRO_HEAD, "
                    sql = sql & "LONG_NECK, "
                    sql = sql & "LONG_BIFID_TAIL, "
                    sql = sql & "PUS_CELLS, "
                    sql = sql & "PUC_CELLS_UNIT, "
                    sql = sql & "PUC_CELLS_NORMAL, "
                    sql = sql & "RBCS, "
                    sql = sql & "RBCS_UNIT, "
                    sql = sql & "RBCS_NORMAL, "
                    sql = sql & "PARASITES, "
                    sql = sql & "PARASITES_UNIT, "
                    sql = sql & "PARASITES_NORMAL, "
                    sql = sql & "EPITH_CELLS, "
                    sql = sql & "EPITH_CELLS_UNIT, "
                    sql = sql & "EPITH_CELLS_NORMAL, "
                    sql = sql & "IMMATURE_CELLS, "
                    sql = sql & "APPROX_SPERM, "
                    sql = sql & "APRX_SPERM_UNIT, "
                    sql = sql & "APRX_SPERM_NORMAL, "
                    sql = sql & "ABS_SPERM_COUNT, "
                    sql = sql & "ABS_SPERM_UNIT, "
                    sql = sql & "ABS_SPERM_NORMAL, "
                    sql = sql & "FRUCT_ESTIMATION, "
                    sql = sql & "FRUCT_ESTIMATION_NORMAL, "
                    sql = sql & "SMN_COMMENTS, "
                    sql = sql & "CLINIC_DETLS, "
                    sql = sql & "US_CODE, "
                    sql = sql & "BMC_CNT,SMC_MHCODE,SAC_OVAL, SAC_OVALRANGE, SAC_ROUND, SAC_ROUNDRANGE, SAC_DOUBLE, SAC_TAPERING,"
                    sql = sql & "SAC_RUDIMENTARY, SAC_SPERMAUG, SAC_SPERMAUGNORMAL,MOD_MOTLE_FIRST,MOD_MOTLE_SECOND) "

                    sql = sql & "VALUES ('" & EscapeSqlText(.SerialNo) & "', "
                    sql = sql & "'" & EscapeSqlText(.OuCode) & "', "
                    ' SMN_DATE takes the database server clock, not EntryDate or the web server
                    ' time.
                    sql = sql & " sysdate, "
                    sql = sql & "'" & EscapeSqlText(.PdSubCode) & "', "
                    sql = sql & "'" & EscapeSqlText(.BillNo) & "', "
                    sql = sql & "'" & EscapeSqlText(.ProvisionalDiagnosis) & "', "
                    ' Dates are written with the invariant culture as dd/MM/yyyy HH:mm:ss and read
                    ' back by TO_DATE with the matching mask, so neither the web server culture
                    ' nor the session date settings change the stored value. HH is the 24-hour
                    ' hour, which is why the mask uses hh24.
                    sql = sql & "TO_DATE ('" & .CollectedDateTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    sql = sql & "TO_DATE ('" & .ExaminedDateTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    sql = sql & "'" & EscapeSqlText(.Colour) & "', "
                    sql = sql & "'" & EscapeSqlText(.Odour) & "', "
                    sql = sql & "'" & EscapeSqlText(.Liquification) & "', "
                    sql = sql & "'" & EscapeSqlText(.Volume) & "', "
                    sql = sql & "'" & EscapeSqlText(.Viscosity) & "', "
                    sql = sql & "'" & EscapeSqlText(.Reaction) & "', "
                    ' The six motility values are concatenated without quotes, so they go in as
                    ' numeric literals. Their text form must be a valid SQL number.
                    sql = sql & "" & .ActivelyMotileFirstHR & ", "
                    sql = sql & "" & .ActivelyMotileSecondHR & ", "
                    sql = sql & "" & .SluggishlyMotileFirstHR & ", "
                    sql = sql & "" & .SluggishlyMotileSecondHR & ", "
                    sql = sql & "" & .NonMotileFirstHR & ", "
                    sql = sql & "" & .NonMotileSecondHR & ", "
                    sql = sql & "'" & EscapeSqlText(.NormalFormsValue) & "', "
                    sql = sql & "'" & EscapeSqlText(.NormalFormsRange) & "', "
                    sql = sql & "'" & EscapeSqlText(.AbnormalFormValue) & "', "
                    sql = sql & "'" & EscapeSqlText(.AbnormalFormRange) & "', "

                    sql = sql & "'" & EscapeSqlText(.GiantHead) & "', "
                    sql = sql & "'" & EscapeSqlText(.DoubleHead) & "', "
                    sql = sql & "'" & EscapeSqlText(.MicroHead) & "', "
                    sql = sql & "'" & EscapeSqlText(.LongNeck) & "', "
                    sql = sql & "'" & EscapeSqlText(.LongBifidTail) & "', "
                    sql = sql & "'" & EscapeSqlText(.PusCellsCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.PusCellsUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.PusCellsNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.RBCsCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.RBCsUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.RBCsNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.ParasitesCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.ParasitesUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.ParasitesNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.EpithCellsCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.EpithCellsUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.EpithCellsNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.ImmatureCellsCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.ApproxSpermCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.ApproxSpermUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.ApproxSpermNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.AbsoluteSpermCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.AbsoluteSpermUnit) & "', "
                    sql = sql & "'" & EscapeSqlText(.AbsoluteSpermNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.FructEstimationCount) & "', "
                    sql = sql & "'" & EscapeSqlText(.FructEstimationNormal) & "', "
                    sql = sql & "'" & EscapeSqlText(.Comments) & "', "
                    sql = sql & "'" & EscapeSqlText(.ClinicDetails) & "', "
                    sql = sql & "'" & EscapeSqlText(.UserCode) & "', "
                    ' BmcCnt and the upper-cased hospital code are stored here. SMC_MHCODE
                    ' therefore matches the prefix used for SMN_SLNO.
                    sql = sql & "'" & EscapeSqlText(.BmcCnt) & "', '" & EscapeSqlText(.MultiHospitalCode.ToUpper) & "','" & EscapeSqlText(.SAC_OVAL) & "', '" & EscapeSqlText(.SAC_OVALRANGE) & "',"
                    sql = sql & "'" & EscapeSqlText(.SAC_ROUND) & "', '" & EscapeSqlText(.SAC_ROUNDRANGE) & "', '" & EscapeSqlText(.SAC_DOUBLE) & "', '" & EscapeSqlText(.SAC_TAPERING) & "',"
                    ' The moderately motile values go through Val, which reads leading digits and
                    ' stops at the first character it cannot use. For example, Val("12.5x") gives
                    ' 12.5 and Val("abc") gives 0, so a non-numeric entry is stored as 0 instead
                    ' of failing the insert.
                    sql = sql & "'" & EscapeSqlText(.SAC_RUDIMENTARY) & "', '" & EscapeSqlText(.SAC_SPERMAUG) & "', '" & EscapeSqlText(.SAC_SPERMAUGNORMAL) & "', " & Val(.ModeratelyMotileFirstHR) & ", " & Val(.ModeratelyMotileSecondHR) & ") "

                    dbcom.CommandText = sql
                    dbcom.ExecuteNonQuery()

                ElseIf RequiredAction.Trim = "U" Then

                    ' Check the connecting No.
                    Dim sLabAnalysisConnectNo As String = ""
                    ' An update needs an existing serial number, which is the only key in the
                    ' WHERE clause. OU_CODE, SMN_DATE, PD_CODE, BMC_SLNO, BMC_CNT and SMC_MHCODE
                    ' are not in the SET list and keep their inserted values.
                    If Len(.SerialNo) <= 0 Then Throw New Exception("Unable to continue update action")
                    sLabAnalysisConnectNo = .SerialNo
                    sql = "UPDATE SEMENANALYSIS "
                    sql = sql & "SET PROV_DIAG='" & EscapeSqlText(.ProvisionalDiagnosis) & "', "
                    sql = sql & "SMN_COLLCTDT=TO_DATE ('" & .CollectedDateTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    sql = sql & "SMN_EXAMNDT=TO_DATE ('" & .ExaminedDateTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    sql = sql & "COLOUR='" & EscapeSqlText(.Colour) & "', "
                    sql = sql & "ODOUR='" & EscapeSqlText(.Odour) & "', "
                    sql = sql & "LIQUIFICATION='" & EscapeSqlText(.Liquification) & "', "
                    sql = sql & "VOLUME='" & EscapeSqlText(.Volume) & "', "
                    sql = sql & "VISCOSITY='" & EscapeSqlText(.Viscosity) & "', "
                    sql = sql & "REACTION='" & EscapeSqlText(.Reaction) & "', "

                    ' As on insert, motility values are unquoted numeric literals.
                    sql = sql & "ACT_MOTLE_FIRST=" & .ActivelyMotileFirstHR & ", "
                    sql = sql & "ACT_MOTLE_SECOND=" & .ActivelyMotileSecondHR & ", "

                    sql = sql & "SLUG_MOTLE_FIRST=" & .SluggishlyMotileFirstHR & ", "
                    sql = sql & "SLUG_MOTLE_SECOND=" & .SluggishlyMotileSecondHR & ", "

                    sql = sql & "NON_MOTLE_FIRST=" & .NonMotileFirstHR & ", "
                    sql = sql & "NON_MOTLE_SECOND=" & .NonMotileSecondHR & ", "

                    sql = sql & "NORMAL_FORMS='" & EscapeSqlText(.NormalFormsValue) & "', "
                    sql = sql & "NORMFROM_RANGE='" & EscapeSqlText(.NormalFormsRange) & "', "

                    sql = sql & "ABNORMAL_FORMS='" & EscapeSqlText(.AbnormalFormValue) & "', "
                    sql = sql & "ABNORMFROM_RANGE='" & EscapeSqlText(.AbnormalFormRange) & "', "

                    sql = sql & "GIANT_HEAD='" & EscapeSqlText(.GiantHead) & "', "
                    sql = sql & "DOUBLE_HEAD='" & EscapeSqlText(.DoubleHead) & "', "
                    sql = sql & "MICRO_HEAD='" & EscapeSqlText(.MicroHead) & "', "
                    sql = sql & "LONG_NECK='" & EscapeSqlText(.LongNeck) & "', "
                    sql = sql & "LONG_BIFID_TAIL='" & EscapeSqlText(.LongBifidTail) & "', "

                    sql = sql & "PUS_CELLS='" & EscapeSqlText(.PusCellsCount) & "', "
                    sql = sql & "PUC_CELLS_UNIT='" & EscapeSqlText(.PusCellsUnit) & "', "
                    sql = sql & "PUC_CELLS_NORMAL='" & EscapeSqlText(.PusCellsNormal) & "', "

                    sql = sql & "RBCS='" & EscapeSqlText(.RBCsCount) & "', "
                    sql = sql & "RBCS_UNIT='" & EscapeSqlText(.RBCsUnit) & "', "
                    sql = sql & "RBCS_NORMAL='" & EscapeSqlText(.RBCsNormal) & "', "

                    sql = sql & "PARASITES='" & EscapeSqlText(.ParasitesCount) & "', "
                    sql = sql & "PARASITES_UNIT='" & EscapeSqlText(.ParasitesUnit) & "', "
                    sql = sql & "PARASITES_NORMAL='" & EscapeSqlText(.ParasitesNormal) & "', "

                    sql = sql & "EPITH_CELLS='" & EscapeSqlText(.EpithCellsCount) & "', "
                    sql = sql & "EPITH_CELLS_UNIT='" & EscapeSqlText(.EpithCellsUnit) & "', "
                    sql = sql & "EPITH_CELLS_NORMAL='" & EscapeSqlText(.EpithCellsNormal) & "', "

                    sql = sql & "IMMATURE_CELLS='" & EscapeSqlText(.ImmatureCellsCount) & "', "

                    sql = sql & "APPROX_SPERM='" & EscapeSqlText(.ApproxSpermCount) & "', "
                    sql = sql & "APRX_SPERM_UNIT='" & EscapeSqlText(.ApproxSpermUnit) & "', "
                    sql = sql & "APRX_SPERM_NORMAL='" & EscapeSqlText(.ApproxSpermNormal) & "', "

                    sql = sql & "ABS_SPERM_COUNT='" & EscapeSqlText(.AbsoluteSpermCount) & "', "
                    sql = sql & "ABS_SPERM_UNIT='" & EscapeSqlText(.AbsoluteSpermUnit) & "', "
                    sql = sql & "ABS_SPERM_NORMAL='" & EscapeSqlText(.AbsoluteSpermNormal) & "', "

                    sql = sql & "FRUCT_ESTIMATION='" & EscapeSqlText(.FructEstimationCount) & "', "
                    sql = sql & "FRUCT_ESTIMATION_NORMAL='" & EscapeSqlText(.FructEstimationNormal) & "', "

                    sql = sql & "SMN_COMMENTS='" & EscapeSqlText(.Comments) & "', "
                    sql = sql & "CLINIC_DETLS='" & EscapeSqlText(.ClinicDetails) & "', "
                    sql = sql & "US_CODE='" & EscapeSqlText(.UserCode) & "', "


                    sql = sql & "SAC_OVAL='" & EscapeSqlText(.SAC_OVAL) & "', "
                    sql = sql & "SAC_OVALRANGE='" & EscapeSqlText(.SAC_OVALRANGE) & "', "
                    sql = sql & "SAC_ROUND='" & EscapeSqlText(.SAC_ROUND) & "', "
                    sql = sql & "SAC_ROUNDRANGE='" & EscapeSqlText(.SAC_ROUNDRANGE) & "', "
                    sql = sql & "SAC_DOUBLE='" & EscapeSqlText(.SAC_DOUBLE) & "', "
                    sql = sql & "SAC_TAPERING='" & EscapeSqlText(.SAC_TAPERING) & "', "
                    sql = sql & "SAC_RUDIMENTARY='" & EscapeSqlText(.SAC_RUDIMENTARY) & "', "
                    sql = sql & "SAC_SPERMAUG='" & EscapeSqlText(.SAC_SPERMAUG) & "', "
                    sql = sql & "SAC_SPERMAUGNORMAL='" & EscapeSqlText(.SAC_SPERMAUGNORMAL) & "', "
                    ' Val makes non-numeric text 0 here, the same way as on insert.
                    sql = sql & "MOD_MOTLE_FIRST=" & Val(.ModeratelyMotileFirstHR) & ", "
                    sql = sql & "MOD_MOTLE_SECOND=" & Val(.ModeratelyMotileSecondHR) & " "

                    ' A serial number that matches no row updates nothing without raising an
                    ' error, and the method still goes on to the test result step.
                    sql = sql & " where SMN_SLNO='" & EscapeSqlText(sLabAnalysisConnectNo) & "'"
                    dbcom.CommandText = sql
                    dbcom.ExecuteNonQuery()

                End If

                ' Update Test Result based on Provisional Result option

                dt = New DataTable

                ' Reads the test result's checked flag for this bill and test, together with the
                ' test description from Prodescription. NVL turns a null flag into 'N', and
                ' initcap capitalises each word of the description for ReturnRemark.
                sql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                sql = sql & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                sql = sql & "  FROM testresult, "
                sql = sql & "    Prodescription "
                sql = sql & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"

                ' This lookup matches on trimmed bill, sub-code, count, outlet and hospital. The
                ' UPDATE below matches on bill, count, PD_CODE and sub-code without trimming, so
                ' both must keep identifying the same TESTRESULT row.
                sql = sql & "    AND   testresult.bmc_slno = '" & EscapeSqlText(.BillNo.Trim) & "'"
                sql = sql & "       AND testresult.TSC_PDCODESUB = '" & EscapeSqlText(.PdSubCode.Trim) & "'"
                sql = sql & "      AND testresult.bmc_cnt = '" & EscapeSqlText(.BmcCnt.Trim) & "'"
                sql = sql & "     AND testresult.LABOUTLET = '" & EscapeSqlText(.OuCode.Trim) & "'"
                sql = sql & "     AND testresult.TSC_MHCODE = '" & EscapeSqlText(.MultiHospitalCode.Trim) & "'"


                dbcom.CommandText = sql
                ' The reader runs on the same command and transaction. The Using closes it before
                ' dbcom is reused for the UPDATE.
                exdr = dbcom.ExecuteReader
                Using exdr
                    dt.Load(exdr)
                End Using

                ' Only the first row is examined. If no row matches, Rows(0) throws, and the Catch
                ' rolls back the semen row as well and returns "F". A flag of "Y" means the result
                ' is already checked, so the whole save is abandoned.
                If dt.Rows(0).Item("tsc_checked") = "Y" Then
                    _SemenAnalysisParameters.ReturnStatus = "C"
                    _SemenAnalysisParameters.ReturnRemark = dt.Rows(0).Item("Pdc_Desc")
                    trn.Rollback()
                    ' Finally disposes the connection again after this Return. Calling Dispose a
                    ' second time on a connection does nothing.
                    dbcon.Dispose()
                    Return _SemenAnalysisParameters

                End If

                ' This UPDATE runs only when the flag is not "Y", which includes 'N', 'P' and any
                ' other value.
                sql = "UPDATE TESTRESULT "

                ' TSC_PREPUSCODE always records the saving user. LT_CODE takes EntryDone, the code
                ' that GetLabTechFromCode turns into a technician description.
                sql = sql & "SET TSC_PREPUSCODE = '" & EscapeSqlText(.UserCode) & "', "
                sql = sql & "LT_CODE = '" & EscapeSqlText(.EntryDone) & "', "

                ' "Y" marks the result entered and provisional ('P'), records the provisional user
                ' and time, and clears any checker. "N" marks it entered and unchecked, and clears
                ' both the provisional and checker fields. Any other value adds none of these
                ' clauses.
                If .ProvisionalResult = "Y" Then
                    sql = sql & "TSC_ENTERED = 'Y', "
                    sql = sql & "TSC_CHECKED = 'P', "
                    sql = sql & "TSD_ENTDATE = sysdate, "
                    sql = sql & "TSC_PROVRESULT_USCODE = '" & EscapeSqlText(.UserCode) & "', "
                    sql = sql & "TSD_PROVRESULT_DATE = sysdate, "
                    ' Oracle stores an empty string literal as NULL, so this clears the checker
                    ' code just as the next line clears the check date.
                    sql = sql & "TSC_CHEKUSCODE = '', "
                    sql = sql & "TSD_CHECKDATE = NULL, "

                ElseIf .ProvisionalResult = "N" Then

                    sql = sql & "TSC_ENTERED = 'Y', "
                    sql = sql & "TSC_CHECKED = 'N', "
                    sql = sql & "TSD_ENTDATE = sysdate, "

                    sql = sql & "TSC_PROVRESULT_USCODE = '', "
                    sql = sql & "TSD_PROVRESULT_DATE = NULL, "
                    sql = sql & "TSC_CHEKUSCODE = '', "
                    sql = sql & "TSD_CHECKDATE = NULL, "

                End If

                ' HideResult must be "Y" or "N". Its clause is the only SET item without a
                ' trailing comma, so it is what closes the list before WHERE.
                If .HideResult = "Y" Then
                    sql = sql & "TSC_RESULTHIDE = 'Y' "
                ElseIf .HideResult = "N" Then
                    sql = sql & "TSC_RESULTHIDE = 'N' "
                End If

                ' The sub-code is stored in SEMENANALYSIS.PD_CODE, while here PD_CODE and
                ' TSC_PDCODESUB are matched separately against PdCode and PdSubCode.
                sql = sql & "WHERE BMC_SLNO = '" & EscapeSqlText(.BillNo) & "' "
                sql = sql & "AND BMC_CNT = '" & EscapeSqlText(.BmcCnt) & "' "
                sql = sql & "AND PD_CODE = '" & EscapeSqlText(.PdCode) & "' "
                sql = sql & "AND TSC_PDCODESUB = '" & EscapeSqlText(.PdSubCode) & "' "

                dbcom.CommandText = sql
                dbcom.ExecuteNonQuery()

            End With
            ' The commit makes the semen row and the test result update visible together.
            trn.Commit()
            dbcon.Close()
            _SemenAnalysisParameters.ReturnStatus = "T"

            Return _SemenAnalysisParameters


        Catch ex As Exception

            ' The log line reads HttpContext.Current.Request, so this path expects to run inside a
            ' web request.
            db.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The rollback undoes whichever of the semen write and the TESTRESULT update had
            ' already run.
            trn.Rollback()
            _SemenAnalysisParameters.ReturnStatus = "F"
            Return _SemenAnalysisParameters

        Finally
            ' These run after every Return above, including the early "C" return, so the command
            ' and connection are always released.
            dbcom.Dispose()
            dbcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' BillBookNo is matched to BMC_SLNO, BillNo to BMC_CNT and Test to PD_CODE, which are the
    ''' columns that SaveSemenAnalysisResult fills from BillNo, BmcCnt and PdSubCode. The method
    ''' returns a table with zero or more rows, or Nothing after any error, including a missing
    ''' argument.
    ''' </summary>
    Public Function GetExistingSemenAnalysisResult(BillBookNo As String, BillNo As String, Test As String) As DataTable
        Dim db As New AppSettings
        Dim dbcon As New OleDbConnection
        Dim dbcom As New OleDbCommand

        Dim dt As New DataTable
        Dim dr As OleDbDataReader

        Dim sql As String = ""
        Dim returnValue As String = ""

        Try
            ' Or evaluates all three tests, and Len returns 0 for Nothing, so a null argument
            ' takes this path instead of failing on Trim later.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then Throw New Exception("Unable to filter saved information")

            dbcon.ConnectionString = db.GetConnectionString
            dbcon.Open()

            ' Assigns the class-level sClinicalUser from AppSettings as a side effect of the read.
            sClinicalUser = db.GetClinicalUser

            dbcom.Connection = dbcon

            ' SMN_SLNO is returned with the results. A caller can pass it back as SerialNo when
            ' saving with RequiredAction "U".
            sql = "SELECT SMN_SLNO, "
            sql = sql & "PROV_DIAG, "
            sql = sql & "SMN_COLLCTDT, "
            sql = sql & "SMN_EXAMNDT, "
            sql = sql & "COLOUR, "
            sql = sql & "ODOUR, "
            sql = sql & "LIQUIFICATION, "
            sql = sql & "VOLUME, "
            sql = sql & "VISCOSITY, "
            sql = sql & "REACTION, "
            sql = sql & "ACT_MOTLE_FIRST, "
            sql = sql & "ACT_MOTLE_SECOND,MOD_MOTLE_FIRST,MOD_MOTLE_SECOND, "
            sql = sql & "SLUG_MOTLE_FIRST, "
            sql = sql & "SLUG_MOTLE_SECOND, "
            sql = sql & "NON_MOTLE_FIRST, "
            sql = sql & "NON_MOTLE_SECOND, "
            sql = sql & "NORMAL_FORMS, "
            sql = sql & "NORMFROM_RANGE, "
            sql = sql & "ABNORMAL_FORMS, "
            sql = sql & "ABNORMFROM_RANGE, "
            sql = sql & "GIANT_HEAD, "
            sql = sql & "DOUBLE_HEAD, "
            sql = sql & "MICRO_HEAD, "
            sql = sql & "LONG_NECK, "
            sql = sql & "LONG_BIFID_TAIL, "
            sql = sql & "PUS_CELLS, "
            sql = sql & "PUC_CELLS_UNIT, "
            sql = sql & "PUC_CELLS_NORMAL, "
            sql = sql & "RBCS, "
            sql = sql & "RBCS_UNIT, "
            sql = sql & "RBCS_NORMAL, "
            sql = sql & "PARASITES, "
            sql = sql & "PARASITES_UNIT, "
            sql = sql & "PARASITES_NORMAL, "
            sql = sql & "EPITH_CELLS, "
            sql = sql & "EPITH_CELLS_UNIT, "
            sql = sql & "EPITH_CELLS_NORMAL, "
            sql = sql & "IMMATURE_CELLS, "
            sql = sql & "APPROX_SPERM, "
            sql = sql & "APRX_SPERM_UNIT, "
            sql = sql & "APRX_SPERM_NORMAL, "
            sql = sql & "ABS_SPERM_COUNT, "
            sql = sql & "ABS_SPERM_UNIT, "
            sql = sql & "ABS_SPERM_NORMAL, "
            sql = sql & "FRUCT_ESTIMATION, "
            sql = sql & "FRUCT_ESTIMATION_NORMAL, "
            sql = sql & "SMN_COMMENTS, "
            sql = sql & "CLINIC_DETLS,SAC_OVAL, SAC_OVALRANGE, SAC_ROUND, SAC_ROUNDRANGE, SAC_DOUBLE, SAC_TAPERING,"
            sql = sql & "SAC_RUDIMENTARY, SAC_SPERMAUG, SAC_SPERMAUGNORMAL "
            sql = sql & "FROM semenanalysis "
            ' Arguments are trimmed before matching. A stored value with surrounding spaces would
            ' not be found.
            sql = sql & "WHERE BMC_SLNO = '" & EscapeSqlText(BillBookNo.Trim) & "' AND BMC_CNT = '" & EscapeSqlText(BillNo.Trim) & "' AND PD_CODE = '" & EscapeSqlText(Test.Trim) & "' "

            dbcom.CommandText = sql

            dr = dbcom.ExecuteReader
            Using dr
                ' Load reads every row into the table before the reader is closed. The connection
                ' is then closed, and the table stays usable without it.
                dt.Load(dr)
            End Using

            dbcon.Close()
            Return dt

        Catch ex As Exception
            db.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcom.Dispose()
            dbcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the LTC_DESC of an active technician, one whose LTC_STATUS is 'Y', with the given
    ''' LT_CODE. It returns Nothing when no row matches, because ExecuteScalar then gives Nothing.
    ''' It also returns Nothing after any error, including a null description that cannot be
    ''' converted to String.
    ''' </summary>
    Public Function GetLabTechFromCode(TechCode As String) As String
        Dim db As New AppSettings
        Dim dbcon As New OleDbConnection
        Dim dbcom As New OleDbCommand

        Dim dt As New DataTable

        Dim sql As String = ""
        Dim returnValue As String = ""

        Try

            dbcon.ConnectionString = db.GetConnectionString
            dbcon.Open()

            sClinicalUser = db.GetClinicalUser

            dbcom.Connection = dbcon

            sql = "     SELECT LTC_DESC "
            sql = sql & "     FROM LABTECHNICIAN "
            ' The code is not trimmed, so a padded value matches only a stored value with the same
            ' padding. A Nothing code becomes an empty literal.
            sql = sql & "  WHERE LABTECHNICIAN.LTC_STATUS = 'Y' and LT_CODE='" & EscapeSqlText(TechCode) & "'"

            dbcom.CommandText = sql
            returnValue = dbcom.ExecuteScalar

            dbcon.Close()

            Return returnValue

        Catch ex As Exception
            db.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcom.Dispose()
            dbcon.Dispose()
        End Try

    End Function

    ' Doubles single quotes so a value can be placed inside an Oracle string literal.
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        ' Nothing is passed through unchanged, and VB concatenation treats it as an empty string.
        ' Otherwise each single quote is doubled, so "it's" becomes "it''s".
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

#End Region

End Class
