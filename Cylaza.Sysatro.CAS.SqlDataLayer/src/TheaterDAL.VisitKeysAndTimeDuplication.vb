' Reads operating-theatre and visit data from an Oracle database through OLE DB for the partial
' TheaterDAL class. It covers the saved other procedures for one serial number, a patient's open
' visit keys for a day, a visit's tax-required flag, visit numbers matched to a doctor, and a code
' that says whether a requested theatre time range clashes with bookings or blocked periods. Each
' method makes its own AppSettings, takes the connection string from it and opens and disposes its
' own connection, so the methods share no state and can be called in any order. SQL is built by
' concatenation, with single quotes in values doubled. Several queries read the "HoCode" session
' value, so they need a current HttpContext with a session. When a query fails, the method logs
' the error together with the request's raw URL and returns Nothing, so callers must handle
' Nothing as well as an empty table.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns the non-cancelled PATSUROTHER rows for one serial number, with procedure details
    ''' looked up per row, an optional tax description, and computed hour, discount and tax columns.
    ''' </summary>
    Public Function GetOtherProceduresFromSave(ByVal SrSlno As String) As DataTable

        Dim ss As New AppSettings
        ' Assigning to the function name sets the return value, so a run that finds no rows
        ' returns an empty DataTable. Only a failure returns Nothing.
        GetOtherProceduresFromSave = New DataTable
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand

        _Connection = New OleDbConnection


        Dim ssql As String = ""

        Try

            ' Open Connection.
            _Connection.ConnectionString = ss.GetConnectionString()
            _Connection.Open()

            _Command.Connection = _Connection


            'Picking rateEdit Status

            ssql = "  SELECT PATSUROTHER.PD_CODE, "
            ' Each scalar subquery yields one value per row. A PD_CODE with no PRODESCRIPTION row
            ' gives a null name. More than one matching row makes Oracle raise a single-row
            ' subquery error, which lands in the Catch.
            ssql = ssql & "       (SELECT PRODESCRIPTION.PDC_DESC " & _
                          "          FROM prodescription " & _
                          "         WHERE PRODESCRIPTION.PD_CODE = PATSUROTHER.PD_CODE) " & _
                          "          PROCEDURENAME, "
            ' NVL sits inside the subquery, so a null PDC_MINHOUR becomes 0, but a missing
            ' PRODESCRIPTION row still yields null. FROM and TO are double-quoted because they are
            ' reserved words in Oracle.
            ssql = ssql & "         (SELECT  NVL (PDC_MINHOUR, 0)  " & _
                          "          FROM prodescription " & _
                          "         WHERE PRODESCRIPTION.PD_CODE = PATSUROTHER.PD_CODE) " & _
                          "          MinHr, " & _
                          "       PD_USED_FROM ""FROM"", " & _
                          "       PD_USED_TO ""TO"", "
            ' Oracle date subtraction gives days, and the expression turns that into seconds and
            ' then into hours rounded up. For example, 10:00 to 12:30 is 0.1042 days, 9000 seconds
            ' and 2.5 hours, which CEIL turns into 3. A null end gives 0.
            ssql = ssql & "       NVL (PATSUROTHER.SRN_QTY, 0) QTY, " & _
                          "       NVL (CEIL ( ( (PD_USED_TO - PD_USED_FROM) * 24 * 60 * 60) / 3600), 0) " & _
                          "          HOURS, "
            ssql = ssql & "       NVL (PATSUROTHER.SRN_RATE, 0) NORMRATE, " & _
                          "       NVL (PDN_AMOUNT, 0) AMOUNT, " & _
                          "       NVL (SRN_DISCOUNT, 0) DISCOUNT, " & _
                          "       NVL (PDC_HOUR, 'N') PDC_HOUR, " & _
                          "       NVL (PDN_HOURRATE, 0) HRRATE, " & _
                          "       PATSUROTHER.SR_SLNO SLNO, "

            ssql = ssql & "       PATSUROTHER.SRD_DATE, " & _
                          "       PATSUROTHER.SRC_CANCEL, "
            ' INSURED is 1 only when RPC_SCHEME is 'Y'. It is 0 for any other value and for null.
            ssql = ssql & "       NVL (RPN_COPAYMENTPER, 0) COPAYPER, " & _
                          "       NVL (RPN_copayment, 0) COPAYAMT, " & _
                          "      decode( NVL (RPC_SCHEME, 'N'),'Y',1,0) INSURED, " & _
                          "       NVL (ptn_operper, 0) OPERATIONPER, "
            ssql = ssql & "       NVL (srn_hosarate, 0) srn_hosarate, " & _
                          "       PATSUROTHER.poc_mhcode, " & _
                          "       PATSUROTHER.SOC_PACKAGE, " & _
                          "       SOC_PKCODE, " & _
                          "       SRN_QTY SRN_oldQTY, "

            ' The outer NVL gives 'N' when PRODESCRIPTION_MULTI has no row for this code and the
            ' session's HoCode, and the inner one gives 'N' when the column itself is null.
            ssql = ssql & "         NVL((SELECT NVL(PDC_RATEDIT,'N') FROM PRODESCRIPTION_MULTI WHERE PRODESCRIPTION_MULTI.PD_CODE=PATSUROTHER.PD_CODE AND PRODESCRIPTION_MULTI.MH_CODE='" & Replace(Convert.ToString(HttpContext.Current.Session("HoCode")), "'", "''") & "'),'N') RATEEDIT, "
            ' PK, Saved and Removed are constants, so every returned row carries Saved = 1 and PK
            ' = Removed = 0. SRN_TAXSPLITPER is the split as a percentage of the tax percent.
            ' DECODE returns 0 when the tax percent is 0 to avoid dividing by zero. For example, a
            ' split of 2.5 with a tax of 5 gives 50.
            ssql = ssql & "       0 PK,1 Saved,0 Removed, (select NVL (PRODESCRIPTION.EQUIPMENT, 'N') from PRODESCRIPTION where PRODESCRIPTION.PD_CODE=PATSUROTHER.PD_CODE) EQUIPMENT ,  " & _
                                    "  TAX.TXC_DESC TXDEC, PATSUROTHER.PSC_TAXCODE TXCODE , nvl(PATSUROTHER.PSN_TAXPER,0) TXPER , nvl(PATSUROTHER.PSN_TOTTAXCH,0) tottaxch ,DECODE(NVL(PATSUROTHER.PSN_TAXPER,0),0,0,(NVL(PATSUROTHER.PSN_TAXSPLITPER,0)/NVL(PATSUROTHER.PSN_TAXPER,0))*100) SRN_TAXSPLITPER , nvl(PATSUROTHER.PSN_TOTTAXCR,0) tottaxcr "

            ' The (+) on TAX.TX_CODE below makes this an outer join, so procedure rows with no tax
            ' code or an unmatched one are kept with a null TXDEC.
            ssql = ssql & "  FROM PATSUROTHER , TAX "
            ' The serial number is trimmed before matching, so padded input still finds its rows.
            ssql = ssql & " WHERE PATSUROTHER.SR_SLNO = '" & SrSlno.Trim().Replace("'", "''") & "' "
            ' A null SRC_CANCEL counts as not cancelled.
            ssql = ssql & "       AND NVL (PATSUROTHER.SRC_CANCEL, 'N') = 'N' AND PATSUROTHER.PSC_TAXCODE = TAX.TX_CODE(+) "
            _Command.CommandText = ssql

            ' Load reads the reader to the end, and Using closes the reader before the connection
            ' is disposed in Finally.
            Using dReader As OleDbDataReader = _Command.ExecuteReader()
                GetOtherProceduresFromSave.Load(dReader)
            End Using

        Catch ex As Exception
            ss.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return in Catch, so the command and connection are
            ' released on both paths.
            _Command.Dispose()
            _Connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the visit serial and the day (time cut off) of a patient's visit keys on one date,
    ''' for the session's HoCode, whose bill has not been generated.
    ''' </summary>
    Public Function GetVisitKey(ByVal _PatNo As String, Optional ByVal VisitDate As DateTime = Nothing) As DataTable
        Dim ss As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        GetVisitKey = New DataTable

        Dim ssql As String = ""

        Try
            ' Open Connection.
            _Connection.ConnectionString = ss.GetConnectionString()
            _Connection.Open()
            ' Set Connection In Command
            _Command.Connection = _Connection


            ssql = " SELECT VISITKEY.VSC_SLNO,trunc(VSD_DATE) VSD_DATE FROM VISITKEY WHERE VISITKEY.PT_NO='" & Replace(_PatNo, "'", "''") & "' AND  "
            ' VisitDate defaults to Nothing, which for a DateTime is DateTime.MinValue. The test
            ' takes effect through VisitDate = Nothing, so an omitted date or MinValue selects
            ' today.
            If IsNothing(VisitDate) Or VisitDate = Nothing Then
                ' Today is taken from the database clock (sysdate), from midnight to 23:59:59, not
                ' from the web server's clock.
                ssql = ssql & "   VISITKEY.VSD_DATE between trunc(sysdate) and  to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' The date is formatted as dd/MM/yyyy to match the to_date mask, and the fixed
                ' times cover the whole day inclusively.
                ssql = ssql & " VISITKEY.VSD_DATE between to_date('" & New ClassDbFunctions().GetDateString(VisitDate, "dd/MM/yyyy") & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss') "
                ssql = ssql & " AND to_date('" & New ClassDbFunctions().GetDateString(VisitDate, "dd/MM/yyyy") & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss') "
            End If
            ssql = ssql & "and visitkey.VSC_MHCODE = '" & Replace(Convert.ToString(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            ' A null VSD_BILLGENERATED counts as not generated. Only 'Y' is excluded.
            ssql = ssql & " and nvl(VSD_BILLGENERATED,'N')<>'Y'"

            _Command.CommandText = ssql

            Using dReader As OleDbDataReader = _Command.ExecuteReader()
                GetVisitKey.Load(dReader)
            End Using
            ' Close is called again in Finally. Closing an already closed OleDbConnection does
            ' nothing, so the double call is harmless.
            _Connection.Close()
        Catch ex As Exception
            ss.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Connection.Close()
            _Command.Dispose()
            _Connection.Dispose()
            ss = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one taxreq column for the patient and visit. A null VSC_TAXREQ reads as 'Y', and an
    ''' unknown visit gives an empty table.
    ''' </summary>
    Public Function GetVisiTTaxReq(ByVal _PatNo As String, ByVal visitno As String) As DataTable
        Dim ss As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        GetVisiTTaxReq = New DataTable

        Dim ssql As String = ""

        Try
            ' Open Connection.
            _Connection.ConnectionString = ss.GetConnectionString()
            _Connection.Open()
            ' Set Connection In Command
            _Command.Connection = _Connection


            ssql = " SELECT NVL( VISITKEY.VSC_TAXREQ ,'Y') taxreq  FROM VISITKEY WHERE VISITKEY.PT_NO='" & Replace(_PatNo, "'", "''") & "' AND  VISITKEY.VSC_SLNO = '" & Replace(visitno, "'", "''") & "'  "

            _Command.CommandText = ssql

            Using dReader As OleDbDataReader = _Command.ExecuteReader()
                GetVisiTTaxReq.Load(dReader)
            End Using
            _Connection.Close()
        Catch ex As Exception
            ss.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Connection.Close()
            _Command.Dispose()
            _Connection.Dispose()
            ss = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works in two modes. With a visit number, it finds VISITMAST rows whose VSC_SLNOUNIQ is that
    ''' visit key and which have a detail row for the doctor, ignoring ptNo and VisitDate. Without
    ''' one, it searches by patient, doctor and day among visit keys that are not billed.
    ''' </summary>
    Public Function GetUniqueVisitKey(ByVal _VisitNo As String, ByVal DoCode As String, Optional ByVal ptNo As String = "", Optional ByVal VisitDate As DateTime = Nothing) As DataTable
        Dim ss As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        GetUniqueVisitKey = New DataTable

        Dim ssql As String = ""

        Try
            ' Open Connection.
            _Connection.ConnectionString = ss.GetConnectionString()
            _Connection.Open()
            ' Set Connection In Command
            _Command.Connection = _Connection

            'If VisitNo is Present
            If _VisitNo <> "" Then
                ' In VB, Nothing <> "" is False, so a Nothing visit number also takes the Else
                ' branch.
                ssql = "SELECT VISITMAST.VSC_SLNO VISITNO,VISITMAST.VSC_SLNOUNIQ"
                ssql = ssql & "  FROM VISITKEY, VISITMAST,visitdetl "
                ssql = ssql & " WHERE VISITKEY.VSC_SLNO = VISITMAST.VSC_SLNOUNIQ and visitdetl.VSC_SLNO = VISITMAST.VSC_SLNO"
                ' A null vsc_cancel defaults to 'Y', so only rows marked 'C' are dropped. Several
                ' VISITMAST rows can come back for one visit key.
                ssql = ssql & "       AND VISITKEY.VSC_SLNO = '" & Replace(_VisitNo, "'", "''") & "' and  nvl(VISITMAST.vsc_cancel,'Y')<>'C' and visitdetl.do_code='" & DoCode.Trim().Replace("'", "''") & "'"

            Else

                ssql = ssql & "Select Visitmast.Vsc_Slno Visitno,Visitmast.Vsc_Slnouniq "
                ssql = ssql & "From Visitkey,Visitmast,Visitdetl "
                ssql = ssql & "Where Visitkey.Vsc_Slno = Visitmast.Vsc_Slnouniq "
                ssql = ssql & "And Visitdetl.Vsc_Slno = Visitmast.Vsc_Slno "
                ssql = ssql & "And Visitdetl.Do_Code = '" & DoCode.Trim().Replace("'", "''") & "' "
                ssql = ssql & "And Nvl(Visitmast.Vsc_Cancel,'Y') <> 'C' "
                ' Unlike GetVisitKey, which drops only 'Y', this keeps only 'N' or null. A value
                ' such as 'X' would pass there but not here.
                ssql = ssql & "And Nvl(Visitkey.Vsd_Billgenerated,'N') = 'N' "
                ssql = ssql & "And Visitkey.Pt_No = '" & Replace(ptNo, "'", "''") & "' "
                ' Follows the same rule as GetVisitKey: an omitted date (MinValue) selects the
                ' database's today.
                If IsNothing(VisitDate) Or VisitDate = Nothing Then
                    ssql = ssql & "And Visitkey.Vsd_Date Between Trunc(Sysdate) And To_Date(To_Char(Sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                Else
                    ' The pair of bounds below is inclusive at both ends, the same as BETWEEN.
                    ssql = ssql & "And Visitkey.Vsd_Date >= To_Date('" & New ClassDbFunctions().GetDateString(VisitDate, "dd/MM/yyyy") & " 00:00:00 ','dd/MM/yyyy hh24:mi:ss') "
                    ssql = ssql & "And Visitkey.Vsd_Date <= To_Date('" & New ClassDbFunctions().GetDateString(VisitDate, "dd/MM/yyyy") & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss') "
                End If

            End If

            _Command.CommandText = ssql

            Using dReader As OleDbDataReader = _Command.ExecuteReader()
                GetUniqueVisitKey.Load(dReader)
            End Using
            _Connection.Close()
        Catch ex As Exception
            ss.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Connection.Close()
            _Command.Dispose()
            _Connection.Dispose()
            ss = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs six COUNT queries for the requested TH_CODE and OT_CODE (TabCode) and the BkFrom to
    ''' BkTo range, then turns the counts into a code from 0 to 4. The Integer result is converted
    ''' to the String return value, so callers see "0" to "4", or Nothing after a failure.
    ''' </summary>
    Public Function CheckTheatreTimeDuplication(ByVal TheatBlockunblockDto As Core.TheatreBlockDTO) As String
        Dim ss As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand

        _Connection.ConnectionString = ss.GetConnectionString()
        _Connection.Open()
        _Command.Connection = _Connection

        Dim ssql As String = ""

        Try
            Dim TheatBlock As Core.TheatreBlockDTO = TheatBlockunblockDto
            ' CountFrom counts active bookings that contain BkFrom, inclusive at both ends. A
            ' booking from 10:00 to 11:00 is counted for a request that starts at 11:00.
            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM THEATBOOK "
            ssql = ssql & " WHERE     THEATBOOK.TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' "
            ssql = ssql & "       AND THEATBOOK.OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ' The .NET pattern hh:mm:ss tt is paired with Oracle's HH12:MI:SS AM so the same
            ' 12-hour text is read back. For example, 14:30 is written as 02:30:00 PM.
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') >= THEATBOOK.TBD_DATE "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') <= THEATBOOK.TBD_ENDDATE"
            ssql = ssql & "       AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
            _Command.CommandText = ssql
            Dim CountFrom As Object = _Command.ExecuteScalar()

            ' CountTo counts the same as CountFrom, but for BkTo.
            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM THEATBOOK "
            ssql = ssql & " WHERE     THEATBOOK.TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' "
            ssql = ssql & "       AND THEATBOOK.OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') >= THEATBOOK.TBD_DATE "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') <= THEATBOOK.TBD_ENDDATE "
            ssql = ssql & "       AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
            _Command.CommandText = ssql
            Dim CountTo As Object = _Command.ExecuteScalar()


            ' CountBlockFrom and CountBlockTo repeat the end-point containment test against active
            ' rows in BLOCKTHEATRE.
            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM BLOCKTHEATRE "
            ssql = ssql & " WHERE     TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' "
            ssql = ssql & "       AND OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') >= BLOCKTHEATRE.BLK_FROM  "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') <= BLOCKTHEATRE.BLK_TO   "
            ssql = ssql & "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N' "
            _Command.CommandText = ssql
            Dim CountBlockFrom As Object = _Command.ExecuteScalar()

            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM BLOCKTHEATRE "
            ssql = ssql & " WHERE     TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' "
            ssql = ssql & "       AND OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') >= BLOCKTHEATRE.BLK_FROM "
            ssql = ssql & "       AND  TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') <= BLOCKTHEATRE.BLK_TO  "
            ssql = ssql & "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N' "
            _Command.CommandText = ssql
            Dim CountBlockTo As Object = _Command.ExecuteScalar()

            ' CountBlock finds blocks lying wholly inside the request, which neither end-point
            ' test can see. A request from 09:00 to 13:00 around a block from 10:00 to 11:00 gives
            ' 0 for both end counts but 1 here.
            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM BLOCKTHEATRE "
            ssql = ssql & " WHERE     TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' "
            ssql = ssql & "       AND OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ssql = ssql & "       AND  BLOCKTHEATRE.BLK_FROM >= TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') "
            ssql = ssql & "       AND  BLOCKTHEATRE.BLK_TO <= TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM')  "
            ssql = ssql & "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N' "
            _Command.CommandText = ssql
            Dim CountBlock As Object = _Command.ExecuteScalar()

            ' CountBookings finds active bookings lying wholly inside the requested range.
            ssql = " SELECT COUNT (*) "
            ssql = ssql & "  FROM THEATBOOK "
            ssql = ssql & " WHERE TH_CODE = '" & Replace(TheatBlock.ThCode, "'", "''") & "' AND OT_CODE = '" & Replace(TheatBlock.TabCode, "'", "''") & "' "
            ssql = ssql & "       AND THEATBOOK.TBD_DATE >= "
            ssql = ssql & "              TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM') "
            ssql = ssql & "       AND THEATBOOK.TBD_ENDDATE <= "
            ssql = ssql & "              TO_DATE ('" & New ClassDbFunctions().GetDateString(TheatBlock.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM')  "
            ssql = ssql & "       AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
            _Command.CommandText = ssql
            Dim CountBookings As Object = _Command.ExecuteScalar()

            ' Bookings are checked before blocked periods, so a clash with a booking wins over a
            ' clash with a block. 1 means both ends fall inside bookings, or at least one booking
            ' lies wholly inside the range. 2 means only one end falls inside a booking. 3 and 4
            ' mean the same for blocked periods, and 0 means no clash was found. The counts are
            ' objects, so these comparisons are late-bound.
            If (CountFrom >= 1 AndAlso CountTo >= 1) Or CountBookings >= 1 Then
                Return 1
            ElseIf (CountFrom = 0 AndAlso CountTo >= 1) Or (CountFrom >= 1 AndAlso CountTo = 0) Then
                Return 2
            ElseIf (CountBlockFrom >= 1 AndAlso CountBlockTo >= 1) Or CountBlock >= 1 Then
                Return 3
            ElseIf (CountBlockFrom = 0 AndAlso CountBlockTo >= 1) Or (CountBlockFrom >= 1 AndAlso CountBlockTo = 0) Then
                Return 4
            Else
                Return 0
            End If


        Catch ex As Exception
            ss.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed count query returns Nothing instead of a code.
            Return Nothing
        Finally
            ' Dispose closes the connection, so no separate Close is needed here.
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

End Class
