' Reads inpatient room-rent data from an Oracle database through OleDb: day counts from a database
' function, rent rows with their discounts applied, category listings, summed amounts, the ICU
' flag of a bed's room type and a next-day release cut-off time. Each public method opens its own
' connection from the AppSettings connection string and disposes the command and connection in
' Finally. Positional "?" parameters are added in the same order their placeholders appear in the
' SQL text, because OleDb binds them by position. On an exception a method logs the message and
' request URL through SaveTextToFile and returns Nothing, or 0 for the integer count.
' GetCategoryForRoomRent calls GetRcCodeFromRmRentDetails first to choose its join, and the
' list-filtered queries share AddRoomSerialInParameters.
Imports System.Data
Imports System.Data.OracleClient
Imports System.Web
Imports System.IO
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core

Imports System.Data.OleDb
Partial Public Class ApproximateDAL

  ''' <summary>
  ''' Returns the result of the database function F_Getroomdays for the room serial, occupant, IP
  ''' number and hospital code, plus optional start and end dates. An unset date stays at its
  ''' default, Date.MinValue, and is passed to the function as Null. NVL turns a null function
  ''' result into '0', and the method returns Nothing if the query fails.
  ''' </summary>
  Public Function GetPatientRommRentDays(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, Optional ByVal dStartDate As Date = Nothing, Optional ByVal dEndDate As Date = Nothing) As String
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim rentdays As String = "0"
    Try

      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      ' The date is written into the SQL as a dd/MM/yyyy literal using the invariant culture, so
      ' the To_Date mask always matches it whatever the server culture. Day and month are zero
      ' padded and the year has four digits.
      If dStartDate <> Nothing Then
        cmdstring = "Select Nvl(F_Getroomdays(? ,? ,?,?,To_Date('" & dStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
      Else
        cmdstring = "Select Nvl(F_Getroomdays(? ,? ,?,?,Null "
      End If
      ' These four parameters fill the four placeholders inside the function call. Both dates are
      ' literals, so no further parameters follow. Null strings are sent as empty strings.
      cmd.Parameters.AddWithValue("?", If(rmslno, ""))
      cmd.Parameters.AddWithValue("?", If(occcupby, ""))
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmd.Parameters.AddWithValue("?", If(mhcode, ""))

      ' Closes the function call with the end date or Null, then closes NVL with '0' as its
      ' default. Selecting from Dual makes the query return exactly one row.
      If dEndDate <> Nothing Then
        cmdstring = cmdstring & ",To_Date('" & dEndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')),'0') From Dual "
      Else
        cmdstring = cmdstring & ",Null),'0') From Dual"
      End If

      cmd.CommandText = cmdstring
      ' A DBNull result leaves rentdays at "0". Otherwise the scalar is read again and converted
      ' to String.
      If Not IsDBNull(cmd.ExecuteScalar) Then
        rentdays = cmd.ExecuteScalar
      End If
      Return rentdays

    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns the discount percent and rent amount rows from rmrentdetl for one admission and room
  ''' serial. The SQL filters on IP number first, so ipno is bound before rmslno even though the
  ''' signature lists rmslno first.
  ''' </summary>
  Public Function GetRMDiscount(ByVal rmslno As String, ByVal ipno As String) As DataTable
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Try

      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      ' NVL makes a null percent or amount come back as zero rather than DBNull.
      cmdstring = "   select nvl(rdn_discountper,'0') rdn_discountper,nvl(RDN_AMOUNT,0) RDN_AMOUNT from rmrentdetl  WHERE IP_NO      = ? and rm_slno=?  "
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmd.Parameters.AddWithValue("?", If(rmslno, ""))
      cmd.CommandText = cmdstring
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(rdr)
      End Using
      Return dt
    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Lists the rent rows of an admission and hospital code. Each row carries the room type
  ''' description, bed number, category description, occupation and release times formatted as text,
  ''' and the net amount after discount. rmslno may be a comma-separated list of room serials used
  ''' as a filter.
  ''' </summary>
  Public Function GetCategoryForRoomRent(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "") As DataTable
    Dim rccde As Integer = 0
    ' rccde counts rent rows whose rc_code is null. When any exist, the first branch leaves out
    ' the IPADMISS join on RC_CODE, because a null RC_CODE never satisfies an equality condition
    ' and those rows would be dropped.
    rccde = GetRcCodeFromRmRentDetails(ipno, mhcode)
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Try
      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "SELECT DISTINCT RMRENTDETL.rm_slno,rmall.BD_CODE,NVL(ROOMTYPE.RTC_DESC,'')RTC_DESC,RMRENTDETL.RT_CODE,NVL(BED.BDC_NO,'')BDC_NO, "
      cmdstring += "  nvl(RMRENTDETL.RDN_AMOUNT,'0')RDN_AMOUNT, "
      cmdstring += "  RMRENTDETL.pc_code, "
      cmdstring += "  PROCATEGORY.pcc_desc, "
      cmdstring += "  RMRENTDETL.RMC_OCCUPBY,TO_CHAR(rmall.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM')RMD_OCCUPDATE,TO_CHAR(rmall.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM')RMD_RELESEDATE, "
      ' rdn_amount1 is the amount less its discount percentage, rounded to two places. For
      ' example, 1500 at 10 percent gives 1500 − 1500 × 10 × .01 = 1350.00.
      cmdstring += "  nvl(RMRENTDETL.RDN_DISCOUNTPER,'0')RDN_DISCOUNTPER ,round(nvl(RMRENTDETL.rdn_amount,0) - (nvl(RMRENTDETL.rdn_amount,0) * nvl(RMRENTDETL.RDN_DISCOUNTPER,0) * .01),2) rdn_amount1 "
      If rccde > 0 Then
        cmdstring += "FROM RMRENTDETL, "
        cmdstring += "  PROCATEGORY, "
        cmdstring += "  rmall,ROOMTYPE,BED "
        cmdstring += "WHERE RMRENTDETL.IP_NO    = ? "
        cmd.Parameters.AddWithValue("?", If(ipno, ""))
        cmdstring += "AND RMRENTDETL.PC_CODE(+) =PROCATEGORY.PC_CODE "
        cmdstring += "AND rmall.rm_slno         =RMRENTDETL.rm_slno "
        cmdstring += "AND RMRENTDETL.RT_CODE         =ROOMTYPE.RT_CODE "
        cmdstring += "AND rmall.BD_CODE         =BED.BD_CODE "
        cmdstring += "AND RMRENTDETL.rmc_mhcode = ? "
        cmd.Parameters.AddWithValue("?", If(mhcode, ""))

      Else
        ' This branch keeps only rent rows whose RC_CODE matches an IPADMISS row. The IP number
        ' and hospital code parameters are bound in the same order as in the other branch.
        cmdstring += "FROM RMRENTDETL, "
        cmdstring += "  PROCATEGORY, "
        cmdstring += "  rmall,IPADMISS,ROOMTYPE,BED "
        cmdstring += "WHERE RMRENTDETL.IP_NO    = ? "
        cmd.Parameters.AddWithValue("?", If(ipno, ""))
        cmdstring += "AND RMRENTDETL.PC_CODE(+) =PROCATEGORY.PC_CODE "
        cmdstring += "AND IPADMISS.RC_CODE =RMRENTDETL.RC_CODE "
        cmdstring += "AND rmall.rm_slno         =RMRENTDETL.rm_slno "
        cmdstring += "AND RMRENTDETL.RT_CODE         =ROOMTYPE.RT_CODE "
        cmdstring += "AND rmall.BD_CODE         =BED.BD_CODE "
        cmdstring += "AND RMRENTDETL.rmc_mhcode = ? "
        cmd.Parameters.AddWithValue("?", If(mhcode, ""))
      End If
      ' The serial list is expanded into one placeholder per item. Its parameters are appended
      ' after the IP number and hospital code parameters, matching their order in the text.
      If rmslno <> "" Then
        cmdstring += "AND RMRENTDETL.RM_SLNO IN(" & AddRoomSerialInParameters(cmd, rmslno) & ") "
      End If
      cmd.CommandText = cmdstring
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(rdr)
      End Using
      Return dt
    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Variant of GetCategoryForRoomRent for summaries. The category text prefers a bill-head name
  ''' from Disbillheadmast when one is mapped, and rows are limited to the admission's current rate
  ''' class or to rows with no class. Optional filters cover occupant, room serials and an
  ''' occupation-date range. stDate is the lower date bound and fromdate the upper one.
  ''' </summary>
  Public Function GetCategoryForRoomRentForSummary(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "", Optional ByVal sOccupby As String = "", Optional ByVal fromdate As Date = Nothing, Optional ByVal stDate As Date = Nothing) As DataTable
    Dim rccde As Integer = 0
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Try
      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "SELECT distinct RMRENTDETL.rm_slno,RMRENTDETL.BD_CODE,NVL(ROOMTYPE.RTC_DESC,'')RTC_DESC,RMRENTDETL.RT_CODE,NVL(BED.BDC_NO,'')BDC_NO, "
      cmdstring += "  nvl(RMRENTDETL.RDN_AMOUNT,'0')RDN_AMOUNT1, "
      cmdstring += "  RMRENTDETL.pc_code, "
      ' Oracle treats '' as null and DECODE treats two nulls as equal. So when no bill-head name
      ' is mapped, the category description from Procategory is used.
      cmdstring += "  Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) pcc_desc, "
      cmdstring += "  RMRENTDETL.RMC_OCCUPBY, "
      cmdstring += "  nvl(RMRENTDETL.RDN_DISCOUNTPER,'0')RDN_DISCOUNTPER ,round(nvl(RMRENTDETL.rdn_amount,0) - (nvl(RMRENTDETL.rdn_amount,0) * nvl(RMRENTDETL.RDN_DISCOUNTPER,0) * .01),2) rdn_amount,Rmall.Pk_Code "
      cmdstring += "FROM RMRENTDETL, "
      cmdstring += "  PROCATEGORY, "
      cmdstring += "  ROOMTYPE,BED,Disbillheadmast,Disbillheaddetl,rmall "
      cmdstring += "WHERE RMRENTDETL.IP_NO    = ? "
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmdstring += "and rmall.rm_slno=rmrentdetl.rm_slno "
      cmdstring += "And Rmall.Ip_No=Rmrentdetl.Ip_No "
      cmdstring += "AND RMRENTDETL.PC_CODE(+) =PROCATEGORY.PC_CODE "

      cmdstring += "AND RMRENTDETL.RT_CODE         =ROOMTYPE.RT_CODE "
      cmdstring += "AND RMRENTDETL.BD_CODE         =BED.BD_CODE "
      cmdstring += "And Disbillheadmast.Hd_Code(+)  = Disbillheaddetl.Hd_Code "
      cmdstring += "And Disbillheaddetl.Pc_Code(+)  = Procategory.Pc_Code "
      ' Ties each rmall row to rent rows of the same room serial, admission and occupant, so a
      ' room occupied by several occupants does not cross-match.
      cmdstring += "And Rmall.Rmc_Occupby = Rmrentdetl.Rmc_Occupby "
      ' The occupant parameter is added here, before the IP number of the rate-class subquery,
      ' because its placeholder comes first in the text.
      If sOccupby <> "" Then
        cmdstring += "AND RMRENTDETL.Rmc_Occupby     = ? "
        cmd.Parameters.AddWithValue("?", sOccupby)
      End If
      ' The subquery uses the admission's IPC_CURRCCODE, or RC_CODE when that is null. Rent rows
      ' with no RC_CODE are kept as well.
      cmdstring += "AND ((RMRENTDETL.RC_CODE    =  (SELECT nvl(IPC_CURRCCODE,RC_CODE) FROM IPADMISS WHERE IP_NO    = ?)) or RMRENTDETL.RC_CODE  IS NULL) "
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmdstring += "AND RMRENTDETL.rmc_mhcode = ? "
      cmd.Parameters.AddWithValue("?", If(mhcode, ""))
      If rmslno <> "" Then
        cmdstring += "AND RMRENTDETL.RM_SLNO IN(" & AddRoomSerialInParameters(cmd, rmslno) & ") "
      End If
      ' The lower bound starts at 00:00:00 of stDate and the upper bound ends at 23:59:59 of
      ' fromdate, so both boundary days are covered in full. A date left at Date.MinValue adds no
      ' bound.
      If stDate <> DateTime.MinValue Then
        cmdstring += " and RMALL.RMD_OCCUPDATE>=to_date('" & stDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
      End If
      If fromdate <> DateTime.MinValue Then
        cmdstring += " and RMALL.RMD_OCCUPDATE<=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
      End If

      cmd.CommandText = cmdstring
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(rdr)
      End Using
      Return dt
    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Splits the comma-separated values, trims spaces and single quotes from each item and adds one
  ''' parameter per item. It returns the matching placeholder list, so "'12', 15" adds parameters
  ''' "12" and "15" and returns "?,?". It must be called after all parameters for earlier
  ''' placeholders have been added. Empty items still become empty-string parameters.
  ''' </summary>
  Private Function AddRoomSerialInParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
    Dim placeholders As New List(Of String)
    For Each item As String In values.Split(","c)
      cmd.Parameters.AddWithValue("?", item.Trim().Trim("'"c).Trim())
      placeholders.Add("?")
    Next
    Return String.Join(",", placeholders.ToArray())
  End Function

  ''' <summary>
  ''' Returns how many rent rows of the admission and hospital code have a null rc_code.
  ''' GetCategoryForRoomRent uses this count to choose its join, and the method returns 0 when the
  ''' query fails.
  ''' </summary>
  Public Function GetRcCodeFromRmRentDetails(ByVal ipno As String, ByVal mhcode As String) As Integer
    Dim objAppset As AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As OleDbCommand
    Dim trns As OleDb.OleDbTransaction
    Dim cmdstring As String = ""
    Dim Objvalue As String = 0
    objAppset = New AppSettings
    objconn = New OleDbConnection
    cmd = New OleDbCommand
    Try

      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      trns = objconn.BeginTransaction
      cmd.Transaction = trns

      cmdstring = "SELECT count(RMRENTDETL.rm_slno)  "
      cmdstring += "FROM RMRENTDETL "
      cmdstring += "WHERE IP_NO    = ? "
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmdstring += "AND RMRENTDETL.rmc_mhcode = ? "
      cmd.Parameters.AddWithValue("?", If(mhcode, ""))
      cmdstring += "AND RMRENTDETL.rc_code is null "
      cmd.CommandText = cmdstring

      ' COUNT always yields a number, so the String result is converted to Integer on return.
      If Not IsDBNull(cmd.ExecuteScalar) Then
        Objvalue = cmd.ExecuteScalar
      End If
      trns.Commit()
      Return Objvalue

    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return 0
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns the ICU flag of the room type of the given bed, or 'N' when the column is null. If no
  ''' bed matches, ExecuteScalar gives Nothing and the method returns Nothing.
  ''' </summary>
  Public Function GetRoomTypeCalc(ByVal bdCode As String) As String
    Dim objAppset As New AppSettings
    Dim objconn As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As DataTable

    Dim usGrouplst As New List(Of UserGroupDto)
    Dim cmdstring As String = ""
    Dim Objvalue As String = ""
    Try


      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "SELECT NVL(ICU,'N')ICU "
      cmdstring += "FROM ROOMTYPE, "
      cmdstring += "  BED "
      cmdstring += "WHERE ROOMTYPE.RT_CODE = BED.RT_CODE "
      cmdstring += "AND BED.BD_CODE        = ? "
      cmd.Parameters.AddWithValue("?", If(bdCode, ""))
      cmd.CommandText = cmdstring
      Objvalue = cmd.ExecuteScalar
      objconn.Close()
      Return Objvalue

    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns a one-row table holding the total net rent after discount for the admission and
  ''' hospital code. The optional room serial filter takes a single value compared with equality,
  ''' and the occupant filter is also optional. With no matching rows, SUM yields a single row with
  ''' a null total.
  ''' </summary>
  Public Function GetCategoryForRoomRentAmount(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "", Optional ByVal occpby As String = "") As DataTable
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Try
      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "SELECT  "
      cmdstring += " round(sum(nvl(RMRENTDETL.rdn_amount,0) - (nvl(RMRENTDETL.rdn_amount,0) * nvl(RMRENTDETL.RDN_DISCOUNTPER,0) * .01)),2) rdn_amount1 "
      cmdstring += "FROM RMRENTDETL "

      cmdstring += "WHERE RMRENTDETL.IP_NO    = ? "
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmdstring += "AND RMRENTDETL.rmc_mhcode = ? "
      cmd.Parameters.AddWithValue("?", If(mhcode, ""))

      If rmslno <> "" Then
        cmdstring += "AND RMRENTDETL.rm_slno=? "
        cmd.Parameters.AddWithValue("?", rmslno)
      End If
      If occpby <> "" Then
        cmdstring += "AND RMRENTDETL.RMC_OCCUPBY=? "
        cmd.Parameters.AddWithValue("?", occpby)
      End If
      cmd.CommandText = cmdstring
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(rdr)
      End Using
      Return dt
    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Reads the room-rent base hour for the hospital code held in the session key "HoCode", ignoring
  ''' zero or null settings. It then asks the database for tomorrow at that hour, or at 23:59:59
  ''' when none is set. The resulting Date is returned through VB's conversion to String, so its
  ''' text follows the current culture.
  ''' </summary>
  Public Function GetRommRentBaseHour() As String
    Dim objAppset As AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As OleDbCommand
    Dim trns As OleDb.OleDbTransaction
    Dim rccde As Integer = 0
    objAppset = New AppSettings
    cmd = New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Dim cmdstring2 As String = ""
    Try
      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "  select ipn_roomrentbasehr  from ipparam where nvl(ipn_roomrentbasehr,0)>0 and MH_CODE=?"
      cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
      cmd.CommandText = cmdstring
      Dim releasedate As Date
      Dim ipn_roomrentbasehr = cmd.ExecuteScalar
      ' No matching row or a null value is treated as "0", which selects the 23:59:59 branch of
      ' the CASE below.
      If ipn_roomrentbasehr Is Nothing OrElse IsDBNull(ipn_roomrentbasehr) Then
        ipn_roomrentbasehr = "0"
      End If
      ' The second query binds its own parameters, so the first query's parameter is removed. The
      ' base hour is then bound twice because it fills two placeholders.
      cmd.Parameters.Clear()
      cmdstring2 = " select CASE WHEN ?='0' THEN " & _
                   " to_date(to_char(trunc(sysdate+1), 'dd/mm/yyyy') || ' ' ||  '23:59:59'  , 'dd/MM/yyyy hh24:mi:ss') "
      cmd.Parameters.AddWithValue("?", Convert.ToString(ipn_roomrentbasehr))
      ' lpad pads a one-digit hour with a leading zero, so 9 becomes '09' and the text reads hh24
      ' 09:00:00.
      cmdstring2 = cmdstring2 & " else to_date(to_char(trunc(sysdate+1), 'dd/mm/yyyy') || ' ' || lpad(?, 2, 0)" & _
                  "||':00:00'  , 'dd/MM/yyyy hh24:mi:ss') END AS RELEASEDATE  FROM DUAL  "
      cmd.Parameters.AddWithValue("?", Convert.ToString(ipn_roomrentbasehr))

      cmd.CommandText = cmdstring2
      releasedate = cmd.ExecuteScalar
      objconn.Close()
      Return releasedate

    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Sums rdn_amount for one room serial and admission, giving one row per room type code found for
  ''' that serial.
  ''' </summary>
  Public Function GetRMAmount(ByVal rmslno As String, ByVal ipno As String) As DataTable
    Dim objAppset As New AppSettings
    Dim objconn As OleDbConnection
    Dim cmd As New OleDbCommand
    objconn = New OleDbConnection
    Dim cmdstring As String = ""
    Dim dt As New DataTable
    Try

      objconn.ConnectionString = objAppset.GetConnectionString
      objconn.Open()
      cmd.Connection = objconn
      cmdstring = "SELECT rm_slno, "
      cmdstring += "  rt_code, "
      cmdstring += "  SUM( rdn_amount) rdn_amount "
      cmdstring += "FROM rmrentdetl "
      cmdstring += "WHERE  rm_slno=? and ip_no=?   "
      cmd.Parameters.AddWithValue("?", If(rmslno, ""))
      cmd.Parameters.AddWithValue("?", If(ipno, ""))
      cmdstring += "GROUP BY rm_slno, "
      cmdstring += "  rt_code"
      cmd.CommandText = cmdstring
      Using rdr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(rdr)
      End Using
      Return dt
    Catch ex As Exception
      objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      objconn.Dispose()
    End Try

  End Function


End Class
