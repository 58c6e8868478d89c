' Data access for the lab result screens: it reads the tests that can take an addendum, and it
' saves, approves and lists addendum text for one test. It also looks up a user's display name,
' common remarks, micro agents, specimen types and the patient header of a bill. Each method opens
' its own connection from AppSettings, builds Oracle SQL as text with single quotes doubled in
' embedded values, and loads a DataTable or a scalar. Each method disposes its command and
' connection in Finally. Errors are logged through SaveTextToFile and come back as Nothing, an
' empty string or False. Callers usually list candidate rows with GetAddendumEntryData, read a
' test's addenda with GetAddendumResultEntry, then write or approve through SaveaAddendumEntry.
Imports System.Data.OracleClient

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Addendum Entry"
    ''' <summary>
    ''' Returns test result rows that are checked (Tsc_Checked Y or O), have an effective report
    ''' type of R or H, and belong to the requested groups, with patient, hospital and infection
    ''' details attached. On any error it logs and returns Nothing, so callers must tell a failure
    ''' apart from an empty table.
    ''' </summary>
    Public Function GetAddendumEntryData(Prgroup As String, LabOutLet As String, MH_Code As String, Optional ByVal _pdCode As String = "", Optional ByVal _PtCode As String = "", Optional ByVal _OpIp As String = "", Optional ByVal _Filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim GetCollectionStatus As DataTable = New DataTable
        Dim sSql = ""
        Dim Wdepcode = ""
        Try
            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            sClinicalUser = oAppSettings.GetClinicalUser
            cmd.Connection = con

            Dim _Labparameter As New LABParameterSettingDTO

            ' The lab parameter for this hospital and outlet decides below whether the group list
            ' filters on Testresult.Pg_Code or on Prodescription.Pg_Code.
            _Labparameter = Me.GetLabParameter(MH_Code.Trim(), LabOutLet.Trim())

            sSql = "Select Testresult.Bmc_Slno,Testresult.Bmc_Cnt,Billmast.Bm_No Bm_No,Billmast.Bmd_Date,Billmast.Pt_No,"
            sSql += "Billmast.Bmc_Ipop,Testresult.Pd_Code,Testresult.Tsc_Pdcodesub,Testresult.Pg_Code,"
            sSql += "(Select Nvl(Salutation.Sac_Alias,'')||'.' From Salutation,Patient Where Patient.Sa_Code = Salutation.Sa_Code "
            sSql += "And Patient.Pt_No = Billmast.Pt_No)||Billmast.Ptc_Name Ptc_Name,"
            ' Maps the patient type VI to VIP and VV to VVIP; a null or any other value becomes
            ' NO.
            sSql += "Decode(Nvl(Ttc_Pttype,'NO'),'VI','VIP','VV','VVIP','NO') Ttc_Pttype,Smc_Slno,Prodescription.Pdc_Desc,"
            sSql += "Nvl(Billmast.Bmc_Mlc,'N') Bmc_Mlc,Decode(Nvl(Billmast.Ins_Slno,'N'),'N','N','Y') Insured,"
            sSql += "Nvl(Testresult.Tsc_Testoutside,'N') Tsc_Testoutside,Nvl(Tsc_Machineresult,'N') Tsc_Machineresult,"
            ' The effective report type is the result's own Pdc_Testreptype, or the product's
            ' Pdc_Reptype when that is null. The WHERE clause repeats the same expression to keep
            ' only R and H.
            sSql += "Decode(Nvl(Pdc_Testreptype,'-'),'-',Prodescription.Pdc_Reptype,Pdc_Testreptype) Pdc_Reptype,"
            sSql += "Testresult.Tsc_Testoutsideremarks Testoutsideremarks,Billdetl.Bdc_Remarks,Nvl(Tsc_Urgent,'N') Tsc_Urgent,"
            sSql += "(Select Multihospital.Mhc_Desc From Multihospital Where Multihospital.Mh_Code = Billmast.Mh_Code) Mhc_Desc,"
            sSql += "(Select Multihospital.Mhc_Alias From Multihospital Where Multihospital.Mh_Code = Billmast.Mh_Code ) Mhc_Alias,"
            ' Infectstatus is CN when the patient has a CN status row set to Y. Otherwise it is VL
            ' when a VL row is Y, and N when that row is N or absent. Any other VL value yields
            ' null.
            sSql += "Decode(Nvl((Select Pdc_Status From Pat_Dis_Status Where Pdc_Distype = 'CN' And Pat_Dis_Status.Pt_No = Testresult.Pt_No),"
            sSql += "'N'),'Y','CN',Decode( Nvl((Select Pdc_Status From Pat_Dis_Status Where Pdc_Distype = 'VL'"
            sSql += "And Pat_Dis_Status.Pt_No = Testresult.Pt_No),'N'),'Y','VL','N','N')) Infectstatus "
            sSql += "From Testresult,Billmast,Billdetl,Prodescription,Progroup "
            sSql += "Where Testresult.Bmc_Slno = Billmast.Bmc_Slno "
            sSql += "And Billdetl.Bmc_Slno = Billmast.Bmc_Slno "
            sSql += "And Billdetl.Bmc_Cnt = Testresult.Bmc_Cnt "
            sSql += "And Billdetl.Pd_Code = Testresult.Pd_Code "
            sSql += "And Prodescription.Pd_Code = Testresult.Tsc_Pdcodesub "
            sSql += "And Prodescription.Pg_Code = Progroup.Pg_Code "
            sSql += "And Testresult.Tsc_Checked In ('Y','O')"
            sSql += "And Decode(Nvl(Pdc_Testreptype,'-'),'-',Prodescription.Pdc_Reptype,Pdc_Testreptype) In ('R','H') "

            If MH_Code.Trim.Length > 0 Then
                sSql += "And Testresult.Tsc_Mhcode = '" + Replace(MH_Code.Trim, "'", "''") + "' "
            End If

            ' The filter is appended verbatim. It must start with a space and an And clause and
            ' end with a space, because the group clause that follows begins directly with "And".
            If _Filter.Trim.Length > 0 Then
                sSql += _Filter.Trim
            End If

            ' Turns a comma list into quoted IN items, e.g. "A1,B2," loses the trailing comma and
            ' becomes "'A1','B2'". Embedded quotes are stripped first. An empty list becomes "''",
            ' which in Oracle is null and matches no rows.
            Prgroup = "'" + Prgroup.Replace("'", "").TrimEnd(","c).Replace(",", "','") + "'"

            If _Labparameter.TestGroupWiseFilter = "Y" Then
                sSql += "And Testresult.Pg_Code In ( "
                sSql += Prgroup.Trim
                sSql += "   )"
            Else
                sSql += "And Prodescription.Pg_Code In ( "
                sSql += Prgroup.Trim
                sSql += "   )"
            End If

            ' Keeps bill lines that still carry a positive net amount after refunds, or that were
            ' free. For example, net 100 and refund 100 gives 0, so the line is dropped, while a
            ' net of 0 is kept.
            sSql += "And ((Nvl(Billdetl.Bmn_Netamt,0) - Nvl(Billdetl.Bdn_Refundamt,0)) > 0 Or Nvl(Billdetl.Bmn_Netamt,0) = 0) "
            ' Orders by group display order, then product order, then test number and bill count,
            ' so the rows arrive grouped as the screen shows them.
            sSql += "Order By Progroup.Pgn_Order,Progroup.Pgc_Desc,Prodescription.Pdn_Order,Prodescription.Pd_Code,Testresult.Tgn_No,Testresult.Bmc_Cnt "

            cmd.CommandText = sSql

            ' The full query text is written to the log file before each execution.
            oAppSettings.SaveTextToFile(sSql, Nothing, "", "")
            Using dtrTemp As OleDb.OleDbDataReader = cmd.ExecuteReader
                GetCollectionStatus.Load(dtrTemp)
            End Using
            con.Close()
            Return GetCollectionStatus
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes an addendum and marks the test as having one, all in one transaction. With sFrom
    ''' empty it inserts when Aec_No is 0 and updates the text otherwise. With any other sFrom it
    ''' only approves the existing entry. Returns True on commit and False on failure.
    ''' </summary>
    Public Function SaveaAddendumEntry(AddendumDto As AddendumDTO, Optional ByVal sFrom As String = "") As Boolean
        Dim oAppSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection()
        Dim command As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Dim bRetry As Boolean

        Dim AtObject As Object
        conn.ConnectionString = oAppSettings.GetConnectionString()
        Dim AtTransact As OleDb.OleDbTransaction

        conn.Open()
        command.Connection = conn
' Retry target: each pass clears the parameters and opens a new transaction, so a repeated pass
' carries no parameter or transaction from the failed one.
Autoincrement:
        bRetry = False
        command.Parameters.Clear()
        AtTransact = conn.BeginTransaction
        command.Transaction = AtTransact
        Try
            With AddendumDto
                If sFrom = "" Then
                    If .Aec_No = 0 Then
                        ' The new number is the current maximum plus one, e.g. a maximum of 41
                        ' gives 42. Nvl makes an empty table yield 1.
                        sSql = "Select Nvl(Max(Aec_No),0) + 1 Aec_No From Addendumentry"
                        command.CommandText = sSql
                        AtObject = command.ExecuteScalar

                        ' An aggregate query always returns a row, so this fallback only covers a
                        ' provider returning Nothing.
                        If IsNothing(AtObject) Then
                            .Aec_No = 1
                        Else
                            .Aec_No = CInt(AtObject)
                        End If

                        sSql = "Insert Into Addendumentry(Aec_No,Bmc_Slno,Bmc_Cnt,Pd_Code,"
                        sSql += "Tsc_Pdcodesub,Aec_Data,Aec_Ltcode,Aed_Entdate,Aec_Entuscode,Aec_Mhcode) "
                        sSql += " Values (" & .Aec_No & ", "
                        sSql += "'" & Replace(.Bmc_Slno.Trim, "'", "''") & "', "
                        sSql += "'" & Replace(.Bmc_Cnt.Trim, "'", "''") & "', "
                        sSql += "'" & Replace(.Pd_Code.Trim, "'", "''") & "', "
                        sSql += "'" & Replace(.Tsc_Pdcodesub.Trim, "'", "''") & "', "
                        ' Aec_Data goes in through the one positional "?" placeholder, bound by
                        ' the parameter added below rather than spliced into the text.
                        sSql += "?, "
                        sSql += "'" & Replace(.Aec_Ltcode, "'", "''") & "', "
                        sSql += "Sysdate, "
                        sSql += "'" & Replace(.Aec_Entuscode, "'", "''") & "', "
                        sSql += "'" & Replace(.Aec_Mhcode.Trim, "'", "''") & "')  "

                        command.CommandText = sSql
                        Dim prmAecData As OleDb.OleDbParameter = New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
                        prmAecData.Value = .Aec_Data
                        command.Parameters.Add(prmAecData)
                    Else
                        ' Aec_No is compared as a quoted string, so Oracle converts it to match
                        ' the numeric column.
                        sSql = "Update Addendumentry Set Aec_Data = ?,Aec_Entuscode = '" & Replace(.Aec_Entuscode, "'", "''") &
                            "',Aec_Ltcode = '" & Replace(.Aec_Ltcode, "'", "''") & "' "
                        sSql += "Where Aec_No = '" & Replace(.Aec_No, "'", "''") & "'"

                        command.CommandText = sSql
                        Dim prmAecData As OleDb.OleDbParameter = New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
                        prmAecData.Value = .Aec_Data
                        command.Parameters.Add(prmAecData)
                    End If
                    command.ExecuteNonQuery()
                Else
                    ' Approval records the DTO's Aec_Entuscode as the approver and stamps the
                    ' database time; the addendum text is left unchanged.
                    sSql = "Update Addendumentry Set Aec_Approved = 'Y',Aec_Appuscode = '" & Replace(.Aec_Entuscode, "'", "''") & "', "
                    sSql += "Aed_Appdate = Sysdate "
                    sSql += "Where Aec_No = '" & Replace(.Aec_No, "'", "''") & "'"

                    command.CommandText = sSql
                    command.ExecuteNonQuery()
                End If

                ' Runs on every branch, approval included, so Tsc_Addendumentered is Y once any
                ' addendum has been inserted, edited or approved for this test.
                sSql = "Update Testresult Set Tsc_Addendumentered = 'Y' Where Bmc_Slno = '" & Replace(.Bmc_Slno.Trim, "'", "''") & "' "
                sSql += "And Bmc_Cnt = '" & Replace(.Bmc_Cnt.Trim, "'", "''") & "' And Pd_Code = '" & Replace(.Pd_Code.Trim, "'", "''") & "' "
                sSql += "And Tsc_Pdcodesub = '" & Replace(.Tsc_Pdcodesub.Trim, "'", "''") & "'"

                command.CommandText = sSql
                command.ExecuteNonQuery()

            End With
            AtTransact.Commit()
            Return True
        Catch ex As Exception
            ' When the error message mentions Pr_Addendumentry, the number is reset to 0 and the
            ' whole sequence reruns, so the next pass recomputes it from the maximum. Because
            ' Aec_No becomes 0, an update that hits this message reruns as an insert.
            AtTransact.Rollback()
            If ex.Message.Contains("Pr_Addendumentry") Then
                bRetry = True
                AddendumDto.Aec_No = 0
                GoTo Autoincrement
            End If
            Return False
        Finally
            ' Finally runs before the GoTo leaves the Catch block, so bRetry keeps the connection
            ' and command open for the next pass.
            If Not bRetry Then
                conn.Close()
                command.Dispose()
                conn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the addenda of one test, oldest first. sFrom "EMR" returns only approved entries and
    ''' "Entry" only unapproved ones; any other value returns all. This method uses OracleClient
    ''' with GetConnectionStringForFunc rather than the OleDb connection used elsewhere.
    ''' </summary>
    Public Function GetAddendumResultEntry(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal pdCodesub As String, Optional ByVal sFrom As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim cmd As OracleCommand = New OracleCommand()
        Dim con As OracleConnection = New OracleConnection()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Try
            con.ConnectionString = oAppSettings.GetConnectionStringForFunc
            con.Open()
            cmd.Connection = con
            sSql = "Select Aec_No,Aec_Data,Aed_Entdate,Aec_Entuscode,Nvl(Aec_Approved,'N') Aec_Approved,Aed_Appdate,Aec_Appuscode,Aec_Ltcode "
            sSql += "From Addendumentry "
            sSql += "Where Bmc_Slno = '" & Replace(bmcSlno, "'", "''") & "' And Bmc_Cnt = '" & Replace(bmcCnt, "'", "''") & "' "
            sSql += "And Pd_Code = '" & Replace(pdCode, "'", "''") & "' And Tsc_Pdcodesub = '" & Replace(pdCodesub, "'", "''") & "' "
            If sFrom = "EMR" Then
                sSql += "And Nvl(Aec_Approved,'N') = 'Y' "
            ElseIf sFrom = "Entry" Then
                sSql += "And Nvl(Aec_Approved,'N') = 'N' "
            End If
            sSql += "Order By Aed_Entdate "

            cmd.CommandText = sSql
            Using dtrTemp As OracleDataReader = cmd.ExecuteReader
                dt.Load(dtrTemp)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' After a successful read the connection is already closed, and closing it again here
            ' is allowed.
            con.Close()
            cmd.Dispose()
            con.Dispose()
            oAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns USC_REALNAME, or USC_NAME when the real name is null, for the given user code.
    ''' Appending "" turns a missing row into an empty string, and errors also return "".
    ''' </summary>
    Public Function GetResultVerifiedUsername(ByVal checkeduscode As String) As String
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim sSql = ""
        Dim sResult As String = ""
        Try
            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            cmd.Connection = con
            sSql = " SELECT nvl(USC_REALNAME,USC_NAME) UserName from users where us_code='" + Replace(checkeduscode, "'", "''") + "'"
            cmd.CommandText = sSql
            sResult = cmd.ExecuteScalar & ""
            con.Close()
            Return sResult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
#Region "Comon Remarks"
    ''' <summary>
    ''' Lists active common remarks of type L. The constant chk column set to 'N' gives each row an
    ''' unchecked flag for selection, and a non-blank cr_code narrows the list to that one remark.
    ''' </summary>
    Public Function GetComonRemarks(Optional ByVal cr_code As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim sResult As String = ""
        Try
            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            sClinicalUser = oAppSettings.GetClinicalUser
            cmd.Connection = con
            sSql = "select cr_code,crc_desc,'N' chk "
            sSql += " from CommonRemarks where crc_status='Y' and crc_Type = 'L'"
            If cr_code.Trim.Length > 0 Then
                sSql += " and cr_code='" + Replace(cr_code.Trim, "'", "''") + "' "
            End If

            cmd.CommandText = sSql

            Using dtrTemp As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dtrTemp)
            End Using
            con.Close()

            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("LabResultDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message &
                                       " Exception Source : " & ex.Source & " Error Full" & ex.ToString, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
#Region "Micro agent"
    ''' <summary>
    ''' Returns active micro agents of the given type whose description or alias contains sWord. The
    ''' columns are upper-cased but sWord is not, so only an upper-case sWord matches. An empty
    ''' sWord matches every row with a non-null description or alias.
    ''' </summary>
    Public Function GetMicroAgents(ByVal mType As String, Optional ByVal sWord As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim sResult As String = ""
        Try
            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            cmd.Connection = con
            sSql = "  SELECT MICROAGENT.MA_CODE, "
            ' INITCAP changes only the displayed description; the ORDER BY sorts on the stored
            ' column.
            sSql += "         INITCAP(MICROAGENT.MAC_DESC) MAC_DESC, "
            sSql += "         MICROAGENT.MAC_ALIAS, "
            sSql += "         MICROAGENT.MAC_STATUS, "
            sSql += "         MICROAGENT.US_CODE "
            sSql += "    FROM MICROAGENT "
            sSql += "WHERE MICROAGENT.MAC_STATUS = 'Y' "
            sSql += "AND MICROAGENT.MAC_TYPE = '" + Replace(mType, "'", "''") + "' "
            sSql += "AND (UPPER(MICROAGENT.MAC_DESC) LIKE '%" + Replace(sWord, "'", "''") + "%' OR UPPER(MICROAGENT.MAC_ALIAS) LIKE '%" + Replace(sWord, "'", "''") + "%') "
            sSql += "ORDER BY MICROAGENT.MAC_DESC "
            cmd.CommandText = sSql
            Using dtrTemp As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dtrTemp)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("LabResultDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message &
                                       " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
#Region "Specimen Type"
    ''' <summary>
    ''' Returns up to 50 active specimen types whose code, alias or description contains sWord,
    ''' compared case-sensitively. A non-empty SMCode restricts the list to that code.
    ''' </summary>
    Public Function GetSpecimenTypes(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "", Optional ByVal SMCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim sResult As String = ""
        Try
            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            sClinicalUser = oAppSettings.GetClinicalUser
            cmd.Connection = con

            sSql = "   SELECT ST_CODE, STC_DESC, STC_ALIAS, SM_CODE "
            sSql += "    FROM SPECIMENTYPE "
            sSql += "   WHERE STC_STATUS = 'Y' "
            sSql += "         AND (ST_CODE LIKE '%" & Replace(sWord, "'", "''") & "%' OR STC_ALIAS LIKE '%" & Replace(sWord, "'", "''") & "%' OR STC_DESC LIKE '%" & Replace(sWord, "'", "''") & "%') "

            If Len(SMCode) > 0 Then
                sSql += "   AND SM_CODE = '" + Replace(SMCode, "'", "''") + "' "
            End If

            sSql += " ORDER BY STC_ALIAS ASC "
            ' Wrapping the sorted query makes ROWNUM cut after sorting, giving the first 50 by
            ' alias. Applying ROWNUM in the inner query would pick 50 rows before the sort.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"

            cmd.CommandText = sSql
            Using dtrTemp As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dtrTemp)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile(String.Concat("", Me.GetType().Name, " - Method Name : ", System.Reflection.MethodBase.GetCurrentMethod().Name, ", Exception Name: ", ex.Message,
                                       " Exception Source : ", ex.Source), Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#Region "Get Type 7 Patient Info"
    ''' <summary>
    ''' Returns the patient, doctor, hospital, location and speciality header for one bill. An empty
    ''' BillBookNo raises an exception that the Catch logs, so the method returns Nothing.
    ''' </summary>
    Public Function GetType7HeaderDetailsForResultScreen(ByVal BillBookNo As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""
        Dim sResult As String = ""

        Try
            'Bill Book No Validation
            If Len(BillBookNo) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If

            With con
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With
            sClinicalUser = oAppSettings.GetClinicalUser
            cmd.Connection = con

            sSql = "SELECT B.BM_NO, B.PT_NO PatientNo, "
            ' Joins the salutation alias and name and collapses a doubled dot, e.g. an alias "Mr."
            ' gives "Mr.. John", which becomes "Mr. John" after INITCAP.
            sSql += "REPLACE (INITCAP (S.SAC_ALIAS || '. ' || B.PTC_NAME), '..', '.') "
            sSql += "PatientName, "
            sSql += "INITCAP ('Dr. ' || D.DOC_NAME) DoctorName, B.DO_CODE DoctorCode, "
            ' Sex codes other than M or F give an empty name, which Oracle stores as null.
            sSql += "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female',  '') PatientSexName, B.PTC_SEX PatientSexCode, "
            sSql += "B.PTN_YEARAGE "
            ' Builds the age text from the three stored parts, e.g. 5, 3 and 2 become "5 Years, 3
            ' Months, 2 Days"; the parts are also returned separately.
            sSql += "|| ' Years, ' "
            sSql += "|| B.PTN_MONTHAGE "
            sSql += "|| ' Months, ' "
            sSql += "|| B.PTN_DAYAGE "
            sSql += "|| ' Days' "
            sSql += "PatientAge, B.PTN_YEARAGE, B.PTN_MONTHAGE,  B.PTN_DAYAGE , "
            sSql += "INITCAP(M.MHC_DESC) HospitalName, "
            sSql += "B.MH_CODE HospitalCode, "
            sSql += "B.BMC_SLNO BillBookNo, "
            sSql += " DECODE(B.BMC_IPOP,'I','IP','OP') LOCATIONTYPE, "
            ' The location is the nursing station of the bed on the admission matching the bill's
            ' IP_NO, and is null when no admission matches.
            sSql += " INITCAP((select N.NSC_DESC from BED BD,  IPADMISS I, NURSTATION N where BD.BD_CODE=I.BD_CODE and BD.NS_CODE=N.NS_CODE and I.IP_NO=B.IP_NO)) LOCATIONNAME, "
            sSql += " SP.SP_CODE, INITCAP(SP.SPC_DESC) SPECIALITYNAME, "
            sSql += " SP.DP_CODE, INITCAP(DP.DPC_DESC) DEPARTMENT "
            sSql += "FROM BillMast B, "
            sSql += "Doctor D, "
            sSql += "Salutation S, "
            sSql += "MultiHospital M, SPECIALITY SP, DEPARTMENT DP "
            ' These are inner joins, so a bill lacking a matching doctor, salutation, speciality,
            ' department or hospital returns no row.
            sSql += "WHERE B.DO_CODE = D.DO_CODE "
            sSql += "AND S.SA_CODE = B.SA_CODE "
            sSql += " AND SP.SP_CODE=D.SP_CODE "
            sSql += " AND DP.DP_CODE=SP.DP_CODE "
            sSql += "AND M.MH_CODE = B.MH_CODE "
            sSql += "AND B.BMC_SLNO = '" + Replace(BillBookNo, "'", "''") + "' "

            cmd.CommandText = sSql
            Using dtrTemp As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dtrTemp)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("LabResultDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message &
                                       " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

End Class
