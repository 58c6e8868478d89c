' Returns dashboard counts and donor history tables for the blood bank. Each method opens its own
' OLE DB connection from the connection string in AppSettings, runs one query, and disposes the
' command and connection in Finally. Count methods return a Long read with ExecuteScalar, while
' history and lookup methods load the reader into a new DataTable. Nearly every query is scoped by
' MH_CODE, bound as a positional "?" parameter, so parameters must be added in the order their
' markers appear in the SQL. On any exception a method logs through AppSettings.SaveTextToFile and
' returns Nothing, which is 0 for the Long counts and a null reference for the tables.
Option Strict Off

Imports System.Data.OleDb

Partial Public Class BloodBankDAL

#Region "Data Profile News"
    ''' <summary>
    ''' Counts bleeding records for one MH_CODE on a single calendar day, either the database's
    ''' current day or SrchDT. The comparison applies trunc to the bleeding date, so the time of day
    ''' is ignored.
    ''' </summary>
    Public Function GetBleededTODAYForHome(SrchDT As Date, MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        ' Declared Int32 while the function returns Long, so the scalar is first converted to
        ' Int32 and then widened on Return.
        Dim i As Int32 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select count(BBCM.BBBD_BLEEDEDCODE) BleededCNT from BloodBankBleedingDetails BBCM where MH_CODE=? "
            ' For a Date, Nothing means the default value (midnight of year 1), so passing an
            ' unset Date selects the database's sysdate rather than a caller-supplied day.
            If SrchDT = Nothing Then
                scmd += " and trunc(BBCM.BBBD_BLEEDEDDATE )=trunc(sysdate)"
            Else
                ' The day is inlined as text, not bound. The invariant dd/MM/yyyy output
                ' (two-digit day, two-digit month, four-digit year) must match the DD/MM/YYYY mask
                ' given to to_date, so the two change together. The format also drops the time
                ' part of SrchDT.
                scmd += " and trunc(BBCM.BBBD_BLEEDEDDATE)=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')"
            End If
            cmd.CommandText = scmd
            ' OLE DB binds "?" markers by position, not by name. The single marker here is
            ' MH_CODE, and a null code is sent as an empty string instead of failing.
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            ' ExecuteScalar returns the count as Object, and Option Strict Off lets the runtime
            ' convert it to the numeric variable without an explicit cast.
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ' The log text includes the request's RawUrl, so this handler relies on
            ' HttpContext.Current being set. Outside a web request that expression would itself
            ' throw from the Catch, and the exception would leave the method after Finally runs.
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' In a function returning Long, Nothing becomes 0, so a failed query looks the same to
            ' the caller as a day with no records.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are disposed whether
            ' the query succeeded or failed.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts component stock header rows processed today for one MH_CODE. Unlike the sibling
    ''' counts it takes no date and always compares against sysdate, which is the database server's
    ''' day rather than the web server's.
    ''' </summary>
    Public Function GetSeperatedBagsCountTODAYForHome(MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim i As Int64 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select count(BCSH.BCSH_PROCESSCODE) BagsSeperated from BloodComponentStockHeader BCSH " &
                    "where trunc(BCSH.BCSH_PROCESSDATE )=trunc(sysdate) and MH_CODE=? "

            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts request headers for one MH_CODE whose requested date falls on sysdate's day or on
    ''' SrchDT's day. It uses the same Nothing-means-today rule and date text format as
    ''' GetBleededTODAYForHome.
    ''' </summary>
    Public Function GetBloodRequestCountTODAYForHome(SrchDT As Date, MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim i As Int64 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select count(BR.BR_CODE) Requests from BloodRequestHDR BR where MH_CODE=? "
            If SrchDT = Nothing Then
                scmd += " and trunc(BR.BR_REQUESTEDDT)=trunc(sysdate)"
            Else
                scmd += " and trunc(BR.BR_REQUESTEDDT)=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')"
            End If
            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts cross-match rows processed on the chosen day for one MH_CODE. count over
    ''' BBCM_PROCESSEDDATE skips null dates, though rows with a null date already fail the trunc
    ''' equality in the Where clause.
    ''' </summary>
    Public Function GetCrossMatchCountTODAYForHome(SrchDT As Date, MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim i As Int64 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select count(BBCM.BBCM_PROCESSEDDATE) CrossMatchTests from BloodBankCrossMatch BBCM where MH_CODE=? "
            If SrchDT = Nothing Then
                scmd += " and trunc(BBCM.BBCM_PROCESSEDDATE)=trunc(sysdate)"
            Else
                scmd += " and trunc(BBCM.BBCM_PROCESSEDDATE )=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')"
            End If
            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads the same cross-match rows with the same day filter as GetCrossMatchCountTODAYForHome,
    ''' but counts only the issued ones.
    ''' </summary>
    Public Function GetBloodIssueCountTODAYForHome(SrchDT As Date, MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim i As Int64 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The CASE yields 1 only when BBCM_ISSUE is 't' or 'T' and null otherwise, and count
            ' ignores nulls; rows holding T, t, F and null give 2. The reused alias does not
            ' matter because ExecuteScalar takes the first column.
            scmd = "select count(case when upper(BBCM.BBCM_ISSUE)='T' then 1 end) CrossMatchTests from BloodBankCrossMatch BBCM where MH_CODE=? "
            If SrchDT = Nothing Then
                scmd += " and trunc(BBCM.BBCM_PROCESSEDDATE )=trunc(sysdate)"
            Else
                scmd += " and trunc(BBCM.BBCM_PROCESSEDDATE )=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')"
            End If
            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts pending blood requests for one MH_CODE on the chosen day by counting the rows a union
    ''' all subquery returns.
    ''' </summary>
    Public Function GetPendingCountTODAYForHome(SrchDT As Date, MHCODE As String) As Long

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim i As Int64 = 0

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            If SrchDT = Nothing Then
                ' A request counts as pending when it has cross-matches and its issued
                ' cross-match count differs from Sum(BRD_PINTS). The issued count runs over the
                ' request's cross-match rows and the pints sum over its detail rows. The union all half
                ' below adds same-day requests whose BR_CROSSMATCH is null.
                scmd = "select count(PendingRequests.BR_CODE) PendingRequests from  " &
                            "(select BRH.BR_CODE from BloodRequestHDR BRH, BloodBankCrossMatch BBCM  " &
                                "where BBCM.MH_CODE=? and BRH.MH_CODE=? and BRH.BR_CODE =BBCM.BBCM_REQUESTCODE " &
                                    "and BBCM.BBCM_CROSSMATCHCODE is not NULL  " &
                                        "and trunc(BRH.BR_REQUESTEDDT )=trunc(sysdate)  group by BRH.BR_CODE  " &
                                            "having count(case when upper(BBCM.BBCM_ISSUE)='T' then 1 end) <> (select Sum(BRD.BRD_PINTS) from BloodRequestDTL BRD where BRD.BRD_BRCODE=BRH.BR_CODE)"
                ' union all keeps duplicates, so a BR_CODE produced by both halves would add 2 to
                ' the count.
                scmd += " union all "
                scmd = scmd & "select BRH2.BR_CODE from BloodRequestHDR BRH2 where BRH2.BR_CROSSMATCH is NULL  and BRH2.MH_CODE=? " &
                                "and trunc(BRH2.BR_REQUESTEDDT )=trunc(sysdate) ) PendingRequests"
            Else
                ' Same query with the day taken from SrchDT. The date literal is inlined twice,
                ' once per half, and both copies must keep the same format and mask.
                scmd = "select count(PendingRequests.BR_CODE) PendingRequests from  " &
                            "(select BRH.BR_CODE from BloodRequestHDR BRH, BloodBankCrossMatch BBCM  " &
                                "where BBCM.MH_CODE=? and BRH.MH_CODE=? and BRH.BR_CODE =BBCM.BBCM_REQUESTCODE " &
                                    "and BBCM.BBCM_CROSSMATCHCODE is not NULL  " &
                                        "and trunc(BRH.BR_REQUESTEDDT)=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY')  group by BRH.BR_CODE  " &
                                            "having count(case when upper(BBCM.BBCM_ISSUE)='T' then 1 end) <> (select Sum(BRD.BRD_PINTS) from BloodRequestDTL BRD where BRD.BRD_BRCODE=BRH.BR_CODE)"
                scmd += " union all "
                scmd = scmd & "select BRH2.BR_CODE from BloodRequestHDR BRH2 where BRH2.BR_CROSSMATCH is NULL  and BRH2.MH_CODE=? " &
                                "and trunc(BRH2.BR_REQUESTEDDT )=to_date('" & SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY') ) PendingRequests"
            End If
            cmd.CommandText = scmd
            ' The three identical MH_CODE parameters fill, in order, BBCM.MH_CODE and BRH.MH_CODE
            ' in the first half and BRH2.MH_CODE in the second. Adding or removing a marker in
            ' either branch's SQL needs a matching change here.
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            i = cmd.ExecuteScalar
            Return i

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

#Region "Donor Details"
    ''' <summary>
    ''' Returns the donor code plus a Replacement label that names the linked patient when
    ''' DNC_PATIENTSTATUS is exactly 'Y', and 'Not Applicable' otherwise.
    ''' </summary>
    Function DonorReplacementHistory(DonorID As String, MHCODE As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' PT.PT_NO(+) is Oracle's outer-join syntax, so the donor row is kept even with no
            ' matching patient. Oracle treats null as empty in ||, so the label then lacks the
            ' name rather than becoming null, and initcap recases the whole label, name included.
            scmd = "select DL.DNC_CODE, initcap(case when DL.DNC_PATIENTSTATUS='Y' " &
                    "then 'Patient - ' || PT.PTC_PTNAME||' (ID - '||DL.DNC_PATIENTID||')' " &
                        "else 'Not Applicable' " &
                            "end) Replacement " &
                                "from DonorList DL, Patient PT " &
                                    "where PT.PT_NO(+)=DL.DNC_PATIENTID " &
                                        "and  DL.DNC_CODE=? " &
                                            "and DL.MH_CODE=? "
            cmd.CommandText = scmd
            ' Parameter order here is donor code then MH_CODE, matching the markers. A null
            ' DonorID throws on Trim, which lands in the Catch and yields Nothing.
            cmd.Parameters.AddWithValue("?", DonorID.Trim)
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using

            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Always returns one aggregate row because there is no Group By. Screenings is 0 and
    ''' LastScreening is null when the donor has no screenings for this MH_CODE.
    ''' </summary>
    Function DonorScreenedHistory(DonorID As String, MHCODE As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select count(BST.BST_DONORID) Screenings, max(BST.BST_SCREENINGDATE) LastScreening " &
                        "from BloodScreeningTests BST " &
                            "where BST.BST_DONORID=? " &
                                "and BST.MH_CODE=?"
            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", DonorID.Trim)
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using

            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns one row per distinct bleed gap among the types the donor was bled under, each with
    ''' its bleed count and latest bleed date, newest first.
    ''' </summary>
    Function DonorBleededHistory(DonorID As String, MHCODE As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The join to BLOODBANKBLEEDINGTYPES is an inner join, so bleedings whose type code
            ' has no match are left out, and with no bleedings the table is empty rather than
            ' holding a zero row. For example, three bleedings of two types sharing one gap value
            ' produce one row with Bleeded 3.
            scmd = "select count(BBBD.BBBD_BLEEDEDCODE) Bleeded, max(BBBD.BBBD_BLEEDEDDATE) LastBleeded, " &
                        "BTYPES.BTN_BLEEDGAP from BloodBankBleedingDetails BBBD, BLOODBANKBLEEDINGTYPES BTypes " &
                            "where  BBBD.MH_CODE=? and BTYPES.BTC_TYPECODE=BBBD.BBBD_BLEEDTYPE " &
                                "and BBBD.BBBD_DONORID=? " &
                                    "group by BTYPES.BTN_BLEEDGAP order by max(BBBD.BBBD_BLEEDEDDATE) desc"
            cmd.CommandText = scmd
            ' MH_CODE is bound before the donor code here because its marker comes first in the
            ' Where clause.
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", DonorID.Trim)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using

            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every screening reason for the donor, newest screening first, so the first row is
    ''' the latest. A null reason appears as 'Nothing', and an empty table means no screenings.
    ''' </summary>
    Function DonorLastRejection(DonorID As String, MHCODE As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "select initcap(nvl(BST.BST_REASON,'Nothing')) RejectedText " &
                        "from BloodScreeningTests BST " &
                            "where BST.MH_CODE=? " &
                                "and BST.BST_DONORID=? " &
                                    "order by BST.BST_SCREENINGDATE desc"
            cmd.CommandText = scmd
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", DonorID.Trim)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using

            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

#Region "Shared"
    ''' <summary>
    ''' Lists active racks for one MH_CODE with upper-cased names, optionally narrowed to names
    ''' starting with sfilter, sorted by name.
    ''' </summary>
    Public Function GetBloodBankRacks(sfilter As String, MHCODE As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            scmd = "Select BBRC_RACKID, upper(BBRC_RACKNAME) BBRC_RACKNAME From BLOODBANKRACKS " &
                   "where BBRC_RACKACTIVESTATUS='Y' and MH_CODE=? "
            ' MH_CODE is added before the optional filter value because its marker is appended
            ' first; AddWithValue calls must follow the order in which markers enter scmd.
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            ' A null sfilter throws here and the method returns Nothing, while an empty string
            ' skips filtering. For example, "a2" is upper-cased to "A2" and matches A2, A20 and A2
            ' COLD. Any % or _ in sfilter acts as a LIKE wildcard.
            If sfilter.Length > 0 Then
                ' Each appended fragment ends in a space so the next keyword does not run into it.
                scmd += "and upper(BBRC_RACKNAME) like ? || '%' "
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            scmd += "order by BBRC_RACKNAME"
            cmd.CommandText = scmd
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns active cross-match parameters (value plus title-cased name) ordered by BCMP_SortID.
    ''' It takes no MH_CODE, and the active flag is compared case-insensitively.
    ''' </summary>
    Public Function GetBloodCrossMatchParameters() As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        cn = New OleDbConnection
        Dim scmd As String = ""
        Dim ds As New DataTable

        Try

            cn.ConnectionString = ObjAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            scmd = "Select BCMP_VALUE,INITCAP(BCMP_NAME) BCMP_NAME " &
                    "from BloodCrossMatchParameters B where upper(B.BCMP_ACTIVE)='Y' " &
                        "ORDER BY BCMP_SortID asc"

            cmd.CommandText = scmd
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " &
                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " &
                            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " &
                                ex.Message & " Exception Path : " &
                                    System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

End Class
