' Loads one goods-receipt record and its line items from an OLE DB database into a master DTO that
' carries a nested detail list. The single method opens a connection from the AppSettings
' connection string and runs two queries in order on one command, both bound to the same serial
' number. The first query reads the detail rows joined to the master and item tables; the second
' reads the master row joined to users. Each column is copied with a DBNull fallback. Any
' exception is logged and turned into a Nothing result, and the Finally block always disposes the
' command and connection.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.FrameWork
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL

#Region "Stock Transfer to MMC"

    ''' <summary>
    ''' Returns the filled master DTO for the given GRC_SLNO, or Nothing if anything throws,
    ''' including when no master row exists. The detail list is read first and attached to the
    ''' master DTO at the end.
    ''' </summary>
    Public Function LoadTemperoryGrn(ByVal GrcSLNO As String) As TemporaryGrnMasterDTO
        ' Used for two things here: it supplies the connection string, and it writes the error log
        ' in the Catch block.
        Dim oAppSetting As New AppSettings

        Dim trans As OleDbTransaction
        ' The command and connection are created outside the Try so that the Finally block can
        ' dispose them on every path, including the early Return statements.
        Dim cmdrtl As New System.Data.OleDb.OleDbCommand
        Dim connrtl As New System.Data.OleDb.OleDbConnection
        Dim sTrtl As String = ""
        ' Holds the master query result. Only its first row is read.
        Dim dtTemporaryGRN As New DataTable
        ' Holds the detail query result. It gets one row per GRNDETL line that has a matching
        ' MEDDESC item.
        Dim dtTemporaryGRNDetails As New DataTable


        Dim oTemporaryGRNMasterDTO As New TemporaryGrnMasterDTO
        Dim oTemporaryGRNDetailsDTO As TemporaryGrnDetailsDTO
        ' This list is filled by the loop below and attached to the master DTO as ListDetailDTO.
        Dim oTemporaryGrnDetailsDTOList As New List(Of TemporaryGrnDetailsDTO)
        Try

            connrtl.ConnectionString = oAppSetting.GetConnectionString()

            connrtl.Open()
            ' One command object serves both queries. It keeps its parameter between the two
            ' executions.
            cmdrtl.Connection = connrtl

            'Temporary GRN Load

            sTrtl = " select GRNDETL.*,NVL(GRNMAST.GRC_IGSTBILL,'N')GRC_IGSTBILL, MEDDESC.ITC_DESC, MEDDESC.ITC_ALIAS,  MEDDESC.ITC_HSNCODE," &
                " CASE WHEN GRNDETL.GRC_TYPE='P' THEN (SELECT PO_NO FROM pordmast WHERE pordmast.POC_SLNO=GRNDETL.GRC_DOCNO) ELSE '' END PO_NO," &
                " CASE WHEN GRNDETL.GRC_TYPE='P' THEN (SELECT to_char(POD_DATE,'dd/MM/yyyy')  FROM pordmast WHERE pordmast.POC_SLNO=GRNDETL.GRC_DOCNO) ELSE '' END PO_DATE "
            ' The comma joins are inner joins, so a detail row whose IT_CODE has no MEDDESC entry
            ' is dropped. NVL forces GRC_IGSTBILL to 'N' when the master value is null. The PO
            ' number and PO date come from correlated subqueries on pordmast only when GRC_TYPE is
            ' 'P'. The date is returned as dd/MM/yyyy text, not as a date value.
            sTrtl = sTrtl & "  from  GRNDETL,GRNMAST,MEDDESC" _
                & " where GRNMAST.GRC_SLNO=?" _
                & " AND MEDDESC.IT_CODE=GRNDETL.IT_CODE and GRNMAST.GRC_SLNO=GRNDETL.GRC_SLNO"

            cmdrtl.CommandText = sTrtl
            ' OLE DB binds "?" placeholders by position, not by name, so the order in which
            ' parameters are added is what counts. This single parameter is also reused by the
            ' master query, which likewise has exactly one placeholder.
            cmdrtl.Parameters.AddWithValue("GrcSLNO", GrcSLNO)
            ' The Using block closes the reader before the second ExecuteReader runs on the same
            ' command and connection.
            Using dr As OleDbDataReader = cmdrtl.ExecuteReader
                dtTemporaryGRNDetails.Load(dr)
            End Using


            ' If the query returns no rows, the loop is skipped and the master still gets an empty
            ' list rather than Nothing.
            For irowCount As Integer = 0 To dtTemporaryGRNDetails.Rows.Count - 1
                oTemporaryGRNDetailsDTO = New TemporaryGrnDetailsDTO
                ' IIf evaluates both branches before it chooses one, so a column name that is
                ' missing from the result set throws here even when the value is not null. That
                ' exception sends the whole call to the Catch block and the method returns
                ' Nothing. Text columns fall back to "", numeric columns to 0, and date columns to
                ' Nothing.
                oTemporaryGRNDetailsDTO.GR_NO = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GR_NO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GR_NO"))
                oTemporaryGRNDetailsDTO.GRC_CANCEL = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_CANCEL")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_CANCEL"))
                oTemporaryGRNDetailsDTO.GRC_DOCNO = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_DOCNO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_DOCNO"))
                oTemporaryGRNDetailsDTO.GRC_DOCTYPE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_DOCTYPE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_DOCTYPE"))
                oTemporaryGRNDetailsDTO.GRC_SLNO = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_SLNO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_SLNO"))
                ' The GRC_MHCODE column is mapped to the HoCode property.
                oTemporaryGRNDetailsDTO.HoCode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_MHCODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_MHCODE"))
                oTemporaryGRNDetailsDTO.GRC_TAXONMRP = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_TAXONMRP")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_TAXONMRP"))
                oTemporaryGRNDetailsDTO.GRC_TYPE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_TYPE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_TYPE"))
                oTemporaryGRNDetailsDTO.GRD_DATE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRD_DATE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRD_DATE"))

                ' A null document date becomes Nothing rather than "", so the property is left at
                ' its type's default.
                oTemporaryGRNDetailsDTO.GRD_DOCDT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRD_DOCDT")), Nothing, dtTemporaryGRNDetails.Rows(irowCount).Item("GRD_DOCDT"))
                oTemporaryGRNDetailsDTO.GRN_ACTFREE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_ACTFREE")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_ACTFREE"))


                oTemporaryGRNDetailsDTO.GRN_ACTQTY = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_ACTQTY")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_ACTQTY"))
                oTemporaryGRNDetailsDTO.GRN_BCQOH = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_BCQOH")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_BCQOH"))
                oTemporaryGRNDetailsDTO.GRN_DISAMT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_DISAMT")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_DISAMT"))
                oTemporaryGRNDetailsDTO.GRN_DISPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_DISPER")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_DISPER"))
                oTemporaryGRNDetailsDTO.GRN_FREE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_FREE")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_FREE"))
                oTemporaryGRNDetailsDTO.GRN_MRKFREE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_MRKFREE")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_MRKFREE"))
                oTemporaryGRNDetailsDTO.GRN_QOH = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_QOH")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_QOH"))
                oTemporaryGRNDetailsDTO.GRN_QTY = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_QTY")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_QTY"))
                oTemporaryGRNDetailsDTO.GRN_RATE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_RATE")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_RATE"))
                oTemporaryGRNDetailsDTO.GRN_TAXAMT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXAMT")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXAMT"))
                oTemporaryGRNDetailsDTO.GRN_TAXPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXPER")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXPER"))
                oTemporaryGRNDetailsDTO.ItemCode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("IT_CODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("IT_CODE"))
                oTemporaryGRNDetailsDTO.BatchNo = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_BATCHNO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_BATCHNO"))
                oTemporaryGRNDetailsDTO.ITC_FLAG = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_FLAG")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_FLAG"))
                oTemporaryGRNDetailsDTO.FreeType = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_FRETYPE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_FRETYPE"))

                oTemporaryGRNDetailsDTO.MrpType = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_MRPTYPE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_MRPTYPE"))
                oTemporaryGRNDetailsDTO.GRN_TAXPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXPER")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("GRN_TAXPER"))
                oTemporaryGRNDetailsDTO.PurType = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_PURTYPE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_PURTYPE"))
                oTemporaryGRNDetailsDTO.ITC_SLNO = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_SLNO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_SLNO"))
                oTemporaryGRNDetailsDTO.ITC_TMP = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_TMP")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_TMP"))
                oTemporaryGRNDetailsDTO.ExpDate = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITD_EXPDATE")), Nothing, dtTemporaryGRNDetails.Rows(irowCount).Item("ITD_EXPDATE"))
                oTemporaryGRNDetailsDTO.ITN_MRP = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_MRP")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_MRP"))
                oTemporaryGRNDetailsDTO.ITN_ORIGINALMRP = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_ORIGINALMRP")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_ORIGINALMRP"))
                oTemporaryGRNDetailsDTO.Pack = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_PACK")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_PACK"))
                oTemporaryGRNDetailsDTO.Strip = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_STRIP")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("ITN_STRIP"))
                oTemporaryGRNDetailsDTO.BatchRequired = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("MCC_BATCHRQD")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("MCC_BATCHRQD"))
                ' A null barcode falls back to 0, unlike the item and batch codes, which fall back
                ' to "".
                oTemporaryGRNDetailsDTO.PDN_BARCODE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("PDN_BARCODE")), 0, dtTemporaryGRNDetails.Rows(irowCount).Item("PDN_BARCODE"))
                oTemporaryGRNDetailsDTO.StoreCode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ST_CODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ST_CODE"))
                oTemporaryGRNDetailsDTO.SupplierCode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("SU_CODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("SU_CODE"))
                oTemporaryGRNDetailsDTO.TaxCode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("TX_CODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("TX_CODE"))
                oTemporaryGRNDetailsDTO.ItemDesc = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_DESC")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_DESC"))
                ' Because of the NVL in the query, this value is 'N' rather than DBNull when the
                ' master flag is empty, so the "" fallback does not come from a null master flag.
                oTemporaryGRNDetailsDTO.GRC_IGSTBILL = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_IGSTBILL")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GRC_IGSTBILL"))

                ' These GST columns come through GRNDETL.* and fall back to "" when null.
                oTemporaryGRNDetailsDTO.GDN_IGSTPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_IGSTPER")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_IGSTPER"))
                oTemporaryGRNDetailsDTO.GDN_IGSTAMT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_IGSTAMT")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_IGSTAMT"))
                oTemporaryGRNDetailsDTO.GDN_CGSTPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_CGSTPER")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_CGSTPER"))
                oTemporaryGRNDetailsDTO.GDN_CGSTAMT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_CGSTAMT")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_CGSTAMT"))
                oTemporaryGRNDetailsDTO.GDN_SGSTPER = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_SGSTPER")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_SGSTPER"))
                oTemporaryGRNDetailsDTO.GDN_SGSTAMT = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_SGSTAMT")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("GDN_SGSTAMT"))
                oTemporaryGRNDetailsDTO.ItemAlias = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_ALIAS")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_ALIAS"))
                oTemporaryGRNDetailsDTO.ItemHSNcode = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_HSNCODE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("ITC_HSNCODE"))
                ' PO_NO is only filled when GRC_TYPE is 'P' and a matching pordmast row exists.
                ' Otherwise the query yields an empty or null value.
                oTemporaryGRNDetailsDTO.PONO = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("PO_NO")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("PO_NO"))
                ' PODATE receives the dd/MM/yyyy text produced by to_char, not a date. For
                ' example, a purchase date on the 5th of March of any year arrives as "05/03/"
                ' followed by the year.
                oTemporaryGRNDetailsDTO.PODATE = IIf(IsDBNull(dtTemporaryGRNDetails.Rows(irowCount).Item("PO_DATE")), "", dtTemporaryGRNDetails.Rows(irowCount).Item("PO_DATE"))

                oTemporaryGrnDetailsDTOList.Add(oTemporaryGRNDetailsDTO)
            Next

            ' The (+) marker makes USERS an outer join. The master row is still returned when
            ' US_CODE has no matching user, and in that case USC_NAME and USC_REALNAME are null.
            sTrtl = "select GRNMAST.*,USERS.USC_NAME,USERS.USC_REALNAME from  GRNMAST,USERS" _
                & " where GRNMAST.GRC_SLNO=?   "
            sTrtl = sTrtl & " AND GRNMAST.US_CODE=USERS.US_CODE(+)"
            ' The parameter added for the detail query is still attached to the command, so this
            ' query binds the same GrcSLNO value to its single placeholder.
            cmdrtl.CommandText = sTrtl
            Using dr As OleDbDataReader = cmdrtl.ExecuteReader
                dtTemporaryGRN.Load(dr)
            End Using
            ' Every field reads Rows(0). If no master row matches, that access throws, the Catch
            ' block logs the error, and the method returns Nothing, even though the detail list
            ' may already have been built.
            With oTemporaryGRNMasterDTO
                ' The serial number is taken from the argument, not from the result row.
                .GrcSLNO = GrcSLNO
                .Usercode = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("US_CODE")), "", dtTemporaryGRN.Rows(0).Item("US_CODE"))
                ' Null delivery and GRN dates fall back to "" here, whereas the detail loop maps
                ' its GRD_DOCDT to Nothing.
                .GRD_DELDATE = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRD_DELDATE")), "", dtTemporaryGRN.Rows(0).Item("GRD_DELDATE"))
                .GRD_DATE = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRD_DATE")), "", dtTemporaryGRN.Rows(0).Item("GRD_DATE"))
                .GrnAmount = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRN_AMOUNT")), "", dtTemporaryGRN.Rows(0).Item("GRN_AMOUNT"))
                .SupplierCode = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("SU_CODE")), "", dtTemporaryGRN.Rows(0).Item("SU_CODE"))
                .StoreCode = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("ST_CODE")), "", dtTemporaryGRN.Rows(0).Item("ST_CODE"))
                .HoCode = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_MHCODE")), "", dtTemporaryGRN.Rows(0).Item("GRC_MHCODE"))
                .GRC_MFCODE = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_MFCODE")), "", dtTemporaryGRN.Rows(0).Item("GRC_MFCODE"))
                .GRC_FINYEAR = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_FINYEAR")), "", dtTemporaryGRN.Rows(0).Item("GRC_FINYEAR"))
                .GRC_DELNO = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_DELNO")), "", dtTemporaryGRN.Rows(0).Item("GRC_DELNO"))
                .GRC_CLOSED = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_CLOSED")), "", dtTemporaryGRN.Rows(0).Item("GRC_CLOSED"))
                .GRC_CANCEL = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_CANCEL")), "", dtTemporaryGRN.Rows(0).Item("GRC_CANCEL"))
                .GR_NO = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GR_NO")), "", dtTemporaryGRN.Rows(0).Item("GR_NO"))
                .GRC_IGSTBILL = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRC_IGSTBILL")), "", dtTemporaryGRN.Rows(0).Item("GRC_IGSTBILL"))

                ' The GST totals fall back to 0 when null, while the header text fields fall back
                ' to "".
                .GRN_SGSTAMT = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRN_SGSTAMT")), 0, dtTemporaryGRN.Rows(0).Item("GRN_SGSTAMT"))
                .GRN_CGSTAMT = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRN_CGSTAMT")), 0, dtTemporaryGRN.Rows(0).Item("GRN_CGSTAMT"))
                .GRN_IGSTAMT = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("GRN_IGSTAMT")), 0, dtTemporaryGRN.Rows(0).Item("GRN_IGSTAMT"))
                .UserName = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("USC_NAME")), "", dtTemporaryGRN.Rows(0).Item("USC_NAME"))
                .RealName = IIf(IsDBNull(dtTemporaryGRN.Rows(0).Item("USC_REALNAME")), "", dtTemporaryGRN.Rows(0).Item("USC_REALNAME"))
                ' The detail list built in the loop is attached here. Its order is whatever order
                ' the detail query returned, because that query has no ORDER BY.
                .ListDetailDTO = oTemporaryGrnDetailsDTOList
            End With
            Return oTemporaryGRNMasterDTO
        Catch exp As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ' The log entry records the declaring type, the method name, the exception message and
            ' the raw URL of the current HTTP request, together with the exception object itself.
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name _
                    & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                    & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, exp, "", "")
            ' Callers see the same Nothing for every failure, whether a bad connection, a missing
            ' column or a missing master row, so they must check for it before using the result.
            Return Nothing
        Finally

            ' Finally runs after either Return statement. Disposing the connection also closes it,
            ' so no connection stays open after the call.
            cmdrtl.Dispose()
            connrtl.Dispose()
        End Try
    End Function
#End Region

End Class
