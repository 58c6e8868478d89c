' Reads supplier quotation lines that are waiting to become purchase orders, saves them as
' purchase-order master and detail rows, and answers a few hospital, clinic and margin lookups. A
' caller loads a quotation's lines with GetPOConversionDetailListData and later passes the built
' DTOs to SavePOconversion. SavePOconversion writes every order in one transaction and then sets
' the quotation's TRANSFER flag to 'Y', which drops it from the first query's results. Every
' method other than SavePOconversion opens the class fields _sqlCon and _OleDbCommand and disposes
' both in its Finally block. SavePOconversion instead creates its own local connection, command
' and settings objects. On any exception the methods write the method name, message and current
' request URL to the settings log, then return Nothing, or False for the save.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.IO
Imports System.Data.DataTableExtensions
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns one row per quotation detail line for the given serial, joined to item description
    ''' and category; a quotation already converted gives an empty table, while Nothing means the
    ''' query failed.
    ''' </summary>
    Public Function GetPOConversionDetailListData(ByVal QUC_SLNO As String) As DataTable
        Dim strSQL As String = ""
        Dim DT_GET As New DataTable
        Try
            ' The connection string is set again on each call because the Finally block below
            ' disposes the shared connection every time.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = " SELECT MEDDESC.ITC_DESC, "
            strSQL += "QUOTATIONDETL.IT_CODE, "
            strSQL += "QUOTATIONDETL.QUN_RATE, "
            strSQL += "QUOTATIONDETL.QUN_NETUNITRATE NETFIGURE, "
            strSQL += "QUOTATIONMAST.SU_CODE, "
            strSQL += "QUOTATIONDETL.QUN_QTY, "
            strSQL += "QUOTATIONDETL.QUN_FREEQTY, "
            strSQL += "QUOTATIONDETL.QUN_TAXAMT, QUOTATIONDETL.TX_CODE, "
            strSQL += "QUOTATIONDETL.QUN_DISAMT, "
            strSQL += "QUOTATIONDETL.QUN_NETAMT, "
            strSQL += "QUOTATIONDETL.QUN_DISPER, "
            strSQL += "MEDCATEGORY.MCC_ALIAS, MEDDESC.MC_CODE, "
            strSQL += "QUOTATIONMAST.MANUF_QU_NO, "
            strSQL += "QUOTATIONMAST.QU_NO, "
            strSQL += "QUOTATIONDETL.QUN_MRP, "
            strSQL += "QUOTATIONMAST.QUC_SLNO "
            strSQL += "FROM QUOTATIONMAST, "
            strSQL += "QUOTATIONDETL, "
            strSQL += "MEDDESC, "
            strSQL += "MEDCATEGORY, "
            strSQL += "TAX "
            ' Tables are joined in the WHERE clause, so a detail line with no MEDDESC or
            ' MEDCATEGORY match is left out of the result.
            strSQL += "WHERE     QUOTATIONMAST.QUC_SLNO = QUOTATIONDETL.QUC_SLNO "
            strSQL += "AND QUOTATIONDETL.IT_CODE = MEDDESC.IT_CODE "
            strSQL += "AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            ' Doubling single quotes keeps the serial inside one SQL string literal.
            strSQL += "AND QUOTATIONMAST.QUC_SLNO = '" + Trim(QUC_SLNO).Replace("'", "''") + "' "
            ' The Oracle (+) marker makes TAX an outer join, so lines whose tax code has no TAX
            ' row still come back.
            strSQL += "AND QUOTATIONDETL.TX_CODE = TAX.TX_CODE(+) "
            ' NVL treats a missing TRANSFER value as 'N'; SavePOconversion sets 'Y', and after
            ' that this quotation no longer appears here.
            strSQL += "AND NVL (QUOTATIONMAST.TRANSFER, 'N') = 'N' "

            _OleDbCommand.CommandText = strSQL
            Using rdr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                ' Load copies every row into the table before the Using block closes the reader.
                DT_GET.Load(rdr)
            End Using
            Return DT_GET
        Catch ex As Exception
            ' The log message reads the raw URL from the current HTTP request, so the entry
            ' records which page triggered the failure.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Both shared objects are disposed after success and after failure alike.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves each master DTO as one PORDMAST row plus PORDDETL rows for its details, all inside one
    ''' transaction, and returns True only after commit. The generated serial and PO number are
    ''' written back into the DTOs, so the caller can read them afterwards; those values stay in the
    ''' DTOs even when the save rolls back.
    ''' </summary>
    Public Function SavePOconversion(_POmasterList As List(Of POconversionMastDto)) As Boolean
        ' Local objects are used here instead of the shared fields, so this connection and its
        ' transaction belong to this call alone.
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _sqlConnection As New OleDb.OleDbConnection
        Dim _dtConversionDetailList As New DataTable
        Dim _dtPORDMAST As New DataTable
        Dim _dtPORDDETL As New DataTable
        Dim _dtQUOTATIONMAST As New DataTable
        Dim Serial As Int64
        Dim PONum As Int64
        Dim PSerialObject As Object
        Dim PNumObject As Object
        Dim strSQL As String = ""
        Dim TranSection As OleDb.OleDbTransaction = Nothing
        Try

            Dim HoCode As String
            Dim CodeHoStore As String
            _sqlConnection.ConnectionString = _AppSettings.GetConnectionString()
            _sqlConnection.Open()
            _OleDbCommand.Connection = _sqlConnection
            TranSection = _sqlConnection.BeginTransaction()
            ' Every later command, including the two number lookups, runs inside this transaction.
            _OleDbCommand.Transaction = TranSection
            ' The head-office code and store counter come from the web session, with quotes
            ' doubled before they go into SQL text.
            HoCode = Trim(System.Web.HttpContext.Current.Session("HoCode")).Replace("'", "''")
            CodeHoStore = Trim(System.Web.HttpContext.Current.Session("StoreCounter")).Replace("'", "''")

            ' FB_LAST_POSLNO is asked for a serial for this year and head office; if it returns
            ' null, NVL builds head office code plus the last two digits of the year plus
            ' '000001'.
            strSQL = "SELECT NVL(FB_LAST_POSLNO('" & Now.Year & "','" & HoCode & "'),('" & HoCode & "'||'" & Microsoft.VisualBasic.Right(Now.Year.ToString(), 2) & "'||'000001')) FROM DUAL"
            _OleDbCommand.CommandText = strSQL
            PSerialObject = _OleDbCommand.ExecuteScalar()
            ' This check catches a query that returns no row at all.
            If IsNothing(PSerialObject) Then
                Throw New Exception("Unable to create serial#")
            End If
            ' Only the last six characters are the running counter; for example, a serial
            ' "AB25000041" gives Serial = 41.
            Serial = Convert.ToInt64(Microsoft.VisualBasic.Right(PSerialObject.ToString(), 6))

            ' GEN_PORDERNO supplies the next PO number for the store counter, and a null result
            ' falls back to '000001', which gives PONum = 1.
            strSQL = "SELECT NVL(GEN_PORDERNO('" & CodeHoStore & "'),'000001')  FROM DUAL"
            _OleDbCommand.CommandText = strSQL
            PNumObject = _OleDbCommand.ExecuteScalar()
            If IsNothing(PNumObject) Then
                Throw New Exception("Unable to create PO#")
            End If
            PONum = Convert.ToInt64(PNumObject.ToString())

            ' Each master takes the current serial and PO number, and both are advanced at the
            ' bottom of the loop, so masters in one list get consecutive numbers.
            For Each item As POconversionMastDto In _POmasterList

                ' The numbers are written into the DTO before the insert so that the detail loop
                ' below can copy them.
                item.POMserial = PSerialObject.ToString()
                item.POMnum = PONum

                strSQL = " INSERT INTO PORDMAST (POD_DATE, "
                strSQL += "SU_CODE, "
                strSQL += "POC_TYPE, "
                strSQL += "POC_REPNAME, "
                strSQL += "POC_CANCEL, "
                strSQL += "PON_AMOUNT, "
                strSQL += "POC_CLOSE, "
                strSQL += "POC_SLNO, "
                strSQL += "PO_NO, "
                strSQL += "US_CODE, "
                strSQL += "POC_FINYEAR, "
                strSQL += "ST_CODE, "
                strSQL += "POC_DELIVERY, "
                strSQL += "POC_PAYMENT, "
                strSQL += "POC_REMARK, "
                strSQL += "POC_DISPATCH, "
                strSQL += "POC_BUDGET, "
                strSQL += "PUR_PATH, "
                strSQL += "MF_CODE, "
                strSQL += "POC_REFNO, "
                strSQL += "POC_QUOTNO, "
                strSQL += "POC_ENQUIRYNO, "
                strSQL += "POD_QUOT_DATE, "
                strSQL += "POD_ENQUIRY_DATE, "
                strSQL += "PDN_EXRATE, "
                strSQL += "PON_CESS, "
                strSQL += "PON_TAXAMT, "
                strSQL += "POC_MHCODE, "
                strSQL += "POD_VALIDUPTO, "
                strSQL += "POD_EDD, "
                strSQL += "POC_TERMS) "

                ' The date part comes from the DTO, formatted with the invariant culture to match
                ' the TO_DATE mask, and the time part is the current clock time.
                strSQL += "VALUES (TO_DATE('" & item.POMdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL += "'" & Trim(item.POMSupplierCode).Replace("'", "''") & "', " 'SU_CODE,
                strSQL += "'" & Trim(item.POMtype).Replace("'", "''") & "', " 'POC_TYPE,
                strSQL += "NULL, " 'POC_REPNAME,
                strSQL += "NULL, " 'POC_CANCEL,
                strSQL += "" & item.POMamount & ", " 'PON_AMOUNT,
                strSQL += "NULL, " 'POC_CLOSE,
                ' Serial and PO number come from the database lookups above, not from user input,
                ' and are inserted as text.
                strSQL += "'" & Trim(item.POMserial) & "', " 'POC_SLNO,
                strSQL += "'" & Trim(item.POMnum) & "', " 'PO_NO,
                strSQL += "'" & Trim(item.POMUser).Replace("'", "''") & "', " 'US_CODE,
                strSQL += "'" & Trim(item.POMFinanceYear).Replace("'", "''") & "', " 'POC_FINYEAR,
                strSQL += "'" & Trim(item.POMStoreCode).Replace("'", "''") & "', " 'ST_CODE,
                strSQL += "NULL, " 'POC_DELIVERY,
                strSQL += "'" & Trim(item.POMpayment).Replace("'", "''") & "', " 'POC_PAYMENT,
                strSQL += "NULL, " 'POC_REMARK,
                strSQL += "NULL, " 'POC_DISPATCH,
                strSQL += "NULL, " 'POC_BUDGET,
                strSQL += "NULL, " 'PUR_PATH,
                strSQL += "'" & Trim(item.POMmanufacturerCode).Replace("'", "''") & "', " 'MF_CODE,
                strSQL += "NULL, " 'POC_REFNO,
                strSQL += "NULL, " 'POC_QUOTNO,
                strSQL += "NULL, " 'POC_ENQUIRYNO,
                strSQL += "NULL, " 'POD_QUOT_DATE,
                strSQL += "NULL, " 'POD_ENQUIRY_DATE,
                strSQL += "NULL, " 'PDN_EXRATE
                ' Cess is always stored as zero on the master row.
                strSQL += "'0.000', " 'PON_CESS
                strSQL += "" & item.POMtaxAmount & ", " 'PON_TAXAMT
                strSQL += "'" & Trim(item.POMmhCode).Replace("'", "''") & "', " 'POC_MHCODE
                ' Valid-up-to gets the same treatment as the order date: DTO date plus current
                ' time.
                strSQL += "TO_DATE('" & item.POMvalidUpto.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss'), " 'POD_VALIDUPTO
                ' An unset date equals the default Date value (Nothing), and in that case POD_EDD
                ' is stored as NULL instead of a date.
                If (item.POMedDate <> Nothing) Then
                    strSQL += "TO_DATE('" & item.POMedDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss'), " 'POD_EDD
                Else
                    strSQL += "NULL, " 'POD_EDD
                End If
                strSQL += "NULL) " 'POC_TERMS
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.ExecuteNonQuery()

                ' Every detail row is tagged with its master's serial and PO number, which link it
                ' to the PORDMAST row just inserted.
                For Each data As POconversionDetailDto In item.POconversionDetailList

                    data.PODserial = item.POMserial
                    data.PODpoNum = item.POMnum

                    ' Columns and VALUES are matched by position, so any column added or moved
                    ' here must be moved in the VALUES list below as well.
                    strSQL = " INSERT INTO PORDDETL (IT_CODE, "
                    strSQL += "ITC_PURTYPE, "
                    strSQL += "PDN_QTY, " 'ITEM QTY
                    strSQL += "ITC_FRETYPE, "
                    strSQL += "PDN_FREE, " 'FOC QTY
                    strSQL += "PDN_RATE, " 'RATE
                    strSQL += "TX_CODE, " 'TAX CODE
                    strSQL += "PDN_DISPER, " 'DISCOUNT PERSENTAGE
                    strSQL += "PDN_DISAMT, " 'DISCOUNT AMOUNT
                    strSQL += "PDN_ORIGINALMRP, " 'MRP
                    strSQL += "T_DLYDATE, " 'EXPECTED DELIVERY DATE
                    strSQL += "PDN_VALUE, " 'NET TOTAL
                    strSQL += "POC_SLNO, " 'POC_SLNO
                    strSQL += "PDN_SUPQTY, "
                    strSQL += "POD_DATE, " 'DATE
                    strSQL += "PO_NO, " 'PONO
                    strSQL += "PDN_SUPFRQTY, "
                    strSQL += "POC_CANCEL, "
                    strSQL += "ITN_STRIP, "
                    strSQL += "PDN_TAXAMT, " 'TAX FIGURE
                    strSQL += "IN_NO, "
                    strSQL += "QU_NO, " 'QU_NO
                    strSQL += "ST_CODE, " 'STORE CODE
                    strSQL += "PDC_QUOTDOCNO, " 'MANUAL QUOT NO
                    strSQL += "PDN_MRP, "
                    strSQL += "PDN_ORDER, "
                    strSQL += "PDN_SPECIFICATION, "
                    strSQL += "PON_CESS, "
                    strSQL += "POC_MHCODE, " 'CLINIC
                    strSQL += "PON_PACK, "
                    strSQL += "PON_TAXPER, "
                    strSQL += "POC_TAXONMRP) "
                    ' Quantities, rates and amounts are sent as quoted text, trimmed, exactly as
                    ' the DTO holds them.
                    strSQL += "VALUES ('" + Trim(data.PODitem).Replace("'", "''") + "', " 'Item Code
                    strSQL += "NULL, "
                    strSQL += "'" + Trim(data.PODitemQty).Replace("'", "''") + "', " 'Item Qty
                    strSQL += "NULL, "
                    strSQL += "'" + Trim(data.PODfreeQty).Replace("'", "''") + "', " 'Free Qty
                    strSQL += "'" + Trim(data.PODitemRate).Replace("'", "''") + "', " 'Item Rate
                    strSQL += "'" + Trim(data.PODtaxCode).Replace("'", "''") + "', " 'Tax Code
                    strSQL += "'" + Trim(data.PODdisPer).Replace("'", "''") + "', " 'Discount Per
                    strSQL += "'" + Trim(data.PODdisAmount).Replace("'", "''") + "', " 'Discount Amt
                    strSQL += "'" + Trim(data.PODorgMRP).Replace("'", "''") + "', " 'Org MRP
                    ' A default (unset) delivery date is stored as NULL; otherwise the DTO date is
                    ' combined with the current time, as on the master.
                    If (data.PODtDelayDate <> Nothing) Then
                        strSQL += "TO_DATE('" & data.PODtDelayDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss'), "  'EDD
                    Else
                        strSQL += "NULL, "
                    End If
                    strSQL += "'" + Trim(data.PODvalue).Replace("'", "''") + "', " 'Value 
                    strSQL += "'" + Trim(data.PODserial) + "', " 'Po Serial
                    ' PDN_SUPQTY starts at zero.
                    strSQL += "'0.000', "
                    strSQL += "TO_DATE('" & data.PODdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss'), " 'Date
                    strSQL += "'" + Trim(data.PODpoNum) + "', " 'Po Num
                    ' PDN_SUPFRQTY starts at zero, POC_CANCEL is NULL, and ITN_STRIP is '0'.
                    strSQL += "'0.000', "
                    strSQL += "NULL, "
                    strSQL += "'0', "
                    strSQL += "'" + Trim(data.PODtaxAmount).Replace("'", "''") + "', " 'Tax Forgure
                    strSQL += "NULL, "
                    strSQL += "'" + Trim(data.PODquNum).Replace("'", "''") + "', " 'Quotation Num
                    strSQL += "'" + Trim(data.PODstoreCode).Replace("'", "''") + "', " 'Store Code
                    strSQL += "'" + Trim(data.PODquotDocNum).Replace("'", "''") + "', " 'Manual Quotation No
                    ' IN_NO gets NULL here, as PON_CESS later gets '0.000'; the NULLs run in
                    ' column order from PDN_MRP.
                    strSQL += "NULL, "
                    strSQL += "NULL, "
                    strSQL += "NULL, "
                    strSQL += "'0.000', "
                    strSQL += "'" + Trim(data.PODmhCode).Replace("'", "''") + "', " 'Clinic
                    strSQL += "NULL, "
                    strSQL += "NULL, "
                    strSQL += "NULL) "
                    _OleDbCommand.CommandText = strSQL
                    _OleDbCommand.ExecuteNonQuery()
                Next
                ' Setting TRANSFER to 'Y' hides the source quotation from
                ' GetPOConversionDetailListData, and because it runs inside the transaction, a
                ' rollback undoes it.
                strSQL = "UPDATE QUOTATIONMAST SET TRANSFER = 'Y' WHERE QUC_SLNO = '" + Replace(item.QUCSLNO_TransferUpdate, "'", "''") + "'"
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.ExecuteNonQuery()
                ' Both counters advance by one for the next master in the list.
                Serial = Serial + 1
                PONum = PONum + 1
                ' The new serial keeps the first four characters as its prefix and pads the
                ' counter to six digits; for example, "AB25000041" with Serial 42 becomes "AB25" &
                ' "000042" = "AB25000042".
                PSerialObject = Trim(Left(PSerialObject.ToString(), 4)) + Microsoft.VisualBasic.Right("000000" + Trim(Serial.ToString()), 6)
                PNumObject = PONum
            Next
            ' Commit happens only after every master, detail and quotation update has run, so a
            ' failure on any item rolls back the whole list.
            TranSection.Commit()
            _sqlConnection.Close()
            Return True
        Catch ex As Exception
            ' TranSection is still Nothing if opening the connection failed, and then there is
            ' nothing to roll back.
            If TranSection IsNot Nothing Then TranSection.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' False tells the caller that nothing was saved, and the reason is in the log written
            ' just above.
            Return False

        Finally
            ' Disposing the connection also closes it on the failure path, where the Close above
            ' was skipped.
            _OleDbCommand.Dispose()
            _sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the purchase-rate bands and margin percentages set up for one store, with NVL
    ''' turning null bounds or percentages into 0 so every cell holds a number.
    ''' </summary>
    Public Function GetMargineRanges(ByVal StCode As String) As DataTable
        Dim strSQL As String = ""
        Dim DT_GET As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSQL = " SELECT NVL (PRATEWISEITEMMARGIN.ITN_PRATEFROM, 0) ITN_PRATEFROM, "
            strSQL += "       NVL (PRATEWISEITEMMARGIN.ITN_PRATETO, 0) ITN_PRATETO, "
            strSQL += "       NVL (PRATEWISEITEMMARGIN.ITN_MARGINPERCENTAGE, 0) ITN_MARGINPERCENTAGE "
            strSQL += "  FROM PRATEWISEITEMMARGIN "
            ' StCode.Trim() is called directly, so a Nothing store code raises an exception, which
            ' the Catch block logs before returning Nothing.
            strSQL += " WHERE PRATEWISEITEMMARGIN.ST_CODE = '" + StCode.Trim().Replace("'", "''") + "' "
            _OleDbCommand.CommandText = strSQL
            Using rdr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                DT_GET.Load(rdr)
            End Using
            Return DT_GET
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns HOC_CENTRALHOSPITAL from the HOSPITAL table; ExecuteScalar gives the first column of
    ''' the first row, or Nothing if the table is empty.
    ''' </summary>
    Public Function GetMultiHospitalCheck(HoCode As String) As String
        Dim CentralHospital As String
        Dim strSQL As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The query has no WHERE clause, so the value comes from whichever row the database
            ' returns first.
            strSQL = "select HOC_CENTRALHOSPITAL from HOSPITAL "
            _OleDbCommand.CommandText = strSQL
            CentralHospital = _OleDbCommand.ExecuteScalar()
            Return CentralHospital
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads clinic codes and descriptions from MULTIHOSPITAL for selection lists.
    ''' </summary>
    Public Function GetClinic() As System.Data.DataTable
        Dim strSQL As String = ""
        Dim DT_GET As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' rownum <= 50 caps the result at fifty rows, and with no ORDER BY, which fifty come
            ' back is not fixed.
            strSQL = "select MH_CODE,MHC_DESC from MULTIHOSPITAL where rownum <=50   "
            _OleDbCommand.CommandText = strSQL
            Using rdr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                DT_GET.Load(rdr)
            End Using
            Return DT_GET
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the hospital name from the first HOSPITAL row returned.
    ''' </summary>
    Public Function GetSingleHospitalName() As String
        Dim HospitalName As String
        Dim strSQL As String = ""
        Dim DT_GET As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' initcap turns the stored name into words that start with a capital letter, for
            ' example "CITY CARE" becomes "City Care".
            strSQL = "select initcap(HOSPITAL.HOC_NAME) HOC_NAME  from hospital"
            _OleDbCommand.CommandText = strSQL
            HospitalName = _OleDbCommand.ExecuteScalar()
            Return HospitalName
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the MHC_CANCELREMFROMMASTER setting for one MULTIHOSPITAL code, or Nothing when no
    ''' row matches or the query fails.
    ''' </summary>
    Public Function GetCancelRemarkParameter(ByVal HoCode As String) As String
        Dim strSQL As String = ""
        Dim DT_GET As New DataTable
        Dim MHCCancelRemFromMaster As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The code is matched exactly after doubling quotes, and unlike the other lookups it
            ' is not trimmed first.
            strSQL = "SELECT MHC_CANCELREMFROMMASTER FROM MULTIHOSPITAL WHERE MH_CODE='" + Replace(HoCode, "'", "''") + "'"
            _OleDbCommand.CommandText = strSQL
            MHCCancelRemFromMaster = _OleDbCommand.ExecuteScalar()
            Return MHCCancelRemFromMaster
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


End Class
