' Reads and writes the data behind medicine refund requests raised against pharmacy bills, sending
' Oracle SQL through OLE DB with the connection string from AppSettings. Bills are found for an
' inpatient number, or for an outpatient number on one visit day. Their lines come back with the
' quantity still open for refund, which is billed minus returned minus what open requests already
' hold, and the same netting drives the item-wise views. Serial and request numbers are read from
' scalar database functions, with local fallbacks. Each method that runs SQL opens its own
' connection, binds most values as positional ? parameters whose add order must match the
' placeholder order, logs any exception through AppSettings, returns Nothing or False, and
' disposes the command and connection in Finally.
Option Strict Off
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb


''' <summary>
''' Holds no fields, so every call builds its own AppSettings, connection and command, and nothing
''' is shared between calls.
''' </summary>
Public Class NSMedRefundReqDAL



    ''' <summary>
    ''' Returns active pharmacies (PHC_STATUS 'Y', with null counted as 'N') of the head office
    ''' whose code is read from the session key hoCode, sorted by name and optionally narrowed by a
    ''' name substring and an outlet code. It needs a live HttpContext with a session, and on any
    ''' error it logs and returns Nothing rather than an empty table.
    ''' </summary>
    Public Function GetPharmacy(Optional ByVal _Fltr As String = "", Optional ByVal Ph_oucode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = "   SELECT PHARMACY.PH_CODE, "
            strCmd += "         PHARMACY.ou_code, "
            strCmd += "         PHARMACY.PHC_NAME, "
            strCmd += "         PRC_MHCODE "
            strCmd += "    FROM PHARMACY "
            strCmd += "     WHERE nvl(PHC_STATUS,'N')='Y' "
            strCmd += " AND PRC_MHCODE=? "
            ' Bound first because its ? is the first placeholder in the text; OLE DB matches
            ' parameters by position, not by name.
            objComm.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            If Not String.IsNullOrEmpty(_Fltr) Then
                ' The filter is trimmed, upper-cased and has its single quotes doubled as SQL
                ' string literals require. Comparing it with upper(PHC_NAME) and % on both sides
                ' gives a case-insensitive substring match, so 'med' matches 'CITY MEDICALS'.
                strCmd &= "AND  upper(PHC_NAME) like '%" & _Fltr.Trim.ToUpper.Replace("'", "''") & "%' "
            End If

            ' The name filter adds no parameter, so this second ? still lines up with the second
            ' bound value.
            If Not String.IsNullOrEmpty(Ph_oucode) Then
                strCmd &= " AND  PHARMACY.ou_code = ? "
                objComm.Parameters.AddWithValue("?", Ph_oucode)
            End If
            strCmd &= " ORDER BY PHARMACY.PHC_NAME   "

            objComm.CommandText = strCmd


            ' DataTable.Load takes column names and types from the reader, and the Using closes
            ' the reader before the connection is closed.
            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using

            objConn.Close()
            Return objDT

        Catch ex As Exception
            ' Logs the class name, method name, message and the request's raw URL. Reading
            ' HttpContext.Current.Request here assumes the call runs during a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure callers get Nothing, not an empty table, and must test for it.
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the non-cancelled pharmacy bills a refund can be taken from, joined to their pharmacy
    ''' for its name. With sPatientNo set it takes that patient's outpatient ('OP') bills dated
    ''' within dVisitDate's day and ignores _IpNo; otherwise it takes the bills for the inpatient
    ''' number. Each row carries bmc_slno, the bill serial that GetMEDDetls expects in its list.
    ''' </summary>
    Public Function GetMEDBills(ByVal _IpNo As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try

            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = " SELECT PHC_NAME,pharmacy.OU_CODE, "
            strCmd += "       bmd_date, "
            strCmd += "       bm_no, "
            ' decode maps the one-letter bill type to a label. Any code other than I, C, R, M or O
            ' gives a null Billtype, while BMC_CACR keeps the raw code.
            strCmd += "       decode(BMC_CACR,'I','Inpatient','C','Cash','R','Credit','M','Complimentary','O','Opcredit')  Billtype,BMC_CACR,  "
            strCmd += "       bmc_slno "
            strCmd += "  FROM pbillmast, pharmacy "
            strCmd += " WHERE pbillmast.ou_code = pharmacy.ou_code and NVL(pbillmast.bmc_cancel,'N')='N'"

            If sPatientNo <> "" Then
                strCmd &= "  AND pbillmast.PT_NO = ? and pbillmast.BMC_IPOP='OP' "
                objComm.Parameters.AddWithValue("?", sPatientNo)
                ' The day is formatted with InvariantCulture, so the separators are always '/' and
                ' match the dd/mm/yyyy mask; the range 00:00:00 to 23:59:59 covers the whole visit
                ' day. If dVisitDate is omitted, the default Date value is formatted instead.
                strCmd &= "  AND pbillmast.bmd_date between to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                strCmd &= "  AND  to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            Else
                strCmd &= "  AND ip_no = ?"
                ' If(_IpNo, "") binds an empty string instead of a null object when no inpatient
                ' number is passed.
                objComm.Parameters.AddWithValue("?", If(_IpNo, ""))
            End If

            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the refundable lines of the bills in _BmcSlnoList (comma-separated, items may be
    ''' quoted), optionally limited to the item codes in _Itmcode, with the whole and loose units
    ''' each line still has available. Available means billed minus already returned minus what open
    ''' refund requests hold. Lines where both figures are zero or below are dropped.
    ''' </summary>
    Public Function GetMEDDetls(ByVal _BmcSlnoList As String, Optional ByVal _Itmcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = "  SELECT MEDDESC.MC_CODE, "
            strCmd &= "         mrereq.qty ReqQty, "
            strCmd &= "         mrereq.loose ReqLoose, "
            ' Worked example: BDN_QTY 10, BDN_RETQTY 2 and 3 units on open requests give Avaqty 10
            ' - 2 - 3 = 5. nvl turns each missing figure into 0, so the same line with no request
            ' yields 8.
            strCmd &= "         nvl(PBILLDETL.BDN_QTY,0)- nvl(PBILLDETL.BDN_RETQTY,0)-nvl( mrereq.qty ,0) Avaqty , "
            strCmd &= "         nvl(PBILLDETL.BDN_LOOSE,0)- nvl(PBILLDETL.BDN_RETLOS,0)-nvl( mrereq.loose ,0) Avaloose , "
            strCmd &= "         PBILLDETL.IT_CODE, "
            strCmd &= "         PBILLDETL.ITC_BATCHNO, "
            strCmd &= "         PBILLDETL.BDN_QTY, "
            strCmd &= "         PBILLDETL.BDN_LOOSE, "
            strCmd &= "         PBILLDETL.ITN_MRP, "
            strCmd &= "         PBILLDETL.OU_CODE, "
            strCmd &= "         PBILLDETL.BM_NO, "
            strCmd &= "         PBILLDETL.BMC_SLNO, "
            strCmd &= "         PBILLDETL.PC_CNTRCODE, "
            strCmd &= "         PBILLDETL.ITD_EXPDATE, "
            strCmd &= "         PBILLDETL.BMD_DATE, "
            strCmd &= "         PBILLDETL.BMC_CACR, "
            strCmd &= "         decode(PBILLDETL.BMC_CACR,'I','Inpatient','C','Cash','R','Credit','M','Complimentary','O','Opcredit')  Billtype,"
            strCmd &= "         PBILLDETL.ITD_DOCDT, "
            strCmd &= "         PBILLDETL.ITC_DOCTYPE, "
            strCmd &= "         PBILLDETL.ITN_PRATE, "
            strCmd &= "         PBILLDETL.BDC_CANCEL, "
            strCmd &= "         PBILLDETL.ITC_SLNO, "
            strCmd &= "         PBILLDETL.SU_CODE, "
            ' decode replaces a null or zero pack size and strip size with 1, so these columns are
            ' never zero in the result.
            strCmd &= "         decode( NVL(PBILLDETL.ITN_PACK,0),0,1,PBILLDETL.ITN_PACK) ITN_PACK, "
            strCmd &= "         decode( NVL( PBILLDETL.ITN_STRIP,0),0,1, PBILLDETL.ITN_STRIP)ITN_STRIP, "
            strCmd &= "         PBILLDETL.TX_CODE, "
            strCmd &= "         PBILLDETL.ITC_DOCNO, "
            strCmd &= "         MEDDESC.ITC_BREAKABLE, "
            strCmd &= "         nvl(MEDDESC.ITN_BREAKQTY,0) ITN_BREAKQTY, "
            strCmd &= "         NVL(PBILLDETL.ITC_MRPTYPE,'P') ITC_MRPTYPE, "
            strCmd &= "         PBILLDETL.MCC_STOCKABLE, "
            strCmd &= "         PBILLDETL.MCC_BATCHRQD, "
            strCmd &= "         PBILLDETL.TXN_SALPER, "
            strCmd &= "         PBILLDETL.BDN_AMOUNT, "
            strCmd &= "         PBILLDETL.BDN_QOH, "
            strCmd &= "         PBILLDETL.BDN_LQOH, "
            strCmd &= "         PBILLDETL.ITC_PURTYPE, "
            strCmd &= "         PBILLDETL.BDN_RETQTY, "
            strCmd &= "         PBILLDETL.BDN_RETLOS, "
            strCmd &= "         PBILLDETL.ITN_ACTMRP, "
            strCmd &= "         PBILLDETL.BDN_SLNO, "
            strCmd &= "         pbillmast.bmn_disper, "
            strCmd &= "         pbillmast.do_code, "
            strCmd &= "         pbillmast.ou_code, "
            strCmd &= "         meddesc.itc_Desc, "
            strCmd &= "         pbillmast.bmc_ipop, "
            strCmd &= "         medcategory.MCC_ALIAS, "
            strCmd &= "         PBILLDETL.BMC_SLNO "
            strCmd &= "    FROM PBILLDETL, "
            strCmd &= "         MEDDESC, "
            strCmd &= "         pbillmast, "
            strCmd &= "         medcategory, "
            ' Inline view that sums requested whole and loose units per bill line (bill serial,
            ' document type, item, item serial and document number), taken from requests whose
            ' cancel, close and MRC_SLNO columns are all null.
            strCmd &= "         (  SELECT SUM (NVL (MRN_QTY, 0)) qty, "
            strCmd &= "                   SUM (NVL (MRN_LOOSE, 0)) loose, "
            strCmd &= "                   mretreqdetl.BMC_SLNO, "
            strCmd &= "                   mretreqdetl.ITC_DOCTYPE, "
            strCmd &= "                   mretreqdetl.IT_CODE, "
            strCmd &= "                   mretreqdetl.ITC_SLNO, "
            strCmd &= "                   mretreqdetl.ITC_DOCNO "
            strCmd &= "              FROM MRETREQMAST, mretreqdetl "
            strCmd &= "             WHERE     MRETREQMAST.MRQ_SLNO = mretreqdetl.MRQ_SLNO "
            strCmd &= "                   AND MRETREQMAST.MRC_CANCEL IS NULL "
            strCmd &= "                   AND MRETREQMAST.MRC_CLOSE IS NULL "
            strCmd &= "                   AND MRETREQMAST.MRC_SLNO IS NULL "
            strCmd &= "          GROUP BY mretreqdetl.BMC_SLNO, "
            strCmd &= "                   mretreqdetl.ITC_DOCTYPE, "
            strCmd &= "                   mretreqdetl.IT_CODE, "
            strCmd &= "                   mretreqdetl.ITC_SLNO, "
            strCmd &= "                   mretreqdetl.ITC_DOCNO) mrereq "
            strCmd &= "   WHERE     MEDDESC.IT_CODE = PBILLDETL.IT_CODE "
            strCmd &= "         AND MEDDESC.MC_CODE = medcategory.MC_CODE "
            ' The (+) marks make the view an Oracle outer join on all five keys. Bill lines with
            ' no pending request therefore still appear, with null mrereq figures that nvl treats
            ' as 0.
            strCmd &= "         AND PBILLDETL.IT_CODE = mrereq.IT_CODE(+) "
            strCmd &= "         AND pbillmast.bmc_slno = pbilldetl.bmc_slno "
            strCmd &= "         AND PBILLDETL.BMC_SLNO = mrereq.BMC_SLNO(+) "
            strCmd &= "         AND PBILLDETL.ITC_DOCNO = mrereq.ITC_DOCNO(+) "
            strCmd &= "         AND PBILLDETL.ITC_DOCTYPE = mrereq.ITC_DOCTYPE(+) "
            strCmd &= "         AND PBILLDETL.ITC_SLNO = mrereq.ITC_SLNO(+) "
            strCmd &= "         AND NVL(PBILLDETL.BDC_CANCEL,'N')='N' "
            ' AddInListParameters binds one ? per list item and returns the placeholders, so
            ' "'B1','B2'" becomes "?,?" with B1 and B2 bound. The bill list is added before the
            ' item list, which matches their order in the text.
            strCmd &= "         AND PBILLDETL.BMC_SLNO IN (" & AddInListParameters(objComm, _BmcSlnoList) & ") "
            If Not String.IsNullOrEmpty(_Itmcode) Then
                strCmd &= "         AND PBILLDETL.IT_CODE IN (" & AddInListParameters(objComm, _Itmcode) & ") "
            End If
            ' Repeats the Avaqty and Avaloose expressions because a WHERE clause cannot refer to
            ' select-list aliases.
            strCmd &= "         AND ((nvl(PBILLDETL.BDN_QTY,0)- nvl(PBILLDETL.BDN_RETQTY,0)-nvl( mrereq.qty ,0))>0 OR  (nvl(PBILLDETL.BDN_LOOSE,0)- nvl(PBILLDETL.BDN_RETLOS,0)-nvl( mrereq.loose ,0) )>0) "
            strCmd &= "ORDER BY itc_desc "

            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into positional parameters on objComm and returns the matching
    ''' "?,?,..." text. Each item is trimmed, one pair of enclosing single quotes is removed and
    ''' doubled quotes inside are undoubled, so 'A''B' binds A'B. The split ignores quoting, so a
    ''' comma inside a quoted item splits it, and an empty list still yields one empty-string
    ''' parameter and one ?. Parameters are appended, so call it at the point where its placeholders
    ''' appear in the SQL.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal objComm As OleDbCommand, ByVal strList As String) As String
        Dim lstMarks As New System.Collections.Generic.List(Of String)
        For Each strItem As String In strList.Split(","c)
            Dim strValue As String = strItem.Trim()
            ' The length check stops a lone ' from being taken as both the opening and the closing
            ' quote.
            If strValue.Length >= 2 AndAlso strValue.StartsWith("'") AndAlso strValue.EndsWith("'") Then
                strValue = strValue.Substring(1, strValue.Length - 2).Replace("''", "'")
            End If
            objComm.Parameters.AddWithValue("?", strValue)
            lstMarks.Add("?")
        Next
        Return String.Join(",", lstMarks.ToArray())
    End Function

    ''' <summary>
    ''' Gets the next refund request serial from the database function f_mretreqmast_slno for the
    ''' given year value and code. When the function returns null or empty, it builds a first serial
    ''' from the code, the last two digits of SlYear and 000001. After logging an error it returns
    ''' Nothing.
    ''' </summary>
    Public Function GenMedReqSlno(ByVal SlYear As Integer, ByVal _mhcode As String) As String
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim strSelect As String = ""
        Dim strRetvalue As String = ""
        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            ' SlYear is an Integer, so concatenating it puts only digits into the SQL text; the
            ' code goes in as the one bound parameter.
            strSelect = "select  f_mretreqmast_slno (" & SlYear & ",?) from dual"
            objComm.Parameters.AddWithValue("?", If(_mhcode, ""))
            objComm.CommandText = strSelect
            Dim SlnoResult As Object = objComm.ExecuteScalar
            ' With Option Strict Off, the Object that IIf returns is converted to String
            ' implicitly. DBNull becomes an empty string, so the fallback below applies.
            strRetvalue = IIf(IsDBNull(SlnoResult), "", SlnoResult)
            If String.IsNullOrEmpty(strRetvalue) Then
                ' Right on an Integer converts it to text first, and + between strings
                ' concatenates, so code H1 with SlYear 2425 gives "H1" + "25" + "000001" =
                ' H125000001.
                strRetvalue = _mhcode + Right(SlYear, 2) + "000001"
            End If

            GenMedReqSlno = strRetvalue
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gets the next request number for a code from f_MRETREQ_NO and normalises it to at least six
    ''' digits. It defaults to 000001 when the function returns null or empty.
    ''' </summary>
    Public Function GenMedReqno(ByVal _mhcode As String) As String
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim strSelect As String = ""
        Dim strRetvalue As String = ""
        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn

            strSelect = "select  f_MRETREQ_NO(?) from dual"
            objComm.Parameters.AddWithValue("?", If(_mhcode, ""))
            objComm.CommandText = strSelect
            Dim ReqNoResult As Object = objComm.ExecuteScalar
            strRetvalue = IIf(IsDBNull(ReqNoResult), "", ReqNoResult)
            ' Val reads the leading numeric part and drops anything after it, then PadLeft pads to
            ' six characters, so "42" becomes "000042". Longer numbers are kept whole. Text with
            ' no leading digits becomes "000000", which is not empty, so the default below does
            ' not replace it.
            If Not String.IsNullOrEmpty(strRetvalue) Then strRetvalue = Val(strRetvalue).ToString().PadLeft(6, "0"c)
            If String.IsNullOrEmpty(strRetvalue) Then
                strRetvalue = "000001"
            End If
            GenMedReqno = strRetvalue

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the items that still have refundable stock across the bills of an admission, or of one
    ''' outpatient visit day when sPatientNo is set. The first half of the UNION ALL gives each
    ''' item's billed-minus-returned totals, and the second gives the totals held by open requests,
    ''' negated. The outer GROUP BY adds them per item, and HAVING keeps the items with something
    ''' left.
    ''' </summary>
    Public Function GetItemWiseList(ByVal _ipno As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = "  SELECT ITC_DESC, meddesc.it_code "
            strCmd &= "    FROM meddesc, "
            strCmd &= "         (  SELECT pbilldetl.IT_CODE, "
            strCmd &= "                   SUM (bdn_qty - NVL (BDN_RETQTY, 0)) qty, "
            strCmd &= "                   SUM (bdn_loose - NVL (BDN_RETLOS, 0)) loose "
            strCmd &= "              FROM pbillmast, pbilldetl "
            strCmd &= "             WHERE     pbillmast.bmc_slno = pbilldetl.bmc_slno "
            strCmd &= "                   AND pbilldetl.bdc_cancel = 'N' "
            ' Each half of the union gets its own filter and bound value, added in text order, so
            ' the command always carries exactly two parameters.
            If sPatientNo <> "" Then
                strCmd &= "  AND pbillmast.PT_NO = ? and pbillmast.BMC_IPOP='OP' "
                objComm.Parameters.AddWithValue("?", sPatientNo)
                strCmd &= "  AND pbillmast.bmd_date between to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                strCmd &= "  AND  to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            Else
                strCmd &= "                   AND pbillmast.ip_no = ? "
                objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            End If
            strCmd &= "                   AND (pbilldetl.bdn_qty - NVL (pbilldetl.BDN_RETQTY, 0) > 0 "
            strCmd &= "                        OR pbilldetl.bdn_loose - NVL (pbilldetl.BDN_RETLOS, 0) > "
            strCmd &= "                              0) "
            strCmd &= "          GROUP BY pbilldetl.IT_CODE "
            strCmd &= "          UNION ALL "
            strCmd &= "            SELECT mretreqdetl.it_code, "
            ' Multiplying by -1 lets the outer SUM subtract requested units. 10 billed and 4
            ' requested give 6, and the item stays; 4 billed and 4 requested give 0, and the item
            ' is dropped.
            strCmd &= "                   SUM (NVL (MRN_QTY, 0)) * -1 qty, "
            strCmd &= "                   SUM (NVL (MRN_LOOSE, 0)) * -1 loose "
            strCmd &= "              FROM MRETREQMAST, mretreqdetl "
            strCmd &= "             WHERE     MRETREQMAST.MRQ_SLNO = mretreqdetl.MRQ_SLNO "
            If sPatientNo <> "" Then
                ' On the request side, an outpatient request is one with the patient number and no
                ' inpatient number, dated by MRD_DATE within the visit day.
                strCmd &= "  AND MRETREQMAST.PT_NO = ? and MRETREQMAST.IP_NO is null "
                objComm.Parameters.AddWithValue("?", sPatientNo)
                strCmd &= "  AND MRETREQMAST.MRD_DATE between to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                strCmd &= "  AND  to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            Else
                strCmd &= "                   AND MRETREQMAST.ip_no =? "
                objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            End If
            strCmd &= "                   AND MRETREQMAST.MRC_CANCEL IS NULL "
            strCmd &= "                   AND MRETREQMAST.MRC_CLOSE IS NULL "
            strCmd &= "                   AND MRETREQMAST.MRC_SLNO IS NULL "
            strCmd &= "          GROUP BY mretreqdetl.IT_CODE) A "
            strCmd &= "   WHERE A.IT_CODE = MEDDESC.IT_CODE "
            strCmd &= "GROUP BY ITC_DESC, meddesc.it_code "
            ' OR keeps an item whose whole units are used up but whose loose units are not, and
            ' the reverse.
            strCmd &= "  HAVING SUM (qty) > 0 OR SUM (loose) > 0 "
            ' ORDER BY 1 sorts by the first selected column, the item description.
            strCmd &= "ORDER BY 1 "
            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For one item on one admission, lists each bill and batch that still has refundable stock. It
    ''' nets billed-minus-returned units against open request units in the same way as
    ''' GetItemWiseList, but groups per bill, batch and expiry. It filters by inpatient number only.
    ''' </summary>
    Public Function GetItemWiseDetl(ByVal _ipno As String, ByVal _itcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = "   SELECT itc_batchno, "
            strCmd &= "         it_code, "
            strCmd &= "         bmd_date, "
            strCmd &= "         bm_no, "
            strCmd &= "         phc_name, "
            strCmd &= "         bmc_slno, "
            strCmd &= "         bmc_cacr, "
            strCmd &= "         decode(BMC_CACR,'I','Inpatient','C','Cash','R','Credit','M','Complimentary','O','Opcredit')  Billtype,"
            strCmd &= "         itd_expdate, "
            strCmd &= "         itc_Desc,OU_CODE "
            strCmd &= "    FROM (SELECT pbilldetl.itc_batchno, "
            strCmd &= "                 pbilldetl.it_code, "
            strCmd &= "                 pbillmast.bmd_date, "
            strCmd &= "                 pbillmast.bm_no, "
            strCmd &= "                 'N' selected, "
            strCmd &= "                 pharmacy.phc_name, "
            strCmd &= "                 pbillmast.bmc_slno, "
            strCmd &= "                 pbillmast.bmc_cacr, "
            strCmd &= "                 pbilldetl.itd_expdate, "
            strCmd &= "                 meddesc.itc_Desc, pharmacy.OU_CODE, "
            strCmd &= "                 bdn_qty - NVL (BDN_RETQTY, 0) qty, "
            strCmd &= "                 bdn_loose - NVL (BDN_RETLOS, 0) loose "
            strCmd &= "            FROM pbillmast, "
            strCmd &= "                 pbilldetl, "
            strCmd &= "                 pharmacy, "
            strCmd &= "                 meddesc "
            strCmd &= "           WHERE     pbillmast.bmc_slno = pbilldetl.bmc_slno "
            strCmd &= "                 AND pbillmast.ou_code = pharmacy.ou_code "
            strCmd &= "                 AND MEDDESC.IT_CODE = PBILLDETL.IT_CODE "
            strCmd &= "                 AND pbilldetl.bdc_cancel = 'N' "
            strCmd &= "                 AND pbillmast.ip_no =? "
            ' Each parameter is bound right after its ? is written, giving the order inpatient
            ' number, item code, inpatient number, item code, which is the order OLE DB matches
            ' them in.
            objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            strCmd &= "                 AND (pbilldetl.bdn_qty - NVL (pbilldetl.BDN_RETQTY, 0) > 0 "
            strCmd &= "                      OR pbilldetl.bdn_loose - NVL (pbilldetl.BDN_RETLOS, 0) > "
            strCmd &= "                            0) "
            strCmd &= "                 AND PBILLDETL.IT_CODE = ? "
            objComm.Parameters.AddWithValue("?", If(_itcode, ""))
            strCmd &= "          UNION ALL "
            ' Request rows take batch and expiry from the request line and bill details from the
            ' bill master. They therefore net against bill rows only when every grouping column
            ' matches.
            strCmd &= "          SELECT mretreqdetl.itc_batchno, "
            strCmd &= "                 mretreqdetl.it_code, "
            strCmd &= "                 pbillmast.bmd_date, "
            strCmd &= "                 pbillmast.bm_no, "
            strCmd &= "                 'N' selected, "
            strCmd &= "                 pharmacy.phc_name, "
            strCmd &= "                 pbillmast.bmc_slno, "
            strCmd &= "                 pbillmast.bmc_cacr, "
            strCmd &= "                 mretreqdetl.itd_expdate, "
            strCmd &= "                 meddesc.itc_Desc,pharmacy.OU_CODE, "
            strCmd &= "                 NVL (MRN_QTY, 0) * -1 qty, "
            strCmd &= "                 NVL (MRN_LOOSE, 0) * -1 loose "
            strCmd &= "            FROM MRETREQMAST, "
            strCmd &= "                 mretreqdetl, "
            strCmd &= "                 pbillmast, "
            strCmd &= "                 meddesc, "
            strCmd &= "                 pharmacy "
            strCmd &= "           WHERE     MRETREQMAST.MRQ_SLNO = mretreqdetl.MRQ_SLNO "
            strCmd &= "                 AND mretreqdetl.bmc_slno = pbillmast.bmc_slno "
            strCmd &= "                 AND mretreqdetl.it_code = meddesc.it_code "
            strCmd &= "                 AND pbillmast.ou_code = pharmacy.ou_code "
            strCmd &= "                 AND MRETREQMAST.ip_no =? "
            objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            strCmd &= "                 AND MRETREQMAST.MRC_CANCEL IS NULL "
            strCmd &= "                 AND MRETREQMAST.MRC_CLOSE IS NULL "
            strCmd &= "                 AND MRETREQMAST.MRC_SLNO IS NULL "
            strCmd &= "                 AND mretreqdetl.IT_CODE = ?) tab "
            objComm.Parameters.AddWithValue("?", If(_itcode, ""))
            strCmd &= "GROUP BY itc_batchno, "
            strCmd &= "         it_code, "
            strCmd &= "         bmd_date, "
            strCmd &= "         bm_no, "
            strCmd &= "         phc_name, "
            strCmd &= "         bmc_slno, "
            strCmd &= "         bmc_cacr, "
            strCmd &= "         itd_expdate, "
            strCmd &= "         itc_Desc,OU_CODE "
            ' A bill line with 3 billed, 0 returned and 3 requested sums to 0 and is left out;
            ' with 2 requested it shows with 1 remaining.
            strCmd &= "  HAVING SUM (qty) > 0 OR SUM (loose) > 0 "
            strCmd &= "ORDER BY bmd_date, bm_no, itc_batchno "
            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a four-digit financial year code made from the last two digits of the start and end
    ''' years, with the year turning over in April.
    ''' </summary>
    Public Function GetFinYear() As Integer
        ' iMonth holds the current year, and iMth holds the month.
        Dim iMonth As Integer = DateTime.Now.Year
        Dim iMth As Integer = DateTime.Now.Month
        Dim iCurYr1 As Integer
        Dim yr2 As Integer = iMonth + 1
        Dim yr1 As Integer = iMonth - 1
        ' January to March belong to the year that began the previous April. With year digits 25,
        ' month 2 gives "24" + "25" and month 5 gives "25" + "26".
        If iMth < 4 Then
            ' Right returns strings, so + concatenates them, and the assignment converts the text
            ' to Integer, which drops a leading zero: "0910" becomes 910.
            iCurYr1 = Right(yr1, 2) + Right(iMonth, 2)
        Else
            iCurYr1 = Right(iMonth, 2) + Right(yr2, 2)
        End If
        Return iCurYr1
    End Function

    ''' <summary>
    ''' Lists the lines of refund requests for an admission, or for an outpatient on one visit day,
    ''' newest first. Each line carries its bill type, pharmacy name, requesting user and how much
    ''' was actually returned against it.
    ''' </summary>
    Public Function LoadRefundList(ByVal _ipno As String, Optional ByVal sPatientNo As String = "", Optional ByVal dVisitDate As Date = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try

            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd = " select pharmacy.PHC_NAME, MRETREQDETL.MRQ_SLNO, MRETREQDETL.IT_CODE, MRETREQDETL.BMC_SLNO, MRETREQDETL.ITC_DOCTYPE, MRETREQDETL.ITC_SLNO, MRETREQDETL.ITC_DOCNO, MRETREQMAST.MRD_DATE MRD_DATE, MRETREQMAST.MRC_CACR, MRETREQDETL.itn_mrp,MRETREQDETL.itc_batchno,"
            strCmd &= " MRETREQDETL.mrn_qty,MRETREQDETL.mrn_loose,MRETREQDETL.mrn_amount,meddesc.itc_desc ,MRETREQMAST.MRN_NETAMT, "
            ' Bdn_Retqty and Bdn_Retlos are scalar subqueries into MRETDETL for the return whose
            ' serial the request header holds in Mrc_Slno, matched on the same five line keys; nvl
            ' gives 0 when no return exists yet. In Oracle a scalar subquery that finds more than
            ' one row raises an error, which this method's catch turns into Nothing.
            strCmd &= " Nvl((Select Nvl(Mrn_Qty,0) From Mretdetl Where Mrc_Slno = Mretreqmast.Mrc_Slno "
            strCmd &= " And Mretdetl.Bmc_Slno = Mretreqdetl.Bmc_Slno "
            strCmd &= " And Mretdetl.It_Code = Mretreqdetl.It_Code "
            strCmd &= " And Mretreqdetl.Itc_Slno = Mretdetl.Itc_Slno "
            strCmd &= " And Mretreqdetl.Itc_Doctype = Mretdetl.Itc_Doctype"
            strCmd &= " And Mretreqdetl.Itc_Docno = Mretdetl.Itc_Docno),0) Bdn_Retqty,"
            strCmd &= " Nvl((Select Nvl(Mrn_Loose,0) From Mretdetl Where Mrc_Slno = Mretreqmast.Mrc_Slno "
            strCmd &= " And Mretdetl.Bmc_Slno = Mretreqdetl.Bmc_Slno "
            strCmd &= " And Mretdetl.It_Code = Mretreqdetl.It_Code "
            strCmd &= " And Mretreqdetl.Itc_Slno = Mretdetl.Itc_Slno "
            strCmd &= " And Mretreqdetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            strCmd &= " And Mretreqdetl.Itc_Docno = Mretdetl.Itc_Docno),0) Bdn_Retlos , "
            ' RefReqDate uses hh with AM, so it is 12-hour clock text. UserName falls back to
            ' USC_NAME when USC_REALNAME is null.
            strCmd &= " decode(PBILLDETL.BMC_CACR,'I','Inpatient','C','Cash','R','Credit','M','Complimentary','O','Opcredit')  Billtype, to_char(MRETREQMAST.MRD_DATE,'dd/MM/yyyy hh:mi:ss AM') RefReqDate, NVL(USC_REALNAME,USC_NAME) UserName  "
            strCmd &= " from MRETREQMAST,MRETREQDETL,meddesc, Pbilldetl, pharmacy,Users  where MRETREQMAST.MRQ_SLNO = MRETREQDETL.MRQ_SLNO "
            ' The (+) on USERS makes it an outer join, so a request whose user code has no USERS
            ' row still appears, with a null UserName.
            strCmd &= " AND Pbilldetl.BMC_SLNO = MRETREQDETL.BMC_SLNO  AND Pbilldetl.IT_CODE = MRETREQDETL.IT_CODE AND MRETREQMAST.US_CODE = USERS.US_CODE(+) "
            ' The pharmacy is matched by comparing the request's PH_CODE with the pharmacy's
            ' OU_CODE.
            strCmd &= " and meddesc.it_code=MRETREQDETL.it_code AND MRETREQMAST.PH_CODE =  pharmacy.OU_CODE  "
            strCmd &= " AND MRETREQDETL.itc_slno = Pbilldetl.itc_slno  AND MRETREQDETL.ITC_DOCTYPE = Pbilldetl.ITC_DOCTYPE  AND MRETREQDETL.ITC_DOCNO = Pbilldetl.ITC_DOCNO  "

            If sPatientNo <> "" Then
                ' An outpatient request is one with the patient number and a null ip_no.
                strCmd &= "  AND MRETREQMAST.PT_NO = ? and MRETREQMAST.ip_no is null "
                objComm.Parameters.AddWithValue("?", sPatientNo)
                strCmd &= "  AND MRETREQMAST.MRD_date between to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
                strCmd &= "  AND  to_date('" & dVisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            Else
                strCmd &= " and ip_no=?"
                objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            End If

            strCmd &= " order by MRETREQMAST.MRD_DATE DESC "

            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using

            objConn.Close()
            Return objDT

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes lines for an item from refund request Slno inside one transaction. When the request
    ''' has no lines left, it sets MRC_CANCEL to 'Y' on the header. It returns True after the
    ''' commit, and False after logging any error.
    ''' </summary>
    Public Function CancelRefundRequest(ByVal Slno As String, ByVal itemcode As String, Optional ByVal Billno As String = "", Optional ByVal DOCTYPE As String = "", Optional ByVal ItemSLNO As String = "", Optional ByVal DOCNO As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objTrans As OleDbTransaction
        Dim strCmd As String = ""
        Try

            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            'Start Trans
            objTrans = objConn.BeginTransaction
            objComm.Transaction = objTrans
            strCmd = "DELETE FROM  MRETREQDETL "
            strCmd += " WHERE MRQ_SLNO=? AND IT_CODE=? "
            objComm.Parameters.AddWithValue("?", If(Slno, ""))
            objComm.Parameters.AddWithValue("?", If(itemcode, ""))
            ' Each optional key narrows the delete, and with all four empty every line of that
            ' item in the request is removed. The optional values must not be Nothing, because
            ' .Length on Nothing throws inside the Try and the method then returns False.
            If Billno.Length > 0 Then
                strCmd += " AND BMC_SLNO=? "
                objComm.Parameters.AddWithValue("?", Billno)
            End If
            If DOCTYPE.Length > 0 Then
                strCmd += " AND ITC_DOCTYPE=? "
                objComm.Parameters.AddWithValue("?", DOCTYPE)
            End If
            If ItemSLNO.Length > 0 Then
                strCmd += " AND ITC_SLNO=? "
                objComm.Parameters.AddWithValue("?", ItemSLNO)
            End If
            If DOCNO.Length > 0 Then
                strCmd += " AND ITC_DOCNO=? "
                objComm.Parameters.AddWithValue("?", DOCNO)
            End If
            objComm.CommandText = strCmd
            objComm.ExecuteNonQuery()
            ' The count runs in the same transaction, so it no longer sees the rows just deleted.
            ' A request with 3 lines keeps its header after one line is cancelled; only deleting
            ' its last line leads to the update.
            strCmd = "SELECT COUNT(*) FROM MRETREQDETL WHERE MRQ_SLNO=?"
            ' Clear is needed because OLE DB binds by position, and parameters left over from the
            ' delete would outnumber the single ? here.
            objComm.Parameters.Clear()
            objComm.Parameters.AddWithValue("?", If(Slno, ""))
            objComm.CommandText = strCmd
            Dim count As Integer = Convert.ToInt32(objComm.ExecuteScalar())
            If count < 1 Then
                strCmd = "UPDATE MRETREQMAST SET MRC_CANCEL = 'Y'  WHERE MRQ_SLNO = ? "
                objComm.Parameters.Clear()
                objComm.Parameters.AddWithValue("?", If(Slno, ""))
                objComm.CommandText = strCmd
                objComm.ExecuteNonQuery()

            End If
            'End Trans
            objTrans.Commit()
            'Close conn
            objConn.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For an admission and an item, returns one row per drug schedule that is not marked completed
    ''' (null counts as not completed). Each row holds the number of doses given (PTC_GIVEN 'Y') and
    ''' the number still to give (PTC_GIVEN null or 'N'). An empty table means there is no open
    ''' schedule.
    ''' </summary>
    Public Function GetMedCount(ByVal _ipno As String, ItemCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            strCmd += "SELECT "
            strCmd += "  (SELECT COUNT(*) "
            strCmd += "  FROM PATDRUGIVEN "
            ' The correlated subqueries match doses to the current schedule row by both schedule
            ' serial and inpatient number.
            strCmd += "  WHERE PATDRUGIVEN.PDC_SLNO           =PATDRUGSCHMAST.PDC_SLNO "
            strCmd += "  AND PATDRUGSCHMAST.IP_NO             =PATDRUGIVEN.IP_NO "
            strCmd += "  AND NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'Y' "
            strCmd += "  ) AS GivenCount, "
            strCmd += "  (SELECT COUNT(*) "
            strCmd += "  FROM PATDRUGIVEN "
            strCmd += "  WHERE PATDRUGIVEN.PDC_SLNO           =PATDRUGSCHMAST.PDC_SLNO "
            strCmd += "  AND PATDRUGSCHMAST.IP_NO             =PATDRUGIVEN.IP_NO "
            strCmd += "  AND NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'N' "
            strCmd += "  ) AS ToGiveCount "
            strCmd += "FROM PATDRUGSCHMAST "
            strCmd += "WHERE NVL(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N' "
            strCmd += "AND PATDRUGSCHMAST.IP_NO                   = ? "
            objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            strCmd += "AND PATDRUGSCHMAST.IT_CODE                 = ?"
            objComm.Parameters.AddWithValue("?", If(ItemCode, ""))

            objComm.CommandText = strCmd
            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one refund request, sorted by item description, with the header's
    ''' request date. With ReqNo set it takes that request; when ReqNo is empty it takes the request
    ''' with the highest MRQ_SLNO for the inpatient number.
    ''' </summary>
    Public Function LoadMedRefundRequestList(ByVal _ipno As String, Optional ByVal ReqNo As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComm = New OleDbCommand
        Dim objDT = New DataTable
        Dim strCmd As String = ""

        Try
            'Open Conn
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn


            strCmd = " SELECT  MRETREQDETL.MRQ_SLNO,"
            strCmd &= "  MRETREQDETL.IT_CODE,"
            strCmd &= "  MRETREQDETL.BMC_SLNO,"
            strCmd &= "  MRETREQDETL.ITC_DOCTYPE,"
            strCmd &= "  MRETREQDETL.ITC_SLNO,"
            strCmd &= "  MRETREQDETL.ITC_DOCNO,"
            strCmd &= "  MRETREQDETL.itn_mrp,"
            strCmd &= "  MRETREQDETL.itc_batchno,"
            strCmd &= "  MRETREQDETL.mrn_qty,"
            strCmd &= "  MRETREQDETL.mrn_loose,"
            strCmd &= "  MRETREQDETL.mrn_amount,"
            strCmd &= "  meddesc.itc_desc ,"
            ' A correlated subquery pulls MRD_DATE from the header instead of joining MRETREQMAST
            ' in the FROM list.
            strCmd &= " (select MRETREQMAST.MRD_DATE from MRETREQMAST where  MRETREQMAST.MRQ_SLNO = MRETREQDETL.MRQ_SLNO) MRD_DATE"
            strCmd &= "  FROM "
            strCmd &= "  MRETREQDETL,"
            strCmd &= "  meddesc "
            strCmd &= "  WHERE "
            If ReqNo <> "" Then
                strCmd &= " MRETREQDETL.MRQ_SLNO=?"
                objComm.Parameters.AddWithValue("?", ReqNo)
            Else
                ' If the admission has no requests, max returns null, the equality matches nothing
                ' and the table comes back empty.
                strCmd &= " MRETREQDETL.MRQ_SLNO  =(select max(MRETREQMAST.MRQ_SLNO) from MRETREQMAST where IP_NO=?)"
                objComm.Parameters.AddWithValue("?", If(_ipno, ""))
            End If
            strCmd &= "  AND meddesc.it_code = MRETREQDETL.it_code ORDER BY  meddesc.itc_desc"

            objComm.CommandText = strCmd

            Using objReader As OleDbDataReader = objComm.ExecuteReader
                objDT.Load(objReader)
            End Using
            objConn.Close()
            Return objDT

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
