' Saves a store return and reads back goods-receipt and store-return records through OLE DB, using
' SQL that relies on DUAL, SYSDATE, TO_DATE and rownum. Saving opens one transaction, gets a
' serial and a return number from database functions, writes the header row, checks stock and
' writes one detail row per line item, then calls a processing procedure and commits. A stock
' shortfall or an error rolls back the whole return. Each reader builds a SELECT with
' quote-doubled literals, loads the result into a DataTable and returns it, or returns Nothing
' after logging an exception. Saving uses local connection objects, while the readers use the
' instance's connection and command and dispose them at the end of each call.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Binds one positional value to the command. OLE DB matches "?" markers by order, not by name,
    ''' so callers must add values in the same order as the markers in the SQL. A Nothing value
    ''' becomes DBNull.Value, so an unset DTO property is stored as NULL. CObj gives both branches
    ''' of If the common type Object.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        command.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
    End Sub
    ''' <summary>
    ''' Returns True after a commit. Returns a message string after a stock rollback. Returns
    ''' Nothing when an exception is caught, because the Catch block has no Return. Only Mode "S"
    ''' writes anything; any other Mode commits an empty transaction and still returns True. The
    ''' header DTO's SmcSlno and SmNo are overwritten with the generated numbers, so the caller sees
    ''' them after the call.
    ''' </summary>
    Public Function SaveStoreReturn(ByVal StoreRetMastDto As StoreReturnMasterDTO, Optional ByVal Mode As String = "") As Object

        Dim _AppSettings As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim sqlTrans As OleDbTransaction
        Dim rowsAffected As Integer = 0
        Dim sResult As Decimal
        Dim AvlQty As Integer = 0, AvlMinClosQty As Integer = 0, ReqClosingQty As Integer = 0, iTotalAvlqty As Integer = 0
        Dim ActMargin As Decimal = 0.0, sfinyr As String
        Dim reqvalue As Integer = 0
        Dim iwn As Integer = 0
        Dim iTemp As Decimal = 0.0
        Dim iReturn As Integer = 0
        Dim sMsg As String
        Dim sSql As String = "", sSql1 As String = "", sSql2 As String = "", sSql3 As String = ""


        Try
            ' Uses a local connection and command rather than the instance fields, so this save
            ' does not share objects with the read methods below.
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            OleDbCommand.Connection = _sqlCon
            ' Everything after this point (header, details and procedure call) runs in this one
            ' transaction. That lets a single Rollback undo a partly written return.
            sqlTrans = _sqlCon.BeginTransaction
            OleDbCommand.Transaction = sqlTrans

            Dim row As Integer = 0

            If Mode <> "" And Mode = "S" Then

                With StoreRetMastDto

                    ' The serial comes from a database function given the current calendar year
                    ' and the hospital code. Apostrophes are doubled because the code is pasted
                    ' into the SQL as a literal.
                    sSql = " SELECT GEN_STRET_SLNO(" & Date.Now.Year & ",'" & Replace(.MultiHospitalCode, "'", "''") & "') FROM DUAL "
                    OleDbCommand.CommandText = sSql
                    ' ExecuteScalar's result is stored on the DTO so the detail rows below can
                    ' reuse the same serial and return number.
                    .SmcSlno = OleDbCommand.ExecuteScalar()

                    sSql = "SELECT GEN_STRET_NO('" & Replace(.StCode, "'", "''") & "') FROM DUAL "
                    OleDbCommand.CommandText = sSql
                    .SmNo = OleDbCommand.ExecuteScalar


                    ' The header has 17 columns but only 15 markers: SMC_CANCEL is fixed to 'N'
                    ' and SMD_DATE to the server's SYSDATE. The AddParameter calls must follow the
                    ' remaining 15 columns in order, for example OucType feeds OUC_STOCK.
                    sSql = " INSERT INTO STORERETMAST (OU_CODE, "
                    sSql += "                          SMC_RETURBY, "
                    sSql += "                          DO_CODE, "
                    sSql += "                          SMC_RECVDBY, "
                    sSql += "                          SMN_AMOUNT, "
                    sSql += "                          SMC_CANCEL, "
                    sSql += "                          US_CODE, "
                    sSql += "                          SMC_SLNO, "
                    sSql += "                          SMD_DATE, "
                    sSql += "                          SM_NO, "
                    sSql += "                          SMC_FINYEAR, "
                    sSql += "                          SMC_MARK, "
                    sSql += "                          SMC_TYPE, "
                    sSql += "                          OUC_STOCK, "
                    sSql += "                          ST_CODE, "
                    sSql += "                          SMC_MHCODE,SMC_ENTREMARKS) "

                    sSql += "     VALUES (?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             'N', "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             SYSDATE, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?,?) "

                    ' Clears values left over from earlier statements, because the same command
                    ' object runs every statement in this method.
                    OleDbCommand.Parameters.Clear()
                    AddParameter(OleDbCommand, .OuCode)
                    AddParameter(OleDbCommand, .RetBy)
                    AddParameter(OleDbCommand, .DoCode)
                    AddParameter(OleDbCommand, .RecBy)
                    AddParameter(OleDbCommand, .Amount)
                    AddParameter(OleDbCommand, .UserCode)
                    AddParameter(OleDbCommand, .SmcSlno)
                    AddParameter(OleDbCommand, .SmNo)
                    AddParameter(OleDbCommand, .SmcFinYr)
                    AddParameter(OleDbCommand, .SmcMark)
                    AddParameter(OleDbCommand, .SmcType)
                    AddParameter(OleDbCommand, .OucType)
                    AddParameter(OleDbCommand, .StCode)
                    AddParameter(OleDbCommand, .MultiHospitalCode)
                    AddParameter(OleDbCommand, .sEntryRemarks)
                    OleDbCommand.CommandText = sSql
                    row = OleDbCommand.ExecuteNonQuery()
                    OleDbCommand.Parameters.Clear()
                    ' Detail lines are written only when the header insert reported at least one
                    ' row. The processing procedure further down runs either way.
                    If row > 0 Then
                        ' Insert details
                        For Each dtl As StoreReturnDetMEDDTO In .StoreRetDetl

                            With dtl
                                ' Stock for the item is looked up on every line. Its result is
                                ' only compared for lines marked Stockable "Y"; other lines are
                                ' inserted without a stock check.
                                sResult = GetitnqtyInpststockStockReturn(StoreRetMastDto.StCode, .ItCode, StoreRetMastDto.OuCode)
                                If .Stockable = "Y" Then
                                    ' A result of zero or less rejects the line. A smaller
                                    ' positive stock than the requested quantity rejects it with a
                                    ' different message. For example, stock 5 with Qty "8" returns
                                    ' the second message, while Qty "5" passes because equality is
                                    ' allowed. Either rejection rolls back the header and any
                                    ' detail rows already inserted for this return.
                                    If (sResult <= 0) Then
                                        sqlTrans.Rollback()

                                        Return "Insufficient Quantity on Item:  " & Trim(.ItName) & ", Batch:" & Trim(.Batchno)
                                    ElseIf sResult < Val(.Qty) Then
                                        sqlTrans.Rollback()

                                        Return "Quantity Must Be Less Than Stock Quantity"
                                    End If
                                End If
                                ' 34 columns with 32 markers: SMD_DATE is SYSDATE and SMC_CANCEL
                                ' is 'N'. ITD_DOCDT and ITD_EXPDATE go through TO_DATE with
                                ' 'dd/MM/yyyy', so the values bound for them must be strings in
                                ' that format.
                                sSql = " INSERT INTO STORERETDETL (IT_CODE, "
                                sSql += "                          ITC_BATCHNO, "
                                sSql += "                          SDN_QTY, "
                                sSql += "                          OU_CODE, "
                                sSql += "                          OUC_STOCK, "
                                sSql += "                          SM_NO, "
                                sSql += "                          SMC_SLNO, "
                                sSql += "                          SMD_DATE, "
                                sSql += "                          ITC_DOCNO, "
                                sSql += "                          ITD_DOCDT, "
                                sSql += "                          ITC_DOCTYPE, "
                                sSql += "                          ITN_PRATE, "
                                sSql += "                          ITC_PURTYPE, "
                                sSql += "                          ITN_MRP, "
                                sSql += "                          ITN_ACTMRP, "
                                sSql += "                          ITC_MRPTYPE, "
                                sSql += "                          ITN_STRIP, "
                                sSql += "                          ITC_SLNO, "
                                sSql += "                          MCC_STOCKABLE, "
                                sSql += "                          MCC_BATCHRQD, "
                                sSql += "                          ITD_EXPDATE, "
                                sSql += "                          SDN_QOH, "
                                sSql += "                          SDN_AMOUNT, "
                                sSql += "                          SMC_CANCEL, "
                                sSql += "                          SU_CODE, "
                                sSql += "                          ITN_PACK, "
                                sSql += "                          TX_CODE, "
                                sSql += "                          TXN_SALPER, "
                                sSql += "                          SMC_MARK, "
                                sSql += "                          SMC_TYPE, "
                                sSql += "                          SIC_SLNO, "
                                sSql += "                          ST_CODE, "
                                sSql += "                          PDN_BARCODE, "
                                sSql += "                          SDC_MHCODE) "
                                sSql += "     VALUES (?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             SYSDATE, "
                                sSql += "             ?, "
                                sSql += "             TO_DATE(?,'dd/MM/yyyy'), "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "              TO_DATE(?,'dd/MM/yyyy'), "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             'N', "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?, "
                                sSql += "             ?) "

                                OleDbCommand.Parameters.Clear()
                                AddParameter(OleDbCommand, .ItCode)
                                AddParameter(OleDbCommand, .Batchno)
                                AddParameter(OleDbCommand, .Qty)
                                ' Outlet, stock, return number, serial, mark, type and store code
                                ' are copied from the header DTO, so every detail row carries the
                                ' same keys as its header row.
                                AddParameter(OleDbCommand, StoreRetMastDto.OuCode)
                                AddParameter(OleDbCommand, StoreRetMastDto.OucType)
                                AddParameter(OleDbCommand, StoreRetMastDto.SmNo)
                                AddParameter(OleDbCommand, StoreRetMastDto.SmcSlno)
                                AddParameter(OleDbCommand, .DocNo)
                                ' Formats the document date as dd/MM/yyyy text to match the
                                ' TO_DATE mask in the SQL.
                                AddParameter(OleDbCommand, (New ClassDbFunctions()).GetDateString(.DocDate, "dd/MM/yyyy"))
                                AddParameter(OleDbCommand, .DocType)
                                AddParameter(OleDbCommand, .PRate)
                                AddParameter(OleDbCommand, .PurType)
                                AddParameter(OleDbCommand, .Mrp)
                                AddParameter(OleDbCommand, .ActMarp)
                                AddParameter(OleDbCommand, .MrpType)
                                AddParameter(OleDbCommand, .StripQty)
                                AddParameter(OleDbCommand, .ItcSlno)
                                AddParameter(OleDbCommand, .Stockable)
                                AddParameter(OleDbCommand, .BatchRqd)
                                AddParameter(OleDbCommand, (New ClassDbFunctions()).GetDateString(.ExpDate, "dd/MM/yyyy"))
                                AddParameter(OleDbCommand, .Qoh)
                                AddParameter(OleDbCommand, .Amount)
                                AddParameter(OleDbCommand, .SuCode)
                                AddParameter(OleDbCommand, .PackQty)
                                AddParameter(OleDbCommand, .TaxCode)
                                AddParameter(OleDbCommand, .TaxSalPer)
                                AddParameter(OleDbCommand, StoreRetMastDto.SmcMark)
                                AddParameter(OleDbCommand, StoreRetMastDto.SmcType)
                                AddParameter(OleDbCommand, .SicSlno)
                                AddParameter(OleDbCommand, StoreRetMastDto.StCode)
                                AddParameter(OleDbCommand, .Barcode)
                                ' The hospital code here is taken from the detail line, not from
                                ' the header DTO as in the header insert.
                                AddParameter(OleDbCommand, .MultiHospitalCode)
                                OleDbCommand.CommandText = sSql
                                rowsAffected = OleDbCommand.ExecuteNonQuery()
                                OleDbCommand.Parameters.Clear()

                            End With

                        Next
                    End If

                    ' Runs the procedure as an anonymous PL/SQL block with the server date and the
                    ' outlet code. Because it runs on the same transaction, its effects are
                    ' committed or rolled back together with the return.
                    sSql = "BEGIN PHAM_PROCESSDATE(SYSDATE,'" & Replace(.OuCode, "'", "''") & "'); " &
                        "END; "
                    OleDbCommand.CommandText = sSql
                    iWN = OleDbCommand.ExecuteNonQuery()

                End With

            End If

            ' Reached only when no stock check failed and no exception was raised. The early
            ' Returns above still pass through Finally, so the command and connection are disposed
            ' on every path.
            sqlTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' sqlTrans is still Nothing if the connection failed to open, so the rollback is
            ' skipped in that case.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            ' The log line reads HttpContext.Current.Request.RawUrl, so it depends on a current
            ' web request being present.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " , Exception: " & ex.Message _
                                       & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Disposing the connection also closes it, which covers the paths that return before
            ' Close is called.
            OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the goods-receipt header for one serial number and hospital code, both trimmed and
    ''' quote-doubled before being placed in the SQL. Returns an empty table when nothing matches,
    ''' or Nothing after logging an error.
    ''' </summary>
    Public Function GetTempGrnMastDetails(ByVal GRCSLNO As String, ByVal MHCODE As String) As DataTable
        Dim dt As New DataTable
        Dim ssql As String = ""
        Try
            ' Uses the instance's connection and command fields, which the Finally block disposes
            ' when this call ends.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ssql = " SELECT GRNMAST.GR_NO, "
            ssql += "       GRNMAST.GRD_DATE, "
            ssql += "       GRNMAST.SU_CODE, "
            ssql += "       GRNMAST.GRC_DELNO, "
            ssql += "       GRNMAST.GRD_DELDATE, "
            ssql += "       GRNMAST.GRN_AMOUNT, "
            ssql += "       GRNMAST.GRC_SLNO, "
            ssql += "       GRNMAST.GRC_CANCEL, "
            ssql += "       GRNMAST.US_CODE, "
            ssql += "       grnmast.grc_finyear, "
            ssql += "       GRNMAST.ST_CODE, "
            ssql += "       grnmast.grc_mhcode, "
            ssql += "       GRNMAST.GRC_MFCODE, "
            ' The supplier name and manufacturer description come from correlated scalar
            ' subqueries. A code with no matching row gives NULL in that column instead of
            ' dropping the header row.
            ssql += "       (SELECT SUPPLIER.SUC_NAME "
            ssql += "          FROM SUPPLIER "
            ssql += "         WHERE SUPPLIER.SU_CODE = GRNMAST.SU_CODE) "
            ssql += "          SUC_NAME, "
            ssql += "       (SELECT ""MEDMANUF"".""MFC_DESC"" "
            ssql += "          FROM ""MEDMANUF"" "
            ssql += "         WHERE MEDMANUF.MF_CODE = GRNMAST.GRC_MFCODE) "
            ssql += "          MFC_DESC "
            ssql += "  FROM GRNMAST "
            ssql += " WHERE GRNMAST.GRC_SLNO = '" & Replace(GRCSLNO.Trim, "'", "''") & "'  and grnmast.grc_mhcode='" & Replace(MHCODE.Trim, "'", "''") & "' "

            _OleDbCommand.CommandText = ssql


            ' DataTable.Load reads every row and builds the columns from the reader's schema,
            ' including the aliased SUC_NAME and MFC_DESC.
            Using dr = _OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " , Exception: " & ex.Message _
                                       & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the detail lines of one goods receipt together with item text from MEDDESC. The join
    ''' is an inner join on IT_CODE, so a line whose item has no MEDDESC row is left out.
    ''' </summary>
    Public Function GetTempGrnDatailDetails(ByVal GRCSLNO As String, ByVal MHCODE As String) As DataTable
        Dim dt As New DataTable
        Dim ssql As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ssql = " SELECT GRNDETL.ITC_BATCHNO, "
            ssql += "       GRNDETL.ITD_EXPDATE, "
            ssql += "       GRNDETL.ITC_PURTYPE, "
            ssql += "       GRNDETL.GRN_QTY, "
            ssql += "       GRNDETL.ITC_FRETYPE, "
            ssql += "       GRNDETL.GRN_FREE, "
            ssql += "       GRNDETL.GRN_RATE, "
            ssql += "       GRNDETL.GRN_TAXAMT, "
            ssql += "       GRNDETL.grn_disper, "
            ssql += "       GRNDETL.grn_disamt, "
            ssql += "       GRNDETL.ITC_MRPTYPE, "
            ssql += "       GRNDETL.ITN_MRP, "
            ssql += "       GRNDETL.ITN_ORIGINALMRP, "
            ssql += "       GRNDETL.ITN_STRIP, "
            ssql += "       GRNDETL.GRD_DATE, "
            ssql += "       GRNDETL.IT_CODE, "
            ssql += "       GRNDETL.GRC_TYPE, "
            ssql += "       GRNDETL.ITN_PACK, "
            ssql += "       GRNDETL.GRC_DOCNO, "
            ssql += "       GRNDETL.GRC_SLNO, "
            ssql += "       GRNDETL.GRD_DOCDT, "
            ssql += "       GRNDETL.GRN_TAXPER, "
            ssql += "       GRNDETL.TX_CODE, "
            ssql += "       GRNDETL.GRC_CANCEL, "
            ssql += "       GRNDETL.ITC_SLNO, "
            ssql += "       GRNDETL.ITC_FLAG, "
            ssql += "       GRNDETL.MCC_BATCHRQD, "
            ' Adds constant columns to the result: docno as ten spaces, and minexpdays, Saved and
            ' Removed as 0. They give each returned row these fields with a starting value.
            ssql += "       '          ' docno, "
            ssql += "       GRNDETL.GRN_MRKQTY, "
            ssql += "       GRNDETL.GRN_MRKFREE, "
            ssql += "       grndetl.su_Code, "
            ssql += "       GRNDETL.ST_CODE, "
            ssql += "       PDN_BARCODE, "
            ' NVL turns a missing margin into 0, so itn_margin is never NULL in the result.
            ssql += "       NVL (itn_margin, 0) itn_margin, "
            ssql += "       ITC_MRPLESS_STOCKVAL, "
            ssql += "       ITC_MARGINREQUIRED, "
            ssql += "       GRNDETL.grc_mhcode, "
            ssql += "       GRC_TAXONMRP, "
            ssql += "       0 minexpdays, "
            ssql += "       (SELECT TAX.TXC_DESC "
            ssql += "          FROM tax "
            ssql += "         WHERE TAX.TX_CODE = GRNDETL.TX_CODE) "
            ssql += "          TXC_DESC, "
            ssql += "          MEDDESC.ITC_ALIAS, "
            ssql += "          MEDDESC.ITC_DESC, "
            ' rownum numbers the rows 1, 2, 3 in the order they are fetched. There is no ORDER BY,
            ' so that order, and therefore Slno, is not fixed by the query.
            ssql += "          rownum Slno, "
            ssql += "          0 Saved, "
            ssql += "          0 Removed "
            ssql += "  FROM GRNDETL, MEDDESC "
            ssql += " WHERE     GRNDETL.IT_CODE = MEDDESC.IT_CODE "
            ssql += "       AND (GRNDETL.GRC_SLNO = '" & Replace(GRCSLNO.Trim, "'", "''") & "') "
            ssql += "       AND GRNDETL.grc_mhcode = '" & Replace(MHCODE.Trim, "'", "''") & "' "



            ' Both filter values were trimmed and had their apostrophes doubled above; a Nothing
            ' argument throws at Trim and the method returns Nothing.
            _OleDbCommand.CommandText = ssql

            Using dr = _OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " , Exception: " & ex.Message _
                                       & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists store-return headers for one store over an inclusive date range, optionally limited to
    ''' returns that contain a given item. Rows are ordered by return date, then return number.
    ''' </summary>
    Public Function GetStoreReturnList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal ToDate As Date, Optional ByVal itcode As String = "") As DataTable
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim Func As New ClassDbFunctions

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' DISTINCT is needed because the join to STORERETDETL gives one row per detail line.
            ' Only header-level columns are selected, so it folds those back to one row per
            ' return.
            sSql += "SELECT DISTINCT STORERETMAST.OU_CODE, "
            sSql += "  STORERETMAST.SM_NO, "
            sSql += "  STORERETMAST.SMC_SLNO, "
            sSql += "  STORERETMAST.SMD_DATE, "
            sSql += "  STORERETMAST.SMC_RETURBY, "
            sSql += "  STORERETMAST.SMC_RECVDBY, "
            sSql += "  STORERETMAST.SMN_AMOUNT, "
            sSql += "  STORERETMAST.SMC_CANCEL, "
            sSql += "  STORERETMAST.US_CODE, "
            sSql += "  STORERETMAST.SMC_FINYEAR, "
            sSql += "  STORERETMAST.SMC_MHCODE, "
            ' The hospital description comes from a scalar subquery, so a code without a
            ' MULTIHOSPITAL row yields NULL instead of dropping the return.
            sSql += "  (SELECT MULTIHOSPITAL.MHC_DESC "
            sSql += "  FROM MULTIHOSPITAL "
            sSql += "  WHERE MH_CODE=STORERETMAST.SMC_MHCODE "
            sSql += "  ) Hospital, "
            sSql += "  USERS.USC_NAME, "
            sSql += "  OUTLET.OUC_DESC,STORERETMAST.SMC_ENTREMARKS "
            sSql += "FROM STORERETMAST,STORERETDETL, "
            sSql += "  USERS , "
            sSql += "  OUTLET "
            ' USERS and OUTLET are inner-joined, so a return whose user or outlet code has no
            ' matching row does not appear.
            sSql += "WHERE  STORERETMAST.US_CODE          = USERS.US_CODE "
            sSql += "AND STORERETMAST.SMC_SLNO          = STORERETDETL.SMC_SLNO "
            sSql += "AND STORERETMAST.OU_CODE          =OUTLET.OU_CODE "
            sSql += "AND STORERETMAST.ST_CODE          = '" & Replace(StoreCode, "'", "''") & "' "
            ' The item filter is added only when itcode has text after trimming. A return then
            ' appears if any one of its detail lines has that item.
            If itcode.Trim.Length > 0 Then
                sSql += " AND STORERETDETL.IT_CODE          = '" & Replace(itcode, "'", "''") & "' "
            End If
            ' The range runs from 00:00:00 on fromDate to 23:59:59 on ToDate. For example, passing
            ' the same day for both returns that whole day, and a ToDate earlier than fromDate
            ' returns no rows.
            sSql = sSql & "  AND STORERETMAST.SMD_DATE >= TO_DATE ('" & Func.GetDateString(fromDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "        AND STORERETMAST.SMD_DATE <= TO_DATE ('" & Func.GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSql += "ORDER BY STORERETMAST.SMD_DATE, "
            sSql += "  STORERETMAST.SM_NO ASC"

            _OleDbCommand.CommandText = sSql

            Using ReadData = _OleDbCommand.ExecuteReader
                dt.Load(ReadData)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " , Exception: " & ex.Message _
                                       & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing, not an empty table, when the query fails, so they must test for
            ' Nothing before using the result.
            Return Nothing
        Finally
            ' Every reader disposes the instance's command and connection here, whether it
            ' returned data or failed.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
