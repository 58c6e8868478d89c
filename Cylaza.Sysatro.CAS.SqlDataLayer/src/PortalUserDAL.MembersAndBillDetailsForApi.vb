' Serves API callers with data access for portal accounts and hospital bills: it edits, adds and
' deletes the patient members linked to a portal user, and it reads lab, outside-lab and radiology
' bill lines. Each method opens its own OleDb connection from the AppSettings connection string
' and builds its SQL text by concatenation, doubling single quotes in string inputs. The three
' write methods run their statements inside one transaction and roll it back when an exception
' occurs. Every method logs exceptions through AppSettings.SaveTextToFile, using the current HTTP
' request's raw URL, and returns False or Nothing instead of rethrowing. The methods share no
' state, so they can be called in any order.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.CoreObject
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Applies profile edits to one member of a portal user. Member "1" is handled as the account
    ''' holder, so its PORTALUSER display name changes together with its PORTALPATIENTS row. The
    ''' test is an exact match made before trimming, so " 1" takes the other branch. Returns True
    ''' only when a PORTALPATIENTS row with the given user and member keys is found after the
    ''' commit. For example, userId "15" with memberId "2" updates the patient row only and returns
    ''' False if that pair has no row.
    ''' </summary>
    Public Function UpdateUsersForMobapi(ByVal userId As String, ByVal memberId As String, _
                                   ByVal sName As String, _
                                   ByVal sGender As String, _
                                   ByVal sAddress1 As String, ByVal sAddress2 As String, _
                                   ByVal sAddress3 As String, ByVal sAddress4 As String, _
                                   ByVal sPinCode As String, ByVal sSaCode As String) As Boolean
        Dim AppSettings As New AppSettings()
        Dim OleDbTransaction As OleDbTransaction
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            ' Both updates share one transaction, so the display name and the patient row change
            ' together or neither changes.
            OleDbTransaction = OleDbConnection.BeginTransaction
            OleDbCommand.Transaction = OleDbTransaction
            If memberId = "1" Then
                ' update member name same as user name 
                Sql = "update portaluser set PUC_DISPLAYNAME='" & sName.ToUpper().Trim().Replace("'", "''") & "' where pun_slno='" & userId.ToUpper().Trim().Replace("'", "''") & "'"
                OleDbCommand.CommandText = Sql
                OleDbCommand.ExecuteNonQuery()

                ' update patient name also
                Sql = "update portalpatients set ptc_name='" & sName.ToUpper().Trim().Replace("'", "''") & "',ptc_add1='" & sAddress1.Trim().Replace("'", "''") & "',ptc_loadd2='" & sAddress2.Trim().Replace("'", "''") & "',ptc_loadd3='" & sAddress3.Trim().Replace("'", "''") & "',ptc_loadd4='" & sAddress4.Trim().Replace("'", "''") & "',ptc_sex='" & Replace(sGender, "'", "''") & "',sa_code='" & Replace(sSaCode, "'", "''") & "',ptc_lopin='" & sPinCode.Trim().Replace("'", "''") & "' where pun_slno='" & userId.ToUpper().Trim().Replace("'", "''") & "' and ppn_memberslno='" & memberId.ToUpper().Trim().Replace("'", "''") & "'"
                OleDbCommand.CommandText = Sql
                OleDbCommand.ExecuteNonQuery()
            Else
                ' Same patient-row update as the member "1" branch, without the PORTALUSER display
                ' name change.
                Sql = "update portalpatients set ptc_name='" & sName.ToUpper().Trim().Replace("'", "''") & "',ptc_add1='" & sAddress1.Trim().Replace("'", "''") & "',ptc_loadd2='" & sAddress2.Trim().Replace("'", "''") & "',ptc_loadd3='" & sAddress3.Trim().Replace("'", "''") & "',ptc_loadd4='" & sAddress4.Trim().Replace("'", "''") & "',ptc_sex='" & Replace(sGender, "'", "''") & "',sa_code='" & Replace(sSaCode, "'", "''") & "',ptc_lopin='" & sPinCode.Trim().Replace("'", "''") & "' where pun_slno='" & userId.ToUpper().Trim().Replace("'", "''") & "' and ppn_memberslno='" & memberId.ToUpper().Trim().Replace("'", "''") & "'"
                OleDbCommand.CommandText = Sql
                OleDbCommand.ExecuteNonQuery()
            End If
            ' The changes are committed before the existence check below, so a False result from
            ' that check does not undo them.
            OleDbTransaction.Commit()
            ' Looks up the row by the same trimmed, upper-cased user and member keys that the
            ' UPDATE used.
            Sql = "select * from portalpatients where pun_slno='" & userId.ToUpper().Trim().Replace("'", "''") & "' and ppn_memberslno='" & memberId.ToUpper().Trim().Replace("'", "''") & "'"
            OleDbCommand.CommandText = Sql
            Using OleDbDataReader As OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(OleDbDataReader)
            End Using
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' This guard covers a failure before BeginTransaction, when the transaction variable
            ' is still Nothing. It also covers a failure after Commit, when the transaction's
            ' Connection is Nothing and Rollback is skipped.
            If OleDbTransaction IsNot Nothing AndAlso OleDbTransaction.Connection IsNot Nothing Then
                If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            End If
            ' The exception is logged and swallowed; the caller sees only False, with no detail.
            AppSettings.SaveTextToFile("Method : " &
                        Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                        Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                        HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            ' The Finally block runs on every path, including after the Return statements inside
            ' Try.
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds a new patient member under userId and returns the new member serial number, computed
    ''' from the user's existing members. If any exception occurs, it returns the Boolean False
    ''' instead of a number, so callers tell success from failure by the type of the returned value.
    ''' </summary>
    Public Function AddPatientToAccountForApi(ByVal userId As String, ByVal sName As String, ByVal MobileNumber As String, ByVal MRDNumber As String, _
                                   ByVal sGender As String, ByVal sEmail As String, ByVal dob As String, ByVal sAddress1 As String, ByVal sAddress2 As String, _
                                   ByVal sAddress3 As String, ByVal sAddress4 As String, ByVal sPinCode As String, ByVal sSaCode As String) As Object
        Dim AppSettings As New AppSettings()
        Dim ClassDbFunctions As ClassDbFunctions
        Dim OleDbTransaction As OleDbTransaction
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim Sql As String = ""
        Dim sMemberId As String
        ClassDbFunctions = New ClassDbFunctions
        sMemberId = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            OleDbTransaction = OleDbConnection.BeginTransaction
            OleDbCommand.Transaction = OleDbTransaction
            ' The exclusive table lock lasts until the transaction commits or rolls back.
            ' Concurrent adds therefore cannot read the same MAX value and insert the same member
            ' number.
            OleDbCommand.CommandText = " LOCK TABLE PORTALPATIENTS IN EXCLUSIVE MODE "
            OleDbCommand.ExecuteNonQuery()

            ' The next serial is the highest numeric PPN_MEMBERSLNO for this user plus one.
            ' Existing serials 1, 2 and 5 give 6, and NVL yields 1 for a user with no members.
            ' TO_NUMBER makes "10" rank above "9".
            Sql = " SELECT (NVL(MAX(TO_NUMBER(PPN_MEMBERSLNO)),0)+1) NEXT_MEMBERSLNO FROM PORTALPATIENTS WHERE PUN_SLNO="


            Sql = Sql & "'" & userId.Trim().Replace("'", "''") & "'"


            OleDbCommand.CommandText = Sql
            ' The scalar result is converted to a String here and is later spliced into the INSERT
            ' without quotes, as a number.
            sMemberId = OleDbCommand.ExecuteScalar


            Sql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, "
            Sql = Sql & "                            PT_NO, "
            Sql = Sql & "                            PPN_ACTIVE, "
            Sql = Sql & "                            PPN_ADDDATE, "
            Sql = Sql & "                            PPC_REGMODE, "
            Sql = Sql & "                            PPN_MEMBERSLNO, "
            Sql = Sql & "                            SA_CODE, "
            Sql = Sql & "                            PTC_NAME, "
            Sql = Sql & "                            PTD_DOB, "
            Sql = Sql & "                            PTC_SEX, "
            Sql = Sql & "                            PTC_LOPHONE, "
            Sql = Sql & "                            PTC_MOBILE, "
            Sql = Sql & "                            PTC_EMAIL, "
            Sql = Sql & "                            PTC_ADD1, "
            Sql = Sql & "                            PTC_LOADD2, "
            Sql = Sql & "                            PTC_LOADD3, "
            Sql = Sql & "                            PTC_LOADD4, "
            Sql = Sql & "                            PTC_LOPIN) "
            ' userId is trimmed but not upper-cased here, unlike in UpdateUsersForMobapi.
            Sql = Sql & "     VALUES ('" & userId.Trim().Replace("'", "''") & "', "
            Sql = Sql & "             '" & MRDNumber.Trim().Replace("'", "''") & "', "
            ' New rows are active (1), stamped with the database server's SYSDATE, and given
            ' registration mode 'W'.
            Sql = Sql & "             1, "
            Sql = Sql & "             SYSDATE, "
            Sql = Sql & "             'W', "
            Sql = Sql & "             " & sMemberId & ", "
            Sql = Sql & "             '" & sSaCode.Trim().Replace("'", "''") & "', "
            Sql = Sql & "             '" & sName.Trim().Replace("'", "''") & "', "
            ' dob is passed through GetDateString with a dd/MM/yyyy format and parsed by TO_DATE
            ' with the matching mask, so both sides must agree on day-month-year order.
            Sql = Sql & "             TO_DATE('" & (New ClassDbFunctions).GetDateString(dob, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
            Sql = Sql & "             '" & sGender.Trim().Replace("'", "''") & "', "
            ' The mobile number fills both the landline column and the mobile column.
            Sql = Sql & "             '" & MobileNumber.Trim().Replace("'", "''") & "', "
            Sql = Sql & "             '" & MobileNumber.Trim().Replace("'", "''") & "', "
            Sql = Sql & "             '" & sEmail.Trim().Replace("'", "''") & "', "
            ' Address and pin values are neither trimmed nor case-changed; only their single
            ' quotes are doubled.
            Sql = Sql & "             '" & Replace(sAddress1, "'", "''") & "', "
            Sql = Sql & "             '" & Replace(sAddress2, "'", "''") & "', "
            Sql = Sql & "             '" & Replace(sAddress3, "'", "''") & "', "
            Sql = Sql & "             '" & Replace(sAddress4, "'", "''") & "', "
            Sql = Sql & "             '" & Replace(sPinCode, "'", "''") & "')"
            OleDbCommand.CommandText = Sql
            OleDbCommand.ExecuteNonQuery()
            OleDbTransaction.Commit()
            ' The connection is closed before the member number is returned; Dispose in Finally
            ' still runs afterwards.
            OleDbConnection.Close()
            Return sMemberId
        Catch ex As Exception
            If OleDbTransaction IsNot Nothing AndAlso OleDbTransaction.Connection IsNot Nothing Then
                If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            End If
            AppSettings.SaveTextToFile("Method : " &
                        Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                        Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                        HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the member row that matches both the member serial and the user. Returns True
    ''' whenever no exception occurs, even if no row matched. For example, "3" with user 15 produces
    ''' a WHERE clause of ppn_memberslno = '3' and pp.pun_slno=15.
    ''' </summary>
    Public Function DeleteMemeberForAPI(ByVal sMemberId As String, ByVal nUserId As Long) As Boolean
        Dim AppSettings As New AppSettings()
        Dim OleDbTransaction As OleDbTransaction
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""

        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            OleDbTransaction = OleDbConnection.BeginTransaction
            OleDbCommand.Transaction = OleDbTransaction
            ' nUserId is a Long, so it goes into the SQL unquoted; the member serial is quoted as
            ' text.
            Sql = "delete  from portalpatients pp where pp.ppn_memberslno = '" + Replace(sMemberId, "'", "''") + "' and pp.pun_slno=" + CStr(nUserId) + " "
            OleDbCommand.CommandText = Sql
            OleDbCommand.ExecuteNonQuery()
            OleDbTransaction.Commit()
            OleDbConnection.Close()
            Return True
        Catch ex As Exception
            If OleDbTransaction IsNot Nothing AndAlso OleDbTransaction.Connection IsNot Nothing Then
                If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            End If
            AppSettings.SaveTextToFile("Method : " &
                        Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                        Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                        HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lab line items of one bill number billed on one calendar day at one hospital.
    ''' Only categories whose PCC_TYPE is 'L' are included. Returns an empty table when nothing
    ''' matches and Nothing on error.
    ''' </summary>
    Public Function GetLabBillDetails(ByVal billno As String, ByVal dDate As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim OleDbConnection As New OleDbConnection()
        Dim OleDbCommand As New OleDbCommand()
        Dim dt As New DataTable()
        Dim dtspec As New DataTable()
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            If OleDbConnection.State <> ConnectionState.Open Then
                OleDbConnection.Open()
            End If
            OleDbCommand.Connection = OleDbConnection

            ' The inner join runs from bill master to bill detail to product description, then
            ' product group, then category. Both PD_CODE columns are selected, and the join makes
            ' them equal.
            sSql = sSql & "SELECT billmast.BM_NO, "
            ' The bill date comes back as yyyy/mm/dd text, not as a date value.
            sSql = sSql & "TO_CHAR(BILLMAST.BMD_DATE,'yyyy/mm/dd') BMD_DATE,"
            sSql = sSql & "  billmast.BMC_SLNO, "
            sSql = sSql & "  billdetl.PD_CODE, "
            sSql = sSql & "   billmast.PT_NO,"
            sSql = sSql & "   billmast.MH_CODE,"
            sSql = sSql & "  billmast.PTC_NAME,"
            sSql = sSql & "  prodescription.PD_CODE, "
            sSql = sSql & "  prodescription.PDC_DESC, "
            sSql = sSql & "  prodescription.PG_CODE, "
            sSql = sSql & "  progroup.PGC_DESC, "
            sSql = sSql & "  progroup.PC_CODE, "
            sSql = sSql & "  procategory.pc_code, "
            sSql = sSql & "  procategory.PCC_DESC, "
            sSql = sSql & "  billdetl.BMC_CNT"
            sSql = sSql & "  FROM billmast, "
            sSql = sSql & "  billdetl, "
            sSql = sSql & "  prodescription, "
            sSql = sSql & "  procategory, "
            sSql = sSql & "  progroup "
            sSql = sSql & " WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
            sSql = sSql & " AND billdetl.PD_CODE      =prodescription.PD_CODE "
            sSql = sSql & " AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
            sSql = sSql & " AND progroup.PC_CODE      =procategory.PC_CODE "
            sSql = sSql & " AND procategory.PCC_TYPE  ='L' "
            sSql = sSql & " AND billmast.BM_NO     ='" & billno.Trim().Replace("'", "''") & "'"
            ' An empty PATID or patient name skips that filter. The name filter is a prefix match
            ' on the trimmed stored name: "ann" becomes LIKE 'ANN%', which matches "ANNA".
            If PATID <> "" Then
                sSql = sSql & " AND billmast.PT_NO     ='" & PATID.Trim().Replace("'", "''") & "'"
            End If
            If patientname <> "" Then
                sSql = sSql & " AND trim(billmast.PTC_NAME) like '" & UCase(Trim(Replace(patientname, "'", "''"))) & "%' "
            End If
            ' The range runs from midnight through 23:59:59 of dDate, so it matches a bill with
            ' any time of day stored in BMD_DATE.
            sSql = sSql & " AND billmast.BMD_DATE between TO_DATE('" & (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            sSql = sSql & " AND TO_DATE('" & (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The hospital filter is always applied, and hospitalCode is not trimmed first.
            sSql = sSql & " AND billmast.MH_CODE = '" & Replace(hospitalCode, "'", "''") & "' "


            OleDbCommand.CommandText = sSql
            Using OleDbDataReader As OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(OleDbDataReader)
            End Using
            OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " &
                       Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                       Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                       HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same bill number, patient, day and hospital filters as GetLabBillDetails, but joins
    ''' TESTRESULT instead of the product catalogue and applies no category filter. It returns each
    ''' result's PD_CODE and TSC_PDCODESUB, giving one row per test result row.
    ''' </summary>
    Public Function GetOutsideLabBillDetails(ByVal billno As String, ByVal dDate As String, ByVal PATID As String, ByVal patientname As String, ByVal hospitalCode As String, Optional ByVal startDate As String = "", Optional ByVal edate As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim OleDbConnection As New OleDbConnection()
        Dim OleDbCommand As New OleDbCommand()
        Dim dt As New DataTable()
        Dim dtspec As New DataTable()
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim sSql As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            If OleDbConnection.State <> ConnectionState.Open Then
                OleDbConnection.Open()
            End If
            OleDbCommand.Connection = OleDbConnection

            sSql = sSql & "SELECT billmast.BM_NO, "
            sSql = sSql & "TO_CHAR(BILLMAST.BMD_DATE,'yyyy/mm/dd') BMD_DATE,"
            sSql = sSql & "  billmast.BMC_SLNO, "
            sSql = sSql & "   billmast.PT_NO,"
            sSql = sSql & "   billmast.MH_CODE,"
            sSql = sSql & "  billmast.PTC_NAME,"
            sSql = sSql & "            testresult.PD_CODE,"
            sSql = sSql & "            testresult.TSC_PDCODESUB,"
            sSql = sSql & "  billdetl.BMC_CNT"
            sSql = sSql & "  FROM testresult,billmast, "
            sSql = sSql & "  billdetl"
            ' Joining on bill serial, PD_CODE and BMC_CNT ties each test result to its exact bill
            ' line. A bill line with several result rows therefore appears several times.
            sSql = sSql & " WHERE   testresult.bmc_slno = billmast.bmc_slno and billmast.BMC_SLNO   =billdetl.BMC_SLNO  "
            sSql = sSql & " AND billdetl.bmc_slno   =testresult.bmc_slno AND billdetl.pd_code =testresult.pd_code AND billdetl.BMC_CNT=testresult.BMC_CNT  "
            sSql = sSql & " AND billmast.BM_NO     ='" & billno.Trim().Replace("'", "''") & "'"
            If PATID <> "" Then
                sSql = sSql & " AND billmast.PT_NO     ='" & PATID.Trim().Replace("'", "''") & "'"
            End If
            If patientname <> "" Then
                sSql = sSql & " AND trim(billmast.PTC_NAME) like '" & UCase(Trim(Replace(patientname, "'", "''"))) & "%' "
            End If
            sSql = sSql & " AND billmast.BMD_DATE between TO_DATE('" & (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            sSql = sSql & " AND TO_DATE('" & (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & " AND billmast.MH_CODE = '" & Replace(hospitalCode, "'", "''") & "' "


            OleDbCommand.CommandText = sSql
            Using OleDbDataReader As OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(OleDbDataReader)
            End Using
            OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " &
                       Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                       Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                       HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' sPparamter "A" selects every patient linked to portal user pcode through PORTALPATIENTS; any
    ''' other value is treated as a single patient number. PatientId "A" means no BMC_IPOPIND
    ''' filter; any other value must equal BMC_IPOPIND. Only scans whose SCAN_ENTERED is 'Y' are
    ''' returned, with a null value counted as 'N'.
    ''' </summary>
    Public Function GetRadBillDetails(ByVal sPparamter As String, ByVal PatientId As String, ByVal pcode As Integer, ByVal hospitalCode As String, ByVal bmcSlno As String) As DataTable
        Dim AppSettings As New AppSettings()
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand()
        Dim dt As New DataTable()
        Dim dtspec As New DataTable()
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim sSql As String = ""

        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString
            If OleDbConnection.State <> ConnectionState.Open Then
                OleDbConnection.Open()
            End If
            OleDbCommand.Connection = OleDbConnection
            sSql = " SELECT BILLDETL.BDC_RADORDERNO SRC_RADORDERNO, "
            sSql = sSql & "         SCANRESULT.SCAN_NO, "
            sSql = sSql & "         BILLMAST.BMC_SLNO, "
            sSql = sSql & "         BILLMAST.BM_NO, "
            ' The radiology date comes back as dd/mm/yyyy text, a different order from the
            ' yyyy/mm/dd used by the lab methods.
            sSql = sSql & "         to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE, "
            sSql = sSql & "         BILLMAST.PT_NO, "
            ' INITCAP title-cases the patient name and the test description for display.
            sSql = sSql & "         INITCAP (BILLMAST.PTC_NAME) PTC_NAME, "
            sSql = sSql & "         SCANRESULT.PD_CODE, SCANRESULT.TSC_PDCODESUB, "
            sSql = sSql & "         PRODESCRIPTION.PG_CODE, "
            sSql = sSql & "         INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC, "
            sSql = sSql & "         PATIENT.PTC_EMAIL, "
            sSql = sSql & "         SCANRESULT.BMC_CNT "
            sSql = sSql & "    FROM SCANRESULT, "
            sSql = sSql & "         BILLMAST, "
            sSql = sSql & "         PRODESCRIPTION, "
            sSql = sSql & "         PATIENT, "
            sSql = sSql & "         BILLDETL "
            ' The (+) outer join keeps scan rows that have no PATIENT row; PTC_EMAIL is null for
            ' them.
            sSql = sSql & "   WHERE     SCANRESULT.PT_NO = PATIENT.PT_NO(+) "
            sSql = sSql & "         AND SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql = sSql & "         AND BILLDETL.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql = sSql & "         AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
            sSql = sSql & "         AND SCANRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            sSql = sSql & "         AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "
            sSql = sSql & "         AND NVL (SCANRESULT.SCAN_ENTERED, 'N') = 'Y' "
            If sPparamter = "A" Then
                sSql = sSql & "         AND SCANRESULT.PT_NO IN (SELECT PT_NO "
                sSql = sSql & "                                    FROM PORTALPATIENTS "
                ' pcode is an Integer and is concatenated without quotes.
                sSql = sSql & "                                   WHERE PUN_SLNO = " & pcode & ") "
            Else
                sSql = sSql & "  AND  SCANRESULT.PT_NO ='" & Replace(sPparamter, "'", "''") & "' "
            End If
            If PatientId <> "A" Then
                sSql = sSql & "  AND BMC_IPOPIND = '" & PatientId.Trim().Replace("'", "''") & "' "
            End If
            ' An empty hospital code or bill serial drops that filter, so here the hospital is
            ' optional, unlike in the lab methods.
            If hospitalCode <> "" Then
                sSql = sSql & "         AND BILLMAST.MH_CODE = '" & hospitalCode.Trim().Replace("'", "''") & "' "
            End If
            If bmcSlno <> "" Then
                sSql = sSql & "         AND BILLMAST.BMC_SLNO = '" & bmcSlno.Trim().Replace("'", "''") & "' "
            End If
            ' Newest bills come first; within a bill, rows are ordered by bill number and then by
            ' test description.
            sSql = sSql & "ORDER BY BILLMAST.BMD_DATE DESC, BILLMAST.BM_NO, PRODESCRIPTION.PDC_DESC "

            OleDbCommand.CommandText = sSql
            Using OleDbDataReader As OleDbDataReader = OleDbCommand.ExecuteReader
                dt.Load(OleDbDataReader)
            End Using
            OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " &
                       Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                       Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " &
                       HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

End Class
