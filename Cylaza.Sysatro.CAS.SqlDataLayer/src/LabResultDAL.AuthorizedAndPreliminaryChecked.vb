' Reads sign-off details for lab test results from Oracle, and the default specimen and
' investigation for a profile through OleDb, returning each as a DataTable. The two sign-off
' readers follow one pattern. They bind the sub-code and count lists through BindQuoteAwareInList
' and run a probe query to learn what kind of user signed off on the first matching row. They then
' pick one of several detail queries that return the same column names, and run it on the same
' command so every parameter bound earlier is still in place. Each public reader opens and
' disposes its own connection, logs any exception through AppSettings.SaveTextToFile and returns
' Nothing instead of throwing.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.Cas.SqlDataLayer.General

Partial Public Class LabResultDAL

#Region " Declaration."

#End Region

#Region " Fetch Authorization Details."
    ''' <summary>
    ''' Returns who checked and who prepared the checked results of one sample serial number,
    ''' limited to the given sub-codes and, optionally, counts. Every branch yields TSC_CHEKUSCODE,
    ''' TSC_PREPUSCODE, ALIASNAME, CHKNAME, PREPNAME, SIG, LICNO, QUAL and DESG, so callers can read
    ''' the columns without knowing which branch ran. pdcodesub and bmccnt are comma lists in the
    ''' format BindQuoteAwareInList parses. SigType is bound only for the plain user queries.
    ''' </summary>
    Public Function GetAuthorizedData(bmcslno As String, pdcodesub As String, Optional SigType As String = "U", Optional bmccnt As String = "") As DataTable
        Dim mdSonDAL As New AppSettings
        Dim ocmdAuth As OracleCommand
        Dim ocnAuth As New OracleConnection
        ocmdAuth = New OracleCommand
        Dim strSQLString As String = ""
        Dim tblAuthData As New DataTable
        Dim tblAuthChkData As New DataTable
        Dim strChkName = ""
        Try
            ocnAuth.ConnectionString = mdSonDAL.GetConnectionStringForFunc()
            ocnAuth.Open()

            ''/* Get Clinical User */
            sClinicalUser = mdSonDAL.GetClinicalUser

            ocmdAuth.Connection = ocnAuth
            ' Replaces the raw list with placeholders such as ':PDCODESUB0, :PDCODESUB1' and adds
            ' one parameter per item to ocmdAuth, so the list values never enter the SQL text. The
            ' parameters stay on the command and are reused by the detail query built below, which
            ' inserts the same placeholder text.
            pdcodesub = BindQuoteAwareInList(ocmdAuth, pdcodesub, "PDCODESUB")
            ' An empty count list adds no parameters and no BMC_CNT filter, both here in the probe
            ' and in every detail query, since each tests bmccnt the same way.
            If bmccnt <> "" Then
                bmccnt = BindQuoteAwareInList(ocmdAuth, bmccnt, "BMCCNT")
            End If
            ''/* Get Authorization First Check User */

            strSQLString = " SELECT DISTINCT TSC_CHEKUSCODE, TESTRESULT.TSC_CHEKDOCODE, " & _
                            "                USERS.DO_CODE, " & _
                            "                USERS.LT_CODE " & _
                            "FROM   TESTRESULT, " & _
                            "       USERS " & _
                            "WHERE  TESTRESULT.TSC_CHEKUSCODE = USERS.US_CODE(+) " & _
                            "       AND TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' "

            If bmccnt <> "" Then
                strSQLString &= "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") "
            End If

            ' The probe returns one row per distinct checker: the checking user code, any doctor
            ' code stored on the result, and that user's doctor and technician codes. Only rows
            ' with TSC_CHECKED = 'Y' count, and a null flag is treated as 'N'. Because USERS is
            ' outer-joined, a checker code with no USERS row still appears, with both codes null.
            ocmdAuth.CommandText = strSQLString
            ' BMCSLNO is added after the list parameters. OracleClient matches ':BMCSLNO' by name,
            ' so its position in the collection does not matter. A Nothing serial number is bound
            ' as an empty string.
            ocmdAuth.Parameters.AddWithValue("BMCSLNO", If(bmcslno, ""))
            Using olrdAuth As OracleDataReader = ocmdAuth.ExecuteReader()
                tblAuthChkData.Load(olrdAuth)
            End Using
            If Not IsNothing(tblAuthChkData) Then
                ' An empty probe means no checked result matched. The fallback query in the Else
                ' below has the same TESTRESULT filters and only outer joins, so it also returns
                ' no rows, but the caller still gets a table with the full column set.
                If tblAuthChkData.Rows.Count > 0 Then
                    ' Only the first probe row picks the query, tested in this order: doctor code
                    ' stored on the result, then the checking user's doctor code, then the
                    ' checking user's technician code, then plain user. The probe has no ORDER BY,
                    ' so when there are several checkers the database decides which row comes
                    ' first.
                    If Not IsDBNull(tblAuthChkData.Rows(0)("TSC_CHEKDOCODE")) Then

                        ' The doctor code on the result is used directly and renamed
                        ' TSC_CHEKUSCODE so the column set matches the other branches. DOCTOR is
                        ' inner-joined, so results without a matching doctor record drop out. The
                        ' (+) on SIG_TYPE makes the 'D' filter part of the signature outer join,
                        ' so a doctor with no signature still returns a row with SIG null.
                        ' ALIASNAME defaults to 'Dr'.
                        strSQLString = " SELECT TESTRESULT.TSC_CHEKDOCODE TSC_CHEKUSCODE, " & _
                                        "       TESTRESULT.TSC_PREPUSCODE, " & _
                                            "       Nvl(Salutation.Sac_Alias,'Dr') ALIASNAME, " & _
                                        "       DOCTOR.DOC_NAME      CHKNAME, " & _
                                          "       U2.USC_REALNAME      PREPNAME, " & _
                                        "       NVL(SIG, NULL)       SIG, " & _
                                        "       DOCTOR.DOC_REGNO     LICNO, " & _
                                        "       DOCTOR.DOC_QUAL      QUAL, " & _
                                        "       DESIGNATION.DSG_NAME DESG " & _
                                        "FROM   TESTRESULT, " & _
                                          "       USERS U2, " & _
                                        "       SIGNATURE SG, " & _
                                        "       DOCTOR, " & _
                                        "       DESIGNATION,SALUTATION " & _
                                        "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                        "       AND TESTRESULT.TSC_PDCODESUB IN( " & pdcodesub & " ) " & _
                                        If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                          "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+) " & _
                                        "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                          "       AND  TESTRESULT.TSC_CHEKDOCODE = DOCTOR.DO_CODE " & _
                                           "       AND  TESTRESULT.TSC_CHEKDOCODE = SG.DO_CODE(+) " & _
                                        "       AND DOCTOR.DOC_DSCODE = DESIGNATION.DS_CODE(+) " & _
                                        "       AND SIG_TYPE(+) = 'D' " & _
                                               "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+)"

                    ElseIf Not IsDBNull(tblAuthChkData.Rows(0)("DO_CODE")) Then   ''Doctor
                        ' Same output as the branch above, except the doctor is reached through
                        ' the checking user's USERS.DO_CODE (alias U1). The preparer's real name
                        ' comes from a second USERS alias (U2).
                        strSQLString = " SELECT TESTRESULT.TSC_CHEKUSCODE, " & _
                                        "       TESTRESULT.TSC_PREPUSCODE, " & _
                                        "       Nvl(Salutation.Sac_Alias,'Dr') ALIASNAME, " & _
                                        "       DOCTOR.DOC_NAME      CHKNAME, " & _
                                        "       U2.USC_REALNAME      PREPNAME, " & _
                                        "       NVL(SIG, NULL)       SIG, " & _
                                        "       DOCTOR.DOC_REGNO     LICNO, " & _
                                        "       DOCTOR.DOC_QUAL      QUAL, " & _
                                        "       DESIGNATION.DSG_NAME DESG " & _
                                        "FROM   TESTRESULT, " & _
                                        "       USERS U1, " & _
                                        "       USERS U2, " & _
                                        "       SIGNATURE SG, " & _
                                        "       DOCTOR, " & _
                                        "       DESIGNATION,SALUTATION " & _
                                        "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                        "       AND TESTRESULT.TSC_PDCODESUB IN( " & pdcodesub & " ) " & _
                                        If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                        "       AND TESTRESULT.TSC_CHEKUSCODE = U1.US_CODE(+) " & _
                                        "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+) " & _
                                        "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                        "       AND U1.DO_CODE = DOCTOR.DO_CODE " & _
                                        "       AND U1.DO_CODE = SG.DO_CODE(+) " & _
                                        "       AND DOCTOR.DOC_DSCODE = DESIGNATION.DS_CODE(+) " & _
                                        "       AND SIG_TYPE(+) = 'D' " & _
                                                     "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+)"
                    Else
                        If Not IsDBNull(tblAuthChkData.Rows(0)("LT_CODE")) Then ''Technician

                            ' Technicians have no salutation, so ALIASNAME is an empty literal,
                            ' and the name, registration, qualification and designation come from
                            ' LABTECHNICIAN. The signature is looked up by technician code in
                            ' SG.DO_CODE with SIG_TYPE 'L'. LABTECHNICIAN is inner-joined, so a
                            ' checker whose LT_CODE has no technician row yields no row.
                            strSQLString = " SELECT TESTRESULT.TSC_CHEKUSCODE, " & _
                                            "       TESTRESULT.TSC_PREPUSCODE, '' ALIASNAME, " & _
                                            "       LABTECHNICIAN.LTC_DESC CHKNAME, " & _
                                            "       U2.USC_REALNAME PREPNAME, " & _
                                            "       NVL(SIG, NULL)  SIG, " & _
                                            "       LABTECHNICIAN.LTC_REGNO  LICNO," & _
                                            "       LABTECHNICIAN.LTC_QUALIFICATION  QUAL," & _
                                            "       LABTECHNICIAN.LTC_DESG  DESG " & _
                                            "FROM   TESTRESULT, " & _
                                            "       USERS U1, " & _
                                            "       USERS U2, " & _
                                            "       SIGNATURE SG,LABTECHNICIAN " & _
                                            "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                                    If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                            "       AND TESTRESULT.TSC_CHEKUSCODE = U1.US_CODE(+) " & _
                                            "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+) " & _
                                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                            "       AND U1.LT_CODE = LABTECHNICIAN.LT_CODE " & _
                                            "       AND U1.LT_CODE = SG.DO_CODE(+) " & _
                                            "       AND SIG_TYPE(+) = 'L' "
                        Else
                            ' A checker who is neither doctor nor technician is shown by USERS
                            ' real name, with empty LICNO, QUAL and DESG. The signature is keyed
                            ' by the user code itself, and its type comes from the SigType
                            ' argument through :SIGTYPE, which defaults to 'U'.
                            strSQLString = " SELECT TESTRESULT.TSC_CHEKUSCODE, " & _
                            "       TESTRESULT.TSC_PREPUSCODE, " & _
                               "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                            "       U1.USC_REALNAME CHKNAME, " & _
                            "       U2.USC_REALNAME PREPNAME, " & _
                            "       NVL(SIG, NULL)  SIG, " & _
                            "       ''  LICNO," & _
                                  "       ''  QUAL," & _
                                  "       ''  DESG " & _
                            "FROM   TESTRESULT, " & _
                            "       USERS U1, " & _
                            "       USERS U2, " & _
                            "       SIGNATURE SG,SALUTATION " & _
                            "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                  If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                            "       AND TESTRESULT.TSC_CHEKUSCODE = U1.US_CODE(+) " & _
                             "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+)" & _
                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                            "       AND TESTRESULT.TSC_CHEKUSCODE = SG.DO_CODE(+)" & _
                            "       AND SIG_TYPE(+) = :SIGTYPE " & _
                            "       AND U1.SA_CODE = SALUTATION.SA_CODE(+)"
                        End If
                    End If
                Else
                    strSQLString = " SELECT TESTRESULT.TSC_CHEKUSCODE, " & _
                       "       TESTRESULT.TSC_PREPUSCODE, " & _
                          "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                       "       U1.USC_REALNAME CHKNAME, " & _
                       "       U2.USC_REALNAME PREPNAME, " & _
                       "       NVL(SIG, NULL)  SIG , " & _
                       "       ''  LICNO," & _
                             "       ''  QUAL," & _
                             "       ''  DESG " & _
                       "FROM   TESTRESULT, " & _
                       "       USERS U1, " & _
                       "       USERS U2, " & _
                       "       SIGNATURE SG,SALUTATION " & _
                       "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                       "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                             If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                       "       AND TESTRESULT.TSC_CHEKUSCODE = U1.US_CODE(+) " & _
                        "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+)" & _
                       "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                       "       AND TESTRESULT.TSC_CHEKUSCODE = SG.DO_CODE(+)" & _
                       "       AND SIG_TYPE(+) = :SIGTYPE " & _
                       "       AND U1.SA_CODE = SALUTATION.SA_CODE(+)"
                End If
            Else
                strSQLString = " SELECT TESTRESULT.TSC_CHEKUSCODE, " & _
                            "       TESTRESULT.TSC_PREPUSCODE, " & _
                               "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                            "       U1.USC_REALNAME CHKNAME, " & _
                            "       U2.USC_REALNAME PREPNAME, " & _
                            "       NVL(SIG, NULL)  SIG, " & _
                            "       ''  LICNO," & _
                                  "       ''  QUAL," & _
                                  "       ''  DESG " & _
                            "FROM   TESTRESULT, " & _
                            "       USERS U1, " & _
                            "       USERS U2, " & _
                            "       SIGNATURE SG,SALUTATION " & _
                            "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                  If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                            "       AND TESTRESULT.TSC_CHEKUSCODE = U1.US_CODE(+) " & _
                             "       AND TESTRESULT.TSC_PREPUSCODE = U2.US_CODE(+)" & _
                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                            "       AND TESTRESULT.TSC_CHEKUSCODE = SG.DO_CODE(+)" & _
                            "       AND SIG_TYPE(+) = :SIGTYPE " & _
                            "       AND U1.SA_CODE = SALUTATION.SA_CODE(+)"
            End If
            ' The detail query runs on the same command, so BMCSLNO and the list parameters from
            ' the probe are still bound. Only SIGTYPE may be new.
            ocmdAuth.CommandText = strSQLString
            ' The doctor and technician queries carry 'D' or 'L' as a literal and get no SIGTYPE
            ' parameter. For the plain user queries, a Nothing SigType is bound as an empty
            ' string.
            If strSQLString.Contains(":SIGTYPE") Then
                ocmdAuth.Parameters.AddWithValue("SIGTYPE", If(SigType, ""))
            End If
            Using olrdAuth As OracleDataReader = ocmdAuth.ExecuteReader()
                tblAuthData.Load(olrdAuth)
            End Using
            ' Close runs only on success. The Finally below disposes the command and connection on
            ' both the success and failure paths.
            ocnAuth.Close()
            Return tblAuthData
        Catch ex As Exception
            ' Logs the class and method name, the exception message and the current request URL.
            ' The caller then gets Nothing rather than an exception or an empty table, so callers
            ' must check for Nothing.
            mdSonDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdAuth.Dispose()
            ocnAuth.Dispose()
        End Try
    End Function
#End Region

#Region " Specimen & Investigation deatils "

#Region " GetDefaultSpecimenAndInvstgn "
    'For getting the default Specimen & investigation of the selected Profile.
    Public Function GetDefaultSpecimenAndInvstgn(ByVal pdcode As String) As DataTable
        Dim cDAL As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim sqlString As String = ""
        Dim actionString As String = ""
        Try
            ' This reader uses OleDb with GetConnectionString, unlike the OracleClient connection
            ' used by the two sign-off readers.
            con.ConnectionString = cDAL.GetConnectionString()
            con.Open()

            ''/* Get Clinical User */
            sClinicalUser = cDAL.GetClinicalUser

            cmd.Connection = con
            ' The specimen and investigation names come from scalar subqueries. A code with no
            ' matching SPECIMEN or MICROINVGST row therefore gives a null name instead of dropping
            ' the row. A code matching more than one row makes the query fail and the method
            ' return Nothing.
            sqlString = " SELECT PDC_SMCODE SPECIMENCODE, " & _
                        "(SELECT  SPECIMEN.SMC_DESC FROM  SPECIMEN WHERE PRODESCRIPTION.PDC_SMCODE = SPECIMEN.SM_CODE) SPECIMENNAME," & _
                        "PDC_MICODE INVGSTCODE, " & _
                        "(SELECT  MICROINVGST.MIC_DESC FROM  MICROINVGST WHERE PRODESCRIPTION.PDC_MICODE = MICROINVGST.MI_CODE) INVGSTNAME"
            ' Only active PRODESCRIPTION rows (PDC_STATUS = 'Y') for the profile are returned, one
            ' output row per such row.
            sqlString &= " FROM PRODESCRIPTION WHERE PDC_STATUS='Y' AND PD_CODE = ? "
            cmd.CommandText = sqlString
            ' OleDb binds '?' placeholders by position, so the name PD_CODE is only a label. The
            ' code is trimmed so surrounding spaces do not prevent a match.
            cmd.Parameters.AddWithValue("PD_CODE", Trim(pdcode))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            con.Close()
            Return dt

        Catch ex As Exception
            ' Same logging and Nothing return as the sign-off readers.
            cDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#End Region

#Region "Function Gets Preliminary Authorization and Final Authorization Details"
    ''' <summary>
    ''' Returns the preliminary checker of the checked results for a sample, filtered the same way
    ''' as GetAuthorizedData. Every branch yields TSC_FCHECKUSCODE, ALIASNAME, FCHECKNAME, SIG,
    ''' FCHECKLICNO, FCHECKQUAL and FCHECKDESG. There is no preparer column.
    ''' </summary>
    Public Function GetPreliminaryCheckedData(bmcslno As String, pdcodesub As String, Optional SigType As String = "U", Optional bmccnt As String = "") As DataTable

        Dim mdSonDAL As New AppSettings
        Dim ocmdAuth As OracleCommand
        Dim ocnAuth As New OracleConnection
        ocmdAuth = New OracleCommand
        Dim strSQLString As String = ""
        Dim tblAuthData As New DataTable
        Dim tblAuthChkData As New DataTable
        Dim strChkName = ""
        Try
            ocnAuth.ConnectionString = mdSonDAL.GetConnectionStringForFunc()
            ocnAuth.Open()

            ''/* Get Clinical User */
            sClinicalUser = mdSonDAL.GetClinicalUser

            ocmdAuth.Connection = ocnAuth
            ' Binds the lists exactly as GetAuthorizedData does. The returned placeholder text is
            ' reused in whichever detail query is chosen below.
            pdcodesub = BindQuoteAwareInList(ocmdAuth, pdcodesub, "PDCODESUB")
            If bmccnt <> "" Then
                bmccnt = BindQuoteAwareInList(ocmdAuth, bmccnt, "BMCCNT")
            End If
            ''/* Get Preliminary Check User */

            strSQLString = " SELECT DISTINCT TSC_FCHECKUSCODE, " & _
                            "                USERS.DO_CODE, " & _
                            "                USERS.LT_CODE " & _
                            "FROM   TESTRESULT, " & _
                            "       USERS " & _
                            "WHERE  TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                            "       AND TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' "

            If bmccnt <> "" Then
                strSQLString &= "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") "
            End If

            ' The probe reads TSC_FCHECKUSCODE and that user's doctor and technician codes. No
            ' doctor code is read from the result itself here, so the choice below has three
            ' branches instead of four.
            ocmdAuth.CommandText = strSQLString
            ocmdAuth.Parameters.AddWithValue("BMCSLNO", If(bmcslno, ""))
            Using olrdAuth As OracleDataReader = ocmdAuth.ExecuteReader()
                tblAuthChkData.Load(olrdAuth)
            End Using
            If Not IsNothing(tblAuthChkData) Then
                If tblAuthChkData.Rows.Count > 0 Then
                    ' The first probe row decides: doctor if the user has a DO_CODE, else
                    ' technician if it has an LT_CODE, else plain user. A checker code that
                    ' matches no USERS row has both codes null and falls to the plain user query.
                    If Not IsDBNull(tblAuthChkData.Rows(0)("DO_CODE")) Then   ''Doctor
                        ' Doctor details are reached through USERS.DO_CODE with an inner join to
                        ' DOCTOR. The 'D' signature filter is inside the outer join, so a missing
                        ' signature gives SIG null. ALIASNAME defaults to 'Dr'.
                        strSQLString = " SELECT TESTRESULT.TSC_FCHECKUSCODE, " & _
                                       "       Nvl(Salutation.Sac_Alias,'Dr') ALIASNAME, " & _
                                        "       DOCTOR.DOC_NAME      FCHECKNAME, " & _
                                        "       NVL(SIG, NULL)       SIG, " & _
                                        "       DOCTOR.DOC_REGNO     FCHECKLICNO, " & _
                                        "       DOCTOR.DOC_QUAL      FCHECKQUAL, " & _
                                        "       DESIGNATION.DSG_NAME FCHECKDESG " & _
                                        "FROM   TESTRESULT, " & _
                                        "       USERS, " & _
                                        "       SIGNATURE SG, " & _
                                        "       DOCTOR, " & _
                                        "       DESIGNATION,SALUTATION " & _
                                        "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                        "       AND TESTRESULT.TSC_PDCODESUB IN( " & pdcodesub & " ) " & _
                                        If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                        "       AND TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                                        "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                        "       AND USERS.DO_CODE = DOCTOR.DO_CODE " & _
                                        "       AND USERS.DO_CODE = SG.DO_CODE(+) " & _
                                        "       AND DOCTOR.DOC_DSCODE = DESIGNATION.DS_CODE(+) " & _
                                        "       AND SIG_TYPE(+) = 'D' " & _
                                            "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+)"
                    Else
                        If Not IsDBNull(tblAuthChkData.Rows(0)("LT_CODE")) Then ''Technician
                            ' Technician branch: an empty alias, details from LABTECHNICIAN, and a
                            ' signature keyed by the technician code with type 'L'.
                            strSQLString = " SELECT TESTRESULT.TSC_FCHECKUSCODE, " & _
                                            "       '' ALIASNAME," & _
                                            "       LABTECHNICIAN.LTC_DESC FCHECKNAME, " & _
                                            "       NVL(SIG, NULL)  SIG, " & _
                                            "       LABTECHNICIAN.LTC_REGNO  FCHECKLICNO," & _
                                            "       LABTECHNICIAN.LTC_QUALIFICATION  FCHECKQUAL," & _
                                            "       LABTECHNICIAN.LTC_DESG  FCHECKDESG " & _
                                            "FROM   TESTRESULT, " & _
                                            "       USERS, " & _
                                            "       SIGNATURE SG,LABTECHNICIAN " & _
                                            "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                            If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                            "       AND TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                            "       AND USERS.LT_CODE = LABTECHNICIAN.LT_CODE " & _
                                            "       AND USERS.LT_CODE = SG.DO_CODE(+) " & _
                                            "       AND SIG_TYPE(+) = 'L' "
                        Else
                            ' Plain user branch: real name from USERS, empty licence,
                            ' qualification and designation, and a signature keyed by the user
                            ' code with the caller's SigType.
                            strSQLString = " SELECT TESTRESULT.TSC_FCHECKUSCODE, " & _
                                            "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                                            "       USERS.USC_REALNAME FCHECKNAME, " & _
                                            "       NVL(SIG, NULL)  SIG, " & _
                                            "       ''  FCHECKLICNO," & _
                                            "       ''  FCHECKQUAL," & _
                                            "       ''  FCHECKDESG " & _
                                            "FROM   TESTRESULT, " & _
                                            "       USERS, " & _
                                            "       SIGNATURE SG,SALUTATION " & _
                                            "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                            "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                                If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                            "       AND TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                                            "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                            "       AND TESTRESULT.TSC_FCHECKUSCODE = SG.DO_CODE(+) " & _
                                            "       AND SIG_TYPE(+) = :SIGTYPE " & _
                                            "       AND USERS.SA_CODE = SALUTATION.SA_CODE(+)"
                        End If
                    End If
                Else
                    ' No checked result matched the probe, so this query also returns no rows, but
                    ' it still yields the full column set.
                    strSQLString = " SELECT TESTRESULT.TSC_FCHECKUSCODE, " & _
                                    "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                                    "       USERS.USC_REALNAME FCHECKNAME, " & _
                                    "       NVL(SIG, NULL)  SIG , " & _
                                    "       ''  FCHECKLICNO," & _
                                    "       ''  FCHECKQUAL," & _
                                    "       ''  FCHECKDESG " & _
                                    "FROM   TESTRESULT, " & _
                                    "       USERS, " & _
                                    "       SIGNATURE SG,SALUTATION " & _
                                    "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                                    "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                      If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                                    "       AND TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                                    "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                                    "       AND TESTRESULT.TSC_FCHECKUSCODE = SG.DO_CODE(+) " & _
                                    "       AND SIG_TYPE(+) = :SIGTYPE " & _
                                    "       AND USERS.SA_CODE = SALUTATION.SA_CODE(+)"
                End If
            Else
                strSQLString = " SELECT TESTRESULT.TSC_FCHECKUSCODE, " & _
                                "        Nvl(Salutation.Sac_Alias,'') ALIASNAME," & _
                               "       USERS.USC_REALNAME FCHECKNAME, " & _
                               "       NVL(SIG, NULL)  SIG, " & _
                               "       ''  FCHECKLICNO," & _
                               "       ''  FCHECKQUAL," & _
                               "       ''  FCHECKDESG " & _
                               "FROM   TESTRESULT, " & _
                               "       USERS, " & _
                               "       SIGNATURE SG,SALUTATION " & _
                               "WHERE  TESTRESULT.BMC_SLNO = :BMCSLNO " & _
                               "       AND TESTRESULT.TSC_PDCODESUB IN(" & pdcodesub & ") " & _
                                 If(bmccnt <> "", "       AND TESTRESULT.BMC_CNT IN (" & bmccnt & ") ", "") & _
                               "       AND TESTRESULT.TSC_FCHECKUSCODE = USERS.US_CODE(+) " & _
                               "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y' " & _
                               "       AND TESTRESULT.TSC_FCHECKUSCODE = SG.DO_CODE(+) " & _
                               "       AND SIG_TYPE(+) = :SIGTYPE " & _
                               "       AND USERS.SA_CODE = SALUTATION.SA_CODE(+)"
            End If
            ' Reuses the probe's bound parameters. SIGTYPE is added only when the chosen query
            ' references it.
            ocmdAuth.CommandText = strSQLString
            If strSQLString.Contains(":SIGTYPE") Then
                ocmdAuth.Parameters.AddWithValue("SIGTYPE", If(SigType, ""))
            End If
            Using olrdAuth As OracleDataReader = ocmdAuth.ExecuteReader()
                tblAuthData.Load(olrdAuth)
            End Using
            ocnAuth.Close()
            Return tblAuthData
        Catch ex As Exception
            ' Same logging and Nothing return as GetAuthorizedData.
            mdSonDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdAuth.Dispose()
            ocnAuth.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Splits a comma list into items, binds each as a separate named parameter on cmd, and returns
    ''' the placeholders to paste inside IN (...). A single quote toggles quoted mode. Inside
    ''' quotes, two quotes give one literal quote, and commas and spaces are kept. Outside quotes,
    ''' commas split items and whitespace is dropped. Example: prefix PDCODESUB and the text 'A1',
    ''' 'B''2', C 3 yield items A1, B'2 and C3. These are bound as PDCODESUB0 to PDCODESUB2, and the
    ''' method returns ':PDCODESUB0, :PDCODESUB1, :PDCODESUB2'.
    ''' </summary>
    Private Shared Function BindQuoteAwareInList(cmd As OracleCommand, list As String, prefix As String) As String
        Dim text As String = If(list, "")
        ' A Nothing or blank list binds nothing and returns an empty string.
        If text.Trim() = "" Then Return ""
        Dim items As New System.Collections.Generic.List(Of String)
        Dim sb As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If c = "'"c Then
                ' The doubled-quote escape is honoured only inside quotes. The extra increment
                ' skips the second quote so it does not also toggle the mode.
                If inQuote AndAlso i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                    sb.Append("'"c)
                    i += 1
                Else
                    ' A lone quote opens or closes a quoted item and is not stored itself, so 'A1'
                    ' and A1 bind the same value.
                    inQuote = Not inQuote
                End If
            ElseIf c = ","c AndAlso Not inQuote Then
                ' Splits only outside quotes. Empty text between commas becomes an empty-string
                ' item, so A,,B binds three values: A, an empty string and B.
                items.Add(sb.ToString())
                sb.Clear()
            ElseIf inQuote OrElse Not Char.IsWhiteSpace(c) Then
                ' Whitespace outside quotes is dropped anywhere in the item, not only at its
                ' edges, so C 3 becomes C3. A quote left open keeps the rest of the text, commas
                ' included, in one item.
                sb.Append(c)
            End If
            i += 1
        End While
        ' The last item is added after the loop. A trailing comma therefore produces a final empty
        ' item, and text with no commas produces exactly one item.
        items.Add(sb.ToString())
        Dim names As New System.Collections.Generic.List(Of String)
        For n As Integer = 0 To items.Count - 1
            ' Names are the prefix plus a zero-based index. The callers pass a different prefix
            ' for each list, so PDCODESUB0 and BMCCNT0 can share one command without clashing.
            Dim name As String = prefix & n.ToString()
            cmd.Parameters.AddWithValue(name, items(n))
            names.Add(":" & name)
        Next
        ' Joined with ', ', the placeholders fill the IN list directly, so the item values
        ' themselves never appear in the SQL text.
        Return String.Join(", ", names.ToArray())
    End Function

End Class
