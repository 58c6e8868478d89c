' Runs search and lookup queries for the blood bank and queues donor reminder SMS messages. Each
' method builds Oracle SQL, using (+) outer joins and DECODE/to_char for display text, and opens
' its own OLE DB connection from AppSettings. Command and connection are disposed in Finally. The
' three search methods splice a caller-built filter string into the statement, one of them
' upper-casing it first, so that text must be SQL that fits where it lands. Failures are logged
' through SaveTextToFile and come back as Nothing, False or an empty string instead of an
' exception.
Imports System.Data.SqlClient
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Linq

Public Class BloodBankDAL

    ''' <summary>
    ''' Returns one row per distinct BBRS_SCREENDATE of the bag, each with the number of rescreening
    ''' rows on that date, newest first. ScreenedTimes is therefore a per-date count, not a total:
    ''' three rows on two dates, two of them on the earlier date, give (1, later date) then (2,
    ''' earlier date). The first row carries the latest screening date, and a bag never rescreened
    ''' gives an empty table.
    ''' </summary>
    Public Function LastbagSummary(ByVal BagNo As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim objDT_DataTable As DataTable
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection

        Dim mysql As String = ""
        objDT_DataTable = New DataTable()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            mysql = "select count(B.BBRS_SCREENDATE) ScreenedTimes, (B.BBRS_SCREENDATE) LastSCreenDate from BloodBankReScreening B " &
                    " where B.BBRS_BagNo=?" &
                    "  and MH_CODE=? group by (B.BBRS_SCREENDATE) order by LastSCreenDate desc"
            oCommand.CommandText = mysql
            ' Binding is positional, so BagNo fills the first ? and MHCODE the second; Nothing is
            ' sent as an empty string.
            oCommand.Parameters.AddWithValue("?", If(BagNo, String.Empty))
            oCommand.Parameters.AddWithValue("?", If(MHCODE, String.Empty))
            ' Returning inside the Using still closes the reader, and the Finally then disposes
            ' the command and connection.
            Using oDBReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                objDT_DataTable.Load(oDBReader)
                Return objDT_DataTable
            End Using
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patients with salutation, name, date of birth, sex, address, phones, blood group and
    ''' an age string, sorted by name. The outer joins keep patients that have no blood group or
    ''' salutation row. DECODE leaves sex empty for codes other than M and F.
    ''' </summary>
    Public Function getPatinetSearchInfo(Optional ByVal _filter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim objDT_DataTable As DataTable
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection

        Dim mysql As String = ""
        objDT_DataTable = New DataTable()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            mysql = "  SELECT DISTINCT "
            mysql += "         P.pt_no, "
            mysql += "         INITCAP (S.SAC_ALIAS) Salutation, "
            mysql += "         INITCAP (P.PTC_PTNAME) FIRSTNAME, to_char(PTD_DOB,'DD/MM/YYYY') DOB, "
            mysql += "         INITCAP (DECODE (P.PTC_SEX,  'M', 'Male',  'F', 'Female')) PTC_SEX, "
            mysql += "         P.PTC_LOADD1 ||'  '|| P.PTC_LOADD2 ADDRESS,PTC_LOPIN,PTC_PRPHONE, "
            mysql += "         P.PTC_MOBILE MOBILE, "
            ' The age string joins only the non-zero parts: year 34, month 0, day 5 gives "34Y 5D
            ' ". A null part counts as 0 and is dropped.
            mysql += "         BG.BGC_ALIAS BLOODGROUP ,decode(nvl(P.PTN_YEARAGE,0),0,'',P.PTN_YEARAGE ||'Y ') || decode(nvl(P.PTN_MONTHAGE,0),0,'',P.PTN_MONTHAGE || 'M ') || decode(nvl(P.PTN_DAYAGE,0),0,'',P.PTN_DAYAGE ||'D ')  Age       "
            mysql += "    FROM patient P, BLOODGROUP BG, SALUTATION S "
            mysql += "   WHERE   P.BG_CODE = BG.BG_CODE(+) "
            mysql += "        AND P.SA_CODE = S.SA_CODE(+) "
            ' The filter is pasted in after the last join condition, and ORDER BY follows with no
            ' separator. It must therefore start with its own AND and end with a space, as in "AND
            ' P.PTC_SEX = 'M' ".
            If _filter <> "" Then
                mysql += _filter
            End If

            mysql += "ORDER BY INITCAP (P.PTC_PTNAME)  "
            oCommand.CommandText = mysql
            Using oDBReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                objDT_DataTable.Load(oDBReader)
                Return objDT_DataTable
            End Using
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists component bags held under MHCODE with their rack, process details, component and
    ''' status texts, blood group and expiry state. Through the cross-match and request tables it
    ''' also shows the patient each bag went to. Rows are ordered by header code, then bag number.
    ''' The outer joins keep bags that lack any of these related rows.
    ''' </summary>
    Public Function getBloodBagSearchInfo(Optional ByVal _filter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim objDT_DataTable As DataTable
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection

        Dim mysql As String = ""
        objDT_DataTable = New DataTable()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            mysql = "  SELECT BD.BCSD_FINALBAGNO, "
            mysql += "         BD.BCSD_HEADERCODE, "
            mysql += "         BD.BCSD_BLOODPER, "
            mysql += "         DECODE (BD.BCSD_BLOODVOLUME, NULL, '--', BD.BCSD_BLOODVOLUME || ' Ml') "
            mysql += "            BCSD_BLOODVOLUME, "
            mysql += "         BD.BCSD_COMPONENT, "
            mysql += "         BD.BCSD_EXPIRYPERIODDAYS, "
            mysql += "         TO_CHAR (BD.BCSH_EXPIRYDATE, ' DD/MM/YYYY') BCSH_EXPIRYDATE, "
            mysql += "         BD.BCSD_ISSUEDSTATUS, "
            mysql += "         BD.BCSD_RACKID, "
            mysql += "         BD.BCSD_REMARKS, "
            mysql += "         RK.BBRC_RACKNAME, "
            ' Visible is 'True' only for issued status N; every other status, null included, gives
            ' 'False'.
            mysql += "   DECODE(BD.BCSD_ISSUEDSTATUS,'N','True','False') Visible, "
            mysql += "         TO_CHAR (BH.BCSH_PROCESSDATE, ' DD/MM/YYYY') BCSH_PROCESSDATE, "
            mysql += "         INITCAP (L.LTC_DESC) processedby, "
            mysql += "         DECODE (BC.BCC_COMPONENTNAME, "
            mysql += "                 'FFP', 'Fresh Frozen Plasma', "
            mysql += "                 'CRYO', 'Cryoprecipitate', "
            mysql += "                 'PLC', 'Platelet Concentrates', "
            mysql += "                 'RBC', 'Red blood cells') "
            mysql += "            Component, "
            mysql += "         DECODE (BD.BCSD_ISSUEDSTATUS, "
            mysql += "                 'Y', 'Issued', "
            mysql += "                 'N', 'Not Issued', "
            mysql += "                 'S', 'Sent For Rescreening', "
            mysql += "                 'D', 'Marked As Damage') "
            mysql += "            IssuedStatus, "
            mysql += "         INITCAP (BD.BCSD_REMARKS) Remarks, "
            mysql += "         BD.BCSD_SEGMENTNO, "
            mysql += "         BD.BCSH_LOTNO, "
            mysql += "         DECODE (nvl(BD.BCSH_OSOBSCREENING,'N'),  'Y', 'Screened',  'N', 'Not Screened') "
            mysql += "            screening, "
            mysql += "         BG.BGC_ALIAS, "
            ' The DUAL subquery yields 1 when today is on or before the expiry date and no row
            ' otherwise, and DECODE maps these to 'Available' and 'Expired'. Both sides are
            ' truncated to days, so a bag expiring today still shows Available, and a null expiry
            ' date shows Expired.
            mysql += "         DECODE ( (SELECT 1 "
            mysql += "                     FROM DUAL "
            mysql += "                    WHERE TRUNC (SYSDATE) <= TRUNC (BD.BCSH_EXPIRYDATE)), "
            mysql += "                 1, 'Available', "
            mysql += "                 NULL, 'Expired') "
            mysql += "            ExStatus,BR.BR_PATIENTID, "
            mysql += "               INITCAP (P.PTC_PTNAME ) PTC_PTNAME "
            mysql += "    FROM BloodComponentStockDetail BD, "
            mysql += "         BLOODBANKRACKS RK, "
            mysql += "         bloodcomponentstockheader BH, "
            mysql += "         labtechnician L, "
            mysql += "         bloodcomponent BC,  "
            mysql += "         Bloodgroup BG,BloodRequestHDR BR, "
            mysql += "         BloodBankCrossMatch BC, "
            mysql += "         patient P "
            mysql += "   WHERE     BD.BCSD_RACKID = RK.BBRC_RACKID(+) "
            mysql += "         AND BD.BCSD_HEADERCODE = BH.BCSH_PROCESSCODE(+) "
            mysql += "         AND BH.BCSH_PROCESSBY = L.LT_CODE(+) "
            mysql += "         AND BD.BCSD_COMPONENT = BC.BC_CODE(+) "
            mysql += "         AND BD.BCSH_BG_CODE = BG.BG_CODE(+) "
            mysql += "         AND BD.MH_CODE=? "
            ' This is the only bound parameter, added right after its ?, so filter text appended
            ' later must carry no ? marks.
            oCommand.Parameters.AddWithValue("?", If(MHCODE, String.Empty))
            mysql += "         and BD.BCSD_FINALBAGNO=BC.BBCM_BAGNO(+) "
            mysql += "         and BC.BBCM_REQUESTCODE=BR.BR_CODE(+) "
            mysql += "         and BR.BR_PATIENTID=P.PT_NO(+) "
            ' The filter lands after the join conditions and before GROUP BY, which is appended
            ' with no leading space, so it must start with AND and end with a space.
            If _filter <> "" Then
                mysql += _filter
            End If
            ' Grouping on the selected source columns collapses rows that come out identical, such
            ' as a bag reached through several cross-match rows that lead to the same request and
            ' patient. Bags tied to different patients stay as separate rows.
            mysql += "GROUP BY BD.BCSD_HEADERCODE, "
            mysql += "         BD.BCSD_FINALBAGNO, "
            mysql += "         BD.BCSD_HEADERCODE, "
            mysql += "         BD.BCSD_BLOODPER, "
            mysql += "         BD.BCSD_BLOODVOLUME, "
            mysql += "         BD.BCSD_COMPONENT, "
            mysql += "         BD.BCSD_EXPIRYPERIODDAYS, "
            mysql += "         BD.BCSH_EXPIRYDATE, "
            mysql += "         BD.BCSD_ISSUEDSTATUS, "
            mysql += "         BD.BCSD_RACKID, "
            mysql += "         BD.BCSD_REMARKS, "
            mysql += "         RK.BBRC_RACKNAME, "
            mysql += "         BH.BCSH_PROCESSDATE, "
            mysql += "         L.LTC_DESC, "
            mysql += "         BC.BCC_COMPONENTNAME, "
            mysql += "         BD.BCSD_SEGMENTNO, "
            mysql += "         BD.BCSH_LOTNO, "
            mysql += "         BD.BCSH_OSOBSCREENING, "
            mysql += "         BG.BGC_ALIAS,BR.BR_PATIENTID,PTC_PTNAME "
            mysql += "ORDER BY BD.BCSD_HEADERCODE, BD.BCSD_FINALBAGNO ASC "
            oCommand.CommandText = mysql
            Using oDBReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                objDT_DataTable.Load(oDBReader)
                Return objDT_DataTable
            End Using
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active donors (DNC_STATUS 'Y') under MHCODE, ordered by blood group alias. Each row
    ''' has the salutation-prefixed name, group, contact and personal details, donor type, camp
    ''' details and the count of the donor's bleeding records. SALUTATION is joined without (+), so
    ''' a donor whose SA_CODE has no match is left out. Missing group, camp, nationality or type
    ''' rows only leave those columns empty.
    ''' </summary>
    Public Function getDonarCampSearchInfo(Optional ByVal _filter As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim objDT_DataTable As DataTable
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection

        Dim mysql As String = ""
        objDT_DataTable = New DataTable()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            mysql = " SELECT INITCAP( SAL.SAC_ALIAS || '.' ||  D.DNC_NAME) DNC_NAME , "
            mysql += "       BG.BGC_ALIAS, "
            mysql += "       D.DNC_MOBILE MOBILE, "
            mysql += "       INITCAP (D.DNC_ADD1 || D.DNC_ADD2 || D.DNC_ADD3 || D.DNC_ADD4) ADDRESS, "
            mysql += "       DECODE (D.DNC_SEX,  'M', 'Male',  'F', 'Female' ,'T', 'Transgender') SEX, "
            mysql += "       D.DND_AGE AGE, "
            mysql += "       D.DNC_WEIGHT WEIGHT, "
            mysql += "       to_char(D.DND_DOB,'DD/MM/YYYY')DOB, "
            mysql += "       INITCAP( N.NCC_NATION)NCC_NATION, "
            mysql += "       DECODE(D.DNC_MARRIED,'M','Married','S','Single') MARRIED, "
            mysql += "       DT.BDTC_NAME, "
            mysql += "       C.CAMPC_NAME, "
            mysql += "       TO_CHAR(C.CAMPD_DATE,' DD/MM/YYYY') CAMPDATE, "
            mysql += "       initcap(C.CAMPC_PLACE) CAMPC_PLACE, "
            mysql += "       initcap(C.CAMPC_REMARKS) CAMPC_REMARKS, "
            mysql += "       initcap(C.CAMPC_ADDRESS) CAMPC_ADDRESS, "
            ' The count is taken over BLOODBANKBLEEDINGDETAILS by donor ID alone, with no MH_CODE
            ' condition.
            mysql += "       (SELECT COUNT(BBBD_DONORID) FROM BLOODBANKBLEEDINGDETAILS WHERE BBBD_DONORID=D.DNC_CODE) COUNT "
            mysql += "  FROM donorlist D, BLOODGROUP BG, BloodBankCamps C,NATIONALITY N,BLOODDONORTYPES DT,SALUTATION SAL "
            mysql += " WHERE  D.DNC_GROUP=BG.BG_CODE(+)  AND D.DNC_CAMPID = C.CAMPN_ID(+) "
            mysql += "AND D.DNC_NATIONALITY=N.NC_CODE(+) "
            mysql += "AND D.DNC_DONORTYPE=DT.BDTC_CODE(+) and D.MH_CODE=? "
            oCommand.Parameters.AddWithValue("?", If(MHCODE, String.Empty))
            mysql += "AND SAL.SA_CODE = d.SA_CODE "
            mysql += " AND D.DNC_STATUS='Y'  "
            If _filter <> "" Then
                ' UCase upper-cases the whole filter, quoted literals included, so " AND
                ' D.DNC_NAME LIKE 'ra%'" is sent as " AND D.DNC_NAME LIKE 'RA%'". The filter
                ' should start with AND; the ORDER BY that follows begins with a space.
                mysql += UCase(_filter)
            End If
            mysql += " ORDER BY  BG.BGC_ALIAS ASC"

            oCommand.CommandText = mysql
            Using oDBReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                objDT_DataTable.Load(oDBReader)
                Return objDT_DataTable
            End Using
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Queues one smscommon row for each reminder that has both a mobile number and message text,
    ''' all inside one transaction, and returns True once committed. Rows get SMSFLAG 'N', the
    ''' database SYSDATE, module code 'WPADB' and a fixed remark; nothing here sends them. An empty
    ''' list commits nothing and still returns True.
    ''' </summary>
    Public Function CheckAndSendSMSOnRemindDonors(ByVal BloodBankDonorRemainderDTOList As List(Of BloodBankDonorRemainderDTO), ByVal MHCODE As String) As Boolean
        Dim oTrx As OleDb.OleDbTransaction = Nothing
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim objDT_DataTable As DataTable
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim mysql As String = ""
        Dim ST_HospitalName As String = objAppSettings.GetHospitalShortName()
        objDT_DataTable = New DataTable()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            oTrx = oConnection.BeginTransaction
            oCommand.Transaction = oTrx

            ' When the configured short name is blank, the name is read from the Hospital table.
            ' If that query finds no row, Trim on Nothing throws and the whole call returns False.
            If ST_HospitalName.Trim.Length = 0 Then
                mysql = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                oCommand.CommandText = mysql
                ST_HospitalName = CType(oCommand.ExecuteScalar(), String)
                ST_HospitalName = ST_HospitalName.Trim
            End If

            If BloodBankDonorRemainderDTOList.Count > 0 Then
                For Each row As BloodBankDonorRemainderDTO In BloodBankDonorRemainderDTOList
                    ' Reminders with a blank mobile or message are skipped without error. A
                    ' Nothing Mobile or SMSText throws at Trim and rolls back every insert made so
                    ' far.
                    If row.Mobile.Trim.Length > 0 AndAlso row.SMSText.Trim.Length > 0 Then
                        mysql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
                        mysql += " Values (?, ?"
                        mysql += ",'N',SYSDATE,'WPADB','BLOOD BANK DONOR REMINDER') "
                        oCommand.CommandText = mysql
                        ' Clearing before each insert keeps exactly two positional parameters, the
                        ' trimmed mobile and then the trimmed message.
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", row.Mobile.Trim)
                        oCommand.Parameters.AddWithValue("?", row.SMSText.Trim)
                        oCommand.ExecuteNonQuery()
                    End If
                Next
            End If

            ' Commit makes all queued messages visible at once; after any failure none are kept.
            oTrx.Commit()
            oConnection.Close()
            Return True
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' oTrx is Nothing only if the failure came before BeginTransaction, when there is
            ' nothing to roll back.
            If oTrx IsNot Nothing Then oTrx.Rollback()
            oConnection.Close()
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the DonorList DNC_GROUP of the donor behind a bleeding record, found by
    ''' BBBD_BLEEDEDCODE and the bleeding record's MH_CODE. ExecuteScalar takes the first column of
    ''' the first row. With no matching row it returns Nothing, and so does this method, while any
    ''' exception is logged and gives an empty string.
    ''' </summary>
    Public Function BloofGroupFRMbleedCode(ByVal BleedCode As String, ByVal MHCODE As String) As String
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim oCommand As OleDbCommand = New OleDbCommand()
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim mysql As String = ""
        Dim BGrp As String = ""
        Dim BCode As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            mysql = "select L.DNC_GROUP " &
                    " from BloodBankBleedingDetails B, DonorList L where L.DNC_CODE=B.BBBD_DONORID and" &
                    "  B.BBBD_BLEEDEDCODE=? and B.MH_CODE=?"
            oCommand.CommandText = mysql
            oCommand.Parameters.AddWithValue("?", If(BleedCode, String.Empty))
            oCommand.Parameters.AddWithValue("?", If(MHCODE, String.Empty))
            ' A database null arrives as DBNull, which CType to String rejects. A donor with no
            ' group therefore ends in the Catch and returns an empty string.
            BGrp = CType(oCommand.ExecuteScalar(), String)
            BCode = BGrp
            Return BCode
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            BCode = ""
            Return BCode
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
End Class
