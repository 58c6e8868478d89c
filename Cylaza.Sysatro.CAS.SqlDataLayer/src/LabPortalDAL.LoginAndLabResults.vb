' Provides the lab portal's data access: it checks a portal user's login, lists lab and radiology
' results for a bill range, and builds the grid data for result printing. Each method opens its
' own OleDb connection from AppSettings.GetConnectionString, runs Oracle-dialect SQL (NVL,
' outer-join (+), TO_DATE), and disposes the command and connection in its Finally block, so no
' connection state is shared between calls. Errors are written through AppSettings.SaveTextToFile
' with the current request's raw URL. ValidateUser and getLPLabResults then rethrow a plain
' Exception carrying only the message, while GetDataForResultPrint returns Nothing instead.
' GetDataForResultPrint also reads Session("HoCode"), so it needs a live web session.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web


Partial Public Class LabPortalDAL


    ''' <summary>
    ''' Looks up an active portal user by name and checks the password, returning the filled
    ''' LabPortalUserDto or throwing an Exception whose message says what failed ("Enter User Name",
    ''' "Invalid User" or "Invalid Password"). A Nothing UserName or Password fails at Trim or
    ''' ToUpper with a NullReferenceException; that is caught and rethrown with its message like any
    ''' other error.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As LabPortalUserDto
        Const METHOD_NAME As String = "ValidateUser"
        Dim objLabPortalUser As New LabPortalUserDto
        Dim m_AppSettings As New AppSettings
        Dim m_oledbConnection As New OleDbConnection
        Dim m_oledbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim PassWrd As String
        Try
            ' An empty or all-blank name is rejected before any connection is opened.
            If UserName.Trim.Length = 0 Then
                Throw New Exception("Enter User Name")
            End If

            m_oledbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_oledbConnection.Open()
            m_oledbCommand.Connection = m_oledbConnection


            sSql = " select LPN_SLNO, "
            sSql += " LPC_Name "
            sSql += ",LPC_DisplayName   "
            sSql += ",LPC_Mobile        "
            sSql += ",LPC_Email         "
            sSql += ",LPC_UserType      "
            sSql += ",LPN_Active        "
            sSql += ",LPD_EDDate        "
            sSql += ",US_CODE           "
            sSql += ",RH_CODE  			"
            sSql += ", NVL(LPC_DASHBOARD,'N') LPC_DASHBOARD 		"
            sSql += ",NVL(LPC_LABRESULT 	,'N') LPC_LABRESULT	"
            sSql += ",NVL(LPC_LABPRINT    ,'N') LPC_LABPRINT  "
            sSql += ",NVL(LPC_LABDUPLPRINT,'N') LPC_LABDUPLPRINT "
            sSql += ",NVL(LPC_REPORTS,'N') LPC_REPORTS   "
            sSql += ",LPC_password  "
            sSql += ",LABPORTALUSER.MH_CODE  "
            sSql += ",multihospital.MHC_LP_DEFUSCODE  "
            ' The name match is case-insensitive because both sides are upper-cased, and quotes in
            ' the name are doubled to keep the SQL literal intact: O'Neil becomes 'O''NEIL'. The
            ' (+) makes multihospital an outer join, so a user with no matching hospital row is
            ' still found. Only rows with LPN_Active = 1 qualify, and a null LPN_Active counts as
            ' 0.
            sSql += " FROM LABPORTALUSER,multihospital Where LABPORTALUSER.MH_CODE=multihospital.MH_CODE(+)  and upper(LPC_Name) ='" & UserName.Trim.ToUpper.Replace("'", "''") & "' AND NVL(LPN_Active,0)= 1"

            m_oledbCommand.CommandText = sSql
            Using dr As OleDbDataReader = m_oledbCommand.ExecuteReader
                ' No matching row, whether the name is unknown or the user is inactive, ends in
                ' the "Invalid User" branch below.
                If dr.HasRows Then
                    While dr.Read
                        ' The reader works by column ordinal, so the SELECT list above and these
                        ' indexes must stay in the same order.
                        objLabPortalUser.LPN_SLNO = dr.GetValue(0)
                        If Not IsDBNull(dr.IsDBNull(1)) Then
                            objLabPortalUser.LPC_Name = dr.GetString(1)
                        Else
                            objLabPortalUser.LPC_Name = ""
                        End If
                        If Not dr.IsDBNull(2) Then
                            objLabPortalUser.LPC_DisplayName = dr.GetString(2)
                        Else
                            objLabPortalUser.LPC_DisplayName = ""
                        End If

                        If Not dr.IsDBNull(3) Then
                            objLabPortalUser.LPC_Mobile = dr.GetValue(3)
                        Else
                            objLabPortalUser.LPC_Mobile = ""
                        End If

                        If Not dr.IsDBNull(4) Then
                            objLabPortalUser.LPC_Email = dr.GetValue(4)
                        Else
                            objLabPortalUser.LPC_Email = ""
                        End If

                        If Not dr.IsDBNull(5) Then
                            objLabPortalUser.LPC_UserType = dr.GetValue(5)
                        Else
                            objLabPortalUser.LPC_UserType = ""
                        End If
                        If Not dr.IsDBNull(6) Then
                            objLabPortalUser.LPN_Active = dr.GetValue(6)
                        Else
                            objLabPortalUser.LPN_Active = "1"
                        End If
                        If Not dr.IsDBNull(7) Then
                            objLabPortalUser.LPD_EDDate = dr.GetValue(7)
                        Else
                            objLabPortalUser.LPD_EDDate = Nothing
                        End If


                        If Not dr.IsDBNull(8) Then
                            objLabPortalUser.US_CODE = dr.GetValue(8)
                        Else
                            objLabPortalUser.US_CODE = ""
                        End If
                        If Not dr.IsDBNull(9) Then
                            objLabPortalUser.RH_CODE = dr.GetValue(9)
                        Else
                            objLabPortalUser.RH_CODE = ""
                        End If

                        'LPC_DASHBOARD,LPC_LABRESULT ,LPC_LABPRINT,LPC_LABDUPLPRINT ,LPC_REPORTS  
                        If Not dr.IsDBNull(10) Then
                            objLabPortalUser.LPC_DASHBOARD = dr.GetValue(10)
                        Else
                            objLabPortalUser.LPC_DASHBOARD = "N"
                        End If

                        If Not dr.IsDBNull(11) Then
                            objLabPortalUser.LPC_LABRESULT = dr.GetValue(11)
                        Else
                            objLabPortalUser.LPC_LABRESULT = "N"
                        End If

                        If Not dr.IsDBNull(12) Then
                            objLabPortalUser.LPC_LABPRINT = dr.GetValue(12)
                        Else
                            objLabPortalUser.LPC_LABPRINT = "N"
                        End If

                        If Not dr.IsDBNull(13) Then
                            objLabPortalUser.LPC_LABDUPLPRINT = dr.GetValue(13)
                        Else
                            objLabPortalUser.LPC_LABDUPLPRINT = "N"
                        End If

                        If Not dr.IsDBNull(14) Then
                            objLabPortalUser.LPC_REPORTS = dr.GetValue(14)
                        Else
                            objLabPortalUser.LPC_REPORTS = "N"
                        End If

                        ' A stored password that is null is treated as a wrong password rather
                        ' than as an empty one.
                        If dr.IsDBNull(15) Then
                            Throw New Exception("Invalid Password")
                        End If
                        objLabPortalUser.LPC_password = dr.GetValue(15)

                        ' MH_CODE and MHC_LP_DEFUSCODE can be null when the outer join finds no
                        ' hospital row, so both fall back to "".
                        If Not dr.IsDBNull(16) Then
                            objLabPortalUser.MhCode = dr.GetValue(16)
                        Else
                            objLabPortalUser.MhCode = ""
                        End If
                        If Not dr.IsDBNull(17) Then
                            objLabPortalUser.DefLPUserCode = dr.GetValue(17)
                        Else
                            objLabPortalUser.DefLPUserCode = ""
                        End If

                        ' The stored value is trimmed and upper-cased, but the supplied one is
                        ' only upper-cased. Stored "Abc1 " therefore matches a typed "abc1" but
                        ' not "abc1 ". If several rows share the name, each row is checked in
                        ' turn, and the last row's values are the ones returned.
                        If objLabPortalUser.LPC_password.Trim.ToUpper <> Password.ToUpper Then
                            Throw New Exception("Invalid Password")
                        End If

                    End While
                Else

                    Throw New Exception("Invalid User")

                End If
            End Using

            m_oledbConnection.Close()

            Return objLabPortalUser

        Catch ex As Exception
            ' The log line records the declaring type, method name, message and request URL. The
            ' rethrow keeps only ex.Message, so callers see the text but not the original
            ' exception type or stack.
            m_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            m_oledbCommand.Dispose()
            m_oledbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns lab and radiology result rows for the bills of one RH_CODE dated from fdate through
    ''' tdate. Rows come back in bill-date order, then bill, then checked and printed rows first.
    ''' When bmcslno is given, the rows narrow to that bill's pdcode procedure, and only results
    ''' that have been checked are returned. No rows yields an empty list, not Nothing.
    ''' </summary>
    Public Function getLPLabResults(ByVal rhcode As String, ByVal fdate As Date, ByVal tdate As Date, Optional ByVal bmcslno As String = "", Optional ByVal pdcode As String = "") As List(Of LpLabResultData)
        Const Method_Name As String = "getLPLabResults"
        Dim m_AppSettings As New AppSettings
        Dim m_oOleDbConnection As New OleDbConnection
        Dim m_oOleDbCommand As New OleDbCommand
        Dim m_sSql As String = ""
        Dim m_sWhere As String = ""
        Dim m_dt As New DataTable
        Dim oClsFunc As New ClassDbFunctions
        Dim lst As New List(Of LpLabResultData)
        Dim sDtStr As String
        Try
            m_oOleDbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_oOleDbConnection.Open()
            m_oOleDbCommand.Connection = m_oOleDbConnection
            ' The inner query is a UNION ALL of two SELECTs whose sixteen columns must line up by
            ' position. The first takes testresult rows tagged 'LAB'; the second takes SCANRESULT
            ' rows from radiology categories, tagged 'RAD'. BMD_DATE is turned into text here,
            ' which the final ORDER BY has to convert back.
            m_sSql = " SELECT * FROM ( SELECT billmast.BM_NO, "
            m_sSql += "  TO_CHAR(billmast.BMD_DATE,'DD/MM/YYYY')BMD_DATE, "
            m_sSql += "  testresult.PT_NO PT_NO, "
            m_sSql += "initcap(replace(salutation.sac_alias,'.','') || '. ' || billmast.PTC_NAME) PTC_NAME,"
            m_sSql += "  PRODESCRIPTION.PDC_DESC, "
            m_sSql += "  NVL(testresult.TSC_CHECKED,'N') CHECKED, "
            m_sSql += "  NVL(testresult.TSC_PRINTED,'N') PRINTED, "
            m_sSql += "  billmast.BMC_SLNO, "
            m_sSql += "  BILLDETL.BMC_CNT, "
            m_sSql += "  BILLDETL.PD_CODE, "
            m_sSql += "  PRODESCRIPTION.PDC_REPTYPE, "
            m_sSql += "  testresult.TSC_PDCODESUB PDCODESUB, "
            m_sSql += "   testresult.TSC_CHEKUSCODE CHEKUSCODE, "
            m_sSql += "   NULL SCAN_NO, "
            m_sSql += "   'LAB' RESULT_TYPE, "
            m_sSql += "   testresult.SMC_SLNO " 'group testresult
            m_sSql += " FROM testresult,salutation, "
            m_sSql += "  billmast, "
            m_sSql += "  BILLDETL , "
            m_sSql += "  PRODESCRIPTION "
            m_sSql += " WHERE billmast.BMC_SLNO       = BILLDETL.BMC_SLNO "
            m_sSql += " AND   billmast.sa_code = salutation.sa_code "
            m_sSql += " AND testresult.BMC_SLNO       = BILLDETL.BMC_SLNO "
            m_sSql += " AND testresult.BMC_CNT       = BILLDETL.BMC_CNT "
            m_sSql += " AND testresult.PD_CODE        = PRODESCRIPTION.PD_CODE "


            ' OleDb binds ? placeholders by position, not by parameter name. Each AddWithValue
            ' must therefore be made in the same order its ? appears in the finished SQL, across
            ' both halves of the union.
            If rhcode.Trim.Length > 0 Then
                m_sSql += " AND billmast.RH_CODE           =? "
                m_oOleDbCommand.Parameters.AddWithValue("rhcode", rhcode)
            End If
            ' Only the day part of each date is used, padded to 00:00:00 and 23:59:59. Passing the
            ' same day as fdate and tdate thus selects that whole calendar day, whatever time the
            ' Date values carry.
            m_sSql += " AND billmast.BMD_DATE >= to_date('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            m_sSql += " AND billmast.BMD_DATE <= to_date('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "


            ' A bill filter also forces a procedure filter; a Nothing pdcode is bound as "", so
            ' the pd_code comparison then matches nothing.
            If bmcslno.Trim.Length > 0 Then
                m_sSql += " and billmast.BMC_SLNO=? "
                m_oOleDbCommand.Parameters.AddWithValue("bmcslno", bmcslno)
                m_sSql += " and   BILLDETL.pd_code=? "
                m_oOleDbCommand.Parameters.AddWithValue("pdcode", If(pdcode, ""))
                m_sSql += " and   NVL(testresult.TSC_CHECKED,'N')='Y' "
            End If

            ' The radiology half repeats the same RH_CODE, date and bill filters, with its own
            ' second set of parameters.
            m_sSql += " UNION ALL "

            m_sSql += " SELECT billmast.BM_NO, "
            m_sSql += "  TO_CHAR(billmast.BMD_DATE,'DD/MM/YYYY')BMD_DATE, "
            m_sSql += "  SCANRESULT.PT_NO PT_NO, "
            m_sSql += "initcap(replace(salutation.sac_alias,'.','') || '. ' || billmast.PTC_NAME) PTC_NAME,"
            m_sSql += "  PRODESCRIPTION.PDC_DESC, "
            m_sSql += "  NVL(SCANRESULT.SCAN_CHECKED,'N') CHECKED, "
            m_sSql += "  NVL(SCANRESULT.SCAN_PRINTED,'N') PRINTED, "
            m_sSql += "  billmast.BMC_SLNO, "
            m_sSql += "  BILLDETL.BMC_CNT, "
            m_sSql += "  BILLDETL.PD_CODE, "
            m_sSql += "  PRODESCRIPTION.PDC_REPTYPE, "
            m_sSql += "  SCANRESULT.TSC_PDCODESUB PDCODESUB, "
            m_sSql += "   SCANRESULT.SCAN_CHECKUSCODE CHECKUSCODE, "
            m_sSql += "   SCANRESULT.SCAN_NO SCAN_NO, "
            m_sSql += "   'RAD' RESULT_TYPE, "
            ' In Oracle an empty string literal is NULL, so SMC_SLNO is null for radiology rows
            ' and is read back as "" below.
            m_sSql += "   '' SMC_SLNO "
            m_sSql += " FROM SCANRESULT,salutation,  "
            m_sSql += "  billmast, "
            m_sSql += "  BILLDETL , "
            m_sSql += "  PRODESCRIPTION, PROGROUP, PROCATEGORY "
            m_sSql += " WHERE billmast.BMC_SLNO       = BILLDETL.BMC_SLNO "
            m_sSql += " AND   billmast.sa_code = salutation.sa_code "
            m_sSql += " AND SCANRESULT.BMC_SLNO       =BILLDETL.BMC_SLNO "
            m_sSql += " AND SCANRESULT.PD_CODE        = PRODESCRIPTION.PD_CODE "
            m_sSql += "  AND BILLDETL.BMC_CNT          =SCANRESULT.BMC_CNT"
            m_sSql += " AND BILLDETL.pd_code       =SCANRESULT.pd_code "
            m_sSql += " AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
            m_sSql += " AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            ' Only procedures whose group belongs to a category of type 'R' count as radiology
            ' results.
            m_sSql += " AND PROCATEGORY.PCC_TYPE='R' "

            If rhcode.Trim.Length > 0 Then
                m_sSql += " AND billmast.RH_CODE           =? "
                m_oOleDbCommand.Parameters.AddWithValue("rhcode2", rhcode)
            End If
            m_sSql += " AND billmast.BMD_DATE >= to_date('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            m_sSql += " AND billmast.BMD_DATE <= to_date('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "

            If bmcslno.Trim.Length > 0 Then
                m_sSql += " and billmast.BMC_SLNO=? "
                m_oOleDbCommand.Parameters.AddWithValue("bmcslno2", bmcslno)
                m_sSql += " and   BILLDETL.pd_code=? "
                m_oOleDbCommand.Parameters.AddWithValue("pdcode2", If(pdcode, ""))
                m_sSql += " and   NVL(SCANRESULT.SCAN_CHECKED,'N')='Y' "
            End If

            ' Scan rows carrying a sub-procedure code are left out, so each radiology row stands
            ' for the whole scan.
            m_sSql += " AND SCANRESULT.TSC_PDCODESUB IS NULL "
            ' BMD_DATE is text at this level, so it is parsed back with TO_DATE to sort by real
            ' date. Sorting the text itself would put a "02/…" date before "15/…" regardless of
            ' month or year. DESC on CHECKED and PRINTED puts 'Y' ahead of 'N' within a bill.
            m_sSql += "    ) order by TO_DATE(BMD_DATE,'DD/MM/YYYY'),BMC_SLNO,CHECKED DESC,PRINTED DESC  "


            m_oOleDbCommand.CommandText = m_sSql
            Dim dt1 As New DataTable
            Using drBill As OleDbDataReader = m_oOleDbCommand.ExecuteReader()
                dt1.Load(drBill)
            End Using

            ' Fields are read by ordinal in the union's column order, using "" for nulls, so the
            ' two SELECT lists and these indexes must change together.
            Using odr As OleDbDataReader = m_oOleDbCommand.ExecuteReader
                If odr.HasRows Then

                    While odr.Read

                        Dim obj As New LpLabResultData

                        If Not odr.IsDBNull(0) Then
                            obj.Billno = odr.GetString(0)
                        Else
                            obj.Billno = ""
                        End If
                        If Not odr.IsDBNull(1) Then
                            ' The bill date comes back as dd/MM/yyyy text and is handed to
                            ' ClassDbFunctions.ConvertToDate with that same pattern, with
                            ' obj.BillDate as its target.
                            oClsFunc.ConvertToDate(odr.GetString(1), obj.BillDate, "dd/MM/yyyy")
                        Else
                            obj.BillDate = Date.MinValue
                        End If
                        If Not odr.IsDBNull(2) Then
                            obj.PtNo = odr.GetString(2)
                        Else
                            obj.PtNo = ""
                        End If
                        If Not odr.IsDBNull(3) Then
                            obj.PtName = odr.GetString(3)
                        Else
                            obj.PtName = ""
                        End If
                        If Not odr.IsDBNull(4) Then
                            obj.ProcedureName = odr.GetString(4)
                        Else
                            obj.ProcedureName = ""
                        End If
                        If Not odr.IsDBNull(5) Then
                            obj.ProcedureComplete = odr.GetString(5)
                        Else
                            obj.ProcedureComplete = ""
                        End If
                        If Not odr.IsDBNull(6) Then
                            obj.ProcedurePrinted = odr.GetString(6)
                        Else
                            obj.ProcedurePrinted = ""
                        End If
                        If Not odr.IsDBNull(7) Then
                            obj.BMC_SLNO = odr.GetString(7)
                        Else
                            obj.BMC_SLNO = ""
                        End If
                        If Not odr.IsDBNull(8) Then
                            obj.BMC_CNT = odr.GetString(8)
                        Else
                            obj.BMC_CNT = ""
                        End If
                        If Not odr.IsDBNull(9) Then
                            obj.PD_CODE = odr.GetString(9)
                        Else
                            obj.PD_CODE = ""
                        End If
                        If Not odr.IsDBNull(10) Then
                            obj.PDC_REPTYPE = odr.GetString(10)
                        Else
                            obj.PDC_REPTYPE = ""
                        End If

                        If Not odr.IsDBNull(11) Then
                            obj.pdsubcode = odr.GetString(11)
                        Else
                            obj.pdsubcode = ""
                        End If

                        If Not odr.IsDBNull(12) Then
                            obj.CHEKUSCODE = odr.GetString(12)
                        Else
                            obj.CHEKUSCODE = ""
                        End If
                        ' SCAN_NO goes through GetValue().ToString rather than GetString, so a
                        ' non-text scan number is turned into its text form.
                        If Not odr.IsDBNull(13) Then
                            obj.SCAN_NO = odr.GetValue(13).ToString
                        Else
                            obj.SCAN_NO = ""
                        End If

                        ' RESULT_TYPE is a literal 'LAB' or 'RAD' in both union halves, so it is
                        ' read without a null check.
                        obj.RES_TYPE = odr.GetString(14)
                        If Not odr.IsDBNull(15) Then
                            obj.SMC_SLNO = odr.GetString(15)
                        Else
                            obj.SMC_SLNO = ""
                        End If

                        lst.Add(obj)
                    End While

                End If
            End Using
            Return lst


        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            m_oOleDbCommand.Dispose()
            m_oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds the result-print grid: one row per bill, patient and print state for tests in a date
    ''' range, returned as a DataTable. On any error it logs and returns Nothing instead of
    ''' throwing, so callers must check for Nothing. DateFilterType "V" filters on the result check
    ''' date, while any other value filters on the bill date. sFilterDt is appended verbatim as a
    ''' WHERE condition on the outer query's columns.
    ''' </summary>
    Public Function GetDataForResultPrint(ByVal FromDate As Date, ByVal ToDate As Date, ByVal RhCode As String, Optional ByVal PgCodes As String = "", Optional ByVal DateFilterType As String = "B", Optional ByVal sFilterDt As String = "", Optional ByVal sPtno As String = "") As DataTable
        Dim m_AppSettings As New AppSettings
        Dim m_OledbConnection As New OleDbConnection
        Dim m_OledbCommand As New OleDbCommand
        Dim dTResultPrint As New DataTable
        Dim m_sSql As String = ""

        Try
            m_OledbConnection.ConnectionString = m_AppSettings.GetConnectionString()
            m_OledbConnection.Open()
            m_OledbCommand.Connection = m_OledbConnection

            ' Reads the current hospital's MHC_LABTGWISEFILTER flag, using the session's HoCode; a
            ' null flag counts as 'Y'. The flag decides below whether PgCodes restricts the rows.
            m_sSql = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER FROM MULTIHOSPITAL WHERE MH_CODE = ?"
            m_OledbCommand.Parameters.AddWithValue("HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
            m_OledbCommand.CommandText = m_sSql
            Dim OblLabTgwiseFilter As Object = m_OledbCommand.ExecuteScalar
            ' The same command object is reused for the main query, so the HoCode parameter must
            ' be cleared first. Otherwise it would bind to the first ? of the next statement.
            m_OledbCommand.Parameters.Clear()
            m_sSql = ""
            m_sSql = " SELECT * FROM ( "
            ' Rows are grouped per bill, patient and print or check state. Salutation, service
            ' number, clinic alias, clinic description and a fallback mobile number are fetched by
            ' scalar subqueries rather than joins.
            m_sSql += "   SELECT TESTRESULT.TSC_MHCODE,billmast.mh_code,(SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO    =TESTRESULT.pt_no ) PTC_SERVNO, "
            m_sSql += "         TESTRESULT.BMC_SLNO, "
            m_sSql += "         BILLMAST.BM_NO, "
            m_sSql += "         BILLMAST.BMD_DATE, "
            m_sSql += "          (SELECT SALUTATION.SAC_ALIAS||'.' FROM SALUTATION,PATIENT WHERE PATIENT.PT_NO=TESTRESULT.PT_NO AND PATIENT.SA_CODE=SALUTATION.SA_CODE)||BILLMAST.PTC_NAME PTC_NAME, "
            m_sSql += "         'N' r_protect, "
            m_sSql += "         'N' select_flg, "
            m_sSql += "         TESTRESULT.PT_NO, "
            m_sSql += "         'N' SELECT_ALL, "
            m_sSql += "         BILLMAST.BMC_IPOP, "
            ' MAX picks the highest urgency code in the group, and a group with no urgency value
            ' at all reports 'L'.
            m_sSql += "         NVL(MAX (TSC_URGENT),'L') TSC_URGENT, "
            m_sSql += "         BILLMAST.IP_NO, "
            m_sSql += "         BILLMAST.BMC_CACR, "
            m_sSql += "         MAX (NVL (BMC_MLC, 'N')) PTC_MLC, "
            m_sSql += "         MAX (NVL (TTC_PTTYPE, 'NO')) PTC_PTTYPE, "
            ' verify_status counts the tests in the group that are not yet checked. For example,
            ' three tests with two checked give 1, and 0 means every test in the group is
            ' verified.
            m_sSql += "         SUM (CASE WHEN TESTRESULT.TSC_CHECKED = 'Y' THEN 0 ELSE 1 END) "
            m_sSql += "            verify_status,TESTRESULT.TSC_PRINTED,(SELECT MHC_ALIAS FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = billmast.mh_code) CLINIC,(SELECT MHC_DESC FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = billmast.mh_code) MHC_DESC,BMC_PTCODE,TESTRESULT.SMC_SLNO, "
            m_sSql += "            NVL (BILLMAST.BMC_MOBILENO,"
            m_sSql += "          (SELECT patient.PTC_MOBILE"
            m_sSql += "        FROM(patient)"
            m_sSql += "            WHERE patient.pt_no = TESTRESULT.PT_NO))"
            m_sSql += "        AS MOBILE,NVL(TESTRESULT.TSC_TESTOUTSIDEREMARKS, '') TSC_TESTOUTSIDEREMARKS,TSC_CHECKED "
            m_sSql += "    FROM TESTRESULT, BILLMAST "
            m_sSql += "   WHERE (TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO) "

            ' Unlike getLPLabResults, both bounds keep the hour and minute of FromDate and ToDate
            ' (HH24:MI). Callers wanting whole days must pass 00:00 and 23:59 themselves.
            If DateFilterType.Trim = "V" Then
                m_sSql += "         AND (( (TESTRESULT.TSD_CHECKDATE) >= TO_DATE('" + New ClassDbFunctions().GetDateString(FromDate, "dd/MM/yyyy HH:mm") + "','dd/MM/yyyy HH24:MI')) "
                m_sSql += "              AND ( (TESTRESULT.TSD_CHECKDATE) <= TO_DATE('" + New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy HH:mm") + "','dd/MM/yyyy HH24:MI')) "
            Else
                m_sSql += "         AND (( (BILLMAST.BMD_DATE) >= TO_DATE('" + New ClassDbFunctions().GetDateString(FromDate, "dd/MM/yyyy HH:mm") + "','dd/MM/yyyy HH24:MI')) "
                m_sSql += "              AND ( (BILLMAST.BMD_DATE) <= TO_DATE('" + New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy HH:mm") + "','dd/MM/yyyy HH24:MI')) "
            End If


            ' When the DefaultAllInLabResultPrint setting is missing or 0, only results marked
            ' entered ('Y') are listed. Any other value also admits 'N', 'J' and null entries,
            ' with null treated as 'N'.
            Dim sDefaultAllInLabResultPrint As String = System.Configuration.ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")
            If IsNothing(sDefaultAllInLabResultPrint) Then
                sDefaultAllInLabResultPrint = 0
            End If
            If sDefaultAllInLabResultPrint = 0 Then
                m_sSql += "             AND TESTRESULT.TSC_ENTERED = 'Y'  "
            Else
                m_sSql += "             AND (NVL(TESTRESULT.TSC_ENTERED,'N') IN ('Y','N','J'))  "
            End If
            ' The closing parenthesis ends the group opened with the date condition, so the date,
            ' entered and not-cancelled tests form one bracketed block. The optional filters that
            ' follow are ANDed after it.
            m_sSql += "             AND BILLMAST.BMC_CANCEL is null  )"
            ' The patient number and RH_CODE are bound positionally in this order, matching their
            ' ? placeholders.
            If sPtno <> "" Then
                m_sSql += "   AND BILLMAST.PT_NO=? "
                m_OledbCommand.Parameters.AddWithValue("sPtno", sPtno)
            End If

            If RhCode.Trim.Length > 0 Then
                m_sSql += " AND billmast.RH_CODE           =? "
                m_OledbCommand.Parameters.AddWithValue("RhCode", RhCode)
            End If

            ' The group filter applies only when PgCodes is non-empty and the hospital flag read
            ' above is 'Y'.
            If PgCodes <> "" AndAlso OblLabTgwiseFilter = "Y" Then
                ' Quotes are stripped, a trailing comma is dropped, and each code is wrapped in
                ' quotes. For example, "G1,G2," becomes 'G1','G2', producing TESTRESULT.PG_CODE IN
                ' ('G1','G2').
                PgCodes = "'" & PgCodes.Replace("'", "").TrimEnd(",") .Replace(",", "','") & "'"
                m_sSql += " AND TESTRESULT.PG_CODE IN (" & PgCodes & ")  "
            End If

            m_sSql += "GROUP BY TESTRESULT.TSC_MHCODE,billmast.mh_code, "
            m_sSql += "         TESTRESULT.BMC_SLNO, "
            m_sSql += "         BILLMAST.BM_NO, "
            m_sSql += "         BILLMAST.BMC_CACR, "
            m_sSql += "         BILLMAST.BMD_DATE, "
            m_sSql += "         TESTRESULT.PT_NO, "
            m_sSql += "         BILLMAST.PTC_NAME, "
            m_sSql += "         BILLMAST.BMC_IPOP, "
            m_sSql += "         BILLMAST.IP_NO,TESTRESULT.TSC_PRINTED,BMC_PTCODE,TESTRESULT.SMC_SLNO,"
            m_sSql += "         BILLMAST.BMC_MOBILENO,TESTRESULT.TSC_TESTOUTSIDEREMARKS,TSC_CHECKED,Testresult.Pdc_Testreptype "
            m_sSql += "            ORDER BY  BILLMAST.BMD_DATE desc "
            m_sSql += " ) "
            ' sFilterDt is inserted as raw SQL with no parameters, and it may only reference
            ' columns exposed by the inner SELECT.
            If sFilterDt.Trim.Length > 0 Then
                m_sSql += " WHERE "
                m_sSql += sFilterDt
            End If

            m_sSql += "            ORDER BY  BMD_DATE desc "

            m_OledbCommand.CommandText = m_sSql

            Using oDr As OleDbDataReader = m_OledbCommand.ExecuteReader()
                dTResultPrint.Load(oDr)
            End Using
            m_OledbConnection.Close()
            Return dTResultPrint

        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returning Nothing here, rather than rethrowing, is this method's failure signal; the
            ' message is available only in the log.
            Return Nothing
        Finally
            m_OledbCommand.Dispose()
            m_OledbConnection.Dispose()
        End Try
    End Function

End Class
