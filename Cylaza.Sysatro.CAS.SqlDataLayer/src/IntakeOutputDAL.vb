' Reads and writes patient intake and output charting data through OleDb. The data covers item and
' category lookups, per-day summary rows in INOUTSUM, the timed entry rows under them in
' INTAKEOUTTAKE, and infusion quantities. Each public method opens its own connection from
' AppSettings, builds SQL text by concatenation with SqlText doubling quotes, runs it, and returns
' a DataTable, a scalar or a flag; no state is kept between calls. INOUTPARAM maps slot names such
' as FIRSTIN or FOURTHOUT to category numbers, which the item lookup and item creation use to
' choose a category. On an exception, a method logs through AppSettings and returns an empty
' result (Nothing, False or 0).
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class IntakeOutputDAL

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, for example
    ''' O'Neil becomes O''Neil. Nothing is passed back unchanged, so callers that concatenate it get
    ''' an empty piece of text in the statement.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds one SELECT over INOUTITEM, adding each filter only when its argument is given, so a
    ''' call with no arguments returns every active item sorted by name. The filters are: an item
    ''' number or else active status, a type, infusion-only categories, a category slot resolved
    ''' through INOUTPARAM, and a contains-search on the item name.
    ''' </summary>
    Public Function GetInOutItem(Optional ByVal sWord As String = "", Optional ByVal InOuttype As String = "", _
                                 Optional ByVal FillField As String = "", Optional InOutKey As String = "", _
                                 Optional ByVal IT_NO As String = "", Optional sInfusion As String = "") As DataTable
        ' AppSettings is created per call and supplies both the connection string and the error
        ' log used in the Catch block.
        Dim _AppSettings As New AppSettings

        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()

        Dim sSQL As String = ""
        dt = New DataTable

        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            'ic_no  IT_NO  ITEM  IN_TYPE IN_DOUBLEVERIFICATION 
            sSQL = "SELECT"
            sSQL += " INOUTITEM.ITEM,"
            sSQL += " INOUTITEM.IT_NO,"
            sSQL += " INOUTITEM.IN_TYPE,"
            sSQL += " INOUTITEM.IC_NO,"
            sSQL += " INOUTITEM.IN_DOUBLEVERIFICATION"
            ' The (+) marks INOUTCATEGORYMASTER as the optional side of an outer join, so items
            ' whose IC_NO has no category row are still returned, with null category columns.
            sSQL += " FROM INOUTITEM,INOUTCATEGORYMASTER "
            sSQL += " WHERE INOUTITEM.IC_NO =INOUTCATEGORYMASTER.ic_no(+) "
            ' A specific item number is looked up whatever its IT_STATUS, so an inactive item can
            ' still be fetched by number. Browsing without a number shows only items with status
            ' 'Y'.
            If Not String.IsNullOrEmpty(IT_NO) Then
                sSQL += " AND INOUTITEM.IT_NO ='" + SqlText(IT_NO.Trim) + "'"
            Else
                sSQL += " AND INOUTITEM.IT_STATUS='Y'"
            End If
            ' InOuttype must not be Nothing here because Trim is called on it; the default empty
            ' string skips the filter.
            If InOuttype.Trim.Length > 0 Then
                sSQL += " AND INOUTITEM.IN_TYPE='" + SqlText(InOuttype) + "'"
            End If
            ' Only the exact value "Y" adds this filter. The nvl makes an item count as infusion
            ' when its category row is missing or its INC_INFUSION is null, so only categories
            ' explicitly set to another value are dropped.
            If sInfusion = "Y" Then
                sSQL += " AND nvl(INOUTCATEGORYMASTER.INC_INFUSION,'Y')='" + sInfusion + "' "
            End If

            ' With an InOutKey, FillField names which INOUTPARAM column supplies the category
            ' number, compared without case or surrounding spaces. For example, FillField
            ' "secondout" and key 1 keep only items whose IC_NO equals INOUTPARAM.SECONDOUT for
            ' key 1. A FillField matching none of the seven names adds no category filter at all.
            If Not String.IsNullOrEmpty(InOutKey) Then
                If FillField.Trim.ToUpper = "FIRSTIN" Then
                    sSQL += " AND INOUTITEM.IC_NO=(select  INOUTPARAM.FIRSTIN from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "SECONDIN" Then
                    sSQL += " AND  INOUTITEM.IC_NO=(select  INOUTPARAM.SECONDIN from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "THIRDIN" Then
                    sSQL += "AND  INOUTITEM.IC_NO=(select  INOUTPARAM.THIRDIN from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "FIRSTOUT" Then
                    sSQL += " AND  INOUTITEM.IC_NO=(select  INOUTPARAM.FIRSTOUT from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "SECONDOUT" Then
                    sSQL += " AND  INOUTITEM.IC_NO=(select  INOUTPARAM.SECONDOUT from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "THIRDOUT" Then
                    sSQL += " AND  INOUTITEM.IC_NO=(select  INOUTPARAM.THIRDOUT from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                ElseIf FillField.Trim.ToUpper = "FOURTHOUT" Then
                    sSQL += " AND INOUTITEM.IC_NO=(select  INOUTPARAM.FOURTHOUT from inoutparam where INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "')"
                End If

            End If
            ' The search word is uppercased and wrapped in % on both sides, so "sal" matches any
            ' item whose uppercased name contains SAL anywhere, matching the UPPER applied to the
            ' column.
            If sWord.Trim.Length > 0 Then
                sSQL += " AND UPPER(INOUTITEM.ITEM) LIKE '%" + sWord.ToUpper.Replace("'", "''") + "%'"
            End If
            ' Sorting on the uppercased name gives a case-insensitive alphabetical order.
            sSQL += " ORDER BY  upper(INOUTITEM.ITEM) "
            cmd.CommandText = sSQL
            ' DataTable.Load pulls all rows from the reader before the Using block closes it, so
            ' the returned table no longer depends on the connection.
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception
            ' The log text combines class and method names, the exception message and the current
            ' request's raw URL, so it reads HttpContext.Current while handling the error. Callers
            ' then see Nothing instead of an exception and must check for it.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            ' Disposing in Finally closes the connection on both the success and the error paths.
            ' The return value is already fixed when this runs.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the INOUTPARAM row for one key, with the seven category-slot columns that
    ''' GetInOutItem and SaveInOutItem resolve by name. An unknown key gives an empty table, not
    ''' Nothing.
    ''' </summary>
    Public Function GetInOutParam(ByVal InOutKey As String) As DataTable
        Dim _AppSettings As New AppSettings

        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()

        Dim sSQL As String = ""
        dt = New DataTable

        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = "SELECT"
            sSQL += " INOUTPARAM.FIRSTIN,"
            sSQL += " INOUTPARAM.SECONDIN,"
            sSQL += " INOUTPARAM.THIRDIN,"
            sSQL += " INOUTPARAM.FIRSTOUT,"
            sSQL += " INOUTPARAM.SECONDOUT,"
            sSQL += " INOUTPARAM.THIRDOUT,"
            sSQL += " INOUTPARAM.FOURTHOUT,"
            sSQL += " INOUTPARAM.INOUTKEY"
            sSQL += " FROM INOUTPARAM"
            sSQL += " WHERE INOUTPARAM.INOUTKEY='" + SqlText(InOutKey) + "'"

            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    Public Function DeleteIntakeOutputEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim Trans As OleDbTransaction
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction()
            cmd.Transaction = Trans
            Dim Sql As String = "UPDATE INOUTSUM SET "
            cmd.CommandText = Sql
            cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns Table with list of intake output entries on each day
    ''' </summary>
    Public Function GetInOutSummary(ByVal _intakeOutputDto As IntakeOutputDto, Optional ByVal DateCondition As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dt = New DataTable
        ' Returns one row per stored summary for the inpatient. DateCondition chooses between the
        ' single day of INDATE and every day up to the end of that day.
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSQL = " SELECT "
            ' RowSlno numbers the rows 1, 2, 3 … newest first, using the same descending date
            ' order as the final ORDER BY, so the first row displayed is 1.
            sSQL += " ROW_NUMBER() OVER(ORDER BY INOUTSUM.INDATE DESC ) as RowSlno,"
            ' INDATE is returned already formatted as text day/month/year, not as a date value, so
            ' callers cannot sort or compare it as a date.
            sSQL += "to_char(INOUTSUM.INDATE,'dd/MM/yyyy') as INDATE,"
            sSQL += "INOUTSUM.SLNO,"
            ' SaveNewInoutEntry stores a zero or negative weight or sum as NULL. These nvl calls
            ' turn such NULLs back into '0.00' for display.
            sSQL += "nvl(INOUTSUM.WEIGHT,'0.00') as WEIGHT,"
            sSQL += "nvl(INOUTSUM.INTAKE_SUM,'0.00') as INTAKE_SUM,"
            sSQL += "nvl(INOUTSUM.OUTPUT_SUM,'0.00') as OUTPUT_SUM, "
            sSQL += "nvl(INOUTSUM.BALANCE,'0.00') as BALANCE,"
            sSQL += "INOUTSUM.IPNO"
            sSQL += " FROM INOUTSUM "
            sSQL += " WHERE INOUTSUM.IPNO = '" + SqlText(_intakeOutputDto.IPNO) + "' "
            If DateCondition Then
                ' Dates are formatted with InvariantCulture so the day/month/year order always
                ' matches the 'dd/MM/yyyy' mask, whatever the thread culture. The range 00:00:00
                ' to 23:59:59 covers the whole calendar day, whatever time part INDATE carries.
                sSQL += " AND INOUTSUM.INDATE BETWEEN TO_DATE ('" + _intakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQL += " AND TO_DATE ('" + _intakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Without DateCondition the upper bound is the end of INDATE's day and there is no
                ' lower bound, so the table holds the patient's whole history up to and including
                ' that day.
                sSQL += " AND INOUTSUM.INDATE <=to_date('" + _intakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            sSQL += " ORDER BY INOUTSUM.INDATE DESC "
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Retruns Datatable with INOUTTAKE entries
    ''' </summary>
    Public Function GetInoutEntryDetails(ByVal _intakeOutputDto As IntakeOutputDto, Optional ByVal DisplayAll As Boolean = False) As DataTable
        ' Returns the non-cancelled entry rows of an inpatient's intake/output sheet, with nulls
        ' in the value columns shown as '0' or 'N'. DisplayAll widens the result from one sheet on
        ' one day to every sheet of the patient.
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT "
            sSQL += "to_char(INTAKEOUTTAKE.INTIME,'dd/MM/yyyy hh:mi am') as INTIME,"
            sSQL += "INTAKEOUTTAKE.INTIME IntakeTime,"
            sSQL += "INTAKEOUTTAKE.ITEM_OR,"
            sSQL += "nvl(INTAKEOUTTAKE.VALUE_ORA,'0') as VALUE_ORA,"
            sSQL += "INTAKEOUTTAKE.ITEM_PAR,"
            sSQL += "nvl(INTAKEOUTTAKE.VALUE_PAR,'0') as VALUE_PAR,"
            sSQL += "INTAKEOUTTAKE.ITEM_OTH,"
            sSQL += "nvl(INTAKEOUTTAKE.VALUE_OTH,'0') as VALUE_OTH,"
            sSQL += " nvl(INTAKEOUTTAKE.OUT_URINE,'0') as OUT_URINE,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_DRAIN1,'0') as OUT_DRAIN1,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_DRAIN2,'0') as OUT_DRAIN2,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_DRAIN3,'0') as OUT_DRAIN3,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_DRAIN4,'0') as OUT_DRAIN4,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_NGT,'0') as OUT_NGT,"
            sSQL += "INTAKEOUTTAKE.OUT_OTHITEM,"
            sSQL += "nvl(INTAKEOUTTAKE.OUT_OTHVALUE,'0') as OUT_OTHVALUE,"
            sSQL += "INTAKEOUTTAKE.SLNO,"
            sSQL += "INTAKEOUTTAKE.INSLNO,"
            sSQL += "INTAKEOUTTAKE.INDATE,"
            sSQL += "INTAKEOUTTAKE.IPNO,"
            sSQL += "nvl(INTAKEOUTTAKE.IOC_REMARKS,'') as IOC_REMARKS,"
            sSQL += "nvl(INTAKEOUTTAKE.IN_CANCEL,'N') as IN_CANCEL,"
            sSQL += "nvl(INTAKEOUTTAKE.ION_NGT,'0') as NGTOUT,NVL(ITN_SLNO,0) ITN_SLNO, "
            sSQL += " INTAKEOUTTAKE.IOC_INBLADDERITEM BLADDERINITEM,"
            sSQL += "  nvl(INTAKEOUTTAKE.ION_BLADDER,'0') as IN_BLADDERVALUE,"
            sSQL += " INTAKEOUTTAKE.IOC_OUTBLADDERITEM BLADDEROUTITEM,"
            sSQL += "  nvl(INTAKEOUTTAKE.ION_OUTBLADDERVAL,'0') as OUT_BLADDERVALUE,nvl(INTAKEOUTTAKE.ION_INTAKENGT,0) as ION_INTAKENGT "
            sSQL += " FROM INTAKEOUTTAKE"
            sSQL += " WHERE INTAKEOUTTAKE.IPNO = '" + SqlText(_intakeOutputDto.IPNO) + "' "
            ' The sheet is picked by SLNO together with an exact date match. This matches because
            ' entries are saved with INDATE holding the date alone, so a stored time part would
            ' make the row miss.
            If Not DisplayAll Then
                sSQL += " AND INTAKEOUTTAKE.SLNO='" + SqlText(_intakeOutputDto.SLNO) + "'"
                sSQL += " AND INTAKEOUTTAKE.INDATE= to_date('" + _intakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
            End If
            ' Cancelled entries are left out in both modes. A null IN_CANCEL counts as 'N', so
            ' rows that never had the flag set are still shown.
            sSQL += " AND  NVL (INTAKEOUTTAKE.IN_CANCEL, 'N') ='N' "
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Resolves each INOUTPARAM row's seven category slots into category numbers and names by
    ''' joining INOUTCATEGORYMASTER once per slot under aliases A to G.
    ''' </summary>
    Public Function GetInTakeOutputMaster(Optional ByVal InOutKey As String = "") As DataTable
        Dim _AppSettings As New AppSettings

        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()

        Dim sSQL As String = ""
        dt = New DataTable

        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT Z.INOUTKEY, "
            sSQL += "A.IC_NO as FirstInKey, "
            sSQL += "A.IN_CATEGORY as FirstInCateg, "
            sSQL += "B.IC_NO as SecondInKey, "
            sSQL += "B.IN_CATEGORY as SecondInCateg, "
            sSQL += "C.IC_NO as ThirdInKey, "
            sSQL += "C.IN_CATEGORY as ThirdInCateg, "
            sSQL += "D.IC_NO as FirstOutKey, "
            sSQL += "D.IN_CATEGORY as FirstOutCateg, "
            sSQL += "E.IC_NO as SecondOutKey, "
            sSQL += "E.IN_CATEGORY as SecondOutCateg, "
            sSQL += "F.IC_NO as ThirdOutKey, "
            sSQL += "F.IN_CATEGORY as ThirdOutCateg, "
            sSQL += "G.IC_NO as FourthOutKey, "
            sSQL += "G.IN_CATEGORY as FourthOutCateg "
            sSQL += "  FROM INOUTPARAM Z, "
            sSQL += "       INOUTCATEGORYMASTER A, "
            sSQL += "       INOUTCATEGORYMASTER B, "
            sSQL += "       INOUTCATEGORYMASTER C, "
            sSQL += "       INOUTCATEGORYMASTER D, "
            sSQL += "       INOUTCATEGORYMASTER E, "
            sSQL += "       INOUTCATEGORYMASTER F, "
            sSQL += "       INOUTCATEGORYMASTER G "
            ' These are inner joins, so an INOUTPARAM row is returned only when all seven slot
            ' columns point at existing categories; one missing or null slot drops the whole row.
            sSQL += " WHERE     Z.FIRSTIN = A.IC_NO "
            sSQL += "       AND Z.SECONDIN = B.IC_NO "
            sSQL += "       AND Z.THIRDIN = C.IC_NO "
            sSQL += "       AND Z.FIRSTOUT = D.IC_NO "
            sSQL += "       AND Z.SECONDOUT = E.IC_NO "
            sSQL += "       AND Z.THIRDOUT = F.IC_NO "
            sSQL += "       AND Z.FOURTHOUT = G.IC_NO "
            ' An empty or missing key returns every INOUTPARAM row; a key narrows the result to
            ' that row.
            If Not String.IsNullOrEmpty(InOutKey) Then
                sSQL += "  AND Z.INOUTKEY='" + SqlText(InOutKey) + "'      "
            End If
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Insert sp intake output tabels
    ''' </summary>
    Public Function SaveNewInoutEntry(ByVal _IntakeOutputDto As IntakeOutputDto) As IntakeOutputDto
        ' Saves one intake/output sheet: the summary row in INOUTSUM and one INTAKEOUTTAKE row per
        ' item in InOutItem. Both are written inside one transaction, and the method returns the
        ' same DTO with its SLNO replaced by the newly issued number.
        Dim _AppSettings As New AppSettings
        Dim Trans As OleDbTransaction
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection

        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Every statement below runs on this transaction, so the deletes, the new serial
            ' number and all inserts either commit together or are undone together by the rollback
            ' in the Catch block.
            Trans = con.BeginTransaction()
            cmd.Transaction = Trans
            Dim Sql As String
            ' When the DTO already carries an SLNO, the sheet is treated as an edit. The old
            ' summary and entry rows for that SLNO and IPNO are deleted and then written again in
            ' full, so entries left out of InOutItem disappear.
            If Not String.IsNullOrEmpty(_IntakeOutputDto.SLNO) And Not IsNothing(_IntakeOutputDto.SLNO) Then
                Sql = "DELETE FROM INOUTSUM WHERE"
                Sql += " SLNO='" + SqlText(_IntakeOutputDto.SLNO) + "'"
                Sql += " AND IPNO='" + SqlText(_IntakeOutputDto.IPNO) + "'"
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()

                Sql = "DELETE FROM INTAKEOUTTAKE WHERE"
                Sql += " SLNO='" + SqlText(_IntakeOutputDto.SLNO) + "'"
                Sql += " AND IPNO='" + SqlText(_IntakeOutputDto.IPNO) + "'"
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
            End If

            ' The next serial number comes from the database function inottake_req_slno, given the
            ' current year and the session's HOCODE. An edited sheet therefore gets a new SLNO,
            ' not its old one.
            Sql = "SELECT inottake_req_slno('" & Date.Now.Year & "','" & SqlText(HttpContext.Current.Session("HOCODE")) & "') FROM DUAL"
            cmd.CommandText = Sql

            ' ExecuteScalar returns an Object that is assigned straight to the string SLNO. Every
            ' row inserted below uses this value, and callers read it back from the returned DTO.
            _IntakeOutputDto.SLNO = cmd.ExecuteScalar

            ' The column list fixes the order of the VALUES pieces appended below. Each numeric
            ' block must add exactly one value and a trailing comma to stay aligned with it.
            Sql = "INSERT INTO INOUTSUM "
            Sql += "( SLNO, INDATE, ORA_SUM, PAR_SUM,ISN_BLADDER,URI_SUM, "
            Sql += " ISN_GILOSERYANTUBE,ISN_GILOSEOTHER,"
            Sql += " DRAIN_SUM,INTAKE_SUM, OUTPUT_SUM, BALANCE,  WEIGHT,IPNO ) "

            Sql += "VALUES ( '" + SqlText(_IntakeOutputDto.SLNO) + "',"
            If IsDate(_IntakeOutputDto.INDATE) Then
                Sql += " to_date('" + _IntakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"
            Else
                Sql += " to_date('" + Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"
            End If
            ' Each sum is written only when greater than zero; zero or negative becomes NULL. For
            ' example, ORA_SUM 0 and PAR_SUM 250 give NULL, '250', and the summary queries later
            ' show the NULL as 0.00.
            If _IntakeOutputDto.ORA_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.ORA_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.PAR_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.PAR_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.ISN_BLADDER > 0 Then
                Sql += " '" & _IntakeOutputDto.ISN_BLADDER & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.URI_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.URI_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.ISN_GILOSERYANTUBE > 0 Then
                Sql += " '" & _IntakeOutputDto.ISN_GILOSERYANTUBE & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.ISN_GILOSEOTHER > 0 Then
                Sql += " '" & _IntakeOutputDto.ISN_GILOSEOTHER & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.DRAIN_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.DRAIN_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.INTAKE_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.INTAKE_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.OUTPUT_SUM > 0 Then
                Sql += " '" & _IntakeOutputDto.OUTPUT_SUM & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.BALANCE > 0 Then
                Sql += " '" & _IntakeOutputDto.BALANCE & "',"
            Else
                Sql += "NULL,"
            End If
            If _IntakeOutputDto.WEIGHT > 0 Then
                Sql += " '" & _IntakeOutputDto.WEIGHT & "',"
            Else
                Sql += "NULL,"
            End If

            ' IPNO closes the VALUES list with no trailing comma, matching the last column in the
            ' list above.
            Sql += " '" + SqlText(_IntakeOutputDto.IPNO) + "')"
            cmd.CommandText = Sql
            cmd.ExecuteNonQuery()

            ' isln numbers the entry rows 1, 2, 3 … in the order of InOutItem and is stored as
            ' INSLNO, so three items get INSLNO 1, 2 and 3 under the shared SLNO.
            Dim isln As Integer = 1
            For Each oIntakeOutputEntry As IntakeOuttakeItemsClass In _IntakeOutputDto.InOutItem
                Sql = "INSERT INTO INTAKEOUTTAKE "
                Sql += "(INTIME, ITEM_OR, VALUE_ORA, ITEM_PAR, VALUE_PAR,ION_BLADDER, "
                Sql += " OUT_URINE, ION_GILOSERYANTUBE,IOC_GILOSEOTHERITCODE, ION_GILOSEOTHER,IOC_GILOSESTOOL,ION_DRAIN,IOC_REMARKS, "
                Sql += "SLNO, INSLNO, INDATE, IPNO,"
                Sql += " US_CODE, IN_ENTRYDT ) "

                ' INTIME is formatted in 12-hour form with an AM/PM designator under
                ' InvariantCulture. For example, 19:30 becomes "07:30:00 PM", and the 'hh12:mi:ss
                ' am' mask reads it back as 19:30.
                Sql += " VALUES ( to_date('" + oIntakeOutputEntry.INTIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss am'),"
                ' An oral item is written only together with its value. When ITEM_OR is blank,
                ' both columns get NULL even if VALUE_ORA holds a number, and the same pairing
                ' applies to the parenteral item below.
                If oIntakeOutputEntry.ITEM_OR.Trim.Length > 0 Then
                    Sql += " '" & SqlText(oIntakeOutputEntry.ITEM_OR) & "',"
                    Sql += "  '" & SqlText(oIntakeOutputEntry.VALUE_ORA) & "', "
                Else
                    Sql += "NULL,NULL,"
                End If

                If oIntakeOutputEntry.ITEM_PAR.Trim.Length > 0 Then
                    Sql += "  '" & SqlText(oIntakeOutputEntry.ITEM_PAR) & "', "
                    Sql += "  '" & SqlText(oIntakeOutputEntry.VALUE_PAR) & "',"
                Else
                    Sql += "NULL,NULL,"
                End If
                ' A zero or negative bladder amount is stored as NULL, like the sums in the
                ' summary row.
                If oIntakeOutputEntry.ION_BLADDER > 0 Then
                    Sql += "  '" & oIntakeOutputEntry.ION_BLADDER & "',"
                Else
                    Sql += "NULL,"
                End If

                ' OUT_URINE is text converted with CDbl, so an empty or non-numeric value throws.
                ' The whole save is then rolled back and the method returns Nothing.
                If CDbl(oIntakeOutputEntry.OUT_URINE) > 0 Then
                    Sql += "  '" & SqlText(oIntakeOutputEntry.OUT_URINE) & "',"
                Else
                    Sql += "NULL,"
                End If
                If oIntakeOutputEntry.ION_GILOSERYANTUBE > 0 Then
                    Sql += "  '" & oIntakeOutputEntry.ION_GILOSERYANTUBE & "',"
                Else
                    Sql += "NULL,"
                End If
                ' The other item code and its value are written as a pair, as with the oral and
                ' parenteral items.
                If oIntakeOutputEntry.IOC_GILOSEOTHERITCODE.Trim.Length > 0 Then
                    Sql += "  '" & SqlText(oIntakeOutputEntry.IOC_GILOSEOTHERITCODE) & "',"
                    Sql += "  '" & SqlText(oIntakeOutputEntry.ION_GILOSEOTHER) & "',"
                Else
                    Sql += "NULL,NULL,"
                End If

                If Not String.IsNullOrEmpty(oIntakeOutputEntry.IOC_GILOSESTOOL) Then
                    Sql += "  '" & oIntakeOutputEntry.IOC_GILOSESTOOL.Replace("'", "''") & "',"
                Else
                    Sql += "NULL,"
                End If
                If oIntakeOutputEntry.ION_DRAIN > 0 Then
                    Sql += "  '" & oIntakeOutputEntry.ION_DRAIN & "',"
                Else
                    Sql += "NULL,"
                End If

                If Not String.IsNullOrEmpty(oIntakeOutputEntry.IOC_REMARKS) Then
                    Sql += "  '" & oIntakeOutputEntry.IOC_REMARKS.Replace("'", "''") & "',"
                Else
                    Sql += "NULL,"
                End If
                ' Every entry row repeats the sheet's SLNO, IPNO and the user code. IN_ENTRYDT is
                ' set from the database clock (sysdate), not the web server's clock.
                Sql += "  '" & SqlText(_IntakeOutputDto.SLNO) & "',"
                Sql += "  '" & isln & "',"
                ' Entry rows store INDATE as the date alone, like the summary row above.
                Sql += " to_date('" + _IntakeOutputDto.INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'),"
                Sql += "  '" & SqlText(_IntakeOutputDto.IPNO) & "',"
                Sql += "  '" & SqlText(_IntakeOutputDto.US_CODE) & "',"
                Sql += "  sysdate )"
                isln += 1
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
            Next
            ' The commit happens only after the summary row and every entry row are inserted. A
            ' failure on any item leaves the earlier deletes and inserts undone.
            Trans.Commit()
            Return _IntakeOutputDto
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If Trans IsNot Nothing Then Trans.Rollback()
            Return Nothing
        Finally

            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the inpatient's entry rows with display names for the oral, parenteral and other
    ''' items, the entering user's name and the sheet's weight, ordered by sheet and then by time.
    ''' UserCode and _TodaysEntry narrow the list.
    ''' </summary>
    Public Function GetPreviousEntryForPatient(ByVal ipNo As String, Optional ByVal Slno As String = "", Optional UserCode As String = "", Optional _TodaysEntry As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()

        Dim sSQL As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT INTAKEOUTTAKE.SLNO, "
            sSQL += "       INTAKEOUTTAKE.IPNO, "
            sSQL += "       INTAKEOUTTAKE.INDATE, "
            sSQL += "       to_char(INTAKEOUTTAKE.INTIME,'dd/MM/yyyy hh:mi:ss am') as INDATETIME, "
            sSQL += "       to_char(INTAKEOUTTAKE.INTIME,'hh:mi am') as INTIME, "
            sSQL += "       INTAKEOUTTAKE.ITEM_OR, "
            sSQL += "       BYM.ITEM as BymItem, "
            sSQL += "       INTAKEOUTTAKE.ITEM_PAR, "
            sSQL += "       IVI.ITEM as IVIItem, "
            sSQL += "       INTAKEOUTTAKE.VALUE_ORA, "
            sSQL += "       INTAKEOUTTAKE.VALUE_PAR, "
            sSQL += "       INTAKEOUTTAKE.OUT_URINE, "
            sSQL += "       INTAKEOUTTAKE.INSLNO, "
            sSQL += "       INTAKEOUTTAKE.US_CODE, "
            sSQL += "       INTAKEOUTTAKE.IN_ENTRYDT, "
            sSQL += "       INTAKEOUTTAKE.ION_BLADDER, "
            sSQL += "       INTAKEOUTTAKE.ION_GILOSERYANTUBE, "
            sSQL += "       INTAKEOUTTAKE.ION_GILOSEOTHER, "
            sSQL += "       INTAKEOUTTAKE.IOC_GILOSEOTHERITCODE, "
            sSQL += "       GILOther.ITEM as GILOtherItem, "
            sSQL += "       INTAKEOUTTAKE.IOC_GILOSESTOOL, "
            sSQL += "       INTAKEOUTTAKE.ION_DRAIN, "
            sSQL += "       INTAKEOUTTAKE.IOC_REMARKS, "
            sSQL += "       USERS.USC_NAME, "
            sSQL += "       INOUTSUM.WEIGHT"
            ' USERS and INOUTSUM are joined without (+), so an entry whose user or summary row
            ' cannot be matched is left out of the result.
            sSQL += "  FROM INTAKEOUTTAKE, INOUTITEM BYM, INOUTITEM IVI, INOUTITEM GILOther, USERS,INOUTSUM "
            sSQL += "  WHERE     INTAKEOUTTAKE.US_CODE = USERS.US_CODE "
            ' The three INOUTITEM aliases are outer joins, so an entry with no oral, parenteral or
            ' other item still appears, with a null item name.
            sSQL += "       AND INTAKEOUTTAKE.ITEM_OR = BYM.IT_NO(+)"
            sSQL += "       AND INTAKEOUTTAKE.ITEM_PAR = IVI.IT_NO(+)"
            ' INOUTSUM is matched on SLNO only, so the WEIGHT shown comes from whichever summary
            ' row has that serial number.
            sSQL += " and INOUTSUM.SLNO=INTAKEOUTTAKE.SLNO "
            sSQL += "       AND INTAKEOUTTAKE.IOC_GILOSEOTHERITCODE = GILOther.IT_NO(+) "
            sSQL += "       AND USERS.us_code=INTAKEOUTTAKE.us_code "
            sSQL += " and INTAKEOUTTAKE.ipno='" + SqlText(ipNo) + "' "
            ' An empty UserCode returns every user's entries; a code limits the list to rows that
            ' user entered.
            If Not String.IsNullOrEmpty(UserCode) Then
                sSQL += " and INTAKEOUTTAKE.us_code='" + SqlText(UserCode) + "' "
            End If
            ' The window runs from midnight to 23:59:59 of the database server's current day and
            ' is applied to IN_ENTRYDT, the time the row was saved, not the charted INTIME.
            If _TodaysEntry Then
                sSQL += " and INTAKEOUTTAKE.IN_ENTRYDT between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Sorting by SLNO first keeps each sheet's entries together, and INTIME orders them
            ' within the sheet.
            sSQL += " order by INTAKEOUTTAKE.slno,INTAKEOUTTAKE.INTIME  "
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the per-category and total sums of every summary row for the inpatient, oldest day
    ''' first, without the nvl substitution used by GetInOutSummary, so empty sums stay null.
    ''' </summary>
    Public Function GetSumDataForIntakeOutput(ByVal IpNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()

        Dim sSQL As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT INOUTSUM.SLNO, "
            sSQL += "       INOUTSUM.INDATE, "
            sSQL += "       INOUTSUM.ORA_SUM, "
            sSQL += "       INOUTSUM.PAR_SUM, "
            sSQL += "       INOUTSUM.INTAKE_SUM, "
            sSQL += "       INOUTSUM.ISN_BLADDER, "
            sSQL += "       INOUTSUM.URI_SUM, "
            sSQL += "       INOUTSUM.ISN_GILOSERYANTUBE, "
            sSQL += "       INOUTSUM.ISN_GILOSEOTHER, "
            sSQL += "       INOUTSUM.DRAIN_SUM, "
            sSQL += "       INOUTSUM.OUTPUT_SUM "
            sSQL += "  FROM INOUTSUM "
            sSQL += " WHERE INOUTSUM.IPNO='" + SqlText(IpNo) + "' "
            sSQL += " ORDER BY INDATE ASC"
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds up the detail quantities of the inpatient's non-cancelled infusion/transfusion records,
    ''' optionally limited to those whose start time falls between mintime and MaxTime.
    ''' </summary>
    Public Function GetTotalInfusionTransfusionQty(ByVal IPNo As String, ByVal mintime As DateTime, _
                                                   ByVal MaxTime As DateTime, Optional DisplayAll As Boolean = False) As Long
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dt = New DataTable
        Dim TotalQty As Long = 0
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The nvl turns the null SUM of an empty match into 0, so a patient with no infusions
            ' gives 0, not a null scalar.
            sSQL = "SELECT nvl(SUM(INFUSIONTRANSFUSIONDET.ITN_QTY),0) TOTALQTY  FROM INFUSIONTRANSFUSION,INFUSIONTRANSFUSIONDET "
            sSQL += " WHERE INFUSIONTRANSFUSION.IP_NO='" + SqlText(IPNo) + "'"
            ' Only the header's cancel flag is checked here, with a null flag counted as not
            ' cancelled. Detail rows are summed whatever their own ITN_CANCEL holds.
            sSQL += " AND INFUSIONTRANSFUSION.ITN_SLNO=INFUSIONTRANSFUSIONDET.ITN_SLNO AND nvl(INFUSIONTRANSFUSION.ITN_CANCEL,'N')='N' "
            If Not DisplayAll Then
                ' The window is half-open: a start at exactly mintime counts and one at exactly
                ' MaxTime does not, so back-to-back windows count each record once. Times are
                ' passed in the same 12-hour AM/PM format used when saving entries.
                sSQL += " AND INFUSIONTRANSFUSION.ITD_STARTTIME>=to_date('" + mintime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss am')"
                sSQL += " AND INFUSIONTRANSFUSION.ITD_STARTTIME < to_date('" + MaxTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss am')"
            End If
            cmd.CommandText = sSQL
            ' The scalar is converted implicitly to Long, which rounds to the nearest whole number
            ' with halves going to the even neighbour, so a sum of 2.5 becomes 2.
            TotalQty = cmd.ExecuteScalar
            Return TotalQty

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from a Long function gives 0, so the caller cannot tell a failed
            ' query from a patient with no quantity.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the IT_NO for an item name in the category chosen by Field, inserting a new active
    ''' INOUTITEM row first when no exact match exists. The category comes from the INOUTPARAM row
    ''' with key '1'.
    ''' </summary>
    Public Function SaveInOutItem(ByVal ItemName As String, ByVal Field As String, ByVal Indate As Date) As String
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        Dim iNo As String
        iNo = ""
        Dim strinOutItem As String
        strinOutItem = ""
        Dim sType As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Field is compared exactly, with case and spaces significant. FIFTHIN reads the
            ' FIRSTIN column and FIFTHOUT reads FIRSTOUT. Any value not listed here, including
            ' SECONDOUT and THIRDOUT, reads FOURTHOUT with type 'O'.
            If Field = "FIRSTIN" Then
                sSQL = "select  INOUTPARAM.FIRSTIN from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "I"
            ElseIf Field = "SECONDIN" Then
                sSQL = "select  INOUTPARAM.SECONDIN from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "I"
            ElseIf Field = "THIRDIN" Then
                sSQL = "select  INOUTPARAM.THIRDIN from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "I"
            ElseIf Field = "FIFTHIN" Then
                sSQL = "select  INOUTPARAM.FIRSTIN from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "I"
            ElseIf Field = "FIFTHOUT" Then
                sSQL = "select  INOUTPARAM.FIRSTOUT from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "O"
            Else
                sSQL = "select  INOUTPARAM.FOURTHOUT from inoutparam where INOUTPARAM.INOUTKEY='1'"
                sType = "O"
            End If
            cmd.CommandText = sSQL
            iNo = cmd.ExecuteScalar()
            'Getting The It_No
            sSQL = "SELECT IT_NO FROM INOUTITEM WHERE IC_NO='" & SqlText(iNo) & "'"
            sSQL += " AND  ITEM='" & ItemName.Replace("'", "''") & "' AND IN_TYPE='" & sType & "'"
            cmd.CommandText = sSQL
            strinOutItem = cmd.ExecuteScalar()
            If String.IsNullOrEmpty(strinOutItem) Then
                ' New numbers take the item name's first letter plus three digits, continuing from
                ' the largest IT_NO among items whose name starts with that letter. MAX compares
                ' the numbers as text, so "M009" counts as larger than "M0010".
                sSQL = "SELECT nvl(MAX(IT_NO),0) as itno FROM INOUTITEM WHERE ITEM LIKE '" & ItemName.Replace("'", "''").Substring(0, 1) & "%'"
                cmd.CommandText = sSQL
                strinOutItem = cmd.ExecuteScalar()
                ' When no item shares the first letter, the seed becomes letter + "000", so the
                ' first item created for that letter ends up as letter + "001".
                If String.IsNullOrEmpty(strinOutItem) Or strinOutItem = "0" Then
                    strinOutItem = ItemName.Replace("'", "''").Substring(0, 1) & "000"
                End If
                ' Characters 2 to 4 of the previous number are read as a count and incremented.
                ' For example, "M012" gives "012", then 13, then "013" after padding, so the new
                ' number is "M013". An empty ItemName fails at Substring, and the method returns
                ' Nothing.
                Dim strOrders As String = strinOutItem.Substring(1, 3)
                Dim intOrders As Double = CDbl(strOrders) + 1
                Dim strIntOID As String = intOrders

                ' Only the letter prefix is uppercased. The LIKE search above used the name's own
                ' case for that letter, so the new prefix can differ from the letter that was
                ' searched.
                strinOutItem = ItemName.Replace("'", "''").Substring(0, 1).ToUpper() & strIntOID.PadLeft(3, "0"c)
                'INSERTING
                sSQL = "INSERT INTO INOUTITEM (IT_NO,ITEM,IN_TYPE,IT_STATUS,IC_NO,US_CODE,IN_DATE,IN_DOUBLEVERIFICATION)"
                ' The new row is active ('Y'), belongs to the category read above, records the
                ' session's UserCode, and starts with double verification set to 'N'.
                sSQL += "values('" & SqlText(strinOutItem) & "','" & ItemName.Replace("'", "''") & "','" & sType & "','Y','" & SqlText(iNo) & "','" & SqlText(HttpContext.Current.Session("UserCode")) & "',"
                sSQL += "  to_date('" + Indate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') ,'N')"
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
            End If
            ' Both paths return the item number: the one found, or the one just inserted. The
            ' statements run without a transaction, so an inserted row stays even if a later
            ' caller step fails.
            Return strinOutItem
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the inpatient's infusion/transfusion details with item names and start times inside a
    ''' shift-based window. With a Slno, details already linked to that sheet's live entries are
    ''' left out.
    ''' </summary>
    Public Function GetInfutionforIntake(ByVal _mindate As DateTime, _
                                                   ByVal _maxdate As DateTime, ByVal IPNO As String, Optional ByVal Slno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT IP_NO, "
            sSQL += "       ITEM, "
            sSQL += "       INFUSIONTRANSFUSION.ITN_SLNO, "
            sSQL += "       ITN_QTY, "
            sSQL += "       to_char(ITD_STARTTIME,'dd/MM/yyyy hh:mi am') ITD_STARTTIME "
            sSQL += "  FROM infusionTransfusion, InfusionTransfusiondet, INOUTITEM "
            sSQL += " WHERE     INFUSIONTRANSFUSION.ITN_SLNO = INFUSIONTRANSFUSIONDET.ITN_SLNO "
            sSQL += "       AND INFUSIONTRANSFUSIONDET.IT_NO = INOUTITEM.IT_NO "
            ' Both cancel flags must equal 'N' exactly. Unlike the nvl checks elsewhere in this
            ' class, a null flag here excludes the row.
            sSQL += "       AND INFUSIONTRANSFUSION.ITN_CANCEL = 'N' "
            sSQL += "       AND INFUSIONTRANSFUSIONDET.ITN_CANCEL = 'N' "
            sSQL += "       AND IP_NO = '" + SqlText(IPNO) + "' "
            sSQL += "       AND INFUSIONTRANSFUSION.ITD_STARTTIME BETWEEN  "
            ' The window runs from 06:00:00 AM on _mindate's day to 05:59:59 AM on _maxdate's day,
            ' and the time parts of both arguments are ignored. For example, passing day D and day
            ' D+1 covers the 24 hours from 6 AM on D.
            sSQL += " TO_DATE ('" + _mindate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 06:00:00 AM', 'dd/MM/yyyy HH:MI:SS AM') "
            sSQL += "   AND  TO_DATE ('" + _maxdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 05:59:59 AM', 'dd/MM/yyyy HH:MI:SS AM') "
            ' The subquery collects the ITN_SLNO values already recorded on the given sheet's
            ' non-cancelled entries. Those infusions are then excluded so they are not offered for
            ' that sheet a second time.
            If Slno <> "" Then
                sSQL += "     AND  INFUSIONTRANSFUSION.ITN_SLNO NOT IN ("
                ' NVL turns null ITN_SLNO values into 0. A null in a NOT IN list would make the
                ' condition unknown for every row and return nothing.
                sSQL += " SELECT NVL (ITN_SLNO, 0) "
                sSQL += "  FROM INTAKEOUTTAKE "
                sSQL += " WHERE     INTAKEOUTTAKE.IPNO = '" + SqlText(IPNO) + "' "
                sSQL += "       AND INTAKEOUTTAKE.SLNO = '" + SqlText(Slno) + "' "
                sSQL += "       AND NVL (INTAKEOUTTAKE.IN_CANCEL, 'N') = 'N') "
            End If
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the summary rows for one inpatient on INDATE's calendar day, with the intake, output
    ''' and drain sums, newest first.
    ''' </summary>
    Public Function GetIntakeDrainageSum(ByVal IPNO As String, ByVal INDATE As DateTime) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim sSQL As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSQL = " SELECT  "
            sSQL += "INOUTSUM.SLNO, "
            sSQL += "nvl(INOUTSUM.INTAKE_SUM,'') as INTAKE_SUM, "
            sSQL += "nvl(INOUTSUM.OUTPUT_SUM,'') as OUTPUT_SUM, "
            sSQL += "nvl(INOUTSUM.DRAIN_SUM,'') as DRAIN_SUM, "
            sSQL += "INOUTSUM.IPNO "
            sSQL += " FROM INOUTSUM  "
            sSQL += " WHERE INOUTSUM.IPNO = '" + SqlText(IPNO) + "' "
            ' The 00:00:00 to 23:59:59 range takes in every row stored on that day, whatever its
            ' time part. InvariantCulture keeps the text in the day/month/year order the mask
            ' expects.
            sSQL += " AND INOUTSUM.INDATE BETWEEN TO_DATE ('" + INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            sSQL += " AND TO_DATE ('" + INDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            sSQL += " ORDER BY INOUTSUM.INDATE DESC "
            cmd.CommandText = sSQL
            Using Result As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Result)
            End Using
            Return dt
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
