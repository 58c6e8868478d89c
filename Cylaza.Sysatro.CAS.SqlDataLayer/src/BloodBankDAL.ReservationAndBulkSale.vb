' Handles blood bag cross-match reservations, bulk sales of blood component bags and related
' lookups, using Oracle SQL over OLE DB. Each method opens its own connection from AppSettings,
' runs SQL with positional "?" parameters, and disposes the command and connection in Finally. The
' writing methods run all their statements in one transaction, committed on success and rolled
' back on any exception. The stock detail column BCSD_ISSUEDSTATUS is the shared state: a
' reservation sets a bag to 'A' and cancelling it sets 'N', a bulk sale sets 'Y' and removing a
' bag from a sale sets 'N', and GetBagNumbers lists bags by this status. Exceptions are logged
' through SaveTextToFile with the method name and request URL, and the caller gets a flag or
' Nothing instead of the exception.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class BloodBankDAL
    ''' <summary>
    ''' method to save blood CrossMatch Reservation
    ''' </summary>
    Public Function SaveBBCrossMatchReservation(ByVal BBCrossMatchReservationList As BBCrossMatchReservationDto, Optional ByVal Mode As String = "") As Char
        ' Returns 'S' once the reservation row is inserted and the bag is marked 'A' in stock. It
        ' returns 'A' when this patient already has a reservation for this bag, and 'F' when any
        ' statement throws. The insert and the stock update share one transaction, so a failure in
        ' either leaves neither applied.
        Dim BloodBankSettings As New AppSettings()
        Dim cmdSave As New OleDbCommand()
        Dim ODCon As New OleDbConnection
        ODCon.ConnectionString = BloodBankSettings.GetConnectionString
        ODCon.Open()
        cmdSave.Connection = ODCon

        ' The transaction is begun before the Try so that Catch can always roll it back; every
        ' command below is bound to it.
        Dim ODT As OleDb.OleDbTransaction = ODCon.BeginTransaction
        cmdSave.Transaction = ODT
        Dim strSql As String = ""
        Try
            Dim arCount As Integer
            With BBCrossMatchReservationList
                If (Mode <> "") And (Mode = "S") Then
                    ' Counts the existing reservations for the same patient and bag; a null
                    ' PatientNo is sent as an empty string.
                    strSql = " SELECT COUNT (*) "
                    strSql += "  FROM BLOODCRSMATCHRESERVATION "
                    strSql += " WHERE PT_NO = ? AND BSC_BAGNO = ? "
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Clear()
                    cmdSave.Parameters.AddWithValue("", If(BBCrossMatchReservationList.PatientNo, ""))
                    cmdSave.Parameters.AddWithValue("", BBCrossMatchReservationList.BscBagNo.Trim)
                    Dim nCount = cmdSave.ExecuteScalar
                    ' On a duplicate the method returns before anything has been written, so the
                    ' uncommitted transaction holds no changes when Finally disposes the
                    ' connection.
                    If nCount > 0 Then
                        Return "A"c
                    End If

                    ' The serial comes from a database function given the current four-digit year
                    ' and the HoCode session value. The year is formatted with the invariant
                    ' culture so it does not depend on the server's calendar, and it is inlined
                    ' into the SQL as a numeric literal.
                    strSql = "select  " & "f_BLCRSMATCHRESERVATION_slno(" & Date.Now.Date.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",?) from " & "dual"
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Clear()
                    cmdSave.Parameters.AddWithValue("", If(HttpContext.Current.Session("HoCode"), ""))
                    ' The serial is written back into the DTO's BrcSlNo, so the caller can read
                    ' the number that was assigned; ExecuteScalar returns Object and is converted
                    ' on assignment.
                    .BrcSlNo = cmdSave.ExecuteScalar
                    ' BRD_DATE takes the database clock (SYSDATE), not the client's. The seven
                    ' placeholders are positional and must stay in the same order as the
                    ' AddWithValue calls below.
                    strSql = " INSERT INTO BLOODCRSMATCHRESERVATION (BRC_SLNO, "
                    strSql += "                                      PT_NO, "
                    strSql += "                                      BSC_BAGNO, "
                    strSql += "                                      BRC_PROCESSED, "
                    strSql += "                                      BR_CODE, "
                    strSql += "                                      US_CODE, "
                    strSql += "                                      BRD_DATE,MH_CODE) "
                    strSql += "     VALUES (?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             SYSDATE,?) "
                    cmdSave.Parameters.Clear()
                    cmdSave.Parameters.AddWithValue("", .BrcSlNo.Trim)
                    cmdSave.Parameters.AddWithValue("", .PatientNo.Trim)
                    cmdSave.Parameters.AddWithValue("", .BscBagNo.Trim)
                    ' IsProcessed is converted with CStr before binding, so the column receives
                    ' its string form.
                    cmdSave.Parameters.AddWithValue("", CStr(.IsProcessed))
                    cmdSave.Parameters.AddWithValue("", .BrCode.Trim)
                    cmdSave.Parameters.AddWithValue("", If(.UserCode, ""))
                    cmdSave.Parameters.AddWithValue("", .MHCode.Trim)
                End If
                cmdSave.CommandText = strSql
                arCount = cmdSave.ExecuteNonQuery
                ' The bag is marked 'A' only when the insert added a row. CancelMrkedCrossMatchBag
                ' sets it back to 'N', and GetBagNumbers lists no 'A' bag under any status filter.
                If arCount > 0 Then
                    strSql = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                    strSql = strSql & "   SET BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'A' "
                    strSql = strSql & " WHERE BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO = ? "
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Clear()
                    cmdSave.Parameters.AddWithValue("", .BscBagNo.Trim)
                    cmdSave.ExecuteNonQuery()
                End If
            End With
            ' Commit must come before Close, because the transaction belongs to this connection.
            ODT.Commit()
            ODCon.Close()
            Return "S"c
        Catch ex As Exception
            ' Rolling back undoes both the reservation insert and the stock update. The logged
            ' text uses HttpContext.Current.Request, so a current HTTP request is assumed.
            ODT.Rollback()
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "F"c
        Finally
            cmdSave.Dispose()
            ODCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a reservation by serial number in one transaction: it finds the reserved bag,
    ''' deletes the reservation and puts the bag back to status 'N'. Returns True on commit and
    ''' False on any exception.
    ''' </summary>
    Public Function CancelMrkedCrossMatchBag(ByVal Slno As String) As Boolean
        Dim BloodBankSettings As New AppSettings()
        Dim cmdSave As New OleDbCommand()
        Dim ODCon As New OleDbConnection
        ODCon.ConnectionString = BloodBankSettings.GetConnectionString
        ODCon.Open()
        cmdSave.Connection = ODCon
        Dim ODT As OleDb.OleDbTransaction = ODCon.BeginTransaction
        cmdSave.Transaction = ODT
        Dim strsql As String = ""
        Try
            ' The bag number must be read before the delete, because the reservation row is where
            ' this method gets it from.
            strsql = " select BLOODCRSMATCHRESERVATION.BSC_BAGNO from BLOODCRSMATCHRESERVATION where BLOODCRSMATCHRESERVATION.BRC_SLNO=? "
            cmdSave.CommandText = strsql
            cmdSave.Parameters.Clear()
            cmdSave.Parameters.AddWithValue("", Slno.Trim)
            ' BagNum is an Object, trimmed below through late binding; it is Nothing when no
            ' reservation has this serial.
            Dim BagNum = cmdSave.ExecuteScalar
            strsql = " delete from  BLOODCRSMATCHRESERVATION where BRC_SLNO=?"
            cmdSave.CommandText = strsql
            cmdSave.Parameters.Clear()
            cmdSave.Parameters.AddWithValue("", Slno.Trim)
            Dim arCount As Integer
            arCount = cmdSave.ExecuteNonQuery
            ' When no row matched the serial, nothing is deleted and the stock update is skipped,
            ' but the method still commits and returns True.
            If arCount > 0 Then
                strsql = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                strsql = strsql & "   SET BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'N' "
                strsql = strsql & " WHERE BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO = ? "
                cmdSave.CommandText = strsql
                cmdSave.Parameters.Clear()
                cmdSave.Parameters.AddWithValue("", BagNum.Trim)
                cmdSave.ExecuteNonQuery()
            End If

            ODT.Commit()
            ODCon.Close()
            Return True
        Catch ex As Exception
            ODT.Rollback()
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmdSave.Dispose()
            ODCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists unexpired bags for one hospital code with blood group alias, volume, component name,
    ''' expiry date and DAYSTOEXP, the whole days from today to expiry. Outer joins (+) keep a bag
    ''' even when its component or blood group code has no match. Example: a bag expiring in 3 days
    ''' gets DAYSTOEXP 3, while a bag expiring today is excluded. The expiry date must be strictly
    ''' after today, so DAYSTOEXP is at least 1.
    ''' </summary>
    Public Function GetBagNumbers(ByVal MhCode As String, Optional ByVal sFilter As String = "", Optional ByVal status As String = "") As DataTable
        Dim BloodBankSettings As New AppSettings()
        Dim CmdGet As New OleDb.OleDbCommand
        Dim Odcon As New OleDbConnection
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            Odcon.ConnectionString = BloodBankSettings.GetConnectionString
            Odcon.Open()
            CmdGet.Connection = Odcon
            strSql = " SELECT BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO, "
            strSql += "  bloodgroup.BGC_ALIAS,"
            strSql += "       BLOODCOMPONENTSTOCKDETAIL.BCSD_BLOODVOLUME, "
            strSql += "       BLOODCOMPONENT.BCC_COMPONENTNAME, "
            strSql += "       BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE, "
            strSql += "       TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) - TRUNC (SYSDATE) "
            strSql += "          DAYSTOEXP "
            strSql += "  FROM BLOODCOMPONENTSTOCKDETAIL, BLOODCOMPONENT,bloodgroup "
            strSql += " WHERE TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) > TRUNC (SYSDATE) "
            strSql += "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT = "
            strSql += "              BLOODCOMPONENT.BC_CODE(+) "
            ' A null issued status counts as 'N'. Status "E" returns only 'E' bags, "A" returns
            ' 'N' and 'E' bags, and any other value, including the default, returns only 'N' bags.
            ' Reserved ('A') and issued ('Y') bags never appear.
            If status = "E" Then
                strSql += "       AND NVL (BCSD_ISSUEDSTATUS, 'N')= 'E' "
            ElseIf status = "A" Then
                strSql += "       AND NVL (BCSD_ISSUEDSTATUS, 'N') IN('N','E') "
            Else
                strSql += "       AND NVL (BCSD_ISSUEDSTATUS, 'N')= 'N' "
            End If
            ' Both placeholders receive the same upper-cased filter, giving a case-insensitive
            ' substring match on either the bag number or the component name. OLE DB binds "?" by
            ' position, so the three AddWithValue calls must follow the placeholder order.
            strSql += "       AND (UPPER(BCSD_FINALBAGNO) LIKE '%' || ? || '%' OR UPPER(BCC_COMPONENTNAME) LIKE '%' || ? || '%') "
            strSql += "       AND MH_CODE = ? "
            strSql += "    AND BLOODCOMPONENTSTOCKDETAIL.BCSH_BG_CODE=bloodgroup.BG_CODE(+)"
            ' Bags with the latest expiry come first.
            strSql += "     order by BCSH_EXPIRYDATE desc"
            CmdGet.CommandText = strSql
            CmdGet.Parameters.AddWithValue("", sFilter.ToUpper())
            CmdGet.Parameters.AddWithValue("", sFilter.ToUpper())
            CmdGet.Parameters.AddWithValue("", If(MhCode, ""))
            Using ODR As OleDbDataReader = CmdGet.ExecuteReader
                dt.Load(ODR)
            End Using
            ' On error the caller receives Nothing rather than an empty table.
            Return dt
        Catch ex As Exception
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdGet.Dispose()
            Odcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a bulk sale header and its bags in one transaction, returning True on commit or False
    ''' after rollback. With no declared return type, the Boolean is returned as an Object. Mode "S"
    ''' creates a new sale with a fresh serial; any other Mode, including the default, edits the
    ''' existing sale identified by Slno. Each bag added to a sale is marked 'Y' in stock with a
    ''' timestamped remark, and each bag removed is set back to 'N'.
    ''' </summary>
    Public Function SaveBulkSale(ByVal BulkSalemastDto As BloodBankBulkSaleDTO, Optional ByVal Mode As String = "")
        Dim BloodBankSettings As New AppSettings()
        Dim Odcon As New OleDbConnection
        Dim Oc As New OleDbCommand
        Dim ODT As OleDb.OleDbTransaction
        Dim strSql As String = ""
        Dim strIdent As String = ""
        Odcon.ConnectionString = BloodBankSettings.GetConnectionString
        Odcon.Open()
        Oc.Connection = Odcon
        ODT = Odcon.BeginTransaction
        Oc.Transaction = ODT
        Try
            If Mode = "S" Then
                ' The serial function takes the current year and the hospital code; the header and
                ' every detail row below use the same serial.
                strSql = " SELECT F_BLOODBULKSALEMAST_SLNO(" & Date.Now.Date.Year & ",?) "
                strSql = strSql & "  FROM DUAL "
                Oc.CommandText = strSql
                Oc.Parameters.Clear()
                Oc.Parameters.AddWithValue("", If(BulkSalemastDto.MultiHospitalCode, ""))
                Dim strSlp = Oc.ExecuteScalar
                With BulkSalemastDto
                    strSql = " INSERT INTO BLOODBULKSALEMAST (BSC_SLNO, "
                    strSql += "                               BSD_SDATE, "
                    strSql += "                               BSC_REMARKS, "
                    strSql += "                               BSD_EDDATE,BSC_SUPPLIERCODE,BSC_LTCODE,  "
                    strSql += "                               US_CODE,MH_CODE,BM_NO,BMC_SLNO) "
                    strSql += "     VALUES (?, "
                    ' The sale date is sent as a dd/MM/yyyy string from GetDateString and parsed
                    ' by TO_DATE with the same pattern, so the two format strings must match.
                    ' BSD_EDDATE takes the database clock.
                    strSql += "             TO_DATE (?, 'dd/MM/yyyy'), "
                    strSql += "             ?, "
                    strSql += "             SYSDATE ,?,?,  "
                    strSql += "             ?,?,?,?) "

                    Oc.CommandText = strSql
                    Oc.Parameters.Clear()
                    Oc.Parameters.AddWithValue("", If(strSlp, ""))
                    Oc.Parameters.AddWithValue("", New ClassDbFunctions().GetDateString(.EntDate, "dd/MM/yyyy"))
                    ' Remarks is bound with an explicit VarChar type instead of AddWithValue, so
                    ' the parameter type does not depend on the runtime value of Remarks.
                    Dim orr1 As New OleDbParameter("", OleDb.OleDbType.VarChar)
                    orr1.Value = .Remarks
                    Oc.Parameters.Add(orr1)
                    Oc.Parameters.AddWithValue("", If(.SuCode, ""))
                    Oc.Parameters.AddWithValue("", If(.Ltcode, ""))
                    Oc.Parameters.AddWithValue("", If(.UserCode, ""))
                    Oc.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                    Oc.Parameters.AddWithValue("", If(.BmNo, ""))
                    Oc.Parameters.AddWithValue("", If(.BmcSlno, ""))
                    Dim n As Integer
                    n = Oc.ExecuteNonQuery

                    ' Detail rows and stock updates are written only when the header insert added
                    ' a row.
                    If n > 0 Then
                        For Each row In .BagItemDetails
                            strSql = " INSERT INTO BLOODBULKSALEDETL (BSC_SLNO, BSC_BAGNO) "
                            strSql += "     VALUES (?, ?) "
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(strSlp, ""))
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r1 As Integer
                            r1 = Oc.ExecuteNonQuery
                            ' The remark records the time with a 12-hour clock and an AM/PM marker
                            ' (hh:mm tt), so a bag issued at quarter to four in the afternoon
                            ' shows "03:45 PM" after the date.
                            Dim remarks As String = "Blood Component Bag Issued On " & Format(Date.Now, "dd/MM/yyyy hh:mm tt")
                            strSql = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                            strSql += "   SET BCSD_ISSUEDSTATUS = 'Y', BCSD_REMARKS = '" & remarks & "' "
                            strSql += " WHERE BCSD_FINALBAGNO = ? "
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r5 As Integer
                            r5 = Oc.ExecuteNonQuery
                        Next
                    End If
                End With
            Else
                With BulkSalemastDto
                    ' In edit mode, the header found by Slno gets new supplier, technician, BM_NO,
                    ' BMC_SLNO, remarks and sale date, while BSD_EDDATE, US_CODE and MH_CODE stay
                    ' as stored. The rows affected by this update are not checked before the bag
                    ' loop runs.
                    strSql = " UPDATE BLOODBULKSALEMAST "
                    strSql += "   SET BSC_SUPPLIERCODE = ?, "
                    strSql += "       BSC_LTCODE = ?,BM_NO=?,BMC_SLNO=?, "
                    strSql += "       BSC_REMARKS = ?, "
                    strSql += "       BSD_SDATE = TO_DATE (?, 'dd/MM/yyyy') "
                    strSql += " WHERE BSC_SLNO = ? "
                    Oc.CommandText = strSql
                    Oc.Parameters.Clear()
                    Oc.Parameters.AddWithValue("", If(.SuCode, ""))
                    Oc.Parameters.AddWithValue("", If(.Ltcode, ""))
                    Oc.Parameters.AddWithValue("", If(.BmNo, ""))
                    Oc.Parameters.AddWithValue("", If(.BmcSlno, ""))
                    Dim orr1 As New OleDbParameter("", OleDb.OleDbType.VarChar)
                    orr1.Value = .Remarks
                    Oc.Parameters.Add(orr1)
                    Oc.Parameters.AddWithValue("", New ClassDbFunctions().GetDateString(.EntDate, "dd/MM/yyyy"))
                    Oc.Parameters.AddWithValue("", If(.Slno, ""))
                    Dim r As Integer
                    r = Oc.ExecuteNonQuery
                    ' Removed is tested first, so a row flagged both saved and removed is deleted.
                    ' A row that is neither removed nor saved is inserted, and a saved row that is
                    ' not removed is left as it is. GetBulkSaleList returns constant Saved = 1 and
                    ' Removed = 0 columns, which match the flags of a bag already stored.
                    For Each row In .BagItemDetails
                        If row.Removed Then
                            ' Deleting the detail row and setting the stock back to 'N' returns
                            ' the bag to the set that GetBagNumbers lists by default.
                            strSql = "DELETE FROM BLOODBULKSALEDETL WHERE BSC_SLNO=? AND BSC_BAGNO=?"
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(.Slno, ""))
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r1 As Integer
                            r1 = Oc.ExecuteNonQuery
                            Dim remarks As String = "Stock Updated From Sales On " & Format(Date.Now, "dd/MM/yyyy hh:mm tt")
                            strSql = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                            strSql += "   SET BCSD_ISSUEDSTATUS = 'N', BCSD_REMARKS = '" & remarks & "' "
                            strSql += " WHERE BCSD_FINALBAGNO = ? "
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r5 As Integer
                            r5 = Oc.ExecuteNonQuery
                        ElseIf Not row.Saved Then
                            ' A new bag gets a detail row under the existing Slno and is marked
                            ' 'Y' in stock, the same steps as in create mode.
                            strSql = " INSERT INTO BLOODBULKSALEDETL (BSC_SLNO, BSC_BAGNO) "
                            strSql += "     VALUES (?, ?) "
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(.Slno, ""))
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r1 As Integer
                            r1 = Oc.ExecuteNonQuery
                            Dim remarks As String = "Blood Component Bag Issued On " & Format(Date.Now, "dd/MM/yyyy hh:mm tt")
                            strSql = " UPDATE BLOODCOMPONENTSTOCKDETAIL "
                            strSql += "   SET BCSD_ISSUEDSTATUS = 'Y', BCSD_REMARKS = '" & remarks & "' "
                            strSql += " WHERE BCSD_FINALBAGNO = ? "
                            Oc.CommandText = strSql
                            Oc.Parameters.Clear()
                            Oc.Parameters.AddWithValue("", If(row.BagNo, ""))
                            Dim r5 As Integer
                            r5 = Oc.ExecuteNonQuery

                        End If
                    Next
                End With
            End If
            ODT.Commit()
            Odcon.Close()
            Return True
        Catch ex As Exception
            ' Here the error is logged before the rollback; both happen before False is returned.
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ODT.Rollback()
            Return False
        Finally
            Oc.Dispose()
            Odcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per bag sold for one hospital code. Each row carries the sale header,
    ''' technician description, supplier details, bag expiry, volume, component code and name, and
    ''' ExpDays, the days left to expiry (negative once expired). Header, detail and stock rows are
    ''' inner joined, so a sale with no bags, or a bag missing from stock, does not appear.
    ''' Technician, supplier and component are outer joined.
    ''' </summary>
    Public Function GetBulkSaleList(ByVal FDate As Date, ByVal MhCode As String) As DataTable
        Dim BloodBankSettings As New AppSettings()
        Dim CmdGet As New OleDb.OleDbCommand
        Dim Odcon As New OleDbConnection
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            Odcon.ConnectionString = BloodBankSettings.GetConnectionString
            Odcon.Open()
            CmdGet.Connection = Odcon
            strSql = " SELECT BLOODBULKSALEMAST.BSC_LTCODE, "
            strSql += "       BLOODBULKSALEMAST.BSC_REMARKS, "
            strSql += "       BLOODBULKSALEMAST.BSC_SLNO, "
            strSql += "       BLOODBULKSALEMAST.BSC_SUPPLIERCODE, "
            strSql += "       LABTECHNICIAN.LTC_DESC, "
            strSql += "       BLOODBANK_BAGSUPPLIER.MOBILENUM, "
            strSql += "       BLOODBANK_BAGSUPPLIER.ADDRESS, "
            strSql += "       BLOODBANK_BAGSUPPLIER.SUPPLIERNAME, "
            strSql += "       BLOODBULKSALEMAST.BSD_SDATE, "
            strSql += "       BLOODBULKSALEDETL.BSC_BAGNO BagNo, "
            strSql += "       BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE ExpDate, "
            strSql += "       BLOODCOMPONENTSTOCKDETAIL.BCSD_BLOODVOLUME Volume, "
            strSql += "       BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT Type, "
            strSql += "       TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) - TRUNC (SYSDATE) "
            strSql += "          ExpDays,1 AS Saved,0 AS Removed, "
            strSql += "       BLOODCOMPONENT.BCC_COMPONENTNAME,BLOODBULKSALEMAST.BM_NO,BLOODBULKSALEMAST.BMC_SLNO "
            strSql += "  FROM BLOODBULKSALEMAST, "
            strSql += "       LABTECHNICIAN, "
            strSql += "       BLOODBANK_BAGSUPPLIER, "
            strSql += "       BLOODBULKSALEDETL, "
            strSql += "       BLOODCOMPONENTSTOCKDETAIL, "
            strSql += "       BLOODCOMPONENT "
            strSql += " WHERE BLOODBULKSALEMAST.BSC_LTCODE = LABTECHNICIAN.LT_CODE(+) "
            strSql += "       AND BLOODBULKSALEMAST.BSC_SUPPLIERCODE = "
            strSql += "              BLOODBANK_BAGSUPPLIER.SUPPLIERCODE(+) "
            strSql += "       AND BLOODBULKSALEMAST.BSC_SLNO = BLOODBULKSALEDETL.BSC_SLNO "
            strSql += "       AND BLOODBULKSALEDETL.BSC_BAGNO = "
            strSql += "              BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO "
            strSql += "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT = "
            strSql += "              BLOODCOMPONENT.BC_CODE(+) "
            ' Includes sales dated from FDate through today, both ends inclusive and compared by
            ' date only, so a sale dated after today is left out; the newest sales come first.
            strSql += "       AND TRUNC (BLOODBULKSALEMAST.BSD_SDATE) >= "
            strSql += "              TO_DATE (?, 'dd/MM/yyyy') "
            strSql += "       AND TRUNC (BLOODBULKSALEMAST.BSD_SDATE) <= TRUNC (SYSDATE) "
            strSql += "       AND BLOODBULKSALEMAST.MH_CODE = ? "
            strSql += " order by BLOODBULKSALEMAST.BSD_SDATE desc "
            CmdGet.CommandText = strSql
            CmdGet.Parameters.AddWithValue("", New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy"))
            CmdGet.Parameters.AddWithValue("", If(MhCode, ""))
            Using ODR As OleDbDataReader = CmdGet.ExecuteReader
                dt.Load(ODR)
            End Using
            Return dt
        Catch ex As Exception
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdGet.Dispose()
            Odcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns "Y" when at least one stock detail row for this segment number and hospital code has
    ''' a header matched through BCSD_HEADERCODE = BCSH_PROCESSCODE. It returns "N" when none does
    ''' and Nothing on error, always as an Object. Example: a count of 0 gives sign(0) = 0 and so
    ''' 'N', while a count of 2 gives sign(-2) = -1 and so 'Y'.
    ''' </summary>
    Public Function ConfirmWhetherSegementNumExists(ByVal SegmentNum As String, ByVal MHCODE As String, Optional ByVal BleedCode As String = "")
        Dim BloodBankSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim ODCon As New OleDbConnection
        Dim strSql As String = ""
        Try
            ODCon.ConnectionString = BloodBankSettings.GetConnectionString
            ODCon.Open()
            cmd.Connection = ODCon
            strSql = "select decode(sign(0-count(*)),-1,'Y','N') Result " & _
            " from BloodComponentStockDetail, BloodComponentStockHeader where BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE =BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE and BloodComponentStockDetail.BCSD_SEGMENTNO=? and BloodComponentStockDetail.MH_CODE=?"
            ' The parameters are added before the SQL text is complete. This works because "?"
            ' binds by position and the optional third placeholder is appended together with its
            ' parameter.
            cmd.Parameters.AddWithValue("", Trim(SegmentNum))
            cmd.Parameters.AddWithValue("", If(MHCODE, ""))
            ' When BleedCode is given, rows whose header has that bleed code are not counted, so
            ' "Y" then means the segment number appears under some other bleed code.
            If BleedCode.Trim.Length > 0 Then
                strSql = strSql & " and BLOODCOMPONENTSTOCKHEADER.BCSH_BLEEDCODE<>?"
                cmd.Parameters.AddWithValue("", Trim(BleedCode))
            End If
            cmd.CommandText = strSql
            Dim obj
            obj = cmd.ExecuteScalar

            Return obj

        Catch ex As Exception
            BloodBankSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ODCon.Dispose()
        End Try
    End Function
End Class
