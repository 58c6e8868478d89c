' Applies a batch of per-bag status changes for a blood request's cross-matched bags inside one
' OleDb transaction against an Oracle database, then rechecks whether the request's cross-matching
' is complete. UpdateCrossMatchedBagStatus walks the DTO's detail list and gives each bag one of
' four paths. The paths are return to stock, mark unuseful, issue (which may also post inpatient
' service charges), and partial issue. Partial issue splits a child bag off the parent stock row
' and moves the cross-match to it. Every statement issued here runs through one shared command
' whose parameter list is cleared and rebuilt before each statement, with values bound by
' position. Success commits and returns True; an exception inside the Try is logged, rolled back
' and reported as False.
#Region " Imports "
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Returns True only after the whole batch commits. MHCODE scopes almost every statement by
    ''' MH_CODE. Each detail row supplies its own RequestCode and BagNo. The final completion check
    ''' uses the DTO's own RequestCode.
    ''' </summary>
    Public Function UpdateCrossMatchedBagStatus(ByVal _BloodBankCrossMatchedBagsStatusDto As BloodBankCrossMatchedBagsStatusDto, ByVal MHCODE As String) As Boolean

        ' AppSettings supplies both the connection string and the error-log writer used in the
        ' Catch block.
        Dim AppSettings As New AppSettings()
        Dim cmd As OleDbCommand
        Dim trans As OleDbTransaction
        Dim Flag As Boolean
        Dim Dbconn As New OleDbConnection
        cmd = New OleDbCommand
        Dim RowUpdated As Integer
        Dim RowInserted As Integer
        Dim Fields As String = ""
        ' Binds a value to the next ? placeholder. OleDb matches parameters by position, not by
        ' name, so the "@p" & Count names only need to be distinct. The call order must follow the
        ' order of the ? marks in the SQL text. A Nothing value is bound as an empty string. The
        ' list must be cleared before each new statement, or old values would shift every
        ' position.
        Dim AddParam As Action(Of String) = Sub(value As String) cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, If(value, ""))


        ' Open and BeginTransaction sit outside the Try, so a failure here reaches the caller
        ' instead of returning False.
        Dbconn.ConnectionString = AppSettings.GetConnectionString()
        Dbconn.Open()
        cmd.Connection = Dbconn
        ' Every statement issued through cmd is enlisted in this one transaction, so a failure at
        ' any bag also undoes the work done for earlier bags in the batch.
        trans = Dbconn.BeginTransaction()
        cmd.Transaction = trans
        RowInserted = 0
        Try
            ' Each detail takes at most one path, tested in this order: ReturnStock = "T",
            ' Unuseful = "T", Issue = "T", PartialIssue = "Y". A row with none of these set is
            ' skipped, and a row with several set follows only the first that matches.
            For Each obj As BloodBankCrossMatchedBagsStatusDetailsDto In _BloodBankCrossMatchedBagsStatusDto.ListForStatusUpdation


                ' Return to stock: the bag becomes available again, the return is logged together
                ' with its cross-match code, and the cross-match row is kept with its flags
                ' updated.
                If obj.ReturnStock = "T" Then
                    cmd.Parameters.Clear()
                    ' The stock row is matched on the trimmed, upper-cased bag number, while the
                    ' cross-match statements below use BagNo exactly as given.
                    Fields = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='N' where BCSD_FINALBAGNO=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(UCase(Trim(obj.BagNo)))
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()
                    Fields = ""

                    Dim BagCount As Integer
                    ' GetCrossMatchedBagsCountWithRequestCode receives no connection or
                    ' transaction from this method. The header's BR_CROSSMATCH is cleared only
                    ' when it reports exactly one bag for the request; for 2 or more the header is
                    ' left as is.
                    BagCount = GetCrossMatchedBagsCountWithRequestCode(obj.RequestCode, MHCODE)
                    If BagCount = 1 Then
                        cmd.Parameters.Clear()
                        Fields = "update BloodRequestHDR set BR_CROSSMATCH=NULL where BR_CODE=? and MH_CODE=?"
                        cmd.CommandText = Fields
                        AddParam(obj.RequestCode)
                        AddParam(MHCODE)
                        cmd.ExecuteNonQuery()
                        Fields = ""

                    End If

                    cmd.Parameters.Clear()
                    ' The cross-match code is read so the return record can carry it.
                    ' ExecuteScalar yields Nothing when no row matches and DBNull when the column
                    ' is null. Both cases, and a blank value, leave crossmatchcode as an empty
                    ' string.
                    Fields = "select  BBCM_CROSSMATCHCODE from BloodBankCrossMatch where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(obj.RequestCode)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)

                    Dim test As Object = cmd.ExecuteScalar()
                    Fields = ""

                    Dim crossmatchcode As String = ""
                    If Not IsNothing(test) Then
                        If Not IsDBNull(test) Then
                            If Len(Trim(test.ToString())) > 0 Then
                                crossmatchcode = Trim(test.ToString())
                            End If
                        End If
                    End If

                    cmd.Parameters.Clear()
                    ' Writes one return record per returned bag: the trimmed, upper-cased bag
                    ' number, the request code, the session user and the cross-match code, which
                    ' is empty when none was found.
                    Fields = "insert into CROSSMATCHEDBAGRET(BCSD_FINALBAGNO, " & _
                                                "BR_CODE, " & _
                                                "US_CODE, " & _
                                                 " BBCM_CROSSMATCHCODE) values(?,?,?,?)"

                    cmd.CommandText = Fields
                    AddParam(UCase(Trim(obj.BagNo)))
                    AddParam(obj.RequestCode)
                    ' The returning user is taken from the web session, so this method needs an
                    ' active HTTP request that has a session.
                    AddParam(Trim(HttpContext.Current.Session("UserCode")))
                    AddParam(crossmatchcode)
                    cmd.ExecuteNonQuery()
                    Fields = ""

                    cmd.Parameters.Clear()
                    Fields = "update BloodBankCrossMatch set "
                    Fields = Fields & "BBCM_Issue=?, "
                    Fields = Fields & "BBCM_Return=?, "
                    Fields = Fields & "BBCM_Unuseful=?, "
                    Fields = Fields & "BBCM_Remarks=?, "
                    Fields = Fields & "BBCM_BillNo=?, "
                    Fields = Fields & "NR_SLNO=?,"
                    ' The time of action is spliced in as an Oracle to_date literal, not a
                    ' parameter, so it takes no ? slot in the binding order. A TimeOfAction equal
                    ' to Nothing, its type's default value, writes NULL. The invariant culture
                    ' keeps '/' and ':' literal, so the text always fits the 'dd/MM/yyyy
                    ' hh24:mi:ss' mask. In that mask, Oracle's hh24 and mi match .NET's HH and mm.
                    Fields = Fields & "BBCM_TimeOfAction=" & IIf(obj.TimeOfAction = Nothing, "NULL", "to_date('" & obj.TimeOfAction.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')")
                    Fields = Fields & " where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"

                    cmd.CommandText = Fields
                    ' Nine values fill the nine ? marks in order: six SET columns, then request
                    ' code, bag number and MHCODE for the WHERE clause.
                    AddParam(obj.Issue)
                    AddParam(obj.ReturnStock)
                    AddParam(obj.Unuseful)
                    AddParam(obj.Remarks)
                    AddParam(obj.BillNo)
                    AddParam(obj.Nurse)
                    AddParam(obj.RequestCode)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()
                    Fields = ""
                    Fields = ""


                ElseIf obj.Unuseful = "T" Then
                    ' Unuseful: the remark is stamped with the local time in a 12-hour format with
                    ' AM/PM, so 14:07:09 is written as 02:07:09 PM.
                    Dim Remarks As String = "Bag Marked As Unuseful On " & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt")
                    ' Len of Nothing is 0 in VB, so a missing bleeding code takes the second call
                    ' with an empty string, just as an empty one does.
                    Dim BleedingCode As String = GetBleedCodeFRMbagNo(obj.BagNo, MHCODE)
                    Dim isDeleted As Boolean = False
                    If Len(BleedingCode) > 0 Then
                        ' Its Boolean result decides below whether the cross-match row is deleted.
                        isDeleted = UpdateDamageUnusefulExpiredStatus(obj.BagNo, "U", Remarks, BleedingCode.Trim(), MHCODE)
                    Else
                        isDeleted = UpdateDamageUnusefulExpiredStatus(obj.BagNo, "U", Remarks, "", MHCODE)
                    End If

                    Dim BagCount As Integer
                    BagCount = GetCrossMatchedBagsCountWithRequestCode(obj.RequestCode, MHCODE)
                    If BagCount = 1 Then
                        cmd.Parameters.Clear()
                        Fields = "update BloodRequestHDR set BR_CROSSMATCH=NULL where BR_CODE=? and MH_CODE=?"
                        cmd.CommandText = Fields
                        AddParam(obj.RequestCode)
                        AddParam(MHCODE)
                        cmd.ExecuteNonQuery()
                        Fields = ""
                    End If

                    ' The cross-match row is removed only when the status update reported True. On
                    ' False the row stays and the loop carries on without raising an error.
                    If isDeleted Then
                        cmd.Parameters.Clear()
                        Fields = "Delete BloodBankCrossMatch where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"
                        cmd.CommandText = Fields
                        AddParam(obj.RequestCode)
                        AddParam(obj.BagNo)
                        AddParam(MHCODE)
                        cmd.ExecuteNonQuery()
                        Fields = ""

                    End If


                ElseIf obj.Issue = "T" Then

                    ' Issue: the cross-match flags are updated exactly as in the return path, then
                    ' the stock row is marked issued, and charges may be posted to the patient.
                    cmd.Parameters.Clear()
                    Fields = "update BloodBankCrossMatch set "

                    Fields = Fields & "BBCM_Issue=?, "
                    Fields = Fields & "BBCM_Return=?, "
                    Fields = Fields & "BBCM_Unuseful=?, "
                    Fields = Fields & "BBCM_Remarks=?, "
                    Fields = Fields & "BBCM_BillNo=?, "
                    Fields = Fields & "NR_SLNO=?,"
                    Fields = Fields & "BBCM_TimeOfAction=" & IIf(obj.TimeOfAction = Nothing, "NULL", "to_date('" & obj.TimeOfAction.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')")
                    Fields = Fields & " where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"

                    cmd.CommandText = Fields
                    AddParam(obj.Issue)
                    AddParam(obj.ReturnStock)
                    AddParam(obj.Unuseful)
                    AddParam(obj.Remarks)
                    AddParam(obj.BillNo)
                    AddParam(obj.Nurse)
                    AddParam(obj.RequestCode)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()

                    cmd.Parameters.Clear()
                    Fields = "update BLOODCOMPONENTSTOCKDETAIL set "
                    Fields = Fields & "BCSC_DISCARDUSCODE = ? , "
                    ' BCSC_DISCARDDATE gets the current local time as a to_date literal, using the
                    ' same invariant format and mask as the time of action.
                    Fields = Fields & "BCSC_DISCARDDATE =  TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  " & "'dd/MM/yyyy hh24:mi:ss'),"
                    Fields = Fields & "BCSD_ISSUEDSTATUS ='Y' "
                    Fields = Fields & " WHERE BCSD_FINALBAGNO = ? and MH_CODE=? "

                    cmd.CommandText = Fields
                    ' The session user code fills BCSC_DISCARDUSCODE, then the bag number and
                    ' MHCODE fill the WHERE clause.
                    AddParam(Trim(HttpContext.Current.Session("UserCode")))
                    AddParam(UCase(Trim(obj.BagNo)))
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()


                    cmd.Parameters.Clear()
                    ' NVL turns a null setting into 'N'. If no parameter row exists for MHCODE,
                    ' ExecuteScalar returns Nothing, which compares unequal to "Y", so no charges
                    ' are posted.
                    Fields = "SELECT NVL(BLOODBANKPARAMETER.BLC_COMPONENTISSUEASSERVICE,'N') BLC_COMPONENTISSUEASSERVICE FROM BLOODBANKPARAMETER" & _
                            " WHERE BLOODBANKPARAMETER.MH_CODE=?"

                    Dim _BlcComponentIssueAsService As String
                    cmd.CommandText = Fields
                    AddParam(Trim(MHCODE))
                    _BlcComponentIssueAsService = cmd.ExecuteScalar

                    ' Charges are posted only when the inpatient number is non-empty and not "N",
                    ' and the blood bank setting is "Y".
                    If Len(obj.IPNO) > 0 AndAlso obj.IPNO <> "N" Then
                        If _BlcComponentIssueAsService = "Y" Then
                            'Get BBCM_ComponentCode 
                            Dim _BBCM_COMPONENTCODE As String
                            cmd.Parameters.Clear()
                            Fields = "select BBCM_COMPONENTCODE from BloodBankCrossMatch "
                            Fields = Fields & " where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"

                            cmd.CommandText = Fields
                            AddParam(obj.RequestCode)
                            AddParam(obj.BagNo)
                            AddParam(MHCODE)
                            ' The component code of the cross-matched bag decides which procedures
                            ' are billed below.
                            _BBCM_COMPONENTCODE = cmd.ExecuteScalar

                            cmd.Parameters.Clear()
                            ' NVL makes a null financial start month 4. If no hospital row
                            ' matches, the Nothing result converts to 0 in the Integer, so the
                            ' current-year branch below is taken.
                            Fields = "select nvl(HON_FMONTH,4) FinMonth from hospital where ho_code=?"
                            cmd.CommandText = Fields
                            AddParam(Trim(obj.HospitalCode))
                            Dim HOSPFINMONTH As Integer
                            HOSPFINMONTH = cmd.ExecuteScalar

                            'get finyear
                            Dim _finyear As String
                            _finyear = ""

                            ' Builds a four-digit financial year from two two-digit years. With a
                            ' start month of 4 and a current year ending in 25, month 3 gives
                            ' "2425" and month 4 gives "2526".
                            If Now.Month >= HOSPFINMONTH Then
                                _finyear = Right(Now.Year.ToString, 2) & Right((Now.Year + 1).ToString, 2)
                            Else
                                _finyear = Right((Now.Year - 1).ToString, 2) & Right(Now.Year.ToString, 2)
                            End If

                            Dim _dttableLab As New DataTable
                            Dim _dttableIPGEN As New DataTable

                            cmd.Parameters.Clear()
                            ' DISTINCT keeps each mapped procedure and its rate once, and each
                            ' kept row yields one PATSERVICE row. A component with no mapping
                            ' posts nothing.
                            Fields = "select distinct C.pd_code, P.PDN_RATE from BLOODCOMPONENTPROCMAPPING C, prodescription P where C.PD_CODE=P.PD_CODE and  C.bc_code=? and C.MH_CODE=?"
                            cmd.CommandText = Fields
                            AddParam(Trim(_BBCM_COMPONENTCODE))
                            AddParam(MHCODE)
                            Using DR As OleDbDataReader = cmd.ExecuteReader
                                _dttableLab.Load(DR)
                            End Using
                            cmd.Parameters.Clear()
                            ' The admission's RC_CODE, BD_CODE and DO_CODE are copied onto every
                            ' service row, and only Rows(0) is read. If a procedure is to be
                            ' posted but no admission row matches the IP number, reading Rows(0)
                            ' throws, and the Catch rolls back the whole batch.
                            Fields = "select I.RC_CODE, I.BD_CODE, I.DO_CODE  from ipadmiss I where I.ip_no=?"
                            cmd.CommandText = Fields
                            AddParam(Trim(obj.IPNO))
                            Using dr As OleDbDataReader = cmd.ExecuteReader
                                _dttableIPGEN.Load(dr)
                            End Using


                            If _dttableLab.Rows.Count > 0 Then
                                For i As Integer = 0 To _dttableLab.Rows.Count - 1 Step 1
                                    cmd.Parameters.Clear()
                                    ' Both numbers are generated per procedure row inside the
                                    ' loop, so each service line gets its own serial and service
                                    ' number. GEN_SERVICE_SLNO gets the current year and the
                                    ' hospital code as parameters. GEN_SERVICE_NO gets the year
                                    ' spliced into the SQL text.
                                    Fields = "select GEN_SERVICE_SLNO(?,?) from dual"
                                    cmd.CommandText = Fields
                                    AddParam(Now.Year.ToString)
                                    AddParam(Trim(obj.HospitalCode))
                                    Dim gensvno As String = cmd.ExecuteScalar


                                    cmd.Parameters.Clear()
                                    Fields = "select GEN_SERVICE_NO(" & Now.Year.ToString & ") from dual"
                                    cmd.CommandText = Fields
                                    Dim geneverservno As String = cmd.ExecuteScalar

                                    cmd.Parameters.Clear()
                                    ' A null rate is written as the SQL keyword NULL. Otherwise
                                    ' the invariant culture keeps a '.' decimal point so the
                                    ' literal parses, e.g. 150.5 becomes "150.5" and not "150,5".
                                    ' The same text fills both SVN_RATE and SVN_HOSPITALRATE.
                                    Dim RateText As String = If(IsDBNull(_dttableLab.Rows(i)("PDN_RATE")), "NULL", Convert.ToString(_dttableLab.Rows(i)("PDN_RATE"), System.Globalization.CultureInfo.InvariantCulture))
                                    Fields = "INSERT INTO PATSERVICE (SV_SLNO, "
                                    Fields = Fields & "IP_NO, "
                                    Fields = Fields & "SVD_DATE, "
                                    Fields = Fields & "PD_CODE, "
                                    Fields = Fields & "DO_CODE, "
                                    Fields = Fields & "BD_CODE, "
                                    Fields = Fields & "RC_CODE, "
                                    Fields = Fields & "SVN_QTY, "
                                    Fields = Fields & "SVN_RATE, "
                                    Fields = Fields & "SVN_DISPER, "
                                    Fields = Fields & "SVN_DISAMT, "
                                    Fields = Fields & "US_CODE, "
                                    Fields = Fields & "DMC_SLNO, "
                                    Fields = Fields & "SVC_FLAG, "
                                    Fields = Fields & "SVC_NO, "
                                    Fields = Fields & "SVC_FINYEAR, "
                                    Fields = Fields & "SVD_EDDATE, "
                                    Fields = Fields & "RPC_SCHEME, "
                                    Fields = Fields & "IP_COPAYMENTPER, "
                                    Fields = Fields & "IP_COPAYMENT, "
                                    Fields = Fields & "SVC_RATEINFO, "
                                    Fields = Fields & "SVN_HOSPITALRATE, "
                                    Fields = Fields & "SVC_PACKAGE, "
                                    Fields = Fields & "SVC_RECADDED, "
                                    Fields = Fields & "SVC_RECEDITED, "
                                    Fields = Fields & "SVC_MHCODE) "

                                    Fields = Fields & "VALUES (?, "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy hh24:mi:ss'), "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "?, "
                                    ' Quantity is fixed at 1 and both discount columns at 0, so
                                    ' each procedure is charged once at its listed rate.
                                    Fields = Fields & "1, "
                                    Fields = Fields & RateText & ", "
                                    Fields = Fields & "0, "
                                    Fields = Fields & "0, "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "NULL, "
                                    Fields = Fields & "'N', "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "?, "
                                    Fields = Fields & "TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & " 'dd/MM/yyyy hh24:mi:ss'), "
                                    Fields = Fields & "'N', "
                                    Fields = Fields & "0, "
                                    Fields = Fields & "0, "
                                    Fields = Fields & "'IP Rate', "
                                    Fields = Fields & RateText & ", "
                                    Fields = Fields & "'N', "
                                    Fields = Fields & "'Frm BloodBank Cross Match', "
                                    Fields = Fields & "'Frm BloodBank Cross Match', "
                                    Fields = Fields & "?)"

                                    cmd.CommandText = Fields
                                    ' Ten values fill the ten ? marks in column order: SV_SLNO,
                                    ' IP_NO, PD_CODE, DO_CODE, BD_CODE, RC_CODE, US_CODE, SVC_NO,
                                    ' SVC_FINYEAR, SVC_MHCODE. US_CODE takes the DTO's userName
                                    ' rather than the session user code. SVC_MHCODE takes the
                                    ' hospital code, not MHCODE.
                                    AddParam(Trim(gensvno))
                                    AddParam(obj.IPNO)
                                    AddParam(_dttableLab.Rows(i)("pd_code").ToString().Trim())
                                    AddParam(_dttableIPGEN.Rows(0)("DO_CODE").ToString.Trim)
                                    AddParam(_dttableIPGEN.Rows(0)("BD_CODE").ToString.Trim)
                                    AddParam(_dttableIPGEN.Rows(0)("RC_CODE").ToString.Trim)
                                    AddParam(obj.userName)
                                    AddParam(Trim(geneverservno))
                                    AddParam(_finyear)
                                    AddParam(Trim(obj.HospitalCode))
                                    cmd.ExecuteNonQuery()

                                Next

                            End If


                        End If


                    End If


                ElseIf obj.PartialIssue = "Y" Then
                    ' Partial issue: part of the parent bag's volume is split into a new child bag
                    ' that is issued. The cross-match then moves from the parent to the child, and
                    ' the parent is logged as returned.
                    cmd.Parameters.Clear()
                    ' The match counts the parent bag together with every child split from
                    ' it. For example, "B7", "B7-1" and "B7-2" give RCDCOUNT 3 and MAXNO
                    ' "B7-2"; a longer number ranks higher, so "B7-10" is above "B7-9".
                    ' COUNT(*) with no GROUP BY always returns exactly one row, so only MAXNO
                    ' can be DBNull, and only when nothing matched.
                    Fields = "SELECT COUNT(*) RCDCOUNT,SUBSTR(MAX(TO_CHAR(LENGTH(BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO),'FM0000') || BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO), 5) MAXNO FROM BLOODCOMPONENTSTOCKDETAIL" & _
                          " WHERE (BCSD_FINALBAGNO = ? OR BCSD_FINALBAGNO LIKE ? || '-%') and MH_CODE=?"

                    cmd.CommandText = Fields
                    ' BagNo binds twice: once for the exact match and once as the prefix of the
                    ' LIKE pattern.
                    AddParam(obj.BagNo)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)

                    Dim _dttable As New DataTable
                    Dim RcdCount As Integer
                    Using DR As OleDbDataReader = cmd.ExecuteReader
                        _dttable.Load(DR)
                    End Using

                    RcdCount = 0
                    Dim MaxRowBagNo As String = ""
                    If _dttable.Rows.Count > 0 Then
                        RcdCount = IIf(IsDBNull(_dttable.Rows(0)("RCDCOUNT")), 1, _dttable.Rows(0)("RCDCOUNT"))
                        MaxRowBagNo = IIf(IsDBNull(_dttable.Rows(0)("MAXNO")), obj.BagNo, _dttable.Rows(0)("MAXNO"))
                    End If
                    Dim NewBagNo As String = ""
                    ' A count of 1 means only the parent exists, so the first child takes "-1";
                    ' "B7" alone gives "B7-1".
                    If RcdCount = 1 Then
                        NewBagNo = obj.BagNo & "-1"
                    Else
                        ' The whole numeric suffix of the highest existing child is read and
                        ' incremented. For example, a parent "B7" whose highest child is
                        ' "B7-2" gives a new bag "B7-3". When nothing matched, MaxRowBagNo is
                        ' the parent's own number, so the suffix starts at 1.
                        Dim Suffix As String = If(MaxRowBagNo.StartsWith(obj.BagNo & "-"), MaxRowBagNo.Substring(obj.BagNo.Length + 1), "0")
                        Dim Incrementor As Integer = Val(Suffix) + 1
                        NewBagNo = obj.BagNo & "-" & Incrementor

                    End If


                    cmd.Parameters.Clear()
                    Fields = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                    ' The parent keeps the remainder, stays unissued, and is flagged as partly
                    ' dispensed. A parent of 350 with Volume 100 is left at 350 - 100 = 250, and
                    ' the child created below holds 100.
                    Fields = Fields & "   SET BCSD_BLOODVOLUME = BCSD_BLOODVOLUME - ?, BCSC_PARTIALYDISPENSED = 'Y',BCSD_ISSUEDSTATUS='N' "
                    Fields = Fields & " WHERE BCSD_FINALBAGNO = ? and MH_CODE=? "
                    cmd.CommandText = Fields
                    ' Volume bypasses AddParam, so it is bound with its own type and is not turned
                    ' into a String.
                    cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, obj.Volume)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)
                    RowUpdated = cmd.ExecuteNonQuery()


                    cmd.Parameters.Clear()
                    ' This copies the parent stock row under the new bag number, with the
                    ' issued volume and both issued and partially dispensed set to 'Y'.
                    ' Because the volume comes from a parameter and not from the parent, it
                    ' does not matter that the parent was already reduced above. The
                    ' parameters bind in this order: new bag number, volume, MHCODE, parent
                    ' bag number, MHCODE.
                    Fields = " INSERT INTO BLOODCOMPONENTSTOCKDETAIL (BCSD_HeaderCode, "
                    Fields = Fields & "                                       BCSD_SortOrder, "
                    Fields = Fields & "                                       BCSD_Component, "
                    Fields = Fields & "                                       BCSD_Type, "
                    Fields = Fields & "                                       BCSD_BagNo, "
                    Fields = Fields & "                                       BCSD_FinalBagNo, "
                    Fields = Fields & "                                       BCSD_BloodVolume, "
                    Fields = Fields & "                                       BCSD_BloodPer, "
                    Fields = Fields & "                                       BCSH_ExpiryDate, "
                    Fields = Fields & "                                       BCSD_ExpiryPeriodDays, "
                    Fields = Fields & "                                       BCSD_Remarks, "
                    Fields = Fields & "                                       BCSD_RackID, "
                    Fields = Fields & "                                       BCSD_SEGMENTNO, "
                    Fields = Fields & "                                       BCSH_LOTNO, "
                    Fields = Fields & "                                       BCSH_BG_CODE, "
                    Fields = Fields & "                                       BCSH_OSOBScreening, "
                    Fields = Fields & "                                       BCSD_BLEEDDATE,BCSD_ISSUEDSTATUS,BCSC_PARTIALYDISPENSED, MH_CODE) "
                    Fields = Fields & "   SELECT BCSD_HeaderCode, "
                    Fields = Fields & "           BCSD_SortOrder, "
                    Fields = Fields & "           BCSD_Component, "
                    Fields = Fields & "           BCSD_Type, "
                    Fields = Fields & "           BCSD_BagNo, "
                    Fields = Fields & "           ?, "
                    Fields = Fields & "           ?, "
                    Fields = Fields & "           BCSD_BloodPer, "
                    Fields = Fields & "           BCSH_ExpiryDate, "
                    Fields = Fields & "           BCSD_ExpiryPeriodDays, "
                    Fields = Fields & "           BCSD_Remarks, "
                    Fields = Fields & "           BCSD_RackID, "
                    Fields = Fields & "           BCSD_SEGMENTNO, "
                    Fields = Fields & "           BCSH_LOTNO, "
                    Fields = Fields & "           BCSH_BG_CODE, "
                    Fields = Fields & "           BCSH_OSOBScreening, "
                    Fields = Fields & "           BCSD_BLEEDDATE,'Y','Y',?  "
                    Fields = Fields & "     FROM BLOODCOMPONENTSTOCKDETAIL "
                    Fields = Fields & "    WHERE BCSD_FINALBAGNO = ? and MH_CODE=? "
                    cmd.CommandText = Fields
                    AddParam(NewBagNo)
                    cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, obj.Volume)
                    AddParam(MHCODE)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)

                    ' If no parent stock row exists for MHCODE, the INSERT ... SELECT copies
                    ' nothing and RowInserted is 0 without any error.
                    RowInserted = cmd.ExecuteNonQuery()
                    Fields = ""

                    Dim nextid As Integer
                    cmd.Parameters.Clear()
                    ' The next cross-match code is the largest numeric code for this MHCODE plus
                    ' one: codes up to "41" give 42, and no rows give 0 + 1 = 1. TO_NUMBER needs
                    ' every code under MHCODE to be numeric, or the query fails and the batch
                    ' rolls back.
                    Fields = "select (nvl(max(to_number(BBCM_CrossMatchCode)),0)+1) NextID from BloodBankCrossMatch where MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(MHCODE)

                    nextid = cmd.ExecuteScalar


                    cmd.Parameters.Clear()
                    Fields = " INSERT INTO BLOODBANKCROSSMATCH (BBCM_CROSSMATCHCODE, "
                    Fields = Fields & "                                       BBCM_REQUESTCODE, "
                    Fields = Fields & "                                       BBCM_COMPONENTCODE, "
                    Fields = Fields & "                                       BBCM_COMPONENTTYPE, "
                    Fields = Fields & "                                       BBCM_BAGNO, "
                    Fields = Fields & "                                       BBCM_PINTNO, "
                    Fields = Fields & "                                       BBCM_SALINEMAJOR, "
                    Fields = Fields & "                                       BBCM_SALINEMINOR, "
                    Fields = Fields & "                                       BBCM_BOVINEMAJOR, "
                    Fields = Fields & "                                       BBCM_BOVINEMINOR, "
                    Fields = Fields & "                                       BBCM_COMBSMAJOR, "
                    Fields = Fields & "                                       BBCM_COMBSMINOR, "
                    Fields = Fields & "                                       BBCM_PROCESSEDDATE, "
                    Fields = Fields & "                                       BBCM_PROCESSEDBY, "
                    Fields = Fields & "                                       BBCM_ENTDATE, "
                    Fields = Fields & "                                       BBCM_USERCODE, "
                    Fields = Fields & "                                       BBCM_ISSUE, "
                    Fields = Fields & "                                       BBCM_RETURN, "
                    Fields = Fields & "                                       BBCM_UNUSEFUL, "
                    Fields = Fields & "                                       BBCM_REMARKS, "
                    Fields = Fields & "                                       BBCM_TIMEOFACTION, "
                    Fields = Fields & "                                       BBCM_PATHOLOGIST, "
                    Fields = Fields & "                                       BBCM_DOCTOR, "
                    Fields = Fields & "                                       BBCM_BILLNO, MH_CODE,NR_SLNO) "
                    ' nextid is spliced in as a quoted literal, so it takes no ? slot.
                    Fields = Fields & "   SELECT '" & nextid & "', "
                    Fields = Fields & "           BBCM_REQUESTCODE, "
                    Fields = Fields & "           BBCM_COMPONENTCODE, "
                    Fields = Fields & "           BBCM_COMPONENTTYPE, "
                    Fields = Fields & "           ?, "
                    Fields = Fields & "           BBCM_PINTNO, "
                    Fields = Fields & "           BBCM_SALINEMAJOR, "
                    Fields = Fields & "           BBCM_SALINEMINOR, "
                    Fields = Fields & "           BBCM_BOVINEMAJOR, "
                    Fields = Fields & "           BBCM_BOVINEMINOR, "
                    Fields = Fields & "           BBCM_COMBSMAJOR, "
                    Fields = Fields & "           BBCM_COMBSMINOR, "
                    Fields = Fields & "           BBCM_PROCESSEDDATE, "
                    Fields = Fields & "           BBCM_PROCESSEDBY, "
                    Fields = Fields & "           BBCM_ENTDATE, "
                    Fields = Fields & "           BBCM_USERCODE, "
                    Fields = Fields & "           'T', "
                    Fields = Fields & "           BBCM_RETURN, "
                    Fields = Fields & "           BBCM_UNUSEFUL, "
                    Fields = Fields & "           BBCM_REMARKS, "
                    Fields = Fields & "           SYSDATE, "
                    Fields = Fields & "           BBCM_PATHOLOGIST, "
                    Fields = Fields & "           BBCM_DOCTOR, "
                    Fields = Fields & "           ?, ?, ?  "
                    Fields = Fields & "     FROM BLOODBANKCROSSMATCH "
                    Fields = Fields & "    WHERE BBCM_BAGNO = ? AND BBCM_REQUESTCODE = ? "
                    ' Binding order: the new bag number for BBCM_BAGNO; BillNo, MHCODE and Nurse
                    ' for BBCM_BILLNO, MH_CODE and NR_SLNO; then the parent bag number and request
                    ' code, which pick the source row by bag and request alone. The copy is marked
                    ' issued 'T' with SYSDATE as its time of action, and every other column is
                    ' copied from the parent's row.
                    cmd.CommandText = Fields
                    AddParam(NewBagNo)
                    AddParam(obj.BillNo)
                    AddParam(MHCODE)
                    AddParam(obj.Nurse)
                    AddParam(obj.BagNo)
                    AddParam(obj.RequestCode)
                    RowInserted = cmd.ExecuteNonQuery()

                    cmd.Parameters.Clear()
                    Fields = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='N' where BCSD_FINALBAGNO=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()
                    Fields = ""

                    Dim BagCount2 As Integer
                    ' The count is taken after the child cross-match row has been inserted and
                    ' before the parent's row is deleted below.
                    BagCount2 = GetCrossMatchedBagsCountWithRequestCode(obj.RequestCode, MHCODE)
                    If BagCount2 = 1 Then
                        cmd.Parameters.Clear()
                        Fields = "update BloodRequestHDR set BR_CROSSMATCH=null where BR_CODE=? and MH_CODE=?"
                        cmd.CommandText = Fields
                        AddParam(obj.RequestCode)
                        AddParam(MHCODE)
                        cmd.ExecuteNonQuery()
                        Fields = ""

                    End If

                    ' The parent's cross-match code must be read before its row is deleted below,
                    ' so the return record can still carry it.
                    cmd.Parameters.Clear()
                    Fields = "select  BBCM_CROSSMATCHCODE from BloodBankCrossMatch where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(obj.RequestCode)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)

                    Dim test2 As Object = cmd.ExecuteScalar()
                    Fields = ""

                    Dim crossmatchcode2 As String = ""
                    If Not IsNothing(test2) Then
                        If Not IsDBNull(test2) Then
                            If Len(Trim(test2.ToString())) > 0 Then
                                crossmatchcode2 = Trim(test2.ToString())
                            End If
                        End If
                    End If

                    cmd.Parameters.Clear()
                    Fields = "insert into CROSSMATCHEDBAGRET(BCSD_FINALBAGNO, " & _
                                                "BR_CODE, " & _
                                                "US_CODE, " & _
                                                 " BBCM_CROSSMATCHCODE) values(?,?,?,?)"

                    cmd.CommandText = Fields
                    ' The parent bag number goes into the return record as given, without the trim
                    ' and upper-casing used in the return-to-stock path.
                    AddParam(obj.BagNo)
                    AddParam(obj.RequestCode)
                    AddParam(Trim(HttpContext.Current.Session("UserCode")))
                    AddParam(crossmatchcode2)
                    cmd.ExecuteNonQuery()
                    Fields = ""

                    cmd.Parameters.Clear()
                    ' After this delete, the child row inserted above holds the cross-match for
                    ' the split-off volume.
                    Fields = "Delete BloodBankCrossMatch where BBCM_RequestCode=? and BBCM_BagNo=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(obj.RequestCode)
                    AddParam(obj.BagNo)
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()
                    Fields = ""

                    RcdCount += 1

                End If

            Next


            ' After all bags are processed, EndRequest = "T" sets the completion flag to 'F'
            ' unconditionally. Otherwise the flag depends on the pending check below.
            If _BloodBankCrossMatchedBagsStatusDto.EndRequest = "T" Then
                cmd.Parameters.Clear()
                Fields = "update BloodRequestHDR set BRC_CROSSMATCHCOMPLETE='F' where BR_CODE=? and MH_CODE=?"
                cmd.CommandText = Fields
                AddParam(_BloodBankCrossMatchedBagsStatusDto.RequestCode)
                AddParam(MHCODE)
                cmd.ExecuteNonQuery()
                Fields = ""

            Else

                cmd.Parameters.Clear()
                ' Returns a row only when the request's total requested pints differ from its
                ' number of cross-match rows. With 3 pints requested and 2 cross-match rows, one
                ' row comes back and the request is set to 'P'; with 3 rows, nothing comes back.
                ' The inner joins with BLOODCOMPONENT and PATIENT mean that detail rows without
                ' those matches are left out.
                Fields = "SELECT BLOODREQUESTHDR.BR_CODE RequestCode, "
                Fields = Fields & "  BLOODREQUESTHDR.BR_PATIENTID PatientID, "
                Fields = Fields & "  (SELECT COUNT(*) "
                Fields = Fields & "  FROM BLOODREQUESTDTL "
                Fields = Fields & "  WHERE BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE "
                Fields = Fields & "  ) RequestedBagCount, "
                Fields = Fields & "  (SELECT COUNT(*) "
                Fields = Fields & "  FROM BLOODBANKCROSSMATCH "
                Fields = Fields & "  WHERE BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE "
                Fields = Fields & "  ) CrossMatchBagsCount "
                Fields = Fields & "FROM BLOODREQUESTHDR, "
                Fields = Fields & "  BLOODREQUESTDTL, "
                Fields = Fields & "  bloodcomponent, "
                Fields = Fields & "  PATIENT "
                Fields = Fields & "WHERE BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE "
                Fields = Fields & "AND PATIENT.PT_NO            = BLOODREQUESTHDR.BR_PATIENTID "
                Fields = Fields & "AND BLOODCOMPONENT.BC_CODE   =BLOODREQUESTDTL.BRD_COMPONENT "
                Fields = Fields & "AND BLOODREQUESTHDR.MH_CODE  =? "
                Fields = Fields & "AND BLOODREQUESTHDR.BR_CODE  =? "

                Fields = Fields & "GROUP BY BLOODREQUESTHDR.BR_CODE, "
                Fields = Fields & "  BLOODREQUESTHDR.BR_PATIENTID "
                Fields = Fields & "HAVING((SELECT SUM (BLOODREQUESTDTL.BRD_PINTS) "
                Fields = Fields & "  FROM BLOODREQUESTDTL "
                Fields = Fields & "  WHERE BLOODREQUESTHDR.BR_CODE=BLOODREQUESTDTL.BRD_BRCODE)<> "
                Fields = Fields & "  (SELECT COUNT(*) "
                Fields = Fields & "  FROM BLOODBANKCROSSMATCH "
                Fields = Fields & "  WHERE BLOODBANKCROSSMATCH.BBCM_REQUESTCODE =BLOODREQUESTHDR.BR_CODE "
                Fields = Fields & "  ))"


                cmd.CommandText = Fields
                AddParam(MHCODE)
                AddParam(_BloodBankCrossMatchedBagsStatusDto.RequestCode)

                Dim DataCount As Integer
                Dim _dtPending As New DataTable
                Using DR As OleDbDataReader = cmd.ExecuteReader
                    _dtPending.Load(DR)
                End Using
                DataCount = _dtPending.Rows.Count
                ' When no row comes back, the completion flag is left unchanged; this branch never
                ' sets 'F'.
                If DataCount > 0 Then
                    cmd.Parameters.Clear()
                    Fields = "update BloodRequestHDR set BRC_CROSSMATCHCOMPLETE='P' where BR_CODE=? and MH_CODE=?"
                    cmd.CommandText = Fields
                    AddParam(_BloodBankCrossMatchedBagsStatusDto.RequestCode)
                    AddParam(MHCODE)
                    cmd.ExecuteNonQuery()
                    Fields = ""
                End If

            End If


            ' Flag becomes True only after both the commit and the close succeed.
            trans.Commit()
            Dbconn.Close()
            Flag = True

        Catch ex As Exception
            ' The log entry names the declaring type and method via reflection and includes the
            ' request's raw URL, so it also relies on HttpContext.Current.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback undoes every statement issued through cmd in this batch, including charges
            ' posted and bags split for earlier rows.
            trans.Rollback()
            Flag = False
        Finally
            ' These run on both success and failure, and disposing the connection also closes it
            ' when the Catch path left it open.
            cmd.Dispose()
            Dbconn.Dispose()
        End Try
        ' False comes only from the Catch path; an exception raised before the Try reaches the
        ' caller instead.
        Return Flag
    End Function

End Class
