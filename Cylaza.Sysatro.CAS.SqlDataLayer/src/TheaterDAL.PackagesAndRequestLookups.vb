' Read-only lookups for theatre bookings, packages, surgery requests and diagnoses, run as Oracle
' SQL over OleDb. Each method opens its own connection from the appsettings connection string and
' builds its SQL by concatenation, doubling single quotes in the key values it splices in. It runs
' one command, or two in the resource check, and closes the connection before returning. On an
' exception, a method logs the message and the current request's raw URL through SaveTextToFile.
' It then returns -1 from the resource check and Nothing from the others. The methods share no
' state and need no call order.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreComponents
Partial Public Class TheaterDAL
    ''' <summary>
    ''' Counts the active bookings other than OldTbslno that overlap a slot starting at dFromDate
    ''' and use one of OldTbslno's resources of the given Type in hospital MhCode. It returns
    ''' Object: the count (0 when nothing clashes) or -1 after a logged failure. Callers must tell
    ''' -1 apart from a real count.
    ''' </summary>
    Public Function CheckResourcesAvailability(ByVal dFromDate As DateTime, ByVal OldTbslno As String, ByVal MhCode As String, ByVal Type As String)
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Dim CNT As Object
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' The slot length comes from the existing booking's THN_HOURS, so the checked slot
            ' keeps the old duration and only its start moves.
            sSql = "SELECT THN_HOURS FROM THEATBOOK WHERE TB_SLNO='" & Replace(OldTbslno, "'", "''") & "'"
            ObjOleDbCommand.CommandText = sSql
            Dim EndHr As Object = ObjOleDbCommand.ExecuteScalar()
            ' Example: dFromDate 10/03 09:00 with THN_HOURS 2.5 gives ToDate 10/03 11:30. The
            ' value is converted from Object at the call. With no matching booking, ExecuteScalar
            ' returns Nothing, which converts to 0, so ToDate equals dFromDate. A DBNull hours
            ' value fails the conversion and ends in the Catch.
            Dim ToDate As DateTime = dFromDate.AddHours(EndHr)

            ' The inner query yields one row per clashing booking, whatever its number of matching
            ' resource rows. The outer COUNT therefore counts bookings, not resource rows. A
            ' booking with three clashing doctor rows adds 1.
            sSql = " SELECT COUNT (CNT) CONT "
            sSql &= "  FROM (  SELECT COUNT (*) CNT, THEATBOOKRESOURCESDETL.TB_SLNO "
            sSql &= "            FROM THEATBOOKRESOURCESDETL, THEATBOOK "
            sSql &= "           WHERE THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
            ' A booking clashes when the new start or the new end falls within its TBD_DATE to
            ' TBD_ENDDATE range, or when it lies wholly within the new slot. Both bounds are
            ' inclusive, so a booking ending at exactly 09:30
            ' clashes with a slot starting at 09:30. The .NET pattern and the Oracle mask describe
            ' the same 12-hour layout with AM/PM and must change together. Neither carries
            ' seconds.
            sSql &= "                 AND ((TO_DATE ('" & New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM') >= "
            sSql &= "                        THEATBOOK.TBD_DATE "
            sSql &= "                 AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM') <= "
            sSql &= "                        THEATBOOK.TBD_ENDDATE) "
            sSql &= "                 OR (TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy hh:mm tt") & "', "
            sSql &= "                                   'dd/MM/yyyy HH12:MI AM') >= "
            sSql &= "                             THEATBOOK.TBD_DATE "
            sSql &= "                          AND TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy hh:mm tt") & "', "
            sSql &= "                                       'dd/MM/yyyy HH12:MI AM') <= "
            sSql &= "                                 THEATBOOK.TBD_ENDDATE) "
            sSql &= "                 OR (THEATBOOK.TBD_DATE >= TO_DATE ('" & New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM') "
            sSql &= "                          AND THEATBOOK.TBD_ENDDATE <= TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM'))) "
            ' The resource column depends on Type: SR and AN compare DO_CODE, EQ compares EQ_CODE,
            ' and CN and SN compare NR_SLNO. Any other Type adds no resource filter, so every
            ' overlapping active booking with resource rows in that hospital is counted.
            Select Case Type
                Case "SR", "AN"
                    sSql &= "                 AND THEATBOOKRESOURCESDETL.DO_CODE IN "
                    sSql &= "                        (SELECT DO_CODE "
                    sSql &= "                           FROM THEATBOOKRESOURCESDETL "
                    ' The subquery takes the codes of this Type from the old booking's own
                    ' resource rows. Rows of other bookings are then matched on the code alone,
                    ' not on their own TBC_TYPE.
                    sSql &= "                          WHERE TB_SLNO = '" & Replace(OldTbslno, "'", "''") & "' AND TBC_TYPE = '" & Type & "') "
                Case "EQ"
                    sSql &= "                 AND THEATBOOKRESOURCESDETL.EQ_CODE IN "
                    sSql &= "                        (SELECT EQ_CODE "
                    sSql &= "                           FROM THEATBOOKRESOURCESDETL "
                    sSql &= "                          WHERE TB_SLNO = '" & Replace(OldTbslno, "'", "''") & "' AND TBC_TYPE = '" & Type & "') "
                Case "CN", "SN"
                    sSql &= "                 AND THEATBOOKRESOURCESDETL.NR_SLNO IN "
                    sSql &= "                        (SELECT NR_SLNO "
                    sSql &= "                           FROM THEATBOOKRESOURCESDETL "
                    sSql &= "                          WHERE TB_SLNO = '" & Replace(OldTbslno, "'", "''") & "' AND TBC_TYPE = '" & Type & "') "
            End Select
            ' Only resource rows of this hospital take part, so bookings in another hospital never
            ' clash.
            sSql &= "                 AND THEATBOOKRESOURCESDETL.MH_CODE = '" & Replace(MhCode, "'", "''") & "' "
            ' A null TB_CANCEL counts as not cancelled, and cancelled bookings never block a slot.
            sSql &= "                 AND NVL(THEATBOOK.TB_CANCEL,'N')='N' "
            sSql &= "        GROUP BY THEATBOOKRESOURCESDETL.TB_SLNO) TAB "
            ' The old booking is dropped after grouping. It always overlaps its own slot and
            ' resources, and would otherwise make the count at least 1.
            sSql &= " WHERE TB_SLNO NOT IN ('" & Replace(OldTbslno, "'", "''") & "') "
            ObjOleDbCommand.CommandText = sSql
            CNT = ObjOleDbCommand.ExecuteScalar()
            ObjOleDbConnection.Close()
            Return CNT
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' -1 marks failure, since a real count is never negative.
            Return -1
        Finally
            ' The second Close is harmless when the Try already closed the connection, because
            ' OleDbConnection.Close on a closed connection does nothing.
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns as a String the one value that the database function get_Packageitem yields for the
    ''' package, patient number or visit, quantities and surgery. On failure it returns Nothing
    ''' after logging.
    ''' </summary>
    Public Function GetPackageDetials(ByVal Type As Char, ByVal PkCode As String, ByVal IpNoOrVistNo As String, ByVal pdCode As String, ByVal NewQty As Integer, ByVal oldQty As Integer, ByVal SrCode As String) As String
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Dim ItemStauts As String
        Dim ItemSlNo As Object
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' Calls get_Packageitem once through DUAL to get a single scalar. The item is sent
            ' empty, so the package is checked for the surgery SrCode, as ServiceEntryDAL sends an
            ' empty surgery to check an item. The quantities are inserted unquoted as integer
            ' literals.
            sSql = "select  get_Packageitem('" & Replace(Type, "'", "''") & "','" & Replace(PkCode, "'", "''") & "','" & Replace(IpNoOrVistNo.Trim(), "'", "''") & "','',"
            sSql &= NewQty & ","
            sSql &= oldQty & ",'" & Replace(SrCode.Trim, "'", "''") & "') from dual"
            ObjOleDbCommand.CommandText = sSql
            ' DUAL has one row, so ExecuteScalar returns the function's value directly.
            ItemSlNo = ObjOleDbCommand.ExecuteScalar()

            ObjOleDbConnection.Close()
            ' The Object result is converted implicitly to the String return type.
            Return ItemSlNo
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the package code on a visit key in hospital MhCode, with the package description
    ''' from PACKAGEMASTER. No matching visit gives an empty table. A visit whose code has no master
    ''' row gives a null PACKAGENAME, because the scalar subquery yields null rather than dropping
    ''' the row.
    ''' </summary>
    Public Function GetpackDetailsFromVisitKey(ByVal VisitKey As String, ByVal MhCode As String) As Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT VSC_PKCODE, "
            sSql &= "       (SELECT PKC_DESC "
            sSql &= "          FROM PACKAGEMASTER "
            sSql &= "         WHERE PACKAGEMASTER.PK_CODE = VISITKEY.VSC_PKCODE) "
            sSql &= "          PACKAGENAME "
            sSql &= "  FROM VISITKEY "
            sSql &= " WHERE VSC_SLNO = '" & Replace(VisitKey.Trim, "'", "''") & "' AND VSC_MHCODE = '" & Replace(MhCode.Trim, "'", "''") & "' "
            ObjOleDbCommand.CommandText = sSql
            ' DataTable.Load reads the whole result before the reader is disposed, so the table
            ' stays usable after the connection closes.
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the package detail rows (quantity, SRN_OPERPER and amount) set for one surgery
    ''' within one package. Both codes are trimmed before matching. SRN_AMOUNT is unqualified but
    ''' can only come from the single table in FROM.
    ''' </summary>
    Public Function GetPackageBasedProcedure(ByVal SurgCode As String, ByVal PkCode As String) As Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT PACKAGEDETAIL_SUROTHR.SR_CODE, "
            sSql &= "       PACKAGEDETAIL_SUROTHR.PD_CODE, "
            sSql &= "       PACKAGEDETAIL_SUROTHR.SRN_QTY, "
            sSql &= "       PACKAGEDETAIL_SUROTHR.SRN_OPERPER, "
            sSql &= "       SRN_AMOUNT "
            sSql &= "  FROM PACKAGEDETAIL_SUROTHR "
            sSql &= " WHERE PACKAGEDETAIL_SUROTHR.SR_CODE = '" & Replace(SurgCode.Trim, "'", "''") & "' "
            sSql &= "       AND PACKAGEDETAIL_SUROTHR.PK_CODE = '" & Replace(PkCode.Trim, "'", "''") & "' "
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the theatre settings row of one hospital from MULTIHOSPITAL. An unknown code gives
    ''' an empty table.
    ''' </summary>
    Public Function GetSurgReqParmList(ByVal mhcode As String) As System.Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim ObjDataTable As System.Data.DataTable
        Dim sSql As String = ""

        Try

            ObjDataTable = New System.Data.DataTable
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' NVL defaults each setting to 'N', so callers compare against 'Y' or 'N' and never
            ' meet DBNull, MHC_THEATPAYTYPE included.
            sSql = " SELECT NVL (MHC_THEATENABLEPATIENTREG, 'N') MHC_THEATENABLEPATIENTREG, "
            sSql &= "       NVL (MHC_THEATANAESTREQ, 'N') MHC_THEATANAESTREQ, "
            sSql &= "       NVL (MHC_THEATDIAGREQ, 'N') MHC_THEATDIAGREQ, "
            sSql &= "       NVL (MHC_THALLOWNONCONFIRMSURGREQ, 'N') MHC_THALLOWNONCONFIRMSURGREQ, "
            sSql &= "       NVL (MHC_THEATPAYTYPE, 'N') MHC_THEATPAYTYPE, "
            sSql &= "       NVL (MHC_THSREQADMNTYPE , 'N') MHC_THSREQADMNTYPE , "
            sSql &= "       NVL (MHC_THSREQOTHERDETAILS , 'N') MHC_THSREQOTHERDETAILS "
            sSql &= "  FROM MULTIHOSPITAL "
            sSql &= " WHERE MH_CODE = '" & Replace(mhcode.Trim, "'", "''") & "' "
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This Finally has no Close, but Dispose on an OleDbConnection also closes it, so the
            ' connection is not left open after a failure.
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every surgery request raised by doctor ReqDoCode for patient ptno, with patient,
    ''' doctor, surgery and anaesthesia details. Neither key is trimmed here, unlike most of the
    ''' other lookups.
    ''' </summary>
    Public Function GetLastSavedSurgReqMast(ByVal ptno As String, ByVal ReqDoCode As String) As System.Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT "
            sSql &= "  PATSURREQMAST.SR_SLNO as SrSlno, "
            sSql &= "       PATSURREQMAST.PT_NO as PtNo, "
            sSql &= "       PATSURREQMAST.IP_NO as IpNo, "
            ' Oracle treats a null in || as empty text. A patient with no salutation row therefore
            ' gets a name starting with a space rather than a null name. DocName follows the same
            ' rule.
            sSql &= "       PtSal.sac_alias||' '||PATIENT.PTC_PTNAME PtName, "
            sSql &= "       PATSURREQMAST.SR_CODE AS SurCode, "
            sSql &= "       SURMAST.SRC_DESC as SurgDesc, "
            sSql &= "       SURMAST.SRC_ALIAS as SurgAlias , "
            sSql &= "       SURMAST.SRC_TYPE as SurgType, "
            ' Both dates come back as 12-hour text with seconds and AM/PM, for example '05/03/2024
            ' 02:15:00 PM'. Callers receive strings and must parse them with a matching pattern to
            ' get dates.
            sSql &= "       to_char(PATSURREQMAST.RQ_DATE,'dd/MM/yyyy hh:mi:ss AM') AS ReqDate, "
            sSql &= "       to_char(PATSURREQMAST.RQ_SURDATE,'dd/MM/yyyy hh:mi:ss AM') as SurgDate, "
            sSql &= "       PATSURREQMAST.RQ_DOCODE as DoCode, "
            sSql &= "      DrSal.sac_alias||' '|| DOCTOR.DOC_NAME as DocName, "
            sSql &= "       PATSURREQMAST.RQ_STATUS as Status, "
            sSql &= "       PATSURREQMAST.AN_CODE as AnesthCode, "
            sSql &= "       ANESTYPE.anc_desc as AncDesc "
            sSql &= "  FROM PATSURREQMAST, "
            sSql &= "       PATIENT, "
            sSql &= "       DOCTOR, "
            sSql &= "       salutation PtSal, "
            sSql &= "       salutation DrSal, "
            sSql &= "       SURMAST, "
            sSql &= "       ANESTYPE "
            ' Patient, doctor and anaesthesia type are inner joins, so a request missing any of
            ' them is left out. SURMAST and both salutation joins use (+), so a missing surgery or
            ' salutation keeps the row with nulls.
            sSql &= " WHERE PATSURREQMAST.PT_NO = PATIENT.PT_NO "
            sSql &= "       AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE "
            sSql &= "       AND PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+) "
            sSql &= "       AND DOCTOR.SA_CODE = DrSal.sa_code(+) "
            sSql &= "       AND Patient.SA_CODE = PtSal.sa_code(+) "
            sSql &= "       AND PATSURREQMAST.AN_CODE = ANESTYPE.an_code "
            sSql &= "       AND PATSURREQMAST.RQ_DOCODE='" & Replace(ReqDoCode, "'", "''") & "'"
            sSql &= "       AND PATSURREQMAST.PT_NO='" & Replace(ptno, "'", "''") & "'"
            ' Descending SR_SLNO puts the highest serial number in row 0, which callers can read
            ' as the latest request.
            sSql &= " ORDER BY PATSURREQMAST.SR_SLNO DESC"
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the outlet code of the nursing station that owns bed bdcode. An unknown bed gives an
    ''' empty table, and bdcode is matched as given, untrimmed.
    ''' </summary>
    Public Function GetPatientOutlet(ByVal bdcode As String) As Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjDataTable As System.Data.DataTable
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        ObjDataTable = New System.Data.DataTable
        Dim sSql As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT ou_code as OutLetCode "
            sSql &= "  FROM nurstation, bed "
            sSql &= " WHERE nurstation.ns_code = bed.ns_code AND bed.bd_code = '" & Replace(bdcode, "'", "''") & "' "
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the surgery payment types in use. A null SPC_STATUS counts as 'Y', so only types
    ''' explicitly marked otherwise are left out.
    ''' </summary>
    Public Function GetSurgeryPaymentTypes() As System.Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim ObjDataTable As System.Data.DataTable
        Dim sSql As String = ""

        Try

            ObjDataTable = New System.Data.DataTable
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT SP_PTCODE, SPC_DESC, SPC_STATUS "
            sSql &= "  FROM SURGPAYTYPES "
            sSql &= " WHERE NVL (SPC_STATUS, 'Y') = 'Y' "
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Searches active ICD codes whose code, description or alias contains sWord, limited to the
    ''' ICD versions listed in HOSPITAL. The columns are upper-cased but sWord is not, so only
    ''' upper-case input can match letters. An empty sWord gives '%%', which matches every non-null
    ''' value and returns the first 50 active codes. A % or _ typed by the user acts as a wildcard.
    ''' </summary>
    Public Function GetDiagnosisForRequest(ByVal sWord As String) As System.Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim ObjDataTable As System.Data.DataTable
        Dim sSql As String = ""

        Try

            ObjDataTable = New System.Data.DataTable
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = "   SELECT IC_CODE, "
            sSql &= "         ICC_DESC, "
            sSql &= "         ICC_ALIAS, "
            sSql &= "         ICC_REMARK, "
            sSql &= "         ICC_VERSION "
            sSql &= "    FROM ICDSCODES "
            sSql &= "   WHERE NVL (ICC_STATUS, 'N') = 'Y' "
            sSql &= "         AND (  UPPER (IC_CODE) LIKE '%" & Replace(sWord, "'", "''") & "%' "
            sSql &= "              OR UPPER (ICC_DESC) LIKE '%" & Replace(sWord, "'", "''") & "%' "
            sSql &= "              OR UPPER (ICC_ALIAS) LIKE '%" & Replace(sWord, "'", "''") & "%') "
            sSql &= "         AND (ICC_VERSION IN (SELECT HOC_ICD_VERSION FROM HOSPITAL)) "
            sSql &= "ORDER BY ICC_DESC, IC_CODE "
            ' ROWNUM is applied in an outer query because Oracle assigns ROWNUM before ORDER BY in
            ' the same query. Wrapping it returns the first 50 rows by description and code
            ' instead of 50 arbitrary rows then sorted.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the diagnoses recorded for one theatre booking, with readable labels for level and
    ''' report type.
    ''' </summary>
    Public Function GetDiagnosisByTbSlno(ByVal TbSlNo As String) As System.Data.DataTable
        Dim ObjAppSettings As New appsettings
        Dim ObjOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim ObjOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim ObjDataTable As System.Data.DataTable
        Dim sSql As String = ""

        Try

            ObjDataTable = New System.Data.DataTable
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSql = " SELECT SURGDIAGNOSIS.IC_CODE, "
            sSql &= "       ICDSCODES.ICC_DESC, "
            ' DECODE maps 1 to Principal and 2 to Secondary. Any other SDN_PRIMARY gives a null
            ' label, and SDN_REPORT is decoded the same way into Provisional or Final.
            sSql &= "       DECODE (SURGDIAGNOSIS.SDN_PRIMARY,  1, 'Principal',  2, 'Secondary') "
            sSql &= "          DIAGLEVEL, "
            sSql &= "          SURGDIAGNOSIS.SDN_PRIMARY, "
            sSql &= "          SURGDIAGNOSIS.SDN_REPORT, "
            sSql &= "          SURGDIAGNOSIS.ICC_VERSION , "
            sSql &= "       DECODE (SURGDIAGNOSIS.SDN_REPORT,  1, 'Provisional',  2, 'Final') DIAGTYPE "
            sSql &= "  FROM SURGDIAGNOSIS, ICDSCODES,THEATBOOK "
            ' SURGDIAGNOSIS joins ICDSCODES without (+), which drops the null rows the THEATBOOK
            ' outer join would produce. A booking with no diagnoses, or an unknown TbSlNo,
            ' therefore gives an empty table.
            sSql &= " WHERE     SURGDIAGNOSIS.IC_CODE = ICDSCODES.IC_CODE "
            sSql &= "       AND THEATBOOK.TB_SLNO = SURGDIAGNOSIS.TB_SLNO(+) "
            sSql &= "       AND THEATBOOK.TB_SLNO = '" & Replace(TbSlNo.Trim, "'", "''") & "' "

            ObjOleDbCommand.CommandText = sSql
            Using Reader = ObjOleDbCommand.ExecuteReader
                ObjDataTable.Load(Reader)
            End Using
            ObjOleDbConnection.Close()
            Return (ObjDataTable)
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
End Class
