' Runs the database reads and the one delete behind the patient admission screen. Each method
' opens its own OLE DB connection from AppSettings, runs one query or a chain of commands, and
' disposes the command and connection in Finally. Most read methods log a failure through
' SaveTextToFile and return Nothing, while checkAdmissionAdvance and GetDatatableForPackage
' rethrow. DeletePatientAdmissionDetails is the only writer: inside one transaction it releases
' the room allocation, deletes the listed services and the admission row, then writes an APPLOG
' entry. Error logging reads HttpContext.Current.Request, and some queries read session values, so
' these methods expect to run inside a web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IPAdmissionDAL

#Region "Registration Save"


#End Region

#Region "Get Admission Master from cache"
#End Region

#Region "Patient Admission Screen functions"

    ''' <summary>
    ''' Counts the admission's advances whose arc_cancel is null. A failure is logged and rethrown,
    ''' so it is not read as no advances.
    ''' </summary>
    Public Function checkAdmissionAdvance(ByVal ipno As String) As Integer
        Dim objAppSettings As New AppSettings
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim strMaxReqNo As String = ""
        Dim sql As String = ""
        Dim valCount As String = "0"
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            strMaxReqNo = objAppSettings.GetClinicalUser
            OleDbcmd.Connection = OleDbcon
            ' A cancelled advance carries a value in arc_cancel, so only advances with no
            ' cancellation mark are counted, and 0 means there are none.
            sql = sql & "SELECT COUNT(*) FROM ipadvance WHERE ip_no = ? AND arc_cancel IS NULL"
            OleDbcmd.CommandText = sql
            ' OLE DB binds ? placeholders by position, so the name given here is only a label, and
            ' a Nothing ipno is sent as an empty string.
            OleDbcmd.Parameters.AddWithValue("ip_no", If(ipno, ""))
            ' COUNT(*) always yields exactly one row, so ExecuteScalar returns a number even when
            ' nothing matches. The number is held as a String and converted back to Integer by the
            ' implicit conversion on return.
            valCount = OleDbcmd.ExecuteScalar()
            Return valCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to IPAdmissionDAL checkAdmissionAdvance.", ex)
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the PATSERVICE rows marked SVC_RECADDED 'From IP Admission' for one admission. SV_SLNO
    ''' is the same key that DeletePatientAdmissionDetails deletes service rows by. On failure the
    ''' error is logged and Nothing is returned, so callers should test for Nothing before reading
    ''' rows.
    ''' </summary>
    Public Function GetPatServiceDetails(ByVal ipno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim dtrv As New DataTable
        Dim dt As DataTable
        Dim strsql As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            strsql = strsql & "select SV_SLNO,pd_code,svn_qty,US_CODE,ip_no from PATSERVICE where ip_no=? and SVC_RECADDED='From IP Admission' "
            OleDbcmd.Connection = OleDbcon
            OleDbcmd.CommandText = strsql
            OleDbcmd.Parameters.AddWithValue("ip_no", If(ipno, ""))
            ' DataTable.Load reads the reader to its end, and the Using block closes the reader
            ' before the connection is closed below.
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
            Return dt
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes an admission and returns "success" or an error text instead of throwing. The room
    ''' allocation is looked up by ipNo and mhCode, each service in _ListAdmission is deleted by its
    ''' SV_SLNO, the IPADMISS row is deleted, and an APPLOG row records the deletion with
    ''' _delreason.
    ''' </summary>
    Public Function DeletePatientAdmissionDetails(ByVal _ipadmissionDto As IpAdmissionDTO, ByVal _ListAdmission As List(Of IPAdmissionDetailsDTO), Optional ByVal _delreason As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim trn As OleDbTransaction
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim strresult As String
        Dim sql As String = ""
        Dim _ClsFun As New ClassDbFunctions
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            OleDbcmd.Connection = OleDbcon
            ' Every statement below runs on this one command and transaction, so a failure at any
            ' step rolls back the room release, the service deletions and the admission deletion
            ' together.
            trn = OleDbcon.BeginTransaction
            OleDbcmd.Transaction = trn
            Dim rmSlNo As String = ""

            With _ipadmissionDto
                sql = "  SELECT  RM_SLNO ,  IP_NO "
                sql = sql & " FROM RMALL WHERE IP_NO = ?  "
                sql = sql & " AND RMC_MHCODE = ?  "
                OleDbcmd.CommandText = sql
                OleDbcmd.Parameters.Clear()
                OleDbcmd.Parameters.AddWithValue("IP_NO", If(_ipadmissionDto.ipNo, ""))
                OleDbcmd.Parameters.AddWithValue("RMC_MHCODE", If(_ipadmissionDto.mhCode, ""))
                ' ExecuteScalar returns the first column of the first row (RM_SLNO), or Nothing
                ' when the admission has no RMALL row for this mhCode, and the result is stored
                ' back on the DTO.
                rmSlNo = OleDbcmd.ExecuteScalar
                _ipadmissionDto.rmSlNo = rmSlNo
                ' VB string comparison treats Nothing as equal to "", so a missing RMALL row skips
                ' the delete.
                If _ipadmissionDto.rmSlNo <> "" Then
                    ' Only an allocation whose RMC_OCCUPBY is 'P' is removed. A row with any other
                    ' value matches nothing and stays, without raising an error.
                    sql = " DELETE FROM RMALL WHERE RM_SLNO = ? AND IP_NO = ? AND RMC_OCCUPBY = 'P'  "
                    OleDbcmd.CommandText = sql
                    OleDbcmd.Parameters.Clear()
                    OleDbcmd.Parameters.AddWithValue("RM_SLNO", If(_ipadmissionDto.rmSlNo, ""))
                    OleDbcmd.Parameters.AddWithValue("IP_NO", If(_ipadmissionDto.ipNo, ""))
                    OleDbcmd.ExecuteScalar()
                End If
                If _ipadmissionDto.ipNo <> "" Then
                    If _ListAdmission.Count > 0 Then
                        ' Each service is deleted by its own SV_SLNO, so only the rows passed in
                        ' _ListAdmission are removed, and other PATSERVICE rows for the admission
                        ' remain.
                        For Each row As IPAdmissionDetailsDTO In _ListAdmission
                            With row
                                sql = " DELETE FROM PATSERVICE WHERE SV_SLNO = ? "
                                OleDbcmd.CommandText = sql
                                OleDbcmd.Parameters.Clear()
                                OleDbcmd.Parameters.AddWithValue("SV_SLNO", If(row.sv_slno, ""))
                                OleDbcmd.ExecuteScalar()
                            End With
                        Next
                    End If
                    ' The admission row is deleted after its services, inside the same
                    ' transaction.
                    sql = " DELETE FROM IPADMISS WHERE IP_NO = ? "
                    OleDbcmd.CommandText = sql
                    OleDbcmd.Parameters.Clear()
                    OleDbcmd.Parameters.AddWithValue("IP_NO", If(_ipadmissionDto.ipNo, ""))
                    OleDbcmd.ExecuteScalar()

                    ' The log insert is built as literal SQL, not placeholders. Single quotes in
                    ' the patient number and the reason are doubled so they stay inside their
                    ' literals. It is not run here but by the ExecuteNonQuery after the With
                    ' block.
                    sql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    sql = sql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
                    sql = sql & ", apc_mhcode,Apc_Reason,APC_MODULEFROM ) VALUES ( 'IP' , SYSDATE ,  " 'APC_MODULE 'APD_DATE
                    sql = sql & " '" & .PatientNo.Replace("'", "''") & "' ,SYSDATE, 'IP Admission' , 'Deleted' , 'D' , '' ,  " 'APC_DOCNO 'APD_DOCDATE 'APC_TYPE 'APC_BEFORE 'APC_ACTION 'APC_AFTER
                    ' The user code and the hocode value come from the web session, so the log row
                    ' reflects the signed-in session that made the deletion.
                    sql = sql & " '" & .PatientNo.Replace("'", "''") & "' , '" & HttpContext.Current.Session("USERCODE") & "' , " 'PT_NO 'US_CODE
                    sql = sql & " '" & HttpContext.Current.Session("hocode") & "','" & _delreason.Replace("'", "''") & "' ,'IP' )   " 'apc_mhcode 'Apc_Reason 'APC_MODULEFROM
                    ' The insert has no placeholders, so the IP_NO value from the previous delete
                    ' is cleared and nothing stays bound to the command.
                    OleDbcmd.Parameters.Clear()
                End If
            End With

            OleDbcmd.CommandText = sql
            OleDbcmd.ExecuteNonQuery()
            ' The commit happens only after the log row is written, so the deletions and their
            ' APPLOG entry persist together or not at all.
            trn.Commit()
            OleDbcon.Close()
            strresult = "success"
        Catch ex As Exception
            ' trn stays Nothing if the connection fails to open or the transaction fails to start,
            ' so a rollback is attempted only once a transaction exists.
            If trn IsNot Nothing Then
                If trn IsNot Nothing Then trn.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure is reported through the returned text, so a caller can tell success only
            ' by comparing the result with "success".
            strresult = "Cannot delete admission : " & ex.Message
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
        Return strresult
    End Function

    ''' <summary>
    ''' Finds a bed by its BDC_NO and returns its bd_code with the codes, descriptions and aliases
    ''' of its room type, room category and nursing station. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetCategoryByBed(ByVal bdcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim dtrv As New DataTable
        Dim dt As DataTable
        Dim strsql As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            ' The (+) markers are Oracle outer joins, so a bed still comes back when its room
            ' type, category or nursing station row is missing, with those columns null. For
            ' example, a bed whose rt_code matches no roomtype row returns null rt_code, RTC_DESC
            ' and rc_code.
            strsql = " select bed.bd_code,roomtype.rc_code ,roomcategory.RCC_DESC,roomcategory.RCC_ALIAS, roomtype.rt_code, " &
                     "roomtype.RTC_ALIAS,roomtype.RTC_DESC,bed.ns_code,NURSTATION.NSC_ALIAS,NURSTATION.nsc_desc  " &
                     "from bed , roomtype,roomcategory,nurstation  where  " &
                     "bed.rt_code =roomtype.rt_code(+)  " &
                     "and roomtype.rc_code=ROOMCATEGORY.rc_code(+) " &
                     "and bed.ns_code=nurstation.ns_code(+) " &
                     "and bed.BDC_NO = ?  "
            OleDbcmd.Connection = OleDbcon
            OleDbcmd.CommandText = strsql
            OleDbcmd.Parameters.AddWithValue("BDC_NO", If(bdcode, ""))
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
            Return dt
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps a bed's BDC_NO to its bd_code. ExecuteScalar yields Nothing when no bed matches, and
    ''' the catch also returns Nothing, so a Nothing result covers both an unknown bed and a
    ''' database error.
    ''' </summary>
    Public Function GetBedCode(ByVal beddesc As String) As String
        Dim objAppSettings As New AppSettings
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim strMaxReqNo As String = ""
        Dim sql As String = ""
        Dim valCount As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            strMaxReqNo = objAppSettings.GetClinicalUser
            OleDbcmd.Connection = OleDbcon
            sql = " select bd_code from bed where BDC_NO = ?   "
            OleDbcmd.CommandText = sql
            OleDbcmd.Parameters.AddWithValue("BDC_NO", If(beddesc, ""))
            valCount = OleDbcmd.ExecuteScalar()
            Return valCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Has Oracle compute the age from dob to today and returns one row with Years, months and days
    ''' columns, or Nothing on failure.
    ''' </summary>
    Public Function GetAgeDetails(ByVal dob As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim dtrv As New DataTable
        Dim dt As DataTable
        Dim strsql As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            ' Both dates are written with the invariant culture in dd/MM/yyyy to match the to_date
            ' mask, so the server culture cannot reorder day and month, and any time of day is
            ' dropped. Years is the whole months elapsed divided by 12, truncated. For example,
            ' dob 15/03/2000 with today 20/05/2024 gives months_between of 290 plus 5/31, so Years
            ' is trunc(24.18) = 24.
            strsql = " select trunc ( months_between ( to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) / 12 ) Years ,  "
            ' months is the whole months elapsed modulo 12. In the example, mod(290, 12) = 2.
            strsql = strsql & "mod ( trunc ( months_between ( to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) ), 12 ) months ,  to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') - add_months ( to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , "
            ' days is today minus dob moved forward by the whole months. In the example,
            ' add_months(15/03/2000, 290) is 15/05/2024, and 20/05/2024 minus that is 5.
            strsql = strsql & " trunc ( months_between ( to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , to_date('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ) ) ) days from dual  "
            OleDbcmd.Connection = OleDbcon
            OleDbcmd.CommandText = strsql
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
            Return dt
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists packages with Pkc_Status 'Y' and Pkc_Type 'I', ordered by description. Amount holds
    ''' the price chosen by the package mode, and Packamount always holds the master price. The list
    ''' can be narrowed by package code, room category and a description filter.
    ''' </summary>
    Public Function GetDatatableForPackage(ByVal sFilterConditions As String, Optional ByVal pkCode As String = "", Optional ByVal rcCode As String = "", Optional ByVal rtCode As String = "", Optional ByVal scCode As String = "") As DataTable
        Dim OleDbcon As New OleDbConnection
        Dim objAppSettings As New AppSettings
        Dim OleDbcmd As New OleDbCommand
        Dim lstUsers As New System.Collections.Generic.List(Of UserGroupDto)
        Dim dtrv As New DataTable
        Dim dt As New DataTable
        Dim str As String = ""
        Dim sPackagemode As String = "N"

        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            OleDbcmd.Connection = OleDbcon
            ' The package mode is read from Ipparam for the session's HoCode, and a null mode
            ' becomes 'O'. Appending "" turns a missing row (Nothing) into an empty string, which
            ' takes the non-'O' branches.
            str = "Select Nvl(Ipc_Packagemode,'O') Packagemode From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode") & "'"
            OleDbcmd.CommandText = str
            sPackagemode = OleDbcmd.ExecuteScalar & ""
            str = "Select Pk_Code,Pkc_Desc, "
            ' Mode 'O' prices every package at its master amount, and no parameter is bound for
            ' the Amount column.
            If sPackagemode = "O" Then
                str = str & "Nvl(Pkn_Amount,0) Amount "
            ElseIf scCode = "" Then
                ' Without a scheme, Amount is the room-type price for rtCode. It falls back to the
                ' master price when there is no room-type row or its amount is null. This branch
                ' applies no Pk_Status filter to the room-type row.
                str = str & "Nvl((Select Nvl(Packagedetail_Roomtype.Pkn_Amount,Nvl(Packagemaster.Pkn_Amount,0)) From Packagedetail_Roomtype Where Pk_Code = Packagemaster.Pk_Code And Packagedetail_Roomtype.Rt_Code = ?),Nvl(Packagemaster.Pkn_Amount,0)) Amount "
                OleDbcmd.Parameters.AddWithValue("Rt_Code", If(rtCode, ""))
            Else
                ' With a scheme, Amount tries an active scheme-and-room-type price, then an active
                ' room-type price, then the master price. For example, with no active scheme row
                ' for scCode and rtCode, an active room-type row at 5000 and a master price of
                ' 4000, Amount is 5000. If that room-type row is also missing or inactive, Amount
                ' is 4000.
                str = str & "Nvl((Select Nvl(Packagedetail_Roomtype_Scheme.Pkn_Amount,Nvl(( "
                str = str & "Select Nvl(Packagedetail_Roomtype.Pkn_Amount,Nvl(Packagemaster.Pkn_Amount,0)) "
                str = str & "From Packagedetail_Roomtype "
                str = str & "Where Pk_Code = Packagemaster.Pk_Code "
                str = str & "And Packagedetail_Roomtype.Rt_Code = ? "
                ' OLE DB binds ? placeholders by position, so each AddWithValue sits right beside
                ' the fragment holding its placeholder, and rtCode is bound three times for the
                ' three room-type placeholders.
                OleDbcmd.Parameters.AddWithValue("Rt_Code", If(rtCode, ""))
                str = str & "And Nvl(Packagedetail_Roomtype.Pk_Status,'N') = 'Y' ),Nvl(Packagemaster.Pkn_Amount,0))) "
                str = str & "From Packagedetail_Roomtype_Scheme "
                str = str & "Where Pk_Code = Packagemaster.Pk_Code "
                str = str & "And Nvl(Packagedetail_Roomtype_Scheme.Pk_Status,'N') = 'Y' "
                str = str & "And Packagedetail_Roomtype_Scheme.Sc_Code = ? "
                OleDbcmd.Parameters.AddWithValue("Sc_Code", If(scCode, ""))
                str = str & "And Packagedetail_Roomtype_Scheme.Rt_Code = ?),Nvl(( "
                OleDbcmd.Parameters.AddWithValue("Rt_Code", If(rtCode, ""))
                str = str & "Select Nvl(Packagedetail_Roomtype.Pkn_Amount,Nvl(Packagemaster.Pkn_Amount,0)) "
                str = str & "From Packagedetail_Roomtype "
                str = str & "Where Pk_Code = Packagemaster.Pk_Code "
                str = str & "And Nvl(Packagedetail_Roomtype.Pk_Status,'N') = 'Y' "
                str = str & "And Packagedetail_Roomtype.Rt_Code = ?),Nvl(Packagemaster.Pkn_Amount,0))) Amount "
                OleDbcmd.Parameters.AddWithValue("Rt_Code", If(rtCode, ""))
            End If
            ' The Amount placeholders all come before the WHERE filters, so their values are added
            ' first and the optional filters follow in text order.
            str = str & ",Nvl(Pkn_Amount,0) Packamount,pkc_ipstay From Packagemaster Where Nvl(Pkc_Status,'N') = 'Y' And Pkc_Type = 'I' "
            If pkCode <> "" Then
                str = str & "And Pk_Code = ? "
                OleDbcmd.Parameters.AddWithValue("Pk_Code", pkCode)
            End If
            If rcCode <> "" Then
                str = str & "And Rc_Code = ? "
                OleDbcmd.Parameters.AddWithValue("Rc_Code", rcCode)
            End If
            ' The filter is tested after trimming, but it is bound uppercased and untrimmed and
            ' matched anywhere within the uppercased description.
            If sFilterConditions.Trim.Length > 0 Then
                str = str & " And Upper(Pkc_Desc) Like ('%' || ? || '%') "
                OleDbcmd.Parameters.AddWithValue("Pkc_Desc", sFilterConditions.ToUpper.ToString)
            End If
            str = str & " Order By Pkc_Desc"
            OleDbcmd.CommandText = str
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Like checkAdmissionAdvance, and unlike the other lookups here, a failure is logged and rethrown, so callers get
            ' an exception rather than Nothing.
            Throw New Exception("Failed to IPAdmissionDAL GetDatatableForPackage.", ex)
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists schemes with SCC_STATUS 'Y', optionally narrowed to those whose description contains
    ''' the filter regardless of case. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetAllScheme(ByVal filter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objClassDBFunctions As New ClassDbFunctions
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim dtrv As New DataTable
        Dim dt As DataTable
        Dim strsql As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            OleDbcmd.Connection = OleDbcon
            strsql = " select SCHEMEMAST.SC_CODE ,SCHEMEMAST.SCC_DESC,SCHEMEMAST.SCC_ALIAS  from schememast  "
            strsql = strsql & "where SCHEMEMAST.SCC_STATUS ='Y' "
            ' A blank or whitespace-only filter returns every active scheme. Otherwise the
            ' uppercased filter is placed between % wildcards so it matches anywhere in the
            ' uppercased description.
            If filter.Trim.Length > 0 Then
                strsql = strsql & " And upper(SCHEMEMAST.SCC_DESC) like'%' || ? || '%'"
                OleDbcmd.Parameters.AddWithValue("SCC_DESC", filter.ToUpper())
            End If
            strsql = strsql & "ORDER BY SCHEMEMAST.SCC_DESC"
            OleDbcmd.CommandText = strsql
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
            Return dt
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists ID proofs with IDC_STATUS 'Y'. On failure it returns Nothing, so a failure is not
    ''' mistaken for no matches.
    ''' </summary>
    Public Function GetID(ByVal filter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objClassDBFunctions As New ClassDbFunctions
        Dim OleDbcon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim dtrv As New DataTable
        Dim strsql As String = ""
        Try
            OleDbcon.ConnectionString = objAppSettings.GetConnectionString
            OleDbcon.Open()
            OleDbcmd.Connection = OleDbcon
            strsql = " select IDPROOFS.ID_CODE ,IDPROOFS.IDC_DESC,IDPROOFS.IDC_ALIAS  from IDPROOFS  "
            strsql = strsql & "where IDPROOFS.IDC_STATUS ='Y' "
            ' As in GetAllScheme, a blank filter returns every active ID proof, and any other
            ' filter is matched case-insensitively anywhere in IDC_DESC.
            If filter.Trim.Length > 0 Then
                strsql = strsql & " And upper(IDPROOFS.IDC_DESC) like'%' || ? || '%'"
                OleDbcmd.Parameters.AddWithValue("IDC_DESC", filter.ToUpper())
            End If
            strsql = strsql & "ORDER BY IDPROOFS.IDC_DESC"
            OleDbcmd.CommandText = strsql
            Using oReader As OleDbDataReader = OleDbcmd.ExecuteReader()
                dtrv.Load(oReader)
            End Using
            OleDbcon.Close()
            Return dtrv

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbcmd.Dispose()
            OleDbcon.Dispose()
        End Try
    End Function


#End Region


End Class
