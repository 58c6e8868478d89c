' Reads surgery charge rows, the grouped extra charges of one surgery, a room-rent base-hour
' setting and a nursing-station description from an Oracle database over OLE DB, and runs the
' daily room-rent stored procedure. Each method works alone: it opens its own connection from
' AppSettings.GetConnectionString, binds its arguments to positional ? placeholders in the order
' they appear, and disposes the command and connection in Finally. No state is kept between calls.
' On any exception the method logs through AppSettings.SaveTextToFile and returns Nothing (False
' for the procedure call), so callers must test the result rather than catch an error.
#Region "Imports"

Imports Cylaza.CAS.Core
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.UI
#End Region

Partial Public Class ApproximateDAL

#Region "Public Functions"


    ''' <summary>
    ''' Returns one row per non-cancelled surgery of patient ipno under mhcode dated on or before
    ''' fromdate, joined to SURMAST so each row carries a description prefixed with 'SURGERY - ',
    ''' plus role descriptions, scheme flags, fees, discounts, co-payments and tax totals. A patient
    ''' with no matching surgery gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetSurgeryDetailsForDetailed(ByVal ipno As String, ByVal mhcode As String, fromdate As DateTime) As DataTable
        Dim Appset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objcmd As New OleDbCommand, sqlstring As String = ""
        Dim dtTemplist As New DataTable
        Try

            objCon.ConnectionString = Appset.GetConnectionString()
            objCon.Open()
            objcmd.Connection = objCon

            ' SRD_DATE comes back as dd/MM/yyyy text, not as a date, so callers that sort or
            ' compare it must parse it first.
            sqlstring = "SELECT  patsurgery.SR_CODE,patsurgery.SR_SLNO,to_char(SRD_DATE,'dd/MM/yyyy')SRD_DATE,  "
            sqlstring = sqlstring + "  'SURGERY - ' "
            sqlstring = sqlstring + "  || SURMAST.SRC_DESC SRC_DESC, "
            ' Each of the blocks below looks up one role's category code in the IPPARAM row whose
            ' MH_CODE matches the surgery, then reads that code's PCC_DESC from PROCATEGORY. If
            ' IPPARAM has no such row the description is null. If it has more than one, Oracle
            ' raises a single-row subquery error, which lands in Catch and makes the method return
            ' Nothing.
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_CHIEF FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) CHIEFDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_1STASST FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_1STASSTDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_2NDASST FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_2NDASSTDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_3RDASST FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_3RDDASSTDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_GUEST FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_GUESTDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_ANEST FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_ANESTDESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_ANEST2 FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) IPC_ANEST2DESC, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            ' Operation and theatre charges use the same IPPARAM-to-PROCATEGORY lookup as the
            ' staff roles, through IPC_OPER and IPC_THER.
            sqlstring = sqlstring + "    (SELECT IPC_OPER FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) Operdesc, "
            sqlstring = sqlstring + "  (SELECT PCC_DESC "
            sqlstring = sqlstring + "  FROM PROCATEGORY "
            sqlstring = sqlstring + "  WHERE PC_CODE= "
            sqlstring = sqlstring + "    (SELECT IPC_THER FROM IPPARAM where IPPARAM.MH_CODE=patsurgery.PTC_MHCODE"
            sqlstring = sqlstring + "    ) "
            sqlstring = sqlstring + "  ) Theatredesc, "
            ' Scheme flags default to 'N' and amounts default to zero, so callers can compare
            ' flags and add amounts without checking for DBNull.
            sqlstring = sqlstring + "  NVL(SRN_OPERSCHEME,'N') SRN_OPERSCHEME,NVL(SRN_THERSCHEME,'N') SRN_THERSCHEME,"
            sqlstring = sqlstring + "  NVL(SRN_CHIEFSCHEME,'N') SRN_CHIEFSCHEME,NVL(SRN_1STASCHEME,'N') SRN_1STASCHEME,"
            sqlstring = sqlstring + "  NVL(SRN_2NDASCHEME,'N') SRN_2NDASCHEME,NVL(SRN_3RDASCHEME,'N') SRN_3RDASCHEME,"
            sqlstring = sqlstring + "  NVL(SRN_GUESTSCHEME,'N') SRN_GUESTSCHEME,NVL(SRN_ANT1SCHEME,'N') SRN_ANT1SCHEME,"
            sqlstring = sqlstring + "  NVL(SRN_ANT2SCHEME,'N') SRN_ANT2SCHEME,"
            sqlstring = sqlstring + "  NVL(srn_chief,'0')srn_chief, "
            sqlstring = sqlstring + "  NVL(SRN_OPERATION,'0')SRN_OPERATION, "
            sqlstring = sqlstring + "  NVL(SRN_THEATER,'0')SRN_THEATER, "
            sqlstring = sqlstring + "  NVL(SRN_1STASST, 0)SRN_1STASST, "
            sqlstring = sqlstring + "  NVL(SRN_2NDASST, 0)SRN_2NDASST, "
            sqlstring = sqlstring + "  NVL(SRN_3RDASST, 0)SRN_3RDASST, "
            sqlstring = sqlstring + "  NVL(SRN_GUEST, 0)SRN_GUEST, "
            sqlstring = sqlstring + "  NVL(SRN_ANTEST, 0)SRN_ANTEST, "
            sqlstring = sqlstring + "  NVL(SRN_ANTEST2, 0)SRN_ANTEST2, "
            sqlstring = sqlstring + "  NVL(srn_operdis, 0)srn_operdis , "
            sqlstring = sqlstring + "  NVL(srn_theardis, 0)srn_theardis, "
            sqlstring = sqlstring + "  NVL(SRN_ANTDIS, 0)SRN_ANTDIS, "
            sqlstring = sqlstring + "  NVL(SRN_OPERCOPAYAMT,'0')SRN_OPERCOPAYAMT, "
            sqlstring = sqlstring + "  NVL(SRN_THERCOPAYAMT,'0')SRN_THERCOPAYAMT, "
            sqlstring = sqlstring + "  NVL(SRN_CHIEFCOPAYAMT,'0')SRN_CHIEFCOPAYAMT, "
            sqlstring = sqlstring + "  NVL(SRN_1STACOPAYAMT,'0')SRN_1STACOPAYAMT, "
            sqlstring = sqlstring + "  NVL(SRN_2NDACOPAYAMT,'0')SRN_2NDACOPAYAMT, "
            ' The column SRN_3RDAOPAYAMT is exposed under the alias SRN_3RDACOPAYAMT, so consumers
            ' must read the aliased name to match the other co-pay columns.
            sqlstring = sqlstring + "  NVL(SRN_3RDAOPAYAMT,'0')SRN_3RDACOPAYAMT,NVL(patsurgery.SC_CODE,'')SC_CODE, "
            sqlstring = sqlstring + "  NVL(SRN_OPERTOTTAX,0) OPERTAX, NVL(SRN_THEATTOTTAX,0) THEATTAX, "
            sqlstring = sqlstring + "  NVL(SRN_OPERTOTTAXCH,0) OPERTAXCH, NVL(SRN_THEATTOTTAXCH,0) THEATTAXCH, "
            sqlstring = sqlstring + "  NVL(SRN_OPERTOTTAXCR,0) OPERTAXCR, NVL(SRN_THEATTOTTAXCR,0) THEATTAXCR "
            sqlstring = sqlstring + "FROM patsurgery, "
            sqlstring = sqlstring + "  SURMAST "
            sqlstring = sqlstring + "WHERE  "
            ' fromdate is written into the SQL as an invariant-culture dd/MM/yyyy literal, which
            ' drops its time, and TRUNC drops the time of srd_date. A surgery at 23:30 on the same
            ' calendar day as fromdate is therefore still included.
            sqlstring = sqlstring + "TRUNC (patsurgery.srd_date)   <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' OLE DB binds placeholders by position, not by name, so mhcode must be added before
            ' ipno to match the order of these two ? marks.
            sqlstring = sqlstring + "AND patsurgery.PTC_MHCODE          = ? "
            sqlstring = sqlstring + "AND (patsurgery.IP_NO              = ?) "
            ' A null cancel flag counts as not cancelled, so only rows flagged with a value other
            ' than 'N' are dropped.
            sqlstring = sqlstring + "AND Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            sqlstring = sqlstring + "AND patsurgery.SR_CODE=SURMAST.SR_CODE "
            objcmd.CommandText = sqlstring
            ' Null arguments are bound as an empty string.
            objcmd.Parameters.AddWithValue("p1", If(mhcode, ""))
            objcmd.Parameters.AddWithValue("p2", If(ipno, ""))
            ' DataTable.Load drains the reader, and Using closes it before Finally disposes the
            ' connection.
            Using myReader As OleDbDataReader = objcmd.ExecuteReader()
                dtTemplist.Load(myReader)
            End Using
            Return dtTemplist
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so every method here expects to run
            ' inside an ASP.NET request.
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements above, so the command and connection
            ' are released on both the success path and the error path.
            objcmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Combines two result sets with UNION ALL for surgery serial rmslno. The first groups
    ''' PATSURDETL by procedure category. The second groups PATSUROTHER by product code. Both
    ''' branches must keep the same column count, order and types.
    ''' </summary>
    Public Function GetOtherSurgeryDetails(ByVal rmslno As String, ByVal mhcode As String) As DataTable
        Dim Appset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objcmd As New OleDbCommand, sqlstring As String = ""
        Dim dtTemplist As New DataTable
        Try

            objCon.ConnectionString = Appset.GetConnectionString()
            objCon.Open()
            objcmd.Connection = objCon

            sqlstring = "  SELECT PATSURDETL.PC_CODE, "
            ' The category branch has no quantity or CPT code of its own, so it supplies a fixed
            ' quantity of 1 and a blank CPT_CODE to line up with the product branch.
            sqlstring = sqlstring + "         PROCATEGORY.PCC_DESC,1 SRN_QTY, "
            sqlstring = sqlstring + "         '' CPT_CODE, "
            sqlstring = sqlstring + "         SUM (NVL (patsurdetl.RPN_COPAYMENT, 0)) RPN_COPAYMENT, "
            sqlstring = sqlstring + "         SUM (NVL (PATSURDETL.SRN_AMOUNT, 0)) SRN_AMOUNT, "
            sqlstring = sqlstring + "         SUM (NVL (PATSURDETL.srn_discount, 0)) srn_discount, "
            sqlstring = sqlstring + "         SUM ( "
            ' In this branch SRN_AMOUNT is gross and AMOUNT is net. For example, a category
            ' summing 1000 in SRN_AMOUNT with a discount of 100 gives AMOUNT = 900.
            sqlstring = sqlstring + "            (NVL (PATSURDETL.SRN_AMOUNT, 0) - NVL (patsurdetl.srn_discount, 0))) "
            sqlstring = sqlstring + "            AMOUNT,NVL(RPC_SCHEME,'N') RPC_SCHEME,SUM(NVL(PSN_TOTTAX,0)) TOTTAX,SUM(NVL(PSN_TOTTAXCH,0)) TOTTAXCH,SUM(NVL(PSN_TOTTAXCR,0)) TOTTAXCR "
            sqlstring = sqlstring + "    FROM PATSURDETL, PROCATEGORY "
            ' Oracle's (+) makes this an outer join, so category codes with no PROCATEGORY row
            ' still appear, with a null PCC_DESC.
            sqlstring = sqlstring + "   WHERE     PATSURDETL.PC_CODE = PROCATEGORY.PC_CODE(+) "
            sqlstring = sqlstring + "         AND PATSURDETL.SR_SLNO = ? "
            sqlstring = sqlstring + "         AND PATSURDETL.PDC_MHCODE = ? "
            sqlstring = sqlstring + "GROUP BY PATSURDETL.PC_CODE, "
            ' RPC_SCHEME is in the grouping, so scheme and non-scheme charges of the same category
            ' come back as separate rows.
            sqlstring = sqlstring + "         PROCATEGORY.PCC_DESC,RPC_SCHEME  "
            sqlstring = sqlstring + "UNION ALL "
            sqlstring = sqlstring + "  SELECT patsurother.PD_CODE PC_CODE, "
            sqlstring = sqlstring + "         PRODESCRIPTION.PDC_DESC PCC_DESC,NVL(SRN_QTY,1) SRN_QTY, "
            sqlstring = sqlstring + "         Prodescription.CPT_CODE , "
            sqlstring = sqlstring + "           sum(NVL (patsurother.RPN_COPAYMENT, 0)) RPN_COPAYMENT , "
            ' PDN_AMOUNT is already net here, so the gross SRN_AMOUNT is rebuilt by adding the
            ' discount back. For example, PDN 900 with a discount of 100 gives SRN_AMOUNT 1000 and
            ' AMOUNT 900, the same meaning as in the first branch.
            sqlstring = sqlstring + "         sum(NVL (PATSUROTHER.PDN_AMOUNT, 0)) + sum(nvl(PATSUROTHER.SRN_DISCOUNT,0)) SRN_AMOUNT, "
            sqlstring = sqlstring + "         sum(nvl(PATSUROTHER.SRN_DISCOUNT,0)) srn_discount, "
            sqlstring = sqlstring + "         sum(NVL (PATSUROTHER.PDN_AMOUNT, 0)) AMOUNT,NVL(RPC_SCHEME,'N') RPC_SCHEME,SUM(NVL(PSN_TOTTAX,0)) TOTTAX,SUM(NVL(PSN_TOTTAXCH,0)) TOTTAXCH,SUM(NVL(PSN_TOTTAXCR,0)) TOTTAXCR "
            sqlstring = sqlstring + "    FROM patsurother, PRODESCRIPTION "
            sqlstring = sqlstring + "   WHERE patsurother.PD_CODE = PRODESCRIPTION.PD_CODE "
            sqlstring = sqlstring + "         AND patsurother.SR_SLNO  = ? "
            sqlstring = sqlstring + "         AND patsurother.POC_MHCODE = ? "
            ' SRN_QTY is grouped rather than summed, so lines of one product with different
            ' quantities stay as separate rows. The amounts are not multiplied by the quantity.
            sqlstring = sqlstring + "GROUP BY patsurother.PD_CODE, PRODESCRIPTION.PDC_DESC,RPC_SCHEME,SRN_QTY,PRODESCRIPTION.CPT_CODE "

            objcmd.CommandText = sqlstring
            ' rmslno and mhcode are each bound twice, once for each UNION branch, in the order the
            ' four ? marks appear.
            objcmd.Parameters.AddWithValue("p1", If(rmslno, ""))
            objcmd.Parameters.AddWithValue("p2", If(mhcode, ""))
            objcmd.Parameters.AddWithValue("p3", If(rmslno, ""))
            objcmd.Parameters.AddWithValue("p4", If(mhcode, ""))
            Using myReader As OleDbDataReader = objcmd.ExecuteReader()
                dtTemplist.Load(myReader)
            End Using
            Return dtTemplist
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs proc_dailyroomrentcalc inside a transaction and commits it. The method returns True on
    ''' success and False after logging a failure; it returns no room-rent data itself.
    ''' </summary>
    Public Function GetProcedureRoomrent(ByVal mhcode As String, ByVal ipno As String, ByVal ptno As String) As Boolean
        Dim Appset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objcmd As New OleDbCommand, sqlstring As String = ""
        Dim objtrans As OleDbTransaction

        Try

            objCon.ConnectionString = Appset.GetConnectionString()
            objCon.Open()

            objcmd.Connection = objCon
            ' OLE DB rejects a command that runs on a connection with a pending local transaction
            ' unless the command is given that transaction.
            objtrans = objCon.BeginTransaction
            objcmd.Transaction = objtrans

            sqlstring = sqlstring + "BEGIN "
            ' The procedure is called inside an anonymous PL/SQL block, with its three arguments
            ' bound in the order mhcode, ipno, ptno.
            sqlstring = sqlstring + "  proc_dailyroomrentcalc(?,?,?) ; "
            sqlstring = sqlstring + "END;"
            objcmd.CommandText = sqlstring
            objcmd.Parameters.AddWithValue("p1", If(mhcode, ""))
            objcmd.Parameters.AddWithValue("p2", If(ipno, ""))
            objcmd.Parameters.AddWithValue("p3", If(ptno, ""))

            objcmd.ExecuteNonQuery()
            ' If the procedure throws, execution skips Commit, and the connection is disposed in
            ' Finally with the transaction left uncommitted.
            objtrans.Commit()
            objCon.Close()
            Return True
        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objcmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the room-rent base hour from IPPARAM for the hospital code held in the session under
    ''' "HoCode". When the column is null, it returns the text "0".
    ''' </summary>
    Public Function GetRoomRentBaseHr() As String
        Dim Appset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objcmd As New OleDbCommand, sqlstring As String = ""
        Dim dtTemplist As New DataTable
        Try
            objCon.ConnectionString = Appset.GetConnectionString()
            objCon.Open()
            objcmd.Connection = objCon

            sqlstring = "  select NVL(ipn_roomrentbasehr,'0')ipn_roomrentbasehr " & _
                            " from ipparam where MH_CODE= ?"

            objcmd.CommandText = sqlstring
            ' Concatenating with "" turns a missing session value into an empty string before
            ' binding, so the query runs and simply matches no row.
            objcmd.Parameters.AddWithValue("p1", "" & HttpContext.Current.Session.Item("HoCode"))

            ' ExecuteScalar returns the first column of the first row, or Nothing when no IPPARAM
            ' row matches.
            Dim RoomRentBaseHr As Object = objcmd.ExecuteScalar
            objCon.Close()
            Return CStr(RoomRentBaseHr)
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description of nursing station nscode, or an empty string when the stored
    ''' description is DBNull.
    ''' </summary>
    Public Function GetNurstation(ByVal nscode As String) As String
        Dim Appset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objcmd As New OleDbCommand, sqlstring As String = ""
        Dim dtTempList As String = ""
        Try

            objCon.ConnectionString = Appset.GetConnectionString()
            objCon.Open()
            objcmd.Connection = objCon
            sqlstring = " select nvl(nsc_desc,'')nsc_desc from nurstation where ns_code = ? "
            objcmd.CommandText = sqlstring
            objcmd.Parameters.AddWithValue("p1", If(nscode, ""))
            ' The first ExecuteScalar only tests for DBNull, and the second fetches the value that
            ' is assigned. If no row matches, ExecuteScalar gives Nothing rather than DBNull, so
            ' the assignment runs and the method returns Nothing.
            If Not IsDBNull(objcmd.ExecuteScalar) Then
                dtTempList = objcmd.ExecuteScalar
            End If
            Return dtTempList
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
#End Region

End Class
