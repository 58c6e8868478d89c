' Reads and writes theatre settings and booking data in an Oracle database over OleDb. Each public
' method opens its own connection from the AppSettings connection string. It builds SQL by
' concatenation, passing text values through QuoteSqlText, then either loads the rows into a
' DataTable or runs statements. On failure a method logs through AppSettings.SaveTextToFile with
' the current request URL and returns Nothing, False or 0 instead of throwing. SaveParameter runs
' all its writes in one transaction, so nurse parameters, medical stores and hospital settings
' commit or roll back together. GetBookingList fills each booking row's surgeon names by calling
' GetSurgeonNames.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL
    ''' <summary>
    ''' Returns the NURSEparam rows for one outlet code. The table is empty when nothing matches,
    ''' and the result is Nothing when the query fails.
    ''' </summary>
    Public Function RetrieveParameters(outlet As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objCnn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dt As New DataTable()


        Dim sqlvar As String = ""
        Dim strfilter As String = ""

        Try
            '1. create connection string and open
            objCnn.ConnectionString = objAppSettings.GetConnectionString()
            objCnn.Open()

            '2. Read the values based on the filter criteria
            cmd.Connection = objCnn
            ' nvl keeps TC_NEEDTHRATE from being null in the result; a missing value comes back as
            ' 'N'.
            sqlvar = " SELECT  NS_KEY, OU_LABCODE, PP_CODE, CN_LABCODE, nvl(TC_NEEDTHRATE,'N') TC_NEEDTHRATE, OU_CODE, NS_STRFORM "
            sqlvar = sqlvar & "FROM NURSEparam "
            ' The outlet is trimmed before its quotes are doubled, so an input of "A'B " is
            ' compared as 'A''B'.
            sqlvar = sqlvar & "where OU_CODE ='" & QuoteSqlText(Trim(outlet)) & "' "
            cmd.CommandText = sqlvar
            ' Load reads every row into the table before the connection is closed on the next
            ' step.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            objCnn.Close()
            Return dt
        Catch ex As Exception

            ' The log text reads HttpContext.Current.Request, so these methods expect to run while
            ' a web request is being handled.
            Call objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name _
                                    + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " _
                                    + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell this Nothing apart from an empty table, which means no parameters
            ' were found for the outlet.
            Return Nothing
        Finally
            ' Finally runs on both the success and the error path, so the command and connection
            ' are released either way.
            cmd.Dispose()
            objCnn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Saves the theatre parameter screen in one transaction: nurse parameters per outlet, the
    ''' medical store list, default outlet and day limits, and the surgery request flags on the
    ''' MULTIHOSPITAL row for MHCode. Returns True after commit and False after rollback. The
    ''' connection is opened before the Try, so a failure to open reaches the caller as an
    ''' exception.
    ''' </summary>
    Public Function SaveParameter(_ParameterDto As THParameterDto, MHCode As String) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim objCnn As New OleDbConnection()
        Dim trnTheat As OleDbTransaction
        Dim sSQL As String = ""
        Dim newNsKey As Integer = 0

        objCnn.ConnectionString = objAppSettings.GetConnectionString()
        objCnn.Open()
        cmd.Connection = objCnn
        ' The transaction starts before the Try so the Catch always has a transaction to roll
        ' back.
        trnTheat = objCnn.BeginTransaction
        cmd.Transaction = trnTheat
        Try
            With _ParameterDto
                If .NurseParamList.Count > 0 Then
                    For Each nrsParam As NurseparamInTHParameterDto In .NurseParamList

                        With nrsParam
                            'look for the existing entry by outlet code

                            Dim count As Integer

                            ' The count decides between insert and update for this outlet, using
                            ' the trimmed outlet code.
                            sSQL = "select count(*) from NURSEPARAM where OU_CODE='" & QuoteSqlText(Trim(nrsParam.Outlet)) & "'"
                            cmd.CommandText = sSQL
                            count = cmd.ExecuteScalar()

                            If count > 0 Then
                                sSQL = "select NS_KEY from NURSEPARAM where OU_CODE='" & QuoteSqlText(Trim(nrsParam.Outlet)) & "'"
                                cmd.CommandText = sSQL
                                ' When the outlet already has a row, the stored NS_KEY replaces
                                ' any key the DTO carried. If several rows share the outlet,
                                ' ExecuteScalar yields the first row's key.
                                .NsKey = cmd.ExecuteScalar()
                            End If

                            ' Branches: no row and a blank key inserts; a row and a non-blank key
                            ' updates. No row but a key supplied by the DTO falls to the Else,
                            ' which throws and rolls back the whole save.
                            If count = 0 AndAlso Len(Trim(.NsKey)) <= 0 Then
                                'generate newid

                                sSQL = "select  nvl(max(to_number(NS_KEY)),0) NS_KEY from nurseparam "
                                ' to_number makes the maximum numeric rather than textual, so keys
                                ' '9' and '10' give 10, and a new key is 11. On an empty table nvl
                                ' yields 0, so the first key is 1.
                                cmd.CommandText = sSQL
                                newNsKey = cmd.ExecuteScalar()
                                newNsKey = newNsKey + 1
                                ' idleTime is written as a bare number when numeric and as NULL
                                ' otherwise. For example, "15" stores 15, while "" or "abc" store
                                ' NULL.
                                sSQL = "Insert into NURSEPARAM(NS_KEY, OU_CODE, OU_LABCODE, TC_NEEDTHRATE, CN_LABCODE, OU_PHCODE, CN_PHCODE, NSN_IDLETIME) Values ('" + newNsKey.ToString() _
                                    + "', '" + QuoteSqlText(.Outlet) + "', '" + QuoteSqlText(.Lab) + "', '" + QuoteSqlText(.showSR) + "', '" + QuoteSqlText(.Lcounter) + "', '" + QuoteSqlText(.Pharmacy) + "', '" + QuoteSqlText(.Pcounter) + "', " & IIf(Len(.idleTime) = 0 OrElse Not IsNumeric(.idleTime), "NULL", .idleTime) & ")"
                                cmd.CommandText = sSQL
                                cmd.ExecuteNonQuery()
                            ElseIf count > 0 AndAlso Len(Trim(.NsKey)) > 0 Then

                                'update based on nskey

                                sSQL = "Update NURSEPARAM set OU_LABCODE='" + QuoteSqlText(.Lab) + "', TC_NEEDTHRATE='" + QuoteSqlText(.showSR) _
                                    + "', " + "CN_LABCODE='" + QuoteSqlText(.Lcounter) + "', OU_PHCODE='" & QuoteSqlText(.Pharmacy) & "', CN_PHCODE='" + QuoteSqlText(.Pcounter) _
                                    + "', " + "NSN_IDLETIME=" & IIf(Len(.idleTime) = 0 OrElse Not IsNumeric(.idleTime), "NULL", .idleTime) & "  where NS_KEY='" & QuoteSqlText(.NsKey) & "' and OU_CODE='" & QuoteSqlText(.Outlet) & "'"
                                ' The update matches on both the key and the outlet.
                                cmd.CommandText = sSQL
                                cmd.ExecuteNonQuery()
                            Else
                                ' This exception is caught below like any database error, so every
                                ' statement already run in this save is rolled back and the method
                                ' returns False.
                                Throw New System.Exception("Invalid NS Key")
                            End If
                        End With
                    Next
                End If

                ' A non-empty list replaces every MEDICALSTORES row, since the delete has no WHERE
                ' clause. An empty list leaves the existing rows unchanged.
                If .MedicalStores.Count > 0 Then
                    'delete and save
                    sSQL = "delete  MEDICALSTORES "
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                    For Each medStor As MedicalStoresInTHParameterDto In .MedicalStores
                        sSQL = "insert into MEDICALSTORES(ST_CODE) values('" + QuoteSqlText(medStor.Store) + "')"
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                    Next
                End If

                ' Default outlet and day limits are written only when both the outlet and MHCode
                ' are non-empty. QueryBackDays and BlockBackDays go in as unquoted numbers.
                If Len(.DefaultOutlet) > 0 AndAlso Len(MHCode) > 0 Then
                    sSQL = "Update MULTIHOSPITAL set MHC_DEF_THOUCODE='" + QuoteSqlText(.DefaultOutlet) + "', "
                    sSQL = sSQL + "MHN_THEATQUERYBACKDAYS=" & .QueryBackDays & ", "
                    sSQL = sSQL + "MHN_THEATEDITBLOCKDAYS=" & .BlockBackDays & " "
                    sSQL = sSQL + " where MH_CODE='" + QuoteSqlText(MHCode) + "'"
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                End If

                ' Every item updates the same MULTIHOSPITAL row for MHCode, so with several items
                ' the last one's values are what remain.
                If .SurgeryRequestparamlist.Count > 0 Then
                    For Each surgParam As SurgeryRequestparamDto In .SurgeryRequestparamlist
                        'update based on multihospital
                        With surgParam
                            sSQL = "Update MULTIHOSPITAL set MHC_THEATENABLEPATIENTREG='" + QuoteSqlText(.EnableRegistration) + "', "
                            sSQL = sSQL + "MHC_THEATANAESTREQ='" + QuoteSqlText(.Anesthesiologistreq) + "', "
                            sSQL = sSQL + "MHC_THEATDIAGREQ='" + QuoteSqlText(.Diagnosistreq) + "', "
                            sSQL = sSQL + "MHC_THEATPAYTYPE='" + QuoteSqlText(.ShowPaymenttype) + "', "
                            sSQL = sSQL + "MHC_THALLOWNONCONFIRMSURGREQ='" + QuoteSqlText(.AllowNonConfirmedRqst) + "', "
                            sSQL = sSQL + "MHC_CHKSURGEONAVAILABILIITY='" + QuoteSqlText(.AlertAvlSurgeon) + "', "
                            sSQL = sSQL + "MHC_CHKANAESTHAVAILABILIITY   ='" + QuoteSqlText(.AlertAvlAnth) + "', "
                            sSQL = sSQL + "MHC_CHKCIRNURSEAVAILABILIITY  ='" + QuoteSqlText(.AlertAvlCircular) + "', "
                            sSQL = sSQL + "MHC_CHKSCRUPNURSEAVAILABILIITY ='" + QuoteSqlText(.AlertAvlScruNurse) + "', "
                            sSQL = sSQL + "MHC_CHKEQUIPAVAILABILIITY ='" + QuoteSqlText(.AlertAvlEquipt) + "', "
                            sSQL = sSQL + "MHC_SURGEONAPROVALREQD  ='" + QuoteSqlText(.AproSurgeon) + "', "
                            sSQL = sSQL + "MHC_ANAESTHAPROVALREQD  ='" + QuoteSqlText(.AproAnth) + "', "
                            sSQL = sSQL + "MHC_EQUIPMENTAPROVALREQD  ='" + QuoteSqlText(.AproEquipt) + "', "
                            sSQL = sSQL + "MHC_CIRCULNSAPROVALREQD='" + QuoteSqlText(.AproCirNurse) + "',"
                            sSQL = sSQL + "MHC_SCRUPNSAPROVALREQD ='" + QuoteSqlText(.AproScrubNurse) + "',"
                            sSQL = sSQL + "MHC_ERSMSTOANESTH  ='" + QuoteSqlText(.EMGSMSAnth) + "', "
                            sSQL = sSQL + "MHC_ERSMSTONURSE  ='" + QuoteSqlText(.EMGSMSNurse) + "', "
                            sSQL = sSQL + "MHC_ERSMSTOSURGEON  ='" + QuoteSqlText(.EMGSMSSurgeon) + "', "
                            ' ApprovalTimingRange is converted to text and written as a quoted
                            ' literal like the other settings.
                            sSQL = sSQL + "MHN_PENDRESOURAPRVLHRS  ='" + QuoteSqlText(CType(.ApprovalTimingRange, String)) + "', "
                            sSQL = sSQL + "MHC_STERNALENABLE  ='" + QuoteSqlText(.StenClosur) + "', "
                            sSQL = sSQL + "MHC_SRPCCODE ='" + QuoteSqlText(.SurgeonFee) + "', "
                            sSQL = sSQL + "MHC_ANPCCODE ='" + QuoteSqlText(.AnesthesiologistFee) + "', "
                            sSQL = sSQL + "MHC_ACPCCODE ='" + QuoteSqlText(.AnesthesiaFee) + "', "
                            sSQL = sSQL + "MHC_ALLOWSUMMARYSURGFEE ='" + QuoteSqlText(.AllowSurgeryFee) + "', "
                            sSQL = sSQL + " MHC_THSREQADMNTYPE ='" + QuoteSqlText(.ShowBookingType) + "', "
                            sSQL = sSQL + " MHC_THSREQOTHERDETAILS = '" + QuoteSqlText(.ShowOtherDetl) + "' "
                            sSQL = sSQL + " where MH_CODE='" + QuoteSqlText(MHCode) + "'"
                            cmd.CommandText = sSQL
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If


            End With
            ' Commit happens only after every section has succeeded.
            trnTheat.Commit()
            objCnn.Close()
            Return True
        Catch ex As Exception
            ' Rollback also undoes the MEDICALSTORES delete, so a failed save keeps the previous
            ' store list.
            trnTheat.Rollback()
            'Save the Log
            Call objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name _
                                    + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " _
                                    + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            objCnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists non-cancelled theatre bookings with patient, theatre, surgery, doctor and request
    ''' details. It optionally limits them to a date range and adds a caller-supplied condition,
    ''' then fills SurgonName per row. Returns Nothing on failure.
    ''' </summary>
    Public Function GetBookingList(frmDt As Date, toDt As Date, _Filter As String, MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objCnn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dt As New DataTable()


        Dim sqlvar As String = ""

        Try
            '1. create connection string and open
            objCnn.ConnectionString = objAppSettings.GetConnectionString()
            objCnn.Open()

            '2. Read the values based on the filter criteria
            cmd.Connection = objCnn
            ' SLNO is numbered with the same ordering as the final ORDER BY, so the numbers run 1,
            ' 2, 3 down the returned rows.
            sqlvar = "SELECT   ROW_NUMBER() OVER ( ORDER BY THEATRE.THC_DESC ASC, THEATBOOK.TBD_DATE DESC) SLNO, "
            ' IPNO is filled only for bookings whose PAT_TYPE is 'I'. A null PAT_TYPE is treated
            ' as 'O' and gets an empty value.
            sqlvar = sqlvar & "THEATBOOK.PT_NO PatientNo, decode(nvl(THEATBOOK.PAT_TYPE,'O'),'I',nvl(THEATBOOK.IP_NO,''),'') IPNO, THEATBOOK.TB_SLNO TB_SLNO, VSC_SLNOUNIQ, "
            sqlvar = sqlvar & "SALUTATION.SAC_ALIAS || ' '||  PATIENT.PTC_PTNAME PatientName, NVL(PATIENT.PTC_PTTYPE,'NO') PTC_PTTYPE, THEATBOOK.PAT_TYPE, NVL(THEATBOOK.INS_STATUS,'N') INS_STATUS ,"
            sqlvar = sqlvar & "         NVL(PATIENT.PTN_YEARAGE,0) PTN_YEARAGE, "
            sqlvar = sqlvar & "         NVL(PATIENT.PTN_MONTHAGE,0) PTN_MONTHAGE, "
            sqlvar = sqlvar & "         NVL(PATIENT.PTN_DAYAGE,0) PTN_DAYAGE, "
            sqlvar = sqlvar & "PATIENT.PTC_SEX Gender, "
            sqlvar = sqlvar & "THEATRE.THC_DESC TheatreName, "
            sqlvar = sqlvar & "THEATBOOK.TBD_DATE ScheduledTime,   THEATBOOK.BKD_DATE BookedDate, THEATBOOK.TBD_ENDDATE  ScheduledEndTime,          "
            sqlvar = sqlvar & "DOCTOR.DOC_NAME Surgon,DOCTOR.DO_CODE, "
            sqlvar = sqlvar & "THEATBOOK.th_code TheatreCode, "
            sqlvar = sqlvar & "SURMAST.SRC_DESC Surgery, "
            sqlvar = sqlvar & "THEATBOOK.ic_code ICDCode, "
            ' SurgonName is selected as an empty placeholder and filled after loading.
            sqlvar = sqlvar & "ICDSCODES.ICC_DESC ICDDescription, '' SurgonName,NVL(THEATBOOK.DIAGNOSIS,'-1') EMRDIAGNOSIS,  "
            ' These scalar subqueries read the linked surgery request by Sr_Slno and give null
            ' when the booking has none.
            sqlvar = sqlvar & "(Select Rq_Date From Patsurreqmast Where Sr_Slno = THEATBOOK.Sr_Slno) ReqDate, "
            ' SurgeryType re-reads the same booking by TB_SLNO through SURMAST, with an outer join
            ' to SURTYPE, so a surgery without a type yields null rather than dropping the row.
            sqlvar = sqlvar & "(SELECT SURTYPE.STC_DESC FROM SURMAST, THEATBOOK THEATBOOKINNER, SURTYPE WHERE SURMAST.SR_CODE = THEATBOOKINNER.SR_CODE AND "
            sqlvar = sqlvar & " SURMAST.ST_CODE=SURTYPE.ST_CODE(+) AND THEATBOOKINNER.TB_SLNO = THEATBOOK.TB_SLNO)  SurgeryType, NVL(THEATBOOK.TBC_EMERGENCY,'N')TBC_EMERGENCY, "
            sqlvar = sqlvar & " THEATBOOK.TBC_RESCHEDULE TBC_RESCHEDULE,THEATBOOK.TBC_RESCHEDULE ,NVL(THEATBOOK.TBC_PACDONE,'N')PacDone,Anc_Desc, "
            sqlvar = sqlvar & " (Select PRC_SURGERYNAME From Patsurreqmast Where Sr_Slno = THEATBOOK.Sr_Slno) SurgeryFreeText, "
            sqlvar = sqlvar & " (Select PRC_PREOPINSTRUCT From Patsurreqmast Where Sr_Slno = THEATBOOK.Sr_Slno) PreOperativeInstruct, "
            ' bookcnt counts the bookings whose TB_SLNOuq points back to this booking.
            sqlvar = sqlvar & " (select count(sr_slno) from theatbook mast where  mast.TB_SLNOuq=THEATBOOK.TB_SLNO) bookcnt,THEATBOOK.TBD_SURGCOMPLETEDON SurgCompltedDate "

            sqlvar = sqlvar & "FROM THEATBOOK, "
            sqlvar = sqlvar & "PATIENT, "
            sqlvar = sqlvar & "THEATRE, "
            sqlvar = sqlvar & "SURMAST, "
            sqlvar = sqlvar & "DOCTOR, "
            sqlvar = sqlvar & "ICDSCODES,SALUTATION,Anestype "
            sqlvar = sqlvar & "where  "

            ' The range applies only when both dates differ from the default Date value. The from
            ' day starts at 00:00:00 and the to day ends at 23:59:59, so passing the same day as
            ' both bounds returns all of that day.
            If Not frmDt = Nothing AndAlso Not toDt = Nothing Then

                sqlvar = sqlvar & " (THEATBOOK.TBD_DATE >= "
                ' InvariantCulture keeps the text in dd/MM/yyyy whatever the server culture is,
                ' matching the TO_DATE mask.
                sqlvar = sqlvar & "TO_DATE ('" & frmDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sqlvar = sqlvar & "AND THEATBOOK.TBD_DATE <= "
                sqlvar = sqlvar & "TO_DATE ('" & toDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) and "

            End If

            sqlvar = sqlvar & "THEATBOOK.pt_no = patient.pt_no and  "
            sqlvar = sqlvar & " THEATBOOK.TB_CANCEL is null and       "
            sqlvar = sqlvar & "THEATBOOK.th_code = theatre.th_code and "
            sqlvar = sqlvar & "THEATBOOK.An_Code = Anestype.an_code(+) and "
            sqlvar = sqlvar & "THEATBOOK.sr_code = surmast.sr_code(+) and "
            sqlvar = sqlvar & "THEATBOOK.do_code = doctor.do_code(+)  and "
            ' _Filter is inserted as raw SQL between join conditions. It must therefore be a
            ' complete condition ending with "and", because the next text begins with another
            ' condition.
            If Len(Trim(_Filter)) > 0 Then
                sqlvar = sqlvar & _Filter
            End If
            sqlvar = sqlvar & " THEATBOOK.ic_code = icdscodes.ic_code (+) AND  PATIENT.SA_CODE=SALUTATION.SA_CODE(+) "
            sqlvar = sqlvar & "order by  "
            sqlvar = sqlvar & "THEATRE.THC_DESC asc, THEATBOOK.TBD_DATE DESC "
            cmd.CommandText = sqlvar
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            objCnn.Close()

            ' Columns loaded from the reader can carry ReadOnly and MaxLength limits from the
            ' query schema. Clearing ReadOnly and widening SurgonName lets the loop below write
            ' the names into the placeholder column.
            For Each ob As DataColumn In dt.Columns
                ob.ReadOnly = False
                If ob.ColumnName.Trim.ToUpper = "SurgonName".ToUpper.Trim Then
                    ob.MaxLength = 5000
                End If
            Next

            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    ' This runs one extra lookup per booking, using its TB_SLNO and MHCode, and
                    ' strips trailing commas from the joined names.
                    dt.Rows(i)("SurgonName") = GetSurgeonNames(dt.Rows(i)("TB_SLNO"), MHCode).ToString.TrimEnd(",")
                Next
            End If
            Return dt
        Catch ex As Exception
            Call objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name _
                           + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " _
                           + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close is called again here to cover the error path; closing an already closed
            ' OleDbConnection has no effect.
            objCnn.Close()

            cmd.Dispose()
            objCnn.Dispose()

            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the theatre query back-days for a hospital; NVL gives 7 when the column is null.
    ''' When no row matches, including for the default empty MhCode, ExecuteScalar yields Nothing
    ''' and the Integer result becomes 0. Errors also return 0.
    ''' </summary>
    Public Function GetTHBackdaysParameter(Optional ByVal MhCode As String = "") As Integer
        Dim objAppSettings As New AppSettings()
        Dim objCnn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlvar As String = ""
        Dim frmlFilter As String = ""

        Try
            objCnn.ConnectionString = objAppSettings.GetConnectionString()
            objCnn.Open()       'must be opened before creating a command object

            cmd.Connection = objCnn

            sqlvar = " SELECT NVL (MHN_THEATQUERYBACKDAYS, 7) MHN_THEATQUERYBACKDAYS " _
                       + "  FROM MULTIHOSPITAL " _
                       + " WHERE MH_CODE = '" + QuoteSqlText(MhCode) + "' "

            cmd.CommandText = sqlvar
            Dim val As Object = cmd.ExecuteScalar

            objCnn.Close()

            ' The Object result is converted to Integer on return.
            Return val
        Catch ex As Exception
            Call objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " _
                                     + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            objCnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns bed, room type, room category and package details for one inpatient admission
    ''' number, or Nothing on failure.
    ''' </summary>
    Public Function GetBedAndRoomDetails(ipNo As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objCnn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlvar As String = ""

        Try
            objCnn.ConnectionString = objAppSettings.GetConnectionString()
            objCnn.Open()       'must be opened before creating a command object

            '2. Read the values based on the filter criteria
            cmd.Connection = objCnn
            sqlvar = "SELECT IPD_DATE, "
            sqlvar += "  BED.BDC_NO, "
            sqlvar += "  ROOMTYPE.RTC_DESC, "
            sqlvar += "  ROOMTYPE.RT_CODE, "
            ' The current room category ipc_currccode is used when set; otherwise the admission's
            ' RC_CODE is used. The RCC_DESC lookup below uses the same choice.
            sqlvar += "  NVL(IPADMISS.ipc_currccode, IPADMISS.RC_CODE)RC_CODE, "
            sqlvar += "  INS_SLNO, "
            sqlvar += "  sc_code, "
            sqlvar += "  (SELECT ROOMCATEGORY.RCC_DESC "
            sqlvar += "  FROM ROOMCATEGORY "
            sqlvar += "  WHERE ROOMCATEGORY.RC_CODE = NVL(IPADMISS.ipc_currccode, IPADMISS.RC_CODE) "
            sqlvar += "  ) RCC_DESC, "
            sqlvar += "  IPADMISS.PK_CODE, "
            sqlvar += "  (SELECT PKC_DESC "
            sqlvar += "  FROM PACKAGEMASTER "
            sqlvar += "  WHERE PACKAGEMASTER.PK_CODE = IPADMISS.PK_CODE "
            sqlvar += "  ) PACKAGENAME "
            sqlvar += "FROM IPADMISS, "
            sqlvar += "  bed, "
            sqlvar += "  roomtype "
            sqlvar += "WHERE IPADMISS.BD_CODE = BED.BD_CODE "
            sqlvar += "AND BED.RT_CODE        = ROOMTYPE.RT_CODE "
            ' Bed and room type are inner joins, so an admission without a matching bed or room
            ' type returns an empty table.
            sqlvar += "AND IPADMISS.ip_no     ='" & QuoteSqlText(ipNo.Trim) & "'"
            cmd.CommandText = sqlvar
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            objCnn.Close()
            Return dt
        Catch ex As Exception
            Call objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name _
                                     + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " _
                                     + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCnn.Close()
            cmd.Dispose()
            objCnn.Dispose()

            objAppSettings = Nothing
        End Try
    End Function

    'doubles single quotes so a value can be placed inside a SQL string literal
    Private Shared Function QuoteSqlText(ByVal value As String) As String
        ' For example, it's becomes it''s, which the database reads back inside a quoted literal
        ' as it's.
        Return Replace(value, "'", "''")
    End Function
End Class
