' Data-access methods for appointment bookings and CSSD kit and product lookups against an Oracle
' database, reached through OleDb. Each method opens its own connection from the AppSettings
' connection string, builds its SQL text piece by piece and returns a DataTable, a DTO or a
' scalar. Every method disposes the command and the connection in Finally. OleDb binds "?"
' placeholders by position, so the AddWithValue calls must follow the order in which the
' placeholders appear in the final text. Failures are logged through SaveTextToFile; all methods
' except ConfirmBatchDuplication then return Nothing or False instead of throwing.
#Region "Imports"

Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

#End Region

Partial Public Class CssdDAL

#Region "Declarations"
#End Region


    ''' <summary>
    ''' Returns radiology bookings that are not cancelled, ordered by date and start time. Filter is
    ''' pasted verbatim between the cancel condition and ORDER BY, so it must be valid SQL that
    ''' starts with its own connector, such as "AND BOOK_DATE = TRUNC(SYSDATE)". An empty Filter
    ''' adds nothing. A Nothing Filter throws at Length inside the Try, so the call is logged and
    ''' returns Nothing.
    ''' </summary>
    Public Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim ScreenBlock As New List(Of UserGroupDto)
        Dim UserRolesdt As New DataTable

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = "  SELECT   "
            sqlstring = sqlstring & "   BK_SLNO, EQ_CODE, EQ_TYPE_CODE,   "
            sqlstring = sqlstring & "   REF_DOCODE, RD_CODE, INITCAP(PTC_NAME) PTC_NAME,   "
            sqlstring = sqlstring & "   PT_NO, PTC_ADD1, PTC_ADD2,   "
            ' DECODE maps the one-letter sex code to a word; any code not listed yields NULL in
            ' Gender.
            sqlstring = sqlstring & "   PTC_MOBILE, PTC_EMAIL, DECODE(ptc_sex, 'M', 'Male', 'F', 'Female', 'O', 'Other', 'T', 'Transgender') AS Gender,   "
            sqlstring = sqlstring & "   RADIOLOGYBOOKING.SA_CODE,SAC_ALIAS,PTC_DOB, PTN_DAYAGE,   "
            sqlstring = sqlstring & "   PTN_MONTHAGE, PTN_YEARAGE, PTC_CONFIRM,   "
            sqlstring = sqlstring & "   REMARKS, RD_NOTES, BOOK_DATE,   "
            sqlstring = sqlstring & "   BOOK_FRMTIME, BOOK_TOTIME, BOOK_STATUS,   "

            ' Converts times to integers in HHMM form for numeric comparison, e.g. 09:05 becomes
            ' "0905" and then 905, and 14:30 becomes 1430.
            sqlstring = sqlstring & "   TO_NUMBER(TO_CHAR(BOOK_FRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(BOOK_TOTIME,'HH24MI')) ApBk_AppNTo, "

            sqlstring = sqlstring & "   BOOK_CANCEL, IS_DNA, COMPLETED_TIME,   "
            sqlstring = sqlstring & "   ARRIVED_TIME, BMC_SLNO, RH_CODE,   "
            sqlstring = sqlstring & "  RADIOLOGYBOOKING. PG_CODE, ENT_DATE, EDIT_DATE,   "
            sqlstring = sqlstring & "   RADIOLOGYBOOKING.US_CODE, PTC_MARK, EMERGENCY_MARK,   "
            sqlstring = sqlstring & "   ADV_EDDATE, DOD_EDDATE, RADIOLOGYBOOKING.PD_CODE,   "
            sqlstring = sqlstring & "   DO_CODE, BC_CODE,RADIOLOGYBOOKING. OU_CODE,   "
            sqlstring = sqlstring & "   PROC_COMPLETE_REMARKS,PTC_CONFIRM AS CONFIRMAPP,IP_NO,PDC_DESC  "
            sqlstring = sqlstring & " FROM RADIOLOGYBOOKING,prodescription,SALUTATION "
            ' The (+) marks an Oracle outer join: a booking with no matching description or
            ' salutation row is still returned, with those columns NULL.
            sqlstring = sqlstring & " where PRODESCRIPTION.PD_CODE(+)=RADIOLOGYBOOKING.PD_CODE "
            sqlstring = sqlstring & " AND RADIOLOGYBOOKING.SA_CODE = SALUTATION.SA_CODE(+) "

            ' A NULL BOOK_CANCEL also drops the row, because comparing NULL with <> is never true.
            sqlstring = sqlstring & " and BOOK_CANCEL<>'Y' "
            If Filter.Length > 0 Then
                sqlstring = sqlstring & " " & Filter.Trim()
            End If

            sqlstring = sqlstring & " order by BOOK_DATE ,BOOK_FRMTIME "

            cmd.CommandText = sqlstring
            ' DataTable.Load takes column names from the select list, so callers see the aliases
            ' such as Gender, ApBk_AppNFrom and CONFIRMAPP.
            Using Readr = cmd.ExecuteReader
                UserRolesdt.Load(Readr)
            End Using
            cn.Close()

            Return UserRolesdt

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so it relies on running inside a web
            ' request.
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Soft-cancels one CSSD booking by setting its cancel flag, the cancel time (database
    ''' SYSDATE), the cancelling user and the remarks. The connection is opened and the transaction
    ''' begun before the Try, so a failure there reaches the caller as an exception instead of
    ''' False. The method returns True even when no row has that serial number, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function CancelCSSDAppoinment(ByVal cssdsavedto As CSSDbookingSaveDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim sqlstring As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim trn As OleDbTransaction
        Dim UserCode As String = ""

        UserCode = ""
        cn.ConnectionString = objAppSettings.GetConnectionString
        cn.Open()
        cmd.Connection = cn
        ' A single UPDATE runs inside the transaction; it is committed on success and rolled back
        ' in the Catch.
        trn = cn.BeginTransaction()
        cmd.Transaction = trn
        Try

            With cssdsavedto
                sqlstring = "UPDATE CSSDBOOKING SET "
                sqlstring += " CSC_CANCELLED='Y', "
                sqlstring += " CSD_CANCELLED_DATE=SYSDATE, "
                sqlstring += " CSC_CANCELLED_US_CODE=?, "
                sqlstring += " CSC_CANCELREMARKS=? "
                ' The serial number is written into the text as a literal, while user and remarks
                ' are bound as parameters.
                sqlstring += " WHERE CSN_SLNO=" & .Slno & ""
                ' Bound in the same order as the two placeholders: user code first, then remarks.
                ' A Nothing value is sent as "".
                cmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                cmd.Parameters.AddWithValue("?", If(.Remarks, ""))
            End With

            cmd.CommandText = sqlstring
            cmd.ExecuteNonQuery()

            trn.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' Undoes the update before the error is logged and False is returned.
            trn.Rollback()
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads CSSD bookings into one DTO. With Slno, the query returns only that row. With no Slno,
    ''' every row is read and each one overwrites the same DTO, so the result holds the last row in
    ''' ENT_DATE and start-time order. When no row matches, the new DTO with default values is
    ''' returned, not Nothing.
    ''' </summary>
    Public Function GetAppointmentDetailsDto(Optional ByVal Slno As String = "") As CSSDbookingSaveDto
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim cn As New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        Dim cssdresultsavedto As New CSSDbookingSaveDto
        Dim dt As New DataTable
        Dim PID As String = ""
        Dim CssdbookinglistDto As List(Of CSSDbookingSaveDto)
        Dim CssdbookingDto As CSSDbookingSaveDto
        Dim StNo As Integer = 0

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = " SELECT  "
            sqlstring = sqlstring & "   CSN_SLNO,  "
            sqlstring = sqlstring & "   EQ_CODE,  "
            sqlstring = sqlstring & "   CSD_STARTTIME,  "
            sqlstring = sqlstring & "   CSD_ENDTIME,  "
            sqlstring = sqlstring & "   CSC_BOOKEDBY,  "
            sqlstring = sqlstring & "   CSC_REMARKS,  "
            sqlstring = sqlstring & "   CSC_CANCELLED,  "
            sqlstring = sqlstring & "   TO_NUMBER (TO_CHAR (CSD_STARTTIME, 'HH24MI')) APBK_APPNFROM,  "
            sqlstring = sqlstring & "   TO_NUMBER (TO_CHAR (CSD_ENDTIME, 'HH24MI')) APBK_APPNTO,"
            ' trunc cuts the start time down to midnight of its day and returns it as EntDate.
            sqlstring = sqlstring & "   ENT_DATE,trunc(CSD_STARTTIME) AS EntDate  "
            sqlstring = sqlstring & " FROM CSSDBOOKING "

            If Slno.Length > 0 Then
                sqlstring += " WHERE CSN_SLNO=?"
                cmd.Parameters.AddWithValue("?", Slno)
            End If

            sqlstring = sqlstring & " ORDER BY  ENT_DATE ,CSD_STARTTIME "
            cmd.CommandText = sqlstring
            Using Readr = cmd.ExecuteReader

                While Readr.Read
                    ' Reads by ordinal position in the select list: 0 is CSN_SLNO through 5 is
                    ' CSC_REMARKS, and ordinals 6 to 10 are not copied. CLng throws on a NULL
                    ' serial, which sends the call to the Catch and returns Nothing.
                    cssdresultsavedto.Slno = CLng(Readr.GetValue(0))
                    ' IIf substitutes "" for a database NULL. Both branches are evaluated, and the
                    ' Object result is converted late to the property type.
                    cssdresultsavedto.Equipment = IIf(Readr.IsDBNull(1), "", Readr.GetValue(1))
                    cssdresultsavedto.startTime = IIf(Readr.IsDBNull(2), "", Readr.GetValue(2))
                    cssdresultsavedto.endTime = IIf(Readr.IsDBNull(3), "", Readr.GetValue(3))
                    cssdresultsavedto.BookedBy = IIf(Readr.IsDBNull(4), "", Readr.GetValue(4))
                    cssdresultsavedto.Remarks = IIf(Readr.IsDBNull(5), "", Readr.GetValue(5))
                End While

            End Using

            cn.Close()

            Return cssdresultsavedto

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active products flagged as CSSD items, with pack, MRP, tax and category stock and
    ''' batch flags, ordered by description. A non-empty sFilter narrows the list with a
    ''' case-insensitive substring match on the description.
    ''' </summary>
    Public Function GetCSSDProducts(ByVal sFilter As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim ProdList As New DataTable

        Try
            ' Refreshes the class field sClinicalUser from AppSettings before the query runs.
            sClinicalUser = objAppSettings.GetClinicalUser
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = "   SELECT MEDDESC.ITC_DESC, "
            sqlstring += "         MEDDESC.IT_CODE,"
            sqlstring += "         MEDCATEGORY.MCC_ALIAS, "
            sqlstring += "         MEDPRODMAST.IT_CODE, "
            sqlstring += "         MEDDESC.ITN_PACK, "
            sqlstring += "         MEDDESC.ITN_STRIP, "
            sqlstring += "         MEDDESC.TX_CODE, "
            sqlstring += "         MEDCATEGORY.MCC_BATCHRQD, "
            sqlstring += "         MEDCATEGORY.MCC_STOCKABLE, "
            sqlstring += "         MEDDESC.ITC_MRPTYPE, "
            sqlstring += "         MEDDESC.ITN_MRP, "
            sqlstring += "         MEDPRODMAST.MPN_QTY, "
            sqlstring += "         MEDDESC.itc_breakable, "
            sqlstring += "         MEDDESC.itn_breakqty, "
            sqlstring += "         MEDDESC.ITN_ORIGINALMRP "
            sqlstring += "    FROM MEDPRODMAST, MEDDESC, MEDCATEGORY "
            sqlstring += "   WHERE     (MEDPRODMAST.IT_CODE = MEDDESC.IT_CODE) "
            sqlstring += "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            sqlstring += "         AND ( (MEDPRODMAST.MPC_STATUS = 'Y') AND (MEDDESC.ITC_STATUS = 'Y')) and MEDDESC.ITC_CSSDITEM='Y' "

            If (sFilter <> "") Then
                ' Builds a contains pattern around the bound value, which is upper-cased to match
                ' UPPER on the column: "gauze" matches "STERILE GAUZE KIT". A % or _ inside the
                ' filter acts as a wildcard.
                sqlstring += "       AND UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            sqlstring += "ORDER BY MEDDESC.ITC_DESC ASC "
            cmd.CommandText = sqlstring
            Using Readr = cmd.ExecuteReader
                ProdList.Load(Readr)
            End Using
            cn.Close()

            Return ProdList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns in-date stock lines of active CSSD items held at one outlet, earliest expiry first.
    ''' Lines whose batch, document number, document type and serial match a RECALLEDKITS row are
    ''' left out. The optional sWord searches the description, batch number and item code. MhCode
    ''' does not appear in the query.
    ''' </summary>
    Public Function GetKitforOutlets(ByVal Outlet As String, ByVal MhCode As String, Optional ByVal sWord As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim ProdList As New DataTable

        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = "   SELECT PHAMEDSTOCK.IT_CODE, "
            sqlstring += "         MEDDESC.ITC_DESC, "
            sqlstring += "         ITC_DOCNO, "
            sqlstring += "         ITD_DOCDT, "
            sqlstring += "         ITC_DOCTYPE, "
            sqlstring += "         ITC_SLNO, "
            sqlstring += "         MEDCATEGORY.MCC_STOCKABLE, "
            sqlstring += "         MEDCATEGORY.MCC_BATCHRQD, "
            sqlstring += "         ITC_BATCHNO, "
            sqlstring += "         ITD_EXPDATE, "
            sqlstring += "         PHAMEDSTOCK.ITN_QTY, "
            sqlstring += "         MEDDESC.ITC_CSSDITEM, "
            sqlstring += "         PHAMEDSTOCK.OU_CODE "
            sqlstring += "    FROM PHAMEDSTOCK, "
            sqlstring += "         MEDDESC, "
            sqlstring += "         MEDPRODMAST, "
            sqlstring += "         MEDCATEGORY "
            sqlstring += "   WHERE     MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE "
            sqlstring += "         AND MEDPRODMAST.IT_CODE = MEDDESC.IT_CODE "
            sqlstring += "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE(+) "
            sqlstring += "         AND MEDPRODMAST.MPC_STATUS = 'Y' "
            sqlstring += "         AND MEDDESC.ITC_STATUS = 'Y' "
            sqlstring += "         AND PHAMEDSTOCK.OU_CODE = ? "
            ' A Nothing outlet is bound as "". Oracle treats an empty string as NULL, so the
            ' equality then matches no rows.
            cmd.Parameters.AddWithValue("?", If(Outlet, ""))
            sqlstring += "         AND MEDDESC.ITC_CSSDITEM = 'Y' "

            ' The correlated subquery matches on all four identifying columns, so a recall removes
            ' only that exact stock line, not every line that shares the batch number.
            sqlstring += "AND PHAMEDSTOCK.ITC_BATCHNO NOT IN "
            sqlstring += "  (SELECT RECALLEDKITS.ITC_BATCHNO "
            sqlstring += "  FROM RECALLEDKITS "
            sqlstring += "  WHERE RECALLEDKITS.ITC_BATCHNO=PHAMEDSTOCK.ITC_BATCHNO "
            sqlstring += "  AND RECALLEDKITS.ITC_DOCNO    =PHAMEDSTOCK.ITC_DOCNO "
            sqlstring += "  AND RECALLEDKITS.ITC_DOCTYPE  =PHAMEDSTOCK.ITC_DOCTYPE "
            sqlstring += "  AND RECALLEDKITS.ITC_SLNO     =PHAMEDSTOCK.ITC_SLNO "
            sqlstring += "  ) "
            ' trunc(SYSDATE) is midnight today, so a kit that expires today is still listed.
            sqlstring += "         AND PHAMEDSTOCK.ITD_EXPDATE >= "
            sqlstring += "               trunc(SYSDATE) "

            If (sWord <> "") Then
                ' Each "?" is its own positional parameter, so the same upper-cased word is bound
                ' three times, once for each column tested.
                sqlstring += "   AND (UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(ITC_BATCHNO) LIKE '%' || ? || '%' OR UPPER(PHAMEDSTOCK.IT_CODE) LIKE '%' || ? || '%') "
                cmd.Parameters.AddWithValue("?", sWord.ToUpper)
                cmd.Parameters.AddWithValue("?", sWord.ToUpper)
                cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            End If
            sqlstring += "       ORDER BY ITD_EXPDATE "
            cmd.CommandText = sqlstring
            Using Readr = cmd.ExecuteReader
                ProdList.Load(Readr)
            End Using
            cn.Close()

            Return ProdList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns full stock rows of CSSD items with description and category flags, ordered by
    ''' expiry. The outlet filter and the description filter are both optional. Kits must stay in
    ''' date for a safety margin beyond the present moment.
    ''' </summary>
    Public Function GetCssdKitsForIssue(Optional ByVal sFilter As String = "", Optional OuCode As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim ProductList As New DataTable

        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlstring = " SELECT PHAMEDSTOCK.*, MEDDESC.ITC_DESC,MEDCATEGORY.MCC_STOCKABLE,MEDCATEGORY.MCC_BATCHRQD "
            sqlstring += "    FROM PHAMEDSTOCK, MEDDESC,MEDCATEGORY "
            sqlstring += "   WHERE     PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE  AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            sqlstring += "         AND MEDDESC.ITC_CSSDITEM = 'Y' "
            ' When OuCode is given, its parameter is added before the filter's, matching the
            ' placeholder order. When it is absent, the filter's placeholder becomes the first and
            ' only one.
            If OuCode <> "" Then
                sqlstring += "         AND PHAMEDSTOCK.OU_CODE = ? "
                cmd.Parameters.AddWithValue("?", OuCode)
            End If
            sqlstring += "         AND PHAMEDSTOCK.ITD_EXPDATE >= "
            ' The margin is the largest PSN_DAYS in Pstparam, or 0 if there is none. For example,
            ' with a maximum of 7 at 10:00, expiry must be at least seven days ahead at 10:00.
            ' SYSDATE keeps the time of day, unlike the trunc used in GetKitforOutlets.
            sqlstring += "                SYSDATE + (SELECT NVL (MAX (PSN_DAYS), 0) FROM Pstparam) "

            If (sFilter <> "") Then
                sqlstring += "       AND UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If

            sqlstring += "ORDER BY ITD_EXPDATE"
            cmd.CommandText = sqlstring

            Using Readr = cmd.ExecuteReader
                ProductList.Load(Readr)
            End Using
            cn.Close()

            Return ProductList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up the sterilization serial recorded for an appointment number.
    ''' </summary>
    Public Function GetSerailFromAppointment(ByVal AppointmentNo As Long) As Long

        Dim objAppSettings As New AppSettings
        Dim Readr As OleDbDataReader
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""
        Dim ProductList As New DataTable
        Dim refno As String = ""

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = "select STN_SLNO from CSSDSTERILIZATIONMAST where CSN_SLNO=" & AppointmentNo

            cmd.CommandText = sqlstring
            ' ExecuteScalar yields the first row's STN_SLNO, or Nothing when no row exists. In
            ' that case Len gives 0 and the method returns 0.
            refno = cmd.ExecuteScalar
            cn.Close()

            If Len(refno) > 0 Then
                ' Val parses the leading digits, e.g. "1024" gives 1024. The Catch returns
                ' Nothing, which becomes 0 for a Long, so a failure and a missing record both
                ' return 0.
                Return Val(refno)
            Else
                Return 0
            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Searches active outlet records flagged as outlets, of type N, T or O, by code, description
    ''' or alias, ordered by description. An empty word produces the pattern '%%', which matches
    ''' every non-null code, so all such outlets are listed. A Nothing word throws at ToUpper and
    ''' the method returns Nothing.
    ''' </summary>
    Public Function GetOutlets(ByVal sWord As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection

        Dim sqlstring As String = ""
        Dim ProdList As New DataTable

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = " SELECT A.OU_CODE, "
            sqlstring += "         A.OUC_DESC, "
            sqlstring += "         A.OUC_ALIAS, "
            sqlstring += "         A.OUC_STATUS, "
            sqlstring += "         A.OUC_STOCK, "
            sqlstring += "         A.oun_amount "
            sqlstring += "    FROM Outlet A "
            sqlstring += "   WHERE     A.OUC_STATUS = 'Y' "
            sqlstring += "         AND A.OUC_OUTLET = 'Y' "
            sqlstring += "         AND (UPPER(A.OU_CODE) LIKE '%' || ? || '%' OR UPPER(OUC_DESC) LIKE '%' || ? || '%' OR UPPER(OUC_ALIAS) LIKE '%' || ? || '%' ) "
            ' Three placeholders, so the same upper-cased word is bound three times in order.
            cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            sqlstring += "         AND A.OUC_TYPE IN ('N','T','O') "
            sqlstring += " ORDER BY A.OUC_DESC "

            cmd.CommandText = sqlstring

            Using Readr = cmd.ExecuteReader
                ProdList.Load(Readr)
            End Using

            ' There is no explicit Close on this path; the connection is released by Dispose in
            ' Finally.
            Return ProdList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts productionmast rows that carry the trimmed batch number. A result above 0 means the
    ''' batch number is already in use.
    ''' </summary>
    Public Function ConfirmBatchDuplication(ByVal BatchNum As String) As Integer

        Dim Retval As Integer = 0
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        Dim sqlstring As String = ""

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlstring = "select count(*) from  productionmast where PMC_BATCHNO=?"
            cmd.Parameters.AddWithValue("?", Trim(BatchNum))

            cmd.CommandText = sqlstring
            ' COUNT comes back as an Oracle NUMBER and is converted implicitly to Integer.
            Retval = cmd.ExecuteScalar
            cn.Close()

            Return Retval

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods, this one rethrows after logging, so callers must handle
            ' the exception rather than test for Nothing.
            Throw
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
End Class
