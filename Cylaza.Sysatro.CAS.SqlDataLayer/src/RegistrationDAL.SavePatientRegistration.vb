' Reads the registration settings for the session's hospital and several single-table lookups, and
' saves a patient record as either an UPDATE or an INSERT on the PATIENT table. Each method opens
' its own OleDb connection from the AppSettings connection string, runs one query with positional
' "?" parameters, and disposes the command and connection in Finally. The read methods load the
' result into a DataTable; the save method runs its one statement inside a transaction. On failure
' every method logs through AppSettings.SaveTextToFile, and all of them except selectbarcode then
' rethrow. Apart from the class field sClinicalUser, which the save assigns, no state is shared,
' so the methods can be called in any order.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Globalization

Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns the registration settings from VW_OPPARAM for the hospital code held in session, as
    ''' one row per matching MH_CODE. Most flag columns are wrapped in nvl so that a missing value
    ''' reads as 'N', or as 'Y' for blockvisitleave and Opc_Sepvisitconfirmation. Numeric settings
    ''' such as the renewal period and age limits read as 0 when missing.
    ''' </summary>
    Public Function GetPatientRegistrationDetails() As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The statement is built in pieces, and several columns are aliased to the names
            ' callers read, such as OPC_REGCODE to REG_PD_CODE. OPD_MINDOB comes back as a
            ' dd/mm/yyyy string rather than a date, so 7 January 2000 reads as "07/01/2000".
            sQuery = " select nvl ( opn_laopno , 0 ) as OPNO, OPC_REGCODE as REG_PD_CODE,OPC_INSPAYMODE AS OP_INSPAYMODE, OPC_CONCODE AS  CON_PD_CODE, OPC_RENCODE AS REN_PD_CODE, OPC_ADVCODE AS ADV_PD_CODE, OPC_MLCCODE as MLC_PD_CODE,"
            sQuery += "OPC_SPLCODE as SPL_PD_CODE, nvl (OPN_RENPRD, 0 )OPN_RENPRD,NVL (OPN_SENCITIZEN_AGELIMIT, 0 ) OPN_SENCITIZEN_AGELIMIT, NVL (OPN_NONVISITALERTYEAR, 0 ) VISITALERTYEAR,OPC_SENCITIZEN_PTCODE as SENCITIZEN_PTCODE, OPC_RENTYPE,OPC_NATION,nvl(DOB_AUTOCAL,'N')DOB_AUTOCAL,DOB_REQD,OPC_PTCODE,nvl(OPC_SHOWIMAGE,'N')OPC_SHOWIMAGE ,opc_admisschk,opn_lastvisit,nvl(OPC_REGVISIT,'N') OPC_REGVISIT,  "
            sQuery += " nvl (OPC_MRDYEARLYSERNO_REQ, 'N' )OPC_MRDYEARLYSERNO_REQ, nvl(OPC_RESETMRDYEARLYSERNO,'N')OPC_RESETMRDYEARLYSERNO ,nvl(OPC_MODIFYCONSULT,'N')OPC_MODIFYCONSULT ,"
            sQuery += " nvl (OPC_MODIFYADMFEES, 'N' )OPC_MODIFYADMFEES, nvl(OPC_MODIFYADVBOOK,'N')OPC_MODIFYADVBOOK,nvl(OPC_MODIFYSPLFEE,'N')OPC_MODIFYSPLFEE,nvl(OPC_MODIFYRATE_BILLING,'N')OPC_MODIFYRATE_BILLING, "
            sQuery += " nvl (OPC_TOKENENTRY, 'N' )OPC_TOKENENTRY,OPC_BARCODEPRINT,OPC_CARD_REGSCREEN,OPC_BARCODE_REGSCREEN,OPC_FOREIGNSCCODE,OPC_DOCVISIT AS  OP_DOCVISIT,"
            sQuery += " TO_CHAR (OPD_MINDOB, 'dd/mm/yyyy') AS PD_MINDOB,OPC_PATINFOFROMCARDREADER,nvl(opc_blockvisitleave,'Y') blockvisitleave,"
            sQuery += " NVL(OPC_SHOWKIOSKREG,'N') SHOWKIOSKREG,OPC_NATIONALIDFORMAT,OPC_MOBILENOFORMAT,NVL(OPC_SHOWKIOSKREG,'N') SHOWKIOSKREG, NVL(OPC_MPOSPAYMENT,'N') MPOSPAYMENT,  "
            sQuery += " NVL(opc_splfeebasedonconsultfee,'N') opc_splfeebasedonconsultfee,Nvl(Opc_Sepvisitconfirmation,'Y') Opc_Sepvisitconfirmation"
            sQuery = sQuery & " from VW_OPPARAM where MH_CODE=?"
            ' Needs a live web request with session state, because HttpContext.Current.Session is
            ' read directly. A missing "HoCode" is bound as an empty string instead of Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            _OleDbCommand.CommandText = sQuery

            ' DataTable.Load takes its columns from the reader, so the aliases in the query become
            ' the column names. If no row matches, the table has columns and zero rows.
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable
        Catch ex As Exception
            ' The log line records the declaring class, the method name, the exception message and
            ' the request's RawUrl. It also passes the exception itself, which means logging also
            ' depends on HttpContext.Current being present.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original error is kept as InnerException, and callers see only the generic
            ' message "Failed ".
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs on success and on failure, so the connection is released even though the Try
            ' block returns before reaching it.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the BARCODE_PRINTED and CARD_PRINTED columns of the PATIENT row whose PT_NO matches
    ''' patno. A Nothing patno is bound as an empty string.
    ''' </summary>
    Public Function selectbarcode(ByVal patno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sQuery = sQuery & "SELECT BARCODE_PRINTED,CARD_PRINTED FROM patient WHERE PT_NO = ?"
            _OleDbCommand.Parameters.AddWithValue("?", If(patno, ""))

            _OleDbCommand.CommandText = sQuery

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using
            ' Closes the connection before returning; the Dispose calls in Finally still run
            ' afterwards.
            _OleDbConnection.Close()
            Return _DataTable


        Catch ex As Exception
            ' This handler logs the error but does not rethrow it, so on failure the function ends
            ' without a Return and the caller receives Nothing instead of a DataTable. Callers
            ' must check for Nothing before reading rows.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up PTC_CODE in OPDMASTER for one OPDC_CODE and returns the matching rows. A Nothing
    ''' code is bound as an empty string, and an unknown code yields an empty table.
    ''' </summary>
    Public Function GetPatientCode(ByVal opdccode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sQuery = " SELECT nvl (PTC_CODE,'') as PTC_CODE"
            sQuery += " FROM OPDMASTER  "
            sQuery = sQuery & " WHERE OPDC_CODE   = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(opdccode, ""))

            _OleDbCommand.CommandText = sQuery

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns PTC_SCCODE and PTC_TYPE from PATTYPE for the given PT_CODE, using the same open,
    ''' read, dispose and rethrow pattern as GetPatientCode.
    ''' </summary>
    Public Function GetPatientTypeCode(ByVal patientCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            sQuery = " SELECT nvl (PTC_SCCODE,'') AS PTC_SCCODE ,nvl (PTC_TYPE,'') AS PTC_TYPE "
            sQuery += " FROM PATTYPE  "
            sQuery = sQuery & " WHERE PT_CODE   = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(patientCode, ""))

            _OleDbCommand.CommandText = sQuery

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes one patient record and returns True when the statement commits. Any failure rolls
    ''' back and throws, so False is never returned. A non-empty PtNo updates the existing row; an
    ''' empty PtNo inserts a new row using the values in the DTO.
    ''' </summary>
    Public Function SavePatientRegistration(ByVal _PatientDto As PatientDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim sQuery As String = ""
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Try

            _OleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            ' Assigns the class-level sClinicalUser from AppSettings on every save.
            sClinicalUser = objAppSettings.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection
            ' The transaction must be attached to the command before ExecuteNonQuery, because
            ' OleDb rejects a command on a connection that has a pending transaction unless the
            ' command carries it.
            _OleDbTransaction = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction

            ' In VB, a Nothing string compares equal to "", so a PtNo of Nothing also takes the
            ' INSERT branch.
            If _PatientDto.PtNo <> "" Then
                ' OleDb binds "?" markers by position, not by column name. Each AddWithValue must
                ' therefore be added in the same order as the markers appear in the finished text,
                ' and adding, removing or reordering a column means moving its parameter to match.
                sQuery = "UPDATE PATIENT"
                sQuery = sQuery & " SET PTC_SERVNO= ?, PTC_PTNAME = ?"
                ' Parameters are added partway through building the text, but only their order
                ' matters. Here PtServiceNo fills PTC_SERVNO, then PtFullName fills PTC_PTNAME,
                ' then PtFirstName fills FIRSTNAME, even though the FIRSTNAME marker is appended
                ' after the first value is added.
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtServiceNo))
                sQuery = sQuery & ", FIRSTNAME = ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFullName))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFirstName))
                sQuery = sQuery & ", MIDDLENAME = ? , PTC_MOBILE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtMiddleName))
                sQuery = sQuery & ", "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtMobile))
                sQuery = sQuery & " ptc_sex = ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtGender))
                ' The date of birth is written into the SQL as a literal rather than bound, so it
                ' uses no parameter slot. Invariant culture keeps the day/month order fixed: 5
                ' March 2010 becomes TO_DATE('05/03/2010', 'dd/mm/yyyy').
                sQuery = sQuery & ", PTD_DOB = TO_DATE('" & _PatientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' The three age values are concatenated into the text as they are, so they also
                ' take no "?" position.
                sQuery = sQuery & " PTN_YEARAGE = " & _PatientDto.YearAge & ", PTN_MONTHAGE = " & _PatientDto.MonthAge & ", PTN_DAYAGE = " & _PatientDto.DayAge & ", "
                sQuery = sQuery & "SA_CODE=?, ptc_loadd2 = ?,"
                ' Trim and If(value, "") both turn a Nothing property into an empty string, so no
                ' parameter is ever added with a Nothing value.
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.SalutationCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtAddress2, ""))
                sQuery = sQuery & "ptc_email=?, ptc_fax = ?, ptc_language = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtEmail))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFax))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtLanguage))
                sQuery = sQuery & "ptc_pradd2=?, ptc_pradd1 = ?, ptc_pradd3 = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd2))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd1))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd3))
                sQuery = sQuery & "ptc_prphone=?, PTC_FOREIGNER = ?, ptc_relation = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtWorkPhone))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.Foreigner))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.NextOfKin))
                sQuery = sQuery & "ptc_lophone=?, rg_code = ?, rl_code = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtHomePhone))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtRegionCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtReligionCode, ""))
                sQuery = sQuery & "oc_code=?, or_code = ?, ms_code = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.OccupationCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.Organisation, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.MartalStatus, ""))
                sQuery = sQuery & "re_code=?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.KinRelation, ""))
                sQuery = sQuery & "IS_CODE=?,PTC_BLOODGROUP = ?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.SourceInfoCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.BloodGorupCode, ""))
                sQuery = sQuery & " pt_code = ?, ptc_loadd1 = ?, ptc_loadd3 = ?"
                ' PatientType is bound twice, once to pt_code here and once to PTC_TYPE further
                ' on, so both columns receive the same value.
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PatientType))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress1))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress3))
                ' PTD_EDDATE is set from the database clock by SYSDATE, not from the DTO, and it
                ' adds no parameter.
                sQuery = sQuery & ", ptc_loadd4 = ?, PTD_EDDATE = SYSDATE "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress4))
                sQuery = sQuery & ", NC_CODE = ?, PTC_NATIONALITY = ?,PTC_TYPE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtNationalityCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtNationality))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PatientType))
                ' The last parameter is the trimmed PtNo for the WHERE clause. If no row has that
                ' number, the UPDATE changes nothing and the method still commits and returns
                ' True.
                sQuery = sQuery & " WHERE pt_no = ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
            Else
                ' The column list and the VALUES list must stay aligned one-for-one. PTD_DATE,
                ' PTD_DOB and the three ages are literals, and PTC_ENT is the fixed 'N'. Every
                ' other column takes one "?" bound in the same order as the columns are listed.
                sQuery = "INSERT INTO PATIENT "
                sQuery += " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,"
                sQuery += " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
                sQuery += " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
                sQuery += " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"
                sQuery += " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
                sQuery += " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
                sQuery += " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
                sQuery += " bg_code,PTC_ENT, PTC_CIVILCARDNO)"
                sQuery = sQuery & " VALUES (?,?"
                ' PT_NO is taken from the DTO as it is; in this branch it is empty or blank unless
                ' trimming leaves something.
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtServiceNo))

                ' PTD_DATE comes from PtDate, formatted the same way as the date of birth; 1
                ' December 2023 would become TO_DATE('01/12/2023', 'dd/mm/yyyy').
                sQuery = sQuery & ",TO_DATE('" & _PatientDto.PtDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                sQuery = sQuery & "', 'dd/mm/yyyy') , ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFullName))
                sQuery = sQuery & ",  ?, ?, ?, ?,"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFirstName))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtMiddleName))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PatientType, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtGender, ""))
                sQuery = sQuery & " TO_DATE('" & _PatientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' The year, month and day ages fill PTN_YEARAGE, PTN_MONTHAGE and PTN_DAYAGE as
                ' literals. The trailing "?" that follows is SA_CODE.
                sQuery = sQuery & _PatientDto.YearAge & "," & _PatientDto.MonthAge & "," & _PatientDto.DayAge & ",?"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.SalutationCode, ""))
                sQuery = sQuery & ",?, ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress1))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress3))
                sQuery = sQuery & ", ?, ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress4))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtAddress2, ""))
                sQuery = sQuery & ",?, ?, "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtHomePhone))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtPhone))
                sQuery = sQuery & "?, ?, "
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtNationality, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PtNationalityCode, ""))
                sQuery = sQuery & "?, ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtEmail))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtMobile))
                sQuery = sQuery & ",?, ?, "
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtFax))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtRegionCode))
                sQuery = sQuery & "?, ?"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtReligionCode))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtLanguage))
                sQuery = sQuery & ",?, ?, "
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.OccupationCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PrAdd2, ""))
                sQuery = sQuery & "?, ?, ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.Organisation, ""))
                ' PatientType is bound again here for pt_code, after its earlier use for PTC_TYPE.
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PatientType, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.MartalStatus, ""))
                sQuery = sQuery & ",?, ?, ?, "
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.NextOfKin, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.KinRelation, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PrAdd1, ""))
                sQuery = sQuery & "?  "
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.PrAdd3, ""))
                sQuery = sQuery & ",?,?,?,?"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.UserCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.Foreigner, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.CountryCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.VisitSlno, ""))
                ' PTC_ENT is always inserted as 'N'. The two markers around it receive BloodGorup
                ' for bg_code and the trimmed PtCivilCardNo for PTC_CIVILCARDNO.
                sQuery = sQuery & ",?,'N',? )"
                _OleDbCommand.Parameters.AddWithValue("?", If(_PatientDto.BloodGorup, ""))
                _OleDbCommand.Parameters.AddWithValue("?", Trim(_PatientDto.PtCivilCardNo))
            End If

            ' A single ExecuteNonQuery runs whichever statement was built. A constraint violation,
            ' such as a duplicate PT_NO on insert, surfaces here and goes to the Catch block.
            _OleDbCommand.CommandText = sQuery
            _OleDbCommand.ExecuteNonQuery()
            ' Commit happens only after the statement succeeds, so a partly failed save leaves no
            ' change in the database.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' The transaction is Nothing if the failure happened before BeginTransaction, for
            ' example while opening the connection, and in that case there is nothing to roll
            ' back.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is rethrown after the rollback and logging, so a failed save never
            ' returns False to the caller.
            Throw New Exception("Failed ", ex)
        Finally
            ' The command and connection are disposed whether the save committed or rolled back.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
