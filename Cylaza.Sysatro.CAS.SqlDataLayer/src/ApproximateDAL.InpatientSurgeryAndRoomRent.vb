' Reads inpatient billing figures from an Oracle database through OleDb, and normalises typed
' patient numbers. Every method opens its own connection from the AppSettings connection string
' and binds positional "?" parameters in the order they are added. Each loads the reader into a
' DataTable, or builds a string. On any exception a method logs the message with the current
' request's raw URL through SaveTextToFile and returns Nothing, so callers must test for Nothing.
' The methods share no state, but they read HttpContext.Current and so expect to run inside a web
' request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class ApproximateDAL




    ''' <summary>
    ''' Sums PDN_AMOUNT, with nulls counted as zero, over the surgery rows for one inpatient number
    ''' and code. Because the code is both filtered and grouped on, the table holds one row (AMOUNT,
    ''' POC_MHCODE) or, when nothing matches, no rows at all rather than a zero.
    ''' </summary>
    Public Function GetInpatientPatOtherSurgeryDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim lsSQLQuery As String = ""
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dt_Admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            lsSQLQuery = "SELECT SUM (NVL (PATSUROTHER.PDN_AMOUNT, 0)) AMOUNT, "
            lsSQLQuery = lsSQLQuery & "  POC_MHCODE "
            lsSQLQuery = lsSQLQuery & "FROM patsurother "
            lsSQLQuery = lsSQLQuery & "WHERE patsurother.SR_SLNO IN "
            lsSQLQuery = lsSQLQuery & "  (SELECT PATSURGERY.SR_SLNO "
            lsSQLQuery = lsSQLQuery & "  FROM PATSURGERY "
            lsSQLQuery = lsSQLQuery & "  WHERE (PATSURGERY.IP_NO            = ?) "
            ' Only uncancelled surgeries count; NVL maps a null dmc_slno to a single space, so
            ' both null and ' ' pass the blank test.
            lsSQLQuery = lsSQLQuery & "  AND (PATSURGERY.SRC_CANCEL        IS NULL) "
            lsSQLQuery = lsSQLQuery & "  AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            ' TRUNC drops the time of srd_date, so a surgery dated today still passes against
            ' sysdate, which carries the current time.
            lsSQLQuery = lsSQLQuery & "  AND TRUNC (patsurgery.srd_date)   <=sysdate  and POC_MHCODE=? "
            lsSQLQuery = lsSQLQuery & "  ) "
            lsSQLQuery = lsSQLQuery & "GROUP BY POC_MHCODE"
            objOleDbCommand.CommandText = lsSQLQuery
            ' OleDb ignores the "?" names and binds by position, so the IP number must be added
            ' before the code to match the placeholders. A Nothing ipno makes Trim throw, which
            ' ends in the catch and returns Nothing.
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = ipno.Trim
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(MhCode)
            ' The reader is disposed before the connection is closed; Close is reached only on
            ' success, while Finally disposes both objects on every path.
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_Admit.Load(odrReader)
            End Using
            objOleDbConnection.Close()
            Return dt_Admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns net surgery charges for one inpatient number and code: each detail row gives amount
    ''' minus discount minus copayment, with nulls as zero, e.g. 5000 - 500 - 1000 = 3500. It
    ''' applies the same surgery filters as the other-charges query, and it likewise returns no row
    ''' rather than zero when nothing matches.
    ''' </summary>
    Public Function GetInpatientPatSurgeryDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim lsSQLQuery As String = ""
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dt_Admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            lsSQLQuery = "SELECT SUM ( (NVL (PATSURDETL.SRN_AMOUNT, 0) - NVL (patsurdetl.srn_discount, 0)) - NVL (patsurdetl.RPN_COPAYMENT, 0)) AMOUNT, "
            lsSQLQuery = lsSQLQuery & "  PDC_MHCODE "
            lsSQLQuery = lsSQLQuery & "FROM PATSURDETL "
            lsSQLQuery = lsSQLQuery & "WHERE PATSURDETL.SR_SLNO IN "
            lsSQLQuery = lsSQLQuery & "  (SELECT PATSURGERY.SR_SLNO "
            lsSQLQuery = lsSQLQuery & "  FROM PATSURGERY "
            lsSQLQuery = lsSQLQuery & "  WHERE (PATSURGERY.IP_NO            = ?) "
            lsSQLQuery = lsSQLQuery & "  AND (PATSURGERY.SRC_CANCEL IS NULL) "
            lsSQLQuery = lsSQLQuery & "  AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            lsSQLQuery = lsSQLQuery & "  AND TRUNC (patsurgery.srd_date)   <= sysdate  and PDC_MHCODE=? "
            lsSQLQuery = lsSQLQuery & "  ) "
            lsSQLQuery = lsSQLQuery & "GROUP BY PDC_MHCODE"
            objOleDbCommand.CommandText = lsSQLQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = ipno.Trim
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(MhCode)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_Admit.Load(odrReader)
            End Using
            objOleDbConnection.Close()
            Return dt_Admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals daily room rent for one inpatient number and code over allocations whose BDC_HOUR is
    ''' 'N' or null; hourly rows go to GetInpatientRMalltDetails instead. Each row contributes its
    ''' rate times the whole days between occupation and release.
    ''' </summary>
    Public Function GetInpatientRoomRentDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim lsSQLQuery As String = ""
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dt_Admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' Oracle date subtraction yields fractional days, and TRUNC keeps the whole part: rate
            ' 1200 over 3.25 days gives 1200 * 3 = 3600. When no release date is set, the day
            ' after now is used, so an allocation begun 2.5 days ago counts TRUNC(3.5) = 3 days.
            lsSQLQuery = "SELECT SUM ( (RR.RDN_AMOUNT * (TRUNC ( NVL (RMD_RELESEDATE, TO_CHAR (SYSDATE + 1)) - (RM.RMD_OCCUPDATE))))) AS AMOUNT, "
            lsSQLQuery = lsSQLQuery & "  RM.RMC_MHCODE "
            lsSQLQuery = lsSQLQuery & "FROM rmrentdetl RR, "
            lsSQLQuery = lsSQLQuery & "  RMALL RM "
            lsSQLQuery = lsSQLQuery & "WHERE RR.IP_NO             = RM.IP_NO "
            lsSQLQuery = lsSQLQuery & "AND RR.RM_slno             = RM.RM_slno "
            ' NVL makes a null flag count as 'N', so together with the 'Y' filter in the hourly
            ' query every allocation row falls into exactly one of the two totals.
            lsSQLQuery = lsSQLQuery & "AND NVL (RM.BDC_HOUR, 'N') = 'N' "
            lsSQLQuery = lsSQLQuery & "AND RM.IP_NO               = ? "
            lsSQLQuery = lsSQLQuery & "AND RM.RMC_MHCODE          = ? "
            lsSQLQuery = lsSQLQuery & "GROUP BY RM.RMC_MHCODE"
            objOleDbCommand.CommandText = lsSQLQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = ipno.Trim
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(MhCode)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_Admit.Load(odrReader)
            End Using
            objOleDbConnection.Close()
            Return dt_Admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals hourly room rent (BDC_HOUR = 'Y') for one inpatient number and code. A row with a
    ''' zero or null hour rate contributes its flat RDN_AMOUNT. Otherwise it contributes the hour
    ''' rate times the elapsed date difference, with BDC_MINHOUR as a floor.
    ''' </summary>
    Public Function GetInpatientRMalltDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim lsSQLQuery As String = ""
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dt_Admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            lsSQLQuery = "SELECT SUM ( DECODE ( NVL (RD.RDN_HOURRATE, 0), 0, RD.RDN_AMOUNT, "
            lsSQLQuery = lsSQLQuery & "  CASE "
            ' The elapsed value here is the raw date difference, untruncated. With minimum 4 and
            ' rate 100, a difference of 2 bills 4 * 100 = 400, while a difference of 6 bills 600.
            ' An open allocation measures to the day after now.
            lsSQLQuery = lsSQLQuery & "    WHEN (NVL (RM.BDC_MINHOUR, 0) > (NVL (RMD_RELESEDATE, TO_CHAR (SYSDATE + 1)) - (RM.RMD_OCCUPDATE))) "
            lsSQLQuery = lsSQLQuery & "    THEN (NVL (RM.BDC_MINHOUR, 0)                                          * NVL (RD.RDN_HOURRATE, 0)) "
            lsSQLQuery = lsSQLQuery & "    ELSE (NVL ( (NVL (RMD_RELESEDATE, TO_CHAR (SYSDATE                     + 1)) - (RM.RMD_OCCUPDATE)), 0) * NVL (RD.RDN_HOURRATE, 0)) "
            lsSQLQuery = lsSQLQuery & "  END)) AMOUNT, "
            lsSQLQuery = lsSQLQuery & "  RM.RMC_MHCODE "
            lsSQLQuery = lsSQLQuery & "FROM rmrentdetl RD, "
            lsSQLQuery = lsSQLQuery & "  RMALL RM "
            lsSQLQuery = lsSQLQuery & "WHERE (RD.IP_NO            = RM.IP_NO) "
            lsSQLQuery = lsSQLQuery & "AND RD.RM_slno             = RM.RM_slno "
            ' This is the counterpart of the 'N' filter in GetInpatientRoomRentDetails; only rows
            ' explicitly flagged 'Y' are billed here.
            lsSQLQuery = lsSQLQuery & "AND NVL (RM.BDC_HOUR, 'N') = 'Y' "
            lsSQLQuery = lsSQLQuery & "AND RM.IP_NO               = ? "
            lsSQLQuery = lsSQLQuery & "AND RM.RMC_MHCODE          = ?  "
            lsSQLQuery = lsSQLQuery & "GROUP BY RM.RMC_MHCODE"


            objOleDbCommand.CommandText = lsSQLQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = ipno.Trim
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(MhCode)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_Admit.Load(odrReader)
            End Using
            objOleDbConnection.Close()
            Return dt_Admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
#Region "PatientNumber Convert"
    ''' <summary>
    ''' Rewrites a typed patient number into its stored, zero-padded form, using parameters read for
    ''' the session's "HoCode" and the hospital group flag. The first letter may be peeled off as a
    ''' prefix, depending on the generation mode. Any parse failure (a non-numeric part reaching
    ''' CLng, an empty input reaching Asc) or a missing parameter row ends in the catch and returns
    ''' Nothing.
    ''' </summary>
    Public Function PatientNumberConvert(ByVal PatientNo As String) As String
        Dim obj_AppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim dt_Patient As New DataTable
        Dim SQlQuery As String = ""
        Dim ModeVal1 As String = ""
        Dim Criteria As New Criteria
        Dim ModeVal As String, PrefixVal As String, PatPrefixChar As String, HosGroup As String
        Dim nPos As Integer
        Dim HoDtls As New HospitalDto
        Dim objhsDAL As New HospitalDAL
        Dim Prefix1 As String
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            HoDtls = objhsDAL.GetHospital(Criteria)(0)
            SQlQuery = "select nvl(opc_char,'N') opc_char,opc_First,OPC_PTNOSTARTCHAR,nvl(OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE from VW_OPPARAM where MH_CODE=?"

            objOleDbCommand.CommandText = SQlQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(Web.HttpContext.Current.Session("HoCode"))
            Using odrReader = objOleDbCommand.ExecuteReader()
                ' The result of Read is not checked; when no parameter row exists for the code,
                ' GetString throws and the method returns Nothing.
                odrReader.Read()
                ModeVal = odrReader.GetString(0).ToUpper()
                ' When opc_char is "N", the constant first digits and prefix character are ignored
                ' and both become empty strings.
                If ModeVal.Trim <> "N" Then
                    If odrReader.IsDBNull(1) = True Then  '1st constant digit
                        PrefixVal = ""
                    Else
                        PrefixVal = odrReader.GetString(1).ToUpper()
                    End If
                    If odrReader.IsDBNull(2) = True Then  'Prefix char
                        PatPrefixChar = ""
                    Else
                        PatPrefixChar = odrReader.GetString(2).ToUpper()
                    End If
                Else
                    PrefixVal = ""
                    PatPrefixChar = ""
                End If
                ' OPC_PATNOGENMODE defaults to 'D' through NVL; only 'A' triggers the
                ' leading-letter handling below.
                ModeVal1 = odrReader.GetString(3).ToUpper()

            End Using
            ' The hospital query has no placeholder, so the session-code parameter must be cleared
            ' before reusing the command.
            objOleDbCommand.Parameters.Clear()
            ' Only the first row of the hospital table is read; a null group flag counts as 'N'.
            SQlQuery = "select NVL(hospitalGroup,'N') hospitalGroup from hospital"
            objOleDbCommand.CommandText = SQlQuery
            Using odrReader = objOleDbCommand.ExecuteReader()
                odrReader.Read()
                HosGroup = odrReader.GetString(0).ToUpper()
            End Using
            PatientNo = PatientNo.ToUpper()
            Prefix1 = PrefixVal
            ' In mode 'A' a leading A-Z (ASCII 65-90, after ToUpper) becomes the prefix and is
            ' stripped, e.g. "B123" gives prefix "B" and number "123". Without a leading letter
            ' the prefix is "A".
            If ModeVal1 = "A" Then
                If Asc(Left(PatientNo, 1)) >= 65 And Asc(Left(PatientNo, 1)) <= 90 Then
                    Prefix1 = Left(PatientNo, 1)
                    PatientNo = Mid(PatientNo, 2)
                Else
                    Prefix1 = "A"
                End If
            End If

            If ModeVal = "Y" Then
                If IsDBNull(Prefix1) = True Then
                    nPos = InStr(PatientNo, "-")
                    PatientNo = Left(PatientNo, nPos) & Right(Format((CLng(Right(PatientNo, Len(PatientNo) - nPos))), "000000000"), 10 - nPos)
                ElseIf Len(Prefix1) = 2 Then
                    If IsNumeric(Left(PatientNo, 2)) = True Then
                        nPos = InStr(PatientNo, "-")
                        If nPos > 0 Then
                            PatientNo = Left(PatientNo, nPos) & Right(Format((CLng(Right(PatientNo, Len(PatientNo) - nPos))), "000000000"), 10 - nPos)
                        Else
                            ' Without a dash, a grouped hospital uses the prefix character when it
                            ' is non-blank, otherwise the constant prefix; the number is padded to
                            ' 8 digits, e.g. prefix "10" and "4567" give "1000004567".
                            If HosGroup = "Y" Then
                                If IsDBNull(PatPrefixChar) = True Or Len(Trim(PatPrefixChar)) = 0 Then
                                    PatientNo = Prefix1 & Format((CLng(PatientNo)), "00000000")
                                Else
                                    PatientNo = PatPrefixChar & Format((CLng(PatientNo)), "00000000")
                                End If
                            Else
                                PatientNo = Prefix1 & Format((CLng(PatientNo)), "00000000")
                            End If
                        End If
                    Else
                        ' Input that does not start with two digits keeps its own first two
                        ' characters and pads the rest, e.g. "AB12" becomes "AB00000012".
                        Prefix1 = Left(PatientNo, 2)
                        PatientNo = Prefix1 & Format((CLng(Mid(PatientNo, 3, Len(PatientNo)))), "00000000")
                    End If
                Else
                    ' For any other prefix length the number is padded to 9 digits: prefix "7" and
                    ' "55" give "7000000055", while "K55" keeps its own letter and gives
                    ' "K000000055".
                    If IsNumeric(Left(PatientNo, 1)) = True Then
                        PatientNo = Prefix1 & Format((CLng(PatientNo)), "000000000")
                    Else
                        Prefix1 = Left(PatientNo, 1)
                        PatientNo = Prefix1 & Format((CLng(Mid(PatientNo, 2, Len(PatientNo)))), "000000000")
                    End If
                End If
            Else
                ' Outside mode "Y", only inputs shorter than 10 characters are padded; longer ones
                ' return upper-cased as they are. Val reads the leading numeric part, so "12X" in
                ' mode 'D' gives "0000000012", and "B123" in mode 'A' gives "B000000123".
                If Len(PatientNo) < 10 Then 'numeric-non constant
                    If ModeVal1 = "A" Then
                        PatientNo = Prefix1 & Val(PatientNo).ToString.PadLeft(9, "0")
                    Else
                        PatientNo = Val(PatientNo).ToString.PadLeft(10, "0")
                    End If
                End If
            End If

            Return PatientNo
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the admission row for one IP number, with salutation, bed, nursing station and
    ''' doctor columns, limited to rows whose IPC_STATUS and dmc_slno are both null. The amount,
    ''' advance, partbill and req columns are constant zeros, so the table carries those columns for
    ''' callers.
    ''' </summary>
    Public Function GetPatientAdmittedDetails(ByVal ipno As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim SQlQuery As String = ""
        Dim dt_admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            SQlQuery = "   SELECT IPADMISS.PT_NO pt_no,    "
            SQlQuery = SQlQuery & "         SALUTATION.SAC_ALIAS,    "
            SQlQuery = SQlQuery & "         IPADMISS.PTC_PTNAME,IPADMISS.bd_code,    "
            SQlQuery = SQlQuery & "         NURSTATION.NSC_ALIAS,    "
            SQlQuery = SQlQuery & "         BED.BDC_NO  ,  "
            SQlQuery = SQlQuery & "            ipadmiss.ip_no,  "
            SQlQuery = SQlQuery & "            0 amount,  "
            SQlQuery = SQlQuery & "            0 advance,  "
            SQlQuery = SQlQuery & "            0 partbill    ,  "
            SQlQuery = SQlQuery & "            nvl(ipadmiss.ipd_part,'')ipd_part  , "
            SQlQuery = SQlQuery & "            0 req,doctor.doc_name, "
            SQlQuery = SQlQuery & "            IPADMISS.IPD_PART,NURSTATION.NSC_DESC,to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy')IPD_DATE,PTC_SEX, "
            SQlQuery = SQlQuery & "            PTN_DAYAGE, PTN_MONTHAGE, PTN_YEARAGE,cu_code,ptc_loadd1,ptc_loadd2,ptc_loadd3, "
            SQlQuery = SQlQuery & "            nvl(INS_SLNO,'')INS_SLNO ,IPADMISS.DO_CODE,nvl(sc_code,'')sc_code "
            SQlQuery = SQlQuery & "    FROM IPADMISS,    "
            SQlQuery = SQlQuery & "         SALUTATION,    "
            SQlQuery = SQlQuery & "         BED,    "
            SQlQuery = SQlQuery & "         NURSTATION, "
            SQlQuery = SQlQuery & "            DOCTOR   "
            ' These are inner joins, so an admission lacking a matching salutation, bed, doctor or
            ' nursing station row is left out.
            SQlQuery = SQlQuery & "   WHERE ( SALUTATION.SA_CODE = IPADMISS.SA_CODE ) and   "
            SQlQuery = SQlQuery & "         ( BED.BD_CODE = IPADMISS.BD_CODE ) and   "
            SQlQuery = SQlQuery & "         ( DOCTOR.DO_CODE = IPADMISS.DO_CODE ) and     "
            SQlQuery = SQlQuery & "         ( NURSTATION.NS_CODE = BED.NS_CODE ) and  "
            SQlQuery = SQlQuery & "            IPADMISS.IPC_STATUS is null  and ipadmiss.dmc_slno is null and "
            ' IN (?) binds a single value; a comma-separated string passed as ipno is compared as
            ' one literal, not as a list.
            SQlQuery = SQlQuery & "            ipadmiss.ip_no in (?) "
            SQlQuery = SQlQuery & "order by IPADMISS.PT_NO "
            objOleDbCommand.CommandText = SQlQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(ipno)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_admit.Load(odrReader)
            End Using
            Return dt_admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up one product category by code; the table is empty when the code does not exist.
    ''' </summary>
    Public Function GetCategoryDescription(ByVal pccode As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim SQlQuery As String = ""
        Dim dt_admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            SQlQuery = " select pc_code,pcc_desc  from procategory where pc_code=?  "
            objOleDbCommand.CommandText = SQlQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(pccode)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_admit.Load(odrReader)
            End Using
            Return dt_admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every rent detail row for an IP number, with no hourly-flag filter. Nulls are mapped
    ''' to zero or 'N', and the days and cobasedon columns are constants.
    ''' </summary>
    Public Function GetRoomRentAmount(ByVal ipno As String) As DataTable
        Dim obj_AppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        Dim SQlQuery As String = ""
        Dim dt_admit As New DataTable
        Try
            objOleDbConnection.ConnectionString = obj_AppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            SQlQuery = " SELECT nvl(RMRENTDETL.RDN_AMOUNT,0)RDN_AMOUNT, "
            SQlQuery = SQlQuery & "      nvl(RDN_DISCOUNTPER,0)RDN_DISCOUNTPER, "
            ' disamt is zero when the discount percent is zero. Otherwise the percent applies to
            ' the hour rate when that is non-zero, else to the amount: amount 2000 at 10% gives
            ' 200, and hour rate 150 at 10% gives 15.
            SQlQuery = SQlQuery & "   decode(nvl(RDN_DISCOUNTPER,0),0,0,decode(nvl(RMRENTDETL.RDN_HOURRATE,0),0,decode(nvl(RMRENTDETL.RDN_AMOUNT,0),0,0,(RMRENTDETL.RDN_AMOUNT * (RDN_DISCOUNTPER/100))),(RMRENTDETL.RDN_HOURRATE * (RDN_DISCOUNTPER/100)))) disamt, "
            SQlQuery = SQlQuery & "       0.00 days, "
            SQlQuery = SQlQuery & "       RMRENTDETL.PC_CODE, "
            SQlQuery = SQlQuery & "       RMRENTDETL.RM_SLNO, "
            SQlQuery = SQlQuery & "       RMRENTDETL.IP_NO, "
            SQlQuery = SQlQuery & "       RMRENTDETL.BD_CODE, "
            SQlQuery = SQlQuery & "       RMRENTDETL.RT_CODE, "
            SQlQuery = SQlQuery & "       RMRENTDETL.RMC_OCCUPBY, "
            SQlQuery = SQlQuery & "       rmrentdetl.rc_code, "
            SQlQuery = SQlQuery & "       nvl(RDN_HOURRATE,0)RDN_HOURRATE, "
            SQlQuery = SQlQuery & "       NVL (RPC_SCHEME, 'N') RPC_SCHEME, "
            SQlQuery = SQlQuery & "       NVL (RDN_COPER, 0) RDN_COPER, "
            SQlQuery = SQlQuery & "       RDN_ORDER, "
            SQlQuery = SQlQuery & "       'N' cobasedon, "
            SQlQuery = SQlQuery & "       NVL (rmc_minhourtaken, 'N') rmc_minhourtaken, "
            SQlQuery = SQlQuery & "       NVL (rmc_HOUR, 'N') rmc_HOUR, "
            SQlQuery = SQlQuery & "       RM_PKCODE, "
            ' A package code exactly 4 characters long marks the row as a package; a null code has
            ' a null LENGTH and so yields 'N'.
            SQlQuery = SQlQuery & "       DECODE (LENGTH (RM_PKCODE), 4, 'Y', 'N') RM_PAKAGE, "
            SQlQuery = SQlQuery & "       nvl(rdn_hosamount,0)rdn_hosamount, "
            SQlQuery = SQlQuery & "       RMC_RENTSHARETYPE "
            SQlQuery = SQlQuery & "  FROM RMRENTDETL "
            SQlQuery = SQlQuery & " WHERE (RMRENTDETL.IP_NO = ?) "

            objOleDbCommand.CommandText = SQlQuery
            objOleDbCommand.Parameters.Add("?", OleDbType.Char).Value = Convert.ToString(ipno)
            Using odrReader = objOleDbCommand.ExecuteReader()
                dt_admit.Load(odrReader)
            End Using
            Return dt_admit
        Catch ex As Exception
            obj_AppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function
End Class
