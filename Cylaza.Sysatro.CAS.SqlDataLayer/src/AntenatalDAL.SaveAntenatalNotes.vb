' Saves one antenatal notes record for an outpatient consultation inside a single OleDb
' transaction. SaveAntenatalNotes first finds or creates the consultation through OpConsultDAL. It
' then counts the ANTENATALNOTES rows for that consultation key and issues either an UPDATE or an
' INSERT, each built as literal SQL text. Text values have their single quotes doubled before
' being placed between quotes, dates go through to_date with a fixed dd/MM/yyyy mask, and Boolean
' flags become 'Y' or 'N'. The consultation save and the notes write commit or roll back together,
' and any exception is logged and reported to the caller as a False result.
Imports System.Web
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports _IO = System.IO

Partial Public Class AntenatalDAL

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example
    ''' O'Brien becomes O''Brien. Convert.ToString turns Nothing into an empty string, so a missing
    ''' value yields '' in the statement rather than an exception.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns True only after the consultation lookup or save, the row count, the UPDATE or
    ''' INSERT, and the commit have all succeeded. Any exception on that path ends in the Catch
    ''' block, which rolls back and returns False. The caller's OpconsultDTO is replaced locally by
    ''' the saved or looked-up consultation, so the key, patient number, visit number, doctor code
    ''' and visit date written to the notes come from that record, not necessarily from the
    ''' argument.
    ''' </summary>
    Public Function SaveAntenatalNotes(ByVal OpconsultDTO As OpConsultDto, ByVal _AntenatalNotes As AntenatalDTO) As Boolean
        Dim sqlCon As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Dim oAppSett As New AppSettings()
        Dim OpConsultDall As OpConsultDAL
        Dim OpConsult As New OpConsultDto()
        OpConsultDall = New OpConsultDAL()
        Dim ANC_OpnKey As Integer = 0
        Dim nCount As Integer
        Dim sSql As String = ""
        nCount = 0

        Try
            ' sClinicalUser is assigned here rather than declared in this method, so its value is
            ' shared with the rest of the class. It is placed in front of ANTENATALNOTES in all
            ' three statements.
            sClinicalUser = oAppSett.GetClinicalUser
            ' The lookup runs before the connection below is opened, so it is not part of this
            ' method's transaction. Its result decides whether a new consultation must be saved.
            OpConsult = OpConsultDall.GetOpConsultation(OpconsultDTO.VisitSlNo, OpconsultDTO.PatientNo, OpconsultDTO.DoctorCode, "N")
            sqlCon.ConnectionString() = oAppSett.GetConnectionString()
            sqlCon.Open()

            cmd.Connection = sqlCon
            ' The transaction starts before any write, so a consultation saved below and the notes
            ' statement are committed or rolled back as one unit.
            trans = sqlCon.BeginTransaction
            cmd.Transaction = trans
            ' A zero OpnKey from the lookup means no consultation was found, so one is saved on
            ' this same connection and transaction. Otherwise the found record replaces the
            ' argument.
            If OpConsult.OpnKey = 0 Then
                OpconsultDTO = OpConsultDall.Save(OpconsultDTO, sqlCon, trans, "")
            Else
                OpconsultDTO = OpConsult
            End If
            ' A key still at zero means neither the lookup nor the save produced a consultation.
            ' Throwing here sends control to the Catch block, which rolls back and returns False,
            ' so no notes row is written without a key.
            If OpconsultDTO.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The integer key is concatenated unquoted. The count decides between UPDATE and
            ' INSERT, so at most one notes row is created per consultation key by this method.
            sSql = "SELECT COUNT(*) FROM " & sClinicalUser & " ANTENATALNOTES WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
            cmd.CommandText = sSql
            ' ExecuteScalar returns an Object, which is implicitly converted to Integer here. Any
            ' count above zero takes the UPDATE path, and that UPDATE affects every row carrying
            ' this key.
            nCount = cmd.ExecuteScalar()
            With _AntenatalNotes
                If nCount > 0 Then

                    ' Builds one SET list in which every assignment ends with a comma except
                    ' ANN_STARTOPNKEY, which comes last, just before WHERE. A new column must be
                    ' inserted before that final assignment with its own trailing comma, or the
                    ' statement breaks.
                    sSql = "UPDATE " & sClinicalUser & " ANTENATALNOTES SET GRAVIDA='" & EscapeSqlText(.Gravida) & "'"
                    sSql = sSql & " , PARA='" & EscapeSqlText(.Para) & "'"
                    sSql = sSql & " , TOT_STILLBIRTH=" & .TotalStillbirths & ""
                    sSql = sSql & " , TOT_LIVE_BIRTH=" & .TotallivBirth & ""
                    sSql = sSql & " , TOT_ECTOPIC=" & .TotalEctopic & ""
                    sSql = sSql & " , TOT_ABORTION=" & .TotalAbortions & ""
                    ' ANTE_EDDATE takes the database server's SYSDATE on each update, just as it
                    ' does on insert, rather than any client-side time.
                    sSql = sSql & " , ANTE_EDDATE=SYSDATE "
                    ' Both session values come from HttpContext.Current, so this method needs a
                    ' live web request with a session. A missing session entry becomes an empty
                    ' literal through EscapeSqlText.
                    sSql = sSql & " , US_CODE='" & EscapeSqlText(HttpContext.Current.Session("USERCODE")) & "'"
                    sSql = sSql & " , ANC_MHCODE='" & EscapeSqlText(HttpContext.Current.Session("HOCODE")) & "',"
                    ' A MaritalYear of zero is treated as not given and stored as NULL. For
                    ' example, 3 produces ANN_MARITAL=3.
                    If .MaritalYear <> 0 Then
                        sSql = sSql & " ANN_MARITAL=" & .MaritalYear & ","
                    Else
                        sSql = sSql & " ANN_MARITAL=NULL,"
                    End If

                    ' In Visual Basic, a Nothing string compares equal to "", so both a null and
                    ' an empty Menarcheyear take the Else branch and write ''. The other branch
                    ' doubles quotes inline, with the same effect as EscapeSqlText.
                    If .Menarcheyear <> "" Then
                        sSql = sSql & " ANN_MENARCH='" + .Menarcheyear.Replace("'", "''") + "',"
                    Else
                        sSql = sSql & " ANN_MENARCH='',"
                    End If

                    sSql = sSql & " LMP_CYCLE='" & EscapeSqlText(.PrevCycles) & "',"
                    ' LMP and EDD are always written, with no empty check. Formatting with the
                    ' invariant culture and the same dd/MM/yyyy mask in to_date keeps the text
                    ' independent of the server thread's culture. Any time-of-day part is dropped.
                    sSql = sSql & " LMP=to_date('" & .LMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sSql = sSql & " EDD=to_date('" & .EDD.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    ' IIf evaluates both arms, which is harmless here because they are constants.
                    ' Each Boolean flag is stored as the single character Y or N.
                    sSql = sSql & " LMP_CONFIDENT='" & IIf(.LMPconfident, "Y", "N") & "',"
                    ' Comparing a date with Nothing tests it against the type's default value, so
                    ' an unassigned ultrasound date is stored as NULL instead of that default
                    ' date. The same test guards every optional date below.
                    If .UltraSound <> Nothing Then
                        sSql = sSql & " US=to_date('" & .UltraSound.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " US=NULL,"
                    End If

                    If .RevisedEDD <> Nothing Then
                        sSql = sSql & " EDD_REVISED=to_date('" & .RevisedEDD.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " EDD_REVISED=NULL,"
                    End If

                    ' These counts and weights are concatenated unquoted, so each is written as
                    ' its .NET string form and must form a valid numeric literal for the statement
                    ' to parse.
                    sSql = sSql & " TOT_NEONATAL_DEATH=" & .TotalNeonatalDeath & ", TOT_PREGNANCY=" & .TotalPregnancy & ",HEAVY_BIRTH_WEIGHT=" & .HeavyBirthWt & ","
                    sSql = sSql & " LOW_BIRTH_WEIGHT=" & .LowBirthWt & ",ANC_AANEMIA='" & EscapeSqlText(.Aanemia) & "',ANC_UTI='" & EscapeSqlText(.UTI) & "',ANC_TORCHINFEC='" & EscapeSqlText(.TorchInfections) & "',"
                    sSql = sSql & " ANC_OTHERS='" & EscapeSqlText(.HistoryOthers) & "',"
                    ' 1.5 Changes
                    sSql = sSql & " MICTURITION='" & EscapeSqlText(.Micturition) & "',BOWELS='" & EscapeSqlText(.Bowels) & "',DYMENO='" & EscapeSqlText(.Dymenorr) & "',FLOW='" & EscapeSqlText(.Flow) & "',"
                    ' PMB Changes
                    sSql = sSql & " IMB='" & EscapeSqlText(.IMB) & "',PCB='" & EscapeSqlText(.PCB) & "',PMB='" & EscapeSqlText(.PMB) & "',"
                    'AND_PHYEXAMDATE

                    If .PhyExamdate <> Nothing Then
                        sSql = sSql & " AND_PHYEXAMDATE=to_date('" & .PhyExamdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " AND_PHYEXAMDATE=NULL,"
                    End If
                    ' Each physical-examination finding is stored as a pair: a Y/N flag column and
                    ' a free-text remark column. The INSERT writes the same pairs in the same
                    ' order.
                    sSql = sSql & " PE_HEAD='" & IIf(.IsHeadNeck, "Y", "N") & "',PE_HEAD_REM='" & EscapeSqlText(.headNeckThyroid) & "',"
                    sSql = sSql & " PE_ENT='" & IIf(.IsENT, "Y", "N") & "',PE_ENT_REM='" & EscapeSqlText(.ENT) & "',"
                    sSql = sSql & " PE_TEETH='" & IIf(.IsTeeth, "Y", "N") & "',PE_TEETH_REM='" & EscapeSqlText(.Teeth) & "',"
                    sSql = sSql & " PE_BREAST='" & IIf(.IsBreast, "Y", "N") & "',PE_BREAST_REM='" & EscapeSqlText(.BreastOrNipple) & "',"
                    sSql = sSql & " PE_RESP='" & IIf(.IsRespiratory, "Y", "N") & "',PE_RESP_REM='" & EscapeSqlText(.Respiratory) & "',"
                    sSql = sSql & " PE_ABDOMEN='" & IIf(.IsAbdomen, "Y", "N") & "',PE_ABDOMEN_REM='" & EscapeSqlText(.Abdomen) & "',"
                    sSql = sSql & " PE_CYTOLOGY='" & IIf(.IsCytology, "Y", "N") & "',PE_CYTOLOGY_REM='" & EscapeSqlText(.Cytology) & "',"
                    sSql = sSql & " PE_NEURO='" & IIf(.IsNueorological, "Y", "N") & "',PE_NEURO_REM='" & EscapeSqlText(.Nueorological) & "',"
                    sSql = sSql & " PE_HEART='" & IIf(.IsHeartVascular, "Y", "N") & "',PE_HEART_REM='" & EscapeSqlText(.HeartVascular) & "',"
                    sSql = sSql & " PE_PELVIS='" & IIf(.IsVulva, "Y", "N") & "',PE_PELVIS_REM='" & EscapeSqlText(.Vulva) & "',"
                    sSql = sSql & " PE_VAGINA='" & IIf(.Isvagina, "Y", "N") & "',PE_VAGINA_REM='" & EscapeSqlText(.vagina) & "',"
                    sSql = sSql & " PE_FORNICES='" & IIf(.IsFornices, "Y", "N") & "',PE_FORNICES_REM='" & EscapeSqlText(.Fornices) & "',"
                    sSql = sSql & " PE_UTERUS='" & IIf(.IsUterus, "Y", "N") & "',PE_UTERUS_REM='" & EscapeSqlText(.Uterus) & "',"
                    sSql = sSql & " PE_CERVIX='" & IIf(.IsCervix, "Y", "N") & "',PE_CERVIX_REM='" & EscapeSqlText(.Cervix) & "',"
                    sSql = sSql & " PE_ADNEXA='" & IIf(.IsAdnexa, "Y", "N") & "',PE_ADNEXA_REM='" & EscapeSqlText(.Adnexa) & "',"
                    ' The ultrasound date is guarded separately from the UltraSound date above, so
                    ' either may be NULL while the other is set.
                    If .UltraSounddate <> Nothing Then
                        sSql = sSql & " US_DATE=to_date('" & .UltraSounddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " US_DATE=NULL,"
                    End If
                    ' When the gestational age is zero, both US_GESTAGE and US_AGEDURATION are set
                    ' to NULL, so a duration text is kept only alongside a non-zero age. For
                    ' example, an age of 12 writes US_GESTAGE=12 plus the escaped duration text.
                    If .USgestAge <> 0 Then
                        sSql = sSql & " US_GESTAGE=" & .USgestAge & ",US_AGEDURATION='" & EscapeSqlText(.USAgedurationDays) & "',"
                    Else
                        sSql = sSql & " US_GESTAGE=NULL,US_AGEDURATION=NULL,"
                    End If

                    ' The day component has its own zero test, independent of the age test above.
                    ' An age of 12 with zero days therefore stores 12 and NULL.
                    If .USGestAgedays <> 0 Then
                        sSql = sSql & " US_GESTAGEDAYS=" & .USGestAgedays & ","
                    Else
                        sSql = sSql & " US_GESTAGEDAYS=NULL,"
                    End If

                    ' The ultrasound measurements are all stored as quoted text, not numbers, so
                    ' whatever the user entered is kept as typed after quote doubling.
                    sSql = sSql & " US_AMNOFLUID='" & EscapeSqlText(.USAmnofluid) & "',US_PRESENTATION='" & EscapeSqlText(.USPresentations) & "',ANC_MATURITY='" & EscapeSqlText(.USmaturity) & "',"
                    sSql = sSql & " US_PLASANTA='" & EscapeSqlText(.USPlacenta) & "',US_BPD='" & EscapeSqlText(.USBPD) & "',US_FL='" & EscapeSqlText(.USFL) & "',US_AC='" & EscapeSqlText(.USAC) & "',"
                    sSql = sSql & " US_EFW='" & EscapeSqlText(.USEFW) & "',US_CRL='" & EscapeSqlText(.USCRL) & "',US_PL='" & EscapeSqlText(.USPL) & "',US_GS='" & EscapeSqlText(.USGS) & "',"
                    sSql = sSql & " US_YS='" & EscapeSqlText(.USYS) & "',US_NT='" & EscapeSqlText(.USNT) & "',US_HC='" & EscapeSqlText(.USHC) & "',US_AFI='" & EscapeSqlText(.USAFI) & "',"
                    sSql = sSql & " US_FH='" & EscapeSqlText(.USFH) & "',ANC_DOPPLER='" & EscapeSqlText(.USDOPPLER) & "',ANC_RATIO='" & EscapeSqlText(.USRATIO) & "',ANC_ECTOPIC='" & EscapeSqlText(.USECTOPIC) & "',"
                    sSql = sSql & " US_COMMENTS='" & EscapeSqlText(.USComments) & "',US_GENDER='" & EscapeSqlText(.USGenderDesc) & "',"
                    sSql = sSql & " DA_ASSESS='" & EscapeSqlText(.DeliveryAssesss) & "' ,"

                    ' A pelvic assessment date left at its default value becomes NULL, matching
                    ' the other optional dates.
                    If .PelvicAssessdate <> Nothing Then
                        sSql = sSql & " AND_PELVICASESDATE=to_date('" & .PelvicAssessdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " AND_PELVICASESDATE=NULL,"
                    End If
                    sSql = sSql & " DA_ANTENOTES='" & EscapeSqlText(.AntenatalNotes) & "',DA_GENETIC='" & EscapeSqlText(.GeneticCounselling) & "',"
                    ' The discussion topics follow the same flag-plus-remark pattern as the
                    ' examination findings: a Y/N column and a matching remark column for each
                    ' topic.
                    sSql = sSql & " DT_SMOKE='" & IIf(.IsSmoking, "Y", "N") & "',DT_SMOKEREM='" & EscapeSqlText(.Smoking) & "',"
                    sSql = sSql & " DT_ALCOHOL='" & IIf(.IsAlcohol, "Y", "N") & "',DT_ALCOHOLREM='" & EscapeSqlText(.Alcohol) & "',"
                    sSql = sSql & " DT_DRUG='" & IIf(.IsDrugUse, "Y", "N") & "',DT_DRUGREM='" & EscapeSqlText(.DrugUse) & "',"
                    sSql = sSql & " DT_WORKPLAN='" & IIf(.IsWorkPlan, "Y", "N") & "',DT_WORKPLANREM='" & EscapeSqlText(.WorkPlan) & "',"
                    sSql = sSql & " DT_EXERCISE='" & IIf(.IsExcercise, "Y", "N") & "',DT_EXERCISEREM='" & EscapeSqlText(.Excercise) & "',"
                    sSql = sSql & " DT_COITUS='" & IIf(.IsCoitus, "Y", "N") & "',DT_COITUSREM='" & EscapeSqlText(.Coitus) & "',"
                    sSql = sSql & " DT_REST='" & IIf(.IsRest, "Y", "N") & "',DT_RESTREM='" & EscapeSqlText(.Rest) & "',"
                    sSql = sSql & " DT_TRAVEL='" & IIf(.IsTravel, "Y", "N") & "',DT_TRAVELREM='" & EscapeSqlText(.Travel) & "',"
                    sSql = sSql & " DT_PREMATURE='" & IIf(.IsPremature, "Y", "N") & "',DT_PREMATUREREM='" & EscapeSqlText(.Premature) & "',"
                    sSql = sSql & " DT_PREGNANCY='" & IIf(.IsPregComplication, "Y", "N") & "',DT_PREGNANCYREM='" & EscapeSqlText(.PregComplication) & "',"
                    sSql = sSql & " DT_PRENATAL='" & IIf(.IsPrenatalcourse, "Y", "N") & "',DT_PRENATALREM='" & EscapeSqlText(.Prenatalcourse) & "',"
                    sSql = sSql & " DT_DENTAL='" & IIf(.IsDentalCare, "Y", "N") & "',DT_DENTALREM='" & EscapeSqlText(.DentalCare) & "',"
                    ' 1.5 Changes
                    sSql = sSql & " ANC_RSKJVD='" & IIf(.IsRiskIVD, "Y", "N") & "',ANC_RSKJVDREM='" & EscapeSqlText(.RiskIVD) & "',"
                    sSql = sSql & " DT_BREASTFEED='" & IIf(.IsBreastfeeding, "Y", "N") & "',DT_BREASTFEEDREM='" & EscapeSqlText(.Breastfeeding) & "',"
                    sSql = sSql & " DT_NUTRITION='" & IIf(.IsNutrition, "Y", "N") & "',DT_NUTRITIONREM='" & EscapeSqlText(.Nutrition) & "',"
                    sSql = sSql & " DT_DIET='" & IIf(.IsDiet, "Y", "N") & "',DT_DIETREM='" & EscapeSqlText(.Diet) & "',"
                    sSql = sSql & " DT_BREASTCARE='" & IIf(.IsBreastCare, "Y", "N") & "',DT_BREASTCAREREM='" & EscapeSqlText(.BreastCare) & "',"
                    sSql = sSql & " DT_FMCOUNTS='" & IIf(.IsFMCounts, "Y", "N") & "',DT_FMCOUNTSREM='" & EscapeSqlText(.FMCounts) & "',"
                    sSql = sSql & " DT_PAINRELIEF='" & IIf(.IsPainrelief, "Y", "N") & "',DT_PAINRELIEFREM='" & EscapeSqlText(.Painrelief) & "',"
                    sSql = sSql & " DT_DELIVERYTYPE='" & IIf(.IsDeliveryType, "Y", "N") & "',DT_DELIVERYTYPEREM='" & EscapeSqlText(.DeliveryType) & "',"
                    sSql = sSql & " DT_LABOURSUPP='" & IIf(.IslabourSupport, "Y", "N") & "',DT_LABOURSUPPREM='" & EscapeSqlText(.labourSupport) & "',"
                    sSql = sSql & " DT_EARLYDISCHARGE='" & IIf(.IsEarlyDischarge, "Y", "N") & "',DT_EARLYDISCHARGEREM='" & EscapeSqlText(.EarlyDischarge) & "',"
                    sSql = sSql & " DT_CIRCUM='" & IIf(.IsCircumcision, "Y", "N") & "',DT_CIRCUMREM='" & EscapeSqlText(.Circumcision) & "',"
                    sSql = sSql & " DT_ROOM='" & IIf(.IsRoomIn, "Y", "N") & "',DT_ROOMREM='" & EscapeSqlText(.RoomIn) & "',"
                    sSql = sSql & " ANC_DTOTHER='" & IIf(.IsDisccusionOthers, "Y", "N") & "',ANC_DTOTHERSREM='" & EscapeSqlText(.DisccusionOthers) & "',ANC_MEDICALHIST='" & EscapeSqlText(.MedicalHistory) & "',"
                    ' The history fields are free text and are written unconditionally, so empty
                    ' properties overwrite any existing values with empty literals on update.
                    sSql = sSql & " ANC_MENSTRUALHIST='" & EscapeSqlText(.ANC_MENSTRUALHIST) & "', ANC_MARITALHIST='" & EscapeSqlText(.ANC_MARITALHIST) & "', ANC_INFERTTREATMENT='" & EscapeSqlText(.ANC_INFERTTREATMENT) & "', "
                    sSql = sSql & " ANC_PASTSURGICAL='" & EscapeSqlText(.ANC_PASTSURGICAL) & "', ANC_FAMILYHIST='" & EscapeSqlText(.ANC_FAMILYHIST) & "', ANC_CONGENITAL='" & EscapeSqlText(.ANC_CONGENITAL) & "', "
                    sSql = sSql & " ANC_ALLERGIES='" & EscapeSqlText(.ANC_ALLERGIES) & "', BG_CODE='" & EscapeSqlText(.BG_CODE) & "', ANC_OBSTETRICS='" & EscapeSqlText(.ANC_OBSTETRICS) & "', "
                    ' A zero StartOpnKey makes the row point at its own consultation key, while a
                    ' non-zero one is preserved. For example, with OpnKey 57, StartOpnKey 0 stores
                    ' 57 and StartOpnKey 12 stores 12. This assignment carries no trailing comma
                    ' because WHERE follows directly.
                    If .StartOpnKey = 0 Then
                        sSql = sSql & " ANN_STARTOPNKEY=" & OpconsultDTO.OpnKey & ""
                    Else
                        sSql = sSql & " ANN_STARTOPNKEY=" & .StartOpnKey & ""
                    End If
                    ' The row is matched only by consultation key. PT_NO, IP_NO, DO_CODE and
                    ' ANT_DATE are never changed by the update.
                    sSql = sSql & " WHERE OPN_KEY=" & OpconsultDTO.OpnKey & ""
                    cmd.CommandText = sSql
                    ' The number of affected rows is not checked. The count above already showed
                    ' that at least one row existed for this key.
                    cmd.ExecuteNonQuery()
                Else
                    ' The column list must line up one-for-one with the values built below. Adding
                    ' a column means adding it here, at the same position among the values, and to
                    ' the UPDATE branch as well.
                    sSql = "INSERT INTO " & sClinicalUser & " ANTENATALNOTES (OPN_KEY,PT_NO,IP_NO,DO_CODE,ANT_DATE,GRAVIDA,PARA,"
                    sSql = sSql & " TOT_STILLBIRTH,TOT_LIVE_BIRTH,TOT_ECTOPIC,TOT_ABORTION,ANTE_EDDATE,US_CODE,ANC_MHCODE,"
                    sSql = sSql & "ANN_MARITAL,ANN_MENARCH,LMP_CYCLE,LMP,EDD, LMP_CONFIDENT,US,EDD_REVISED,TOT_NEONATAL_DEATH,TOT_PREGNANCY,"
                    sSql = sSql & " HEAVY_BIRTH_WEIGHT,LOW_BIRTH_WEIGHT,ANC_AANEMIA,ANC_UTI,ANC_TORCHINFEC,"
                    sSql = sSql & " ANC_OTHERS,MICTURITION,BOWELS,DYMENO,FLOW,IMB,PCB,PMB,"
                    sSql = sSql & " AND_PHYEXAMDATE,PE_HEAD,PE_HEAD_REM,PE_ENT,PE_ENT_REM,PE_TEETH,PE_TEETH_REM,PE_BREAST,PE_BREAST_REM,"
                    sSql = sSql & " PE_RESP,PE_RESP_REM,PE_ABDOMEN,PE_ABDOMEN_REM,PE_CYTOLOGY,PE_CYTOLOGY_REM,PE_NEURO,PE_NEURO_REM,"
                    sSql = sSql & " PE_HEART,PE_HEART_REM,PE_PELVIS,PE_PELVIS_REM,PE_VAGINA,PE_VAGINA_REM,PE_FORNICES,PE_FORNICES_REM,"
                    sSql = sSql & " PE_UTERUS,PE_UTERUS_REM,PE_CERVIX,PE_CERVIX_REM,PE_ADNEXA,PE_ADNEXA_REM,"
                    sSql = sSql & " US_DATE,US_GESTAGE,US_AGEDURATION,US_GESTAGEDAYS,US_AMNOFLUID,US_PRESENTATION,ANC_MATURITY,"
                    sSql = sSql & " US_PLASANTA,US_BPD,US_FL,US_AC,US_EFW,US_CRL,US_PL,US_GS,US_YS,US_NT,US_HC,US_AFI,US_FH,ANC_DOPPLER,ANC_RATIO,"

                    sSql = sSql & " ANC_ECTOPIC,US_COMMENTS,US_GENDER, "
                    sSql = sSql & "DA_ASSESS,AND_PELVICASESDATE,DA_ANTENOTES,DA_GENETIC,"
                    sSql = sSql & "DT_SMOKE,DT_SMOKEREM,DT_ALCOHOL,DT_ALCOHOLREM,DT_DRUG,DT_DRUGREM,"
                    sSql = sSql & " DT_WORKPLAN,DT_WORKPLANREM,DT_EXERCISE,DT_EXERCISEREM,DT_COITUS,DT_COITUSREM,"

                    sSql = sSql & " DT_REST,DT_RESTREM,DT_TRAVEL,DT_TRAVELREM,DT_PREMATURE,DT_PREMATUREREM,"
                    sSql = sSql & " DT_PREGNANCY,DT_PREGNANCYREM,DT_PRENATAL,DT_PRENATALREM,DT_DENTAL,DT_DENTALREM,"
                    ' 1.5 Changes
                    sSql = sSql & "ANC_RSKJVD, ANC_RSKJVDREM,DT_BREASTFEED,DT_BREASTFEEDREM,DT_NUTRITION,DT_NUTRITIONREM,"
                    sSql = sSql & " DT_DIET,DT_DIETREM,DT_BREASTCARE,DT_BREASTCAREREM,DT_FMCOUNTS,DT_FMCOUNTSREM,"

                    sSql = sSql & " DT_PAINRELIEF,DT_PAINRELIEFREM,DT_DELIVERYTYPE,DT_DELIVERYTYPEREM,"
                    sSql = sSql & " DT_LABOURSUPP,DT_LABOURSUPPREM,DT_EARLYDISCHARGE,DT_EARLYDISCHARGEREM,DT_CIRCUM,DT_CIRCUMREM,"
                    ' ANN_STARTOPNKEY precedes ANC_OBSTETRICS here, whereas the UPDATE branch ends
                    ' with ANN_STARTOPNKEY. The values below follow this insert order.
                    sSql = sSql & " DT_ROOM,DT_ROOMREM,ANC_DTOTHER,ANC_DTOTHERSREM,ANC_MEDICALHIST,ANC_MENSTRUALHIST, ANC_MARITALHIST, ANC_INFERTTREATMENT, ANC_PASTSURGICAL, ANC_FAMILYHIST, ANC_CONGENITAL, ANC_ALLERGIES, BG_CODE,ANN_STARTOPNKEY,ANC_OBSTETRICS"
                    sSql = sSql & ")"
                    ' The first five values fill OPN_KEY, PT_NO, IP_NO, DO_CODE and ANT_DATE.
                    ' IP_NO receives the consultation's VisitSlNo, and ANT_DATE receives its visit
                    ' date through the same dd/MM/yyyy mask.
                    sSql = sSql & "  values(" & OpconsultDTO.OpnKey & ",'" & EscapeSqlText(OpconsultDTO.PatientNo) & "','" & EscapeSqlText(OpconsultDTO.VisitSlNo) & "',"
                    sSql = sSql & " '" & EscapeSqlText(OpconsultDTO.DoctorCode) & "',to_date('" & OpconsultDTO.VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"
                    sSql = sSql & " '" & EscapeSqlText(.Gravida) & "','" & EscapeSqlText(.Para) & "'," & .TotalStillbirths & "," & .TotallivBirth & ","
                    ' After the abortion total comes SYSDATE for ANTE_EDDATE, followed by the
                    ' session's user code for US_CODE.
                    sSql = sSql & "" & .TotalEctopic & "," & .TotalAbortions & ",SYSDATE,'" & EscapeSqlText(HttpContext.Current.Session("USERCODE")) & "',"
                    sSql = sSql & " '" & EscapeSqlText(HttpContext.Current.Session("HOCODE")) & "',"
                    ' These NULL or number choices mirror the UPDATE branch, so a zero MaritalYear
                    ' is stored as NULL in both paths.
                    If .MaritalYear <> 0 Then
                        sSql = sSql & " " & .MaritalYear & ","
                    Else
                        sSql = sSql & " NULL,"
                    End If

                    ' As in the update, a null or empty Menarcheyear yields an empty literal. Here
                    ' the non-empty value goes through EscapeSqlText.
                    If .Menarcheyear <> "" Then
                        sSql = sSql & " '" & EscapeSqlText(.Menarcheyear) & "',"
                    Else
                        sSql = sSql & " '',"
                    End If

                    sSql = sSql & " '" & EscapeSqlText(.PrevCycles) & "',"
                    sSql = sSql & " to_date('" & .LMP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sSql = sSql & " to_date('" & .EDD.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sSql = sSql & " '" & IIf(.LMPconfident, "Y", "N") & "',"
                    ' Each optional date contributes exactly one value, either a to_date call or
                    ' NULL. The position count stays the same whichever branch runs.
                    If .UltraSound <> Nothing Then
                        sSql = sSql & " to_date('" & .UltraSound.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & "NULL,"
                    End If
                    If .RevisedEDD <> Nothing Then
                        sSql = sSql & " to_date('" & .RevisedEDD.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & "NULL,"
                    End If

                    ' Four unquoted numbers fill TOT_NEONATAL_DEATH, TOT_PREGNANCY,
                    ' HEAVY_BIRTH_WEIGHT and LOW_BIRTH_WEIGHT, in the same order as the column
                    ' list.
                    sSql = sSql & " " & .TotalNeonatalDeath & ", " & .TotalPregnancy & "," & .HeavyBirthWt & "," & .LowBirthWt & ",   "
                    sSql = sSql & " '" & EscapeSqlText(.Aanemia) & "', '" & EscapeSqlText(.UTI) & "', '" & EscapeSqlText(.TorchInfections) & "', '" & EscapeSqlText(.HistoryOthers) & "', '" & EscapeSqlText(.Micturition) & "',"

                    sSql = sSql & "  '" + EscapeSqlText(.Bowels) + "', '" + EscapeSqlText(.Dymenorr) + "', '" + EscapeSqlText(.Flow) + "', '" + EscapeSqlText(.IMB) + "', '" + EscapeSqlText(.PCB) + "', '" + EscapeSqlText(.PMB) + "',"
                    If .PhyExamdate <> Nothing Then
                        sSql = sSql & " to_date('" & .PhyExamdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & "NULL,"
                    End If
                    ' Each line supplies a flag and its remark for one examination column pair, in
                    ' the order declared in the column list.
                    sSql = sSql & " '" & IIf(.IsHeadNeck, "Y", "N") & "','" & EscapeSqlText(.headNeckThyroid) & "',"
                    sSql = sSql & " '" & IIf(.IsENT, "Y", "N") & "','" & EscapeSqlText(.ENT) & "',"
                    sSql = sSql & " '" & IIf(.IsTeeth, "Y", "N") & "','" & EscapeSqlText(.Teeth) & "',"
                    sSql = sSql & " '" & IIf(.IsBreast, "Y", "N") & "','" & EscapeSqlText(.BreastOrNipple) & "',"
                    sSql = sSql & " '" & IIf(.IsRespiratory, "Y", "N") & "','" & EscapeSqlText(.Respiratory) & "',"
                    sSql = sSql & " '" & IIf(.IsAbdomen, "Y", "N") & "','" & EscapeSqlText(.Abdomen) & "',"
                    sSql = sSql & " '" & IIf(.IsCytology, "Y", "N") & "','" & EscapeSqlText(.Cytology) & "',"
                    sSql = sSql & " '" & IIf(.IsNueorological, "Y", "N") & "','" & EscapeSqlText(.Nueorological) & "',"
                    sSql = sSql & " '" & IIf(.IsHeartVascular, "Y", "N") & "','" & EscapeSqlText(.HeartVascular) & "',"
                    sSql = sSql & " '" & IIf(.IsVulva, "Y", "N") & "','" & EscapeSqlText(.Vulva) & "',"
                    sSql = sSql & " '" & IIf(.Isvagina, "Y", "N") & "','" & EscapeSqlText(.vagina) & "',"
                    sSql = sSql & " '" & IIf(.IsFornices, "Y", "N") & "','" & EscapeSqlText(.Fornices) & "',"
                    sSql = sSql & " '" & IIf(.IsUterus, "Y", "N") & "','" & EscapeSqlText(.Uterus) & "',"
                    sSql = sSql & " '" & IIf(.IsCervix, "Y", "N") & "','" & EscapeSqlText(.Cervix) & "',"
                    sSql = sSql & " '" & IIf(.IsAdnexa, "Y", "N") & "','" & EscapeSqlText(.Adnexa) & "',"
                    If .UltraSounddate <> Nothing Then
                        sSql = sSql & " to_date('" & .UltraSounddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & "NULL,"
                    End If
                    ' Both branches emit two values, filling US_GESTAGE and US_AGEDURATION.
                    ' Emitting only one would shift every later value into the wrong column.
                    If .USgestAge <> 0 Then
                        sSql = sSql & "" & .USgestAge & ",'" & EscapeSqlText(.USAgedurationDays) & "',"
                    Else
                        sSql = sSql & " NULL,NULL,"
                    End If

                    ' Supplies US_GESTAGEDAYS as a number or NULL, using the same zero test as the
                    ' update.
                    If .USGestAgedays <> 0 Then
                        sSql = sSql & " " & .USGestAgedays & ","
                    Else
                        sSql = sSql & " NULL,"
                    End If

                    sSql = sSql & " '" & EscapeSqlText(.USAmnofluid) & "', '" & EscapeSqlText(.USPresentations) & "', '" & EscapeSqlText(.USmaturity) & "', '" & EscapeSqlText(.USPlacenta) & "',"
                    sSql = sSql & "  '" & EscapeSqlText(.USBPD) & "', '" & EscapeSqlText(.USFL) & "', '" & EscapeSqlText(.USAC) & "', '" & EscapeSqlText(.USEFW) & "','" & EscapeSqlText(.USCRL) & "','" & EscapeSqlText(.USPL) & "','" & EscapeSqlText(.USGS) & "',"
                    sSql = sSql & "'" & EscapeSqlText(.USYS) & "','" & EscapeSqlText(.USNT) & "','" & EscapeSqlText(.USHC) & "','" & EscapeSqlText(.USAFI) & "','" & EscapeSqlText(.USFH) & "','" & EscapeSqlText(.USDOPPLER) & "','" & EscapeSqlText(.USRATIO) & "',"
                    sSql = sSql & "'" & EscapeSqlText(.USECTOPIC) & "','" & EscapeSqlText(.USComments) & "','" & EscapeSqlText(.USGenderDesc) & "',"
                    sSql = sSql & "'" & EscapeSqlText(.DeliveryAssesss) & "',"
                    If .PelvicAssessdate <> Nothing Then
                        sSql = sSql & " to_date('" & .PelvicAssessdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & "NULL,"
                    End If
                    ' These two values fill DA_ANTENOTES and DA_GENETIC, following DA_ASSESS and
                    ' the pelvic assessment date.
                    sSql = sSql & "'" & EscapeSqlText(.AntenatalNotes) & "','" & EscapeSqlText(.GeneticCounselling) & "',"

                    ' The discussion-topic pairs follow the same sequence as the column list, from
                    ' smoking through to the others field.
                    sSql = sSql & " '" & IIf(.IsSmoking, "Y", "N") & "','" & EscapeSqlText(.Smoking) & "',"
                    sSql = sSql & " '" & IIf(.IsAlcohol, "Y", "N") & "','" & EscapeSqlText(.Alcohol) & "',"
                    sSql = sSql & " '" & IIf(.IsDrugUse, "Y", "N") & "','" & EscapeSqlText(.DrugUse) & "',"
                    sSql = sSql & " '" & IIf(.IsWorkPlan, "Y", "N") & "','" & EscapeSqlText(.WorkPlan) & "',"
                    sSql = sSql & " '" & IIf(.IsExcercise, "Y", "N") & "','" & EscapeSqlText(.Excercise) & "',"
                    sSql = sSql & " '" & IIf(.IsCoitus, "Y", "N") & "','" & EscapeSqlText(.Coitus) & "',"
                    sSql = sSql & " '" & IIf(.IsRest, "Y", "N") & "','" & EscapeSqlText(.Rest) & "',"
                    sSql = sSql & " '" & IIf(.IsTravel, "Y", "N") & "','" & EscapeSqlText(.Travel) & "',"
                    sSql = sSql & " '" & IIf(.IsPremature, "Y", "N") & "','" & EscapeSqlText(.Premature) & "',"
                    sSql = sSql & " '" & IIf(.IsPregComplication, "Y", "N") & "','" & EscapeSqlText(.PregComplication) & "',"
                    sSql = sSql & " '" & IIf(.IsPrenatalcourse, "Y", "N") & "','" & EscapeSqlText(.Prenatalcourse) & "',"
                    sSql = sSql & " '" & IIf(.IsDentalCare, "Y", "N") & "','" & EscapeSqlText(.DentalCare) & "',"
                    ' 1.5 Changes
                    sSql = sSql & " '" & IIf(.IsRiskIVD, "Y", "N") & "','" & EscapeSqlText(.RiskIVD) & "',"
                    sSql = sSql & " '" & IIf(.IsBreastfeeding, "Y", "N") & "','" & EscapeSqlText(.Breastfeeding) & "',"
                    sSql = sSql & " '" & IIf(.IsNutrition, "Y", "N") & "','" & EscapeSqlText(.Nutrition) & "',"
                    sSql = sSql & " '" & IIf(.IsDiet, "Y", "N") & "','" & EscapeSqlText(.Diet) & "',"
                    sSql = sSql & " '" & IIf(.IsBreastCare, "Y", "N") & "','" & EscapeSqlText(.BreastCare) & "',"
                    sSql = sSql & " '" & IIf(.IsFMCounts, "Y", "N") & "','" & EscapeSqlText(.FMCounts) & "',"

                    sSql = sSql & " '" & IIf(.IsPainrelief, "Y", "N") & "','" & EscapeSqlText(.Painrelief) & "',"
                    sSql = sSql & " '" & IIf(.IsDeliveryType, "Y", "N") & "','" & EscapeSqlText(.DeliveryType) & "',"
                    sSql = sSql & " '" & IIf(.IslabourSupport, "Y", "N") & "','" & EscapeSqlText(.labourSupport) & "',"
                    sSql = sSql & " '" & IIf(.IsEarlyDischarge, "Y", "N") & "','" & EscapeSqlText(.EarlyDischarge) & "',"
                    sSql = sSql & " '" & IIf(.IsCircumcision, "Y", "N") & "','" & EscapeSqlText(.Circumcision) & "',"
                    sSql = sSql & " '" & IIf(.IsRoomIn, "Y", "N") & "','" & EscapeSqlText(.RoomIn) & "',"
                    ' Supplies the others flag and remark, then the medical history text, matching
                    ' ANC_DTOTHER, ANC_DTOTHERSREM and ANC_MEDICALHIST.
                    sSql = sSql & " '" & IIf(.IsDisccusionOthers, "Y", "N") & "','" & EscapeSqlText(.DisccusionOthers) & "','" & EscapeSqlText(.MedicalHistory) & "',"
                    sSql = sSql & " '" & EscapeSqlText(.ANC_MENSTRUALHIST) & "', '" & EscapeSqlText(.ANC_MARITALHIST) & "', '" & EscapeSqlText(.ANC_INFERTTREATMENT) & "', '" & EscapeSqlText(.ANC_PASTSURGICAL) & "', '" & EscapeSqlText(.ANC_FAMILYHIST) & "', '" & EscapeSqlText(.ANC_CONGENITAL) & "', '" & EscapeSqlText(.ANC_ALLERGIES) & "', '" & EscapeSqlText(.BG_CODE) & "', "
                    ' The start key uses the same rule as the update: zero falls back to the
                    ' current consultation key. It is placed before ANC_OBSTETRICS to match the
                    ' column order.
                    If .StartOpnKey = 0 Then
                        sSql = sSql & " " & OpconsultDTO.OpnKey & ","
                    Else
                        sSql = sSql & " " & .StartOpnKey & ","
                    End If
                    ' Closes the values list with the final ANC_OBSTETRICS literal.
                    sSql = sSql & " '" & EscapeSqlText(.ANC_OBSTETRICS) & "' )"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End If

                ' A single commit covers the notes statement and any consultation saved earlier in
                ' this call. Until this point, both remain undone if anything fails.
                trans.Commit()
                ' The connection is closed before returning, but the Finally block still runs
                ' afterwards and disposes the command, transaction and connection.
                sqlCon.Close()
                Return True
            End With
        Catch ex As Exception
            ' The transaction is still Nothing if the failure came before BeginTransaction, for
            ' example in the consultation lookup or in opening the connection. In that case there
            ' is nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            ' Logs the class and method names, the exception message and the request URL through
            ' SaveTextToFile. The exception is not rethrown, so the caller learns of the failure
            ' only from the False result.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                                   " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                                   ex, "", "")
            Return False
        Finally
            ' Runs on the success path and the failure path alike. Disposing the connection also
            ' releases it if an exception left it open.
            cmd.Dispose()
            If trans IsNot Nothing Then trans.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

End Class
