' Read-only registration lookups against an Oracle database over OleDb: visit insurance, the
' latest receipt, referring hospitals and doctors, linked patients, ID proof types and documents,
' scheme text, last visit time, on-call doctors and outlets. Every method follows one pattern: it
' takes a connection string from AppSettings, builds SQL text with positional ? marks and adds
' parameters in the same order, then loads a reader into a new DataTable or reads a scalar, and
' disposes the command and connection in Finally. The methods share no state and each opens its
' own connection, so they can be called in any order. On failure each method logs through
' AppSettings.SaveTextToFile and rethrows a new Exception that wraps the original.
' GetLastVisitDetl and GetEmergencySheduledDetails read the hospital code from the session key
' HoCode instead of a parameter.
Imports System.Data.SqlClient
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core.RegistrationEntity
Imports Cylaza.Sysatro.CAS.Core.PatientEntity
Imports Cylaza.Sysatro.CAS.Core.BillingEntity
Imports Cylaza.Sysatro.CAS.Core.VisitEntity
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns INS_SLNO and EMERGENCY_REG from the patient's VISITKEY rows for one calendar day at
    ''' one hospital, keeping only rows that carry an insurance serial. The visit is matched
    ''' indirectly: the caller's visit serial is mapped through Visitmast to its Vsc_Slnouniq, and
    ''' VISITKEY rows are matched on that value.
    ''' </summary>
    Public Function GetInsuranceSelection(ByVal ptno As String, ByVal vsddate As Date, ByVal mhcode As String, ByVal vscSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtIns As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtIns = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strsql = " select INS_SLNO , EMERGENCY_REG from VISITKEY where pt_no = ? "
            strsql = strsql & "And Vsc_Slno In (Select Vsc_Slnouniq From Visitmast Where Vsc_Slno = ? And Pt_No = ?) "
            ' The date is written into the SQL text as day/month/year with the invariant culture,
            ' so the digits don't depend on the server's regional settings, and to_date reads it
            ' back with the matching mask. trunc drops the time of VSD_DATE, so a visit at any
            ' time that day matches, and the format drops any time carried by vsddate.
            strsql = strsql & "and trunc ( VISITKEY.VSD_DATE ) =to_date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') and vsc_mhcode = ? And Ins_Slno Is Not Null "
            cmd.CommandText = strsql
            ' OleDb binds parameters by position, not by name, so these four must be added in the
            ' order their ? marks appear: patient, visit serial, patient again for the subquery,
            ' then hospital code. If(x, "") turns Nothing into an empty string, so every parameter
            ' gets a value.
            cmd.Parameters.AddWithValue("?ptno", If(ptno, ""))
            cmd.Parameters.AddWithValue("?vscslno", If(vscSlno, ""))
            cmd.Parameters.AddWithValue("?ptno2", If(ptno, ""))
            cmd.Parameters.AddWithValue("?mhcode", If(mhcode, ""))
            dtIns.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtIns.Load(dr)
            End Using
            con.Close()
            Return dtIns
        Catch ex As Exception
            ' Logs the type and method name, the message and the request's RawUrl, then rethrows
            ' with the original as InnerException. Reading HttpContext.Current.Request here
            ' requires the call to run inside a web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Dispose also closes the connection, so it is released on both the success path and
            ' the exception path.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the receipt rows whose RPC_SLNO equals the patient's highest one.
    ''' When the patient has no receipts, max() yields null, the equality matches nothing, and the
    ''' table comes back with columns but no rows.
    ''' </summary>
    Public Function GetRecieptmastdetls(ByVal ptno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtrecmst As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtrecmst = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strsql = " select * from receiptmast  "
            ' The outer filter compares RPC_SLNO alone, so any row carrying that serial is
            ' returned.
            strsql = strsql & "where RECEIPTMAST.RPC_SLNO =(select max(RECEIPTMAST.RPC_SLNO ) from receiptmast where RECEIPTMAST.PT_NO = ?) "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?ptno", If(ptno, ""))
            dtrecmst.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtrecmst.Load(dr)
            End Using
            con.Close()
            Return dtrecmst
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function Getrefhospital(ByVal filter As String) As DataTable
        Dim _appsetting As New AppSettings
        Dim dtrefhosp As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtrefhosp = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _appsetting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strsql = " select REFHOSP.RH_CODE ,REFHOSP.RHC_DESC  from refhosp where REFHOSP.RHC_STATUS ='Y' "
            ' filter must not be Nothing, because Trim is called on it. An empty or all-space
            ' filter lists every active hospital.
            If filter.Trim.Length > 0 Then
                strsql = strsql & " And REFHOSP.RHC_DESC like ?"
                ' The search text is upper-cased and wrapped in % for a contains match, but it is
                ' not trimmed: " ab " becomes "% AB %", which then requires the spaces around AB.
                cmd.Parameters.AddWithValue("?filter", "%" & filter.ToUpper() & "%")
            End If
            strsql = strsql & " ORDER BY REFHOSP.RHC_DESC "
            cmd.CommandText = strsql
            dtrefhosp.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtrefhosp.Load(dr)
            End Using
            con.Close()
            Return dtrefhosp
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active referring doctors, optionally narrowed by hospital code, by a name fragment and
    ''' by one exact doctor code. Each condition appends its ? and adds its parameter in the same
    ''' step, so positions stay aligned for whatever subset is used. DISTINCT collapses repeated
    ''' code and name pairs.
    ''' </summary>
    Public Function GetrefDoctor(ByVal rhcode As String, ByVal filter As String, Optional ByVal DefaultDoctor As String = "") As DataTable
        Dim _appsetting As New AppSettings
        Dim dtrefdoctor As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtrefdoctor = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _appsetting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strsql = " select distinct REFDOCTOR.DO_CODE ,REFDOCTOR.DOC_NAME  from refdoctor  "
            strsql = strsql & "where    REFDOCTOR.DOC_STATUS ='Y' "

            ' rhcode is tested by raw Length without Trim, so it must not be Nothing, and a string
            ' of spaces still adds the hospital filter. filter has the same Nothing rule below.
            If rhcode.Length > 0 Then
                strsql = strsql & " AND REFDOCTOR.RH_CODE = ? "
                cmd.Parameters.AddWithValue("?rhcode", rhcode)
            End If
            If filter.Trim.Length > 0 Then
                strsql = strsql & " And REFDOCTOR.DOC_NAME like ?"
                cmd.Parameters.AddWithValue("?filter", "%" & filter.ToUpper() & "%")
            End If
            ' A non-empty DefaultDoctor narrows the list to rows with that one DO_CODE, combined
            ' with any hospital and name conditions above.
            If DefaultDoctor.Length > 0 Then
                strsql = strsql & "  AND REFDOCTOR.DO_CODE = ?"
                cmd.Parameters.AddWithValue("?docode", DefaultDoctor)
            End If

            strsql = strsql & " ORDER BY REFDOCTOR.DOC_NAME "
            cmd.CommandText = strsql
            dtrefdoctor.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtrefdoctor.Load(dr)
            End Using
            con.Close()
            Return dtrefdoctor
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the referral doctor and hospital codes recorded on one visit, with the hospital
    ''' description and the doctor name.
    ''' </summary>
    Public Function GetRefhospitaldoctor(ByVal vscslno As String, Optional ByVal ptno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtVisitdetl As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtVisitdetl = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' nvl falls back to the free-text VSC_REFDOCNAME when the doctor code has no REFDOCTOR
            ' row. The Oracle (+) outer joins keep the visit row even when neither code matches.
            strsql = strsql & "select VSC_REFREQDOCODE,VSC_REFREQHOCODE,REFHOSP.RHC_DESC ,nvl(REFDOCTOR.DOC_NAME,visitdetl.VSC_REFDOCNAME)  DOC_NAME "
            strsql = strsql & " from visitdetl,refhosp,refdoctor  "
            strsql = strsql & "where  REFHOSP.RH_CODE(+) =VISITDETL.VSC_REFREQHOCODE  and "
            strsql = strsql & "REFDOCTOR.DO_CODE(+) =VISITDETL.VSC_REFREQDOCODE  and "
            ' The WHERE text above ends in "and", which each branch completes. A non-empty ptno
            ' takes precedence and selects the patient's lowest VSC_SLNO among visits whose
            ' VSC_ENT is null or 'N', so vscslno is ignored. Nothing equals "" in Visual Basic, so
            ' a Nothing ptno takes the vscslno branch.
            If ptno <> "" Then
                strsql = strsql & " visitdetl.VSC_SLNO = (Select min(VSC_SLNO) "
                strsql = strsql & " From visitmast Where pt_no = ? and nvl(VSC_ENT,'N')='N') "
                cmd.Parameters.AddWithValue("?ptno", ptno)
            Else
                strsql = strsql & " VISITDETL.VSC_SLNO = ? "
                cmd.Parameters.AddWithValue("?vscslno", If(vscslno, ""))
            End If

            cmd.CommandText = strsql
            dtVisitdetl.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtVisitdetl.Load(dr)
            End Using
            con.Close()
            Return dtVisitdetl
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the patients linked under a main patient in PATIENTMERGEDETL, excluding the 'SF'
    ''' relation, with name, address lines, mobile, gender and assigned doctor.
    ''' </summary>
    Public Function GetLinkedPatient(ByVal mainptno As String) As DataTable
        ' Linked patient details
        Dim _AppSettings As New AppSettings
        Dim dtVisitdetl As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtVisitdetl = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strsql = " select PATIENTMERGEDETL.PTC_SUBPTNO , "
            ' Relation codes FT, MT and UL become words, and any other code leaves relations null.
            strsql = strsql & "case when PATIENTMERGEDETL.PTC_RELATION ='FT' then 'Father' "
            strsql = strsql & "when  PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
            strsql = strsql & " when PATIENTMERGEDETL.PTC_RELATION ='MT' then 'Mother' "
            strsql = strsql & " when PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
            strsql = strsql & " end as relations , "
            ' Empty address lines come back as a single space rather than null.
            strsql = strsql & " PATIENT.PTC_PTNAME ,Nvl(PATIENT.PTC_LOADD1,' ') PTC_LOADD1 ,Nvl(PATIENT.PTC_LOADD2,' ') PTC_LOADD2 ,"
            strsql = strsql & " Nvl(PATIENT.PTC_LOADD3,' ') PTC_LOADD3,Nvl(PATIENT.PTC_LOADD4,' ') PTC_LOADD4, "
            strsql = strsql & " PATIENT.PTC_MOBILE, "
            ' decode maps M, F, T and O, and its final default sends any other value, including
            ' null, to 'Other'.
            strsql = strsql & " decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, "
            strsql = strsql & " PATIENT.DO_CODE ,DOCTOR.DOC_NAME   "
            strsql = strsql & "  from patientmergedetl,patient,doctor "
            ' The outer join on DOCTOR keeps patients with no DO_CODE or an unmatched one, and
            ' gives them a null DOC_NAME. The join to PATIENT is inner, so a link whose
            ' sub-patient row is missing is dropped.
            strsql = strsql & "where DOCTOR.DO_CODE (+)=PATIENT.DO_CODE  "
            strsql = strsql & "and  PATIENT.PT_NO =PATIENTMERGEDETL.PTC_SUBPTNO   "
            strsql = strsql & "and  PATIENTMERGEDETL.PTC_MAINPTNO = ? "
            strsql = strsql & " and PATIENTMERGEDETL.PTC_RELATION <>'SF' "

            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?mainptno", If(mainptno, ""))
            dtVisitdetl.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtVisitdetl.Load(dr)
            End Using
            con.Close()
            Return dtVisitdetl
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active ID proof types for the AL or IP module that are not already in idsel,
    ''' optionally limited to one IDC_UNIQUEID value.
    ''' </summary>
    Public Function GetIDproofmaster(ByVal idsel As String, Optional ByVal UniqueID As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtidproofmaster As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtidproofmaster = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim idPlaceholders As String = ""
            Dim idIndex As Integer = 0
            ' idsel is a comma-separated list whose items may arrive SQL-quoted. Each item is
            ' trimmed, and if it is wrapped in single quotes the quotes are removed and doubled
            ' quotes are reduced to one. For "'A1', 'B2'" the items become A1 and B2, which gives
            ' NOT IN(?,?) with two parameters. Nothing or an empty string yields no items and no
            ' NOT IN clause.
            For Each idItem As String In If(idsel, "").Split(","c)
                Dim idValue As String = idItem.Trim()
                If idValue.Length >= 2 AndAlso idValue.StartsWith("'") AndAlso idValue.EndsWith("'") Then
                    idValue = idValue.Substring(1, idValue.Length - 2).Replace("''", "'")
                End If
                ' Empty items, such as those from ",," or from a lone "''", are skipped and never
                ' use up a placeholder.
                If idValue.Length = 0 Then Continue For
                If idIndex > 0 Then
                    idPlaceholders = idPlaceholders & ","
                End If
                ' One placeholder per non-empty list item, so the count of ? marks always equals
                ' the count of parameters added in this loop.
                idPlaceholders = idPlaceholders & "?"
                ' The numbered names only aid reading. OleDb binds by position, and these
                ' parameters come before ?uniqueid just as their marks come before its mark in the
                ' SQL.
                cmd.Parameters.AddWithValue("?idsel" & idIndex.ToString(CultureInfo.InvariantCulture), idValue)
                idIndex += 1
            Next
            strsql = " select ID_CODE,IDC_DESC from idproofs where IDC_STATUS ='Y' and IDC_APPMODULE IN('AL','IP') "
            If idPlaceholders.Length > 0 Then strsql = strsql & "and ID_CODE NOT IN(" & idPlaceholders & ") "
            If UniqueID <> "" Then
                strsql = strsql & "  AND IDC_UNIQUEID = ? "
                cmd.Parameters.AddWithValue("?uniqueid", UniqueID)
            End If
            cmd.CommandText = strsql
            dtidproofmaster.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtidproofmaster.Load(dr)
            End Using
            con.Close()
            Return dtidproofmaster
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every document row stored for a patient in PATDOCUMENTDETL, with ID code, visit and
    ''' IP numbers, date, ID number and file name. CARDTYPE comes from a scalar subquery on idproofs
    ''' and is null when the code has no master row.
    ''' </summary>
    Public Function GetIDproofpat(ByVal ptno As String) As DataTable
        Dim _AppSettings As New AppSettings
        'For ID Proofs while delete ID Proof before registration
        Dim dtIdproofmast As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        dtIdproofmast = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strsql = " SELECT ID_CODE, "
            strsql = strsql & "       PT_NO, "
            strsql = strsql & "       VSC_SLNO,PDN_SLNO, "
            strsql = strsql & "       IP_NO, "
            strsql = strsql & "       PDD_DATE, "
            strsql = strsql & "       PTC_IDNUMBER, "
            strsql = strsql & "       PTC_FILENAME, "
            strsql = strsql & "       (SELECT IDC_DESC "
            strsql = strsql & "          FROM idproofs "
            strsql = strsql & "         WHERE PATDOCUMENTDETL.ID_CODE = idproofs.ID_CODE) "
            strsql = strsql & "          CARDTYPE "
            strsql = strsql & "  FROM PATDOCUMENTDETL "
            strsql = strsql & " WHERE PT_NO = ? "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?ptno", If(ptno, ""))
            dtIdproofmast.Clear()
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtIdproofmast.Load(dr)
            End Using
            con.Close()
            Return dtIdproofmast
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description of an active scheme, looked up by its code.
    ''' </summary>
    Public Function GetforeignerScheme(ByVal SchemeCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As OleDbCommand
        Dim Scheme_Description As String
        cmd = New OleDbCommand
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim ptid As String = ""
            strsql = " SELECT  SCC_DESC FROM SCHEMEMAST WHERE SCC_STATUS ='Y'"

            strsql = strsql & "   AND SC_CODE = ?"
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?sccode", If(SchemeCode, ""))
            ' ExecuteScalar reads the first column of the first row. When no active scheme has the
            ' code, it returns Nothing, which passes through to the caller.
            ptid = cmd.ExecuteScalar
            con.Close()
            Scheme_Description = ptid
            Return Scheme_Description

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient's most recent uncancelled visit time at the session's hospital as text
    ''' in day/month/year form with a 24-hour time, for example "07/03/yyyy 14:05:00" for day 7,
    ''' month 3 at 14:05.
    ''' </summary>
    Public Function GetLastVisitDetl(ByVal Ptno As String) As String
        Dim _AppSettings As New AppSettings
        Dim dtLastvsd As DataTable
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim ptslno As String
        dtLastvsd = New DataTable
        Dim strsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim lstvsd As String = ""
            ' max() over no rows still returns one row holding null, so the query never comes back
            ' empty. Oracle format masks ignore case, so MM here is the month, and VSC_CANCEL is
            ' null leaves out cancelled visits.
            strsql = " select to_char(max(vsd_date),'dd/MM/yyyy hh24:mi:ss')vsd_date from visitmast where pt_no = ? and MH_CODE = ? and VSC_CANCEL is null"
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?ptno", If(Ptno, ""))
            ' The hospital code comes from the session key HoCode. Convert.ToString turns a
            ' missing value into an empty string, which Oracle treats as null, so no visit
            ' matches.
            cmd.Parameters.AddWithValue("?mhcode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            ' & "" forces the scalar result into a String before it is returned.
            lstvsd = cmd.ExecuteScalar & ""
            con.Close()
            ptslno = lstvsd
            Return ptslno

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the doctor call schedule for one day at the session's hospital, ordered by DCC_RANK,
    ''' with each doctor's name, department and contact fields.
    ''' </summary>
    Public Function GetEmergencySheduledDetails(ByVal fromDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""
        Dim emDetails As New DataTable
        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = " /* Formatted on 03/12/2015 04:31:41 PM (QP5 v5.163.1008.3004) */ "
            strSql = "  SELECT DCN_NO, "
            strSql = strSql & "         to_char(DCD_DATE,'dd/mm/yyyy') DCD_DATE, "
            strSql = strSql & "         DCC_DOCODE, "
            strSql = strSql & "         DCC_DPCODE, "
            strSql = strSql & "         DCC_RANK, "
            strSql = strSql & "         DCC_USCODE, "
            strSql = strSql & "         DCC_EDDATE, "
            strSql = strSql & "         DOCTOR.DOC_NAME, "
            strSql = strSql & "         DEPARTMENT.DPC_DESC, "
            strSql = strSql & "         DOCTOR.DOC_MOBILE, "
            strSql = strSql & "         DOCTOR.DOC_PADD1, "
            strSql = strSql & "         DOCTOR.DOC_EMAIL, "
            strSql = strSql & "         DOCTOR.DOC_PHONE "
            strSql = strSql & "    FROM DOCTORCALLSCHEDULE,"
            strSql = strSql & "         DOCTOR, "
            strSql = strSql & "         SPECIALITY, "
            strSql = strSql & "         DEPARTMENT "
            ' Doctor, speciality and department are inner-joined, so a schedule row is left out
            ' when its doctor has no speciality or its speciality has no department.
            strSql = strSql & "   WHERE     DOCTORCALLSCHEDULE.DCC_DOCODE = DOCTOR.DO_CODE "
            strSql = strSql & "         AND DOCTOR.SP_CODE = speciality.SP_CODE "
            strSql = strSql & "         AND speciality.DP_CODE = DEPARTMENT.DP_CODE  "
            ' DCD_DATE is compared by equality without trunc, so only rows stored with no time of
            ' day match the date built from fromDate.
            strSql = strSql & "         AND DCD_DATE = TO_DATE('" & fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') and DOCTORCALLSCHEDULE.DCC_MHCODE = ? "
            strSql = strSql & "ORDER BY DCC_RANK "

            cmd.CommandText = strSql
            ' The single ? is the hospital code, read from session key HoCode in the same way as
            ' GetLastVisitDetl.
            cmd.Parameters.AddWithValue("?mhcode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            'No Unitcode conditions assumed so far
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                emDetails.Load(dr)
            End Using

            Return emDetails

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' This method never calls Close, so the Dispose in Finally is what releases the
            ' connection.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 active outlets of type 'O' for one hospital, ordered by description and
    ''' optionally narrowed by a search fragment.
    ''' </summary>
    Public Function GetOutlet(mhcode As String, Optional searchVal As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""
        Dim outletDetl As New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = " SELECT  ""OUTLET"".""OU_CODE"" , "
            strSql = strSql & "           ""OUTLET"".""OUC_DESC""      "
            strSql = strSql & "        FROM ""OUTLET""       "
            strSql = strSql & "        WHERE ouc_type='O' and ( OUTLET.OUC_STATUS = 'Y' ) and OUC_MHCODE = ?  "
            ' mhcode is bound before the optional search value, matching the order of their ?
            ' marks in the final text.
            cmd.Parameters.AddWithValue("?mhcode", If(mhcode, ""))


            ' searchVal must not be Nothing, because Trim is called on it.
            If searchVal.Trim.Length > 0 Then
                strSql = strSql & " AND (OUTLET.OUC_DESC LIKE ?)"
                ' Commas become spaces and the text is upper-cased and wrapped in %, so "a,b"
                ' searches for "%A B%".
                cmd.Parameters.AddWithValue("?searchval", "%" & searchVal.ToUpper.Replace(",", " ") & "%")
            End If
            strSql = strSql & "        ORDER BY ""OUTLET"".""OUC_DESC""          ASC   "
            ' ROWNUM is applied outside the ordered query, so the result is the first 50 rows by
            ' description. Applying it at the same level as ORDER BY would cut rows before they
            ' were sorted.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"
            cmd.CommandText = strSql

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                outletDetl.Load(dr)
            End Using

            Return outletDetl

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
