' Reads and writes GRN records through OleDb against an Oracle database.
' GetTemperoryGrnMasterBySlNo loads one GRNMAST header, with its supplier name, into a
' TemporaryGrnMasterDTO and returns it in a one-item list. GenerateBarcode walks the detail lines
' of such a DTO. Each line that has no barcode yet gets a new one, which is recorded in PSTBARCODE
' and written back to GRNDETL. Each method opens its own connection from AppSettings, logs any
' exception through SaveTextToFile, returns Nothing on failure and disposes its command and
' connection in Finally.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Data.OleDb 'OleDbConnection, etc.
Imports System.Collections.Generic
Imports System.Web

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns a list holding one DTO built from the first matching row. It returns Nothing when
    ''' the query fails or finds no row, because reading Rows(0) of an empty table throws and the
    ''' Catch turns that into Nothing.
    ''' </summary>
    Public Function GetTemperoryGrnMasterBySlNo(ByVal GrcSLNO As String) As List(Of TemporaryGrnMasterDTO)
        Dim _Trans As OleDbTransaction
        Dim _appSettings As AppSettings = New AppSettings()
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand = New OleDbCommand()
        Dim _SqlConn As OleDbConnection = New OleDbConnection()
        Dim AgingDt As New DataTable()
        Dim TemperoryGrnMasterDTO As New TemporaryGrnMasterDTO()
        Dim TemperoryGrnMasterDTOlst As New List(Of Core.TemporaryGrnMasterDTO)
        Dim _Strsql As String = ""
        Try
            ' The connection string comes from AppSettings, and the connection lives only for this
            ' call.
            _SqlConn.ConnectionString = _appSettings.GetConnectionString()
            _SqlConn.Open()
            _SqlCmd.Connection = _SqlConn

            ' SUPPLIER is an inner join, so a header whose SU_CODE has no supplier row is not
            ' found. MEDMANUF uses an Oracle (+) outer join, so a missing manufacturer only leaves
            ' MFC_DESC null. NVL makes a null cancel flag or GST-supplier flag read as 'N'.
            _Strsql = " SELECT GRNMAST.GR_NO,GRNMAST.GRD_DATE, GRNMAST.SU_CODE,GRNMAST.GRN_IGSTAMT, "
            _Strsql += "   GRNMAST.GRN_CGSTAMT,GRNMAST.GRN_SGSTAMT,GRNMAST.GRC_IGSTBILL,"
            _Strsql += "       GRNMAST.GRC_DELNO,GRNMAST.GRD_DELDATE,GRNMAST.GRN_AMOUNT, "
            _Strsql += "       GRNMAST.GRC_SLNO,NVL(GRNMAST.GRC_CANCEL,'N')GRC_CANCEL,GRNMAST.US_CODE, "
            _Strsql += "       grnmast.grc_finyear,GRNMAST.ST_CODE,grnmast.grc_mhcode, "
            _Strsql += "       GRNMAST.GRC_MFCODE,SUPPLIER.SUC_NAME,MEDMANUF.MFC_DESC,NVL(GRNMAST.GRC_GSTSUPPLIER,'N')GRC_GSTSUPPLIER "
            _Strsql += "  FROM GRNMAST,SUPPLIER,MEDMANUF "
            _Strsql += " WHERE GRNMAST.SU_CODE=SUPPLIER.SU_CODE AND "
            _Strsql += " GRNMAST.GRC_MFCODE=MEDMANUF.MF_CODE(+) AND "
            _Strsql += " GRNMAST.GRC_SLNO = ? "

            _SqlCmd.CommandText = _Strsql
            ' The serial number is trimmed for the match, but the DTO below keeps GrcSLNO exactly
            ' as it was passed.
            _SqlCmd.Parameters.AddWithValue("?", GrcSLNO.Trim())

            _Dt = New DataTable()
            ' Loading into a DataTable lets the reader close before any field is mapped.
            Using _Dr As OleDbDataReader = _SqlCmd.ExecuteReader()
                _Dt.Load(_Dr)
            End Using
            ' Only the first row is mapped. Null columns become empty strings, except the three
            ' GST amounts, which become 0.
            With TemperoryGrnMasterDTO
                .GrcSLNO = GrcSLNO
                ' Usercode is set through the BarCodeDTO type of the same object, so this cast
                ' succeeds only while a TemporaryGrnMasterDTO is a BarCodeDTO.
                DirectCast(TemperoryGrnMasterDTO, BarCodeDTO).Usercode = If(IsDBNull(_Dt.Rows(0).Item("US_CODE")), "", _Dt.Rows(0).Item("US_CODE"))
                .GRD_DELDATE = If(IsDBNull(_Dt.Rows(0).Item("GRD_DELDATE")), "", _Dt.Rows(0).Item("GRD_DELDATE"))
                .GRD_DATE = If(IsDBNull(_Dt.Rows(0).Item("GRD_DATE")), "", _Dt.Rows(0).Item("GRD_DATE"))
                .GrnAmount = If(IsDBNull(_Dt.Rows(0).Item("GRN_AMOUNT")), "", _Dt.Rows(0).Item("GRN_AMOUNT"))
                .SupplierCode = If(IsDBNull(_Dt.Rows(0).Item("SU_CODE")), "", _Dt.Rows(0).Item("SU_CODE"))
                .StoreCode = If(IsDBNull(_Dt.Rows(0).Item("ST_CODE")), "", _Dt.Rows(0).Item("ST_CODE"))
                .HoCode = If(IsDBNull(_Dt.Rows(0).Item("GRC_MHCODE")), "", _Dt.Rows(0).Item("GRC_MHCODE"))
                .GRC_MFCODE = If(IsDBNull(_Dt.Rows(0).Item("GRC_MFCODE")), "", _Dt.Rows(0).Item("GRC_MFCODE"))
                .GRC_FINYEAR = If(IsDBNull(_Dt.Rows(0).Item("GRC_FINYEAR")), "", _Dt.Rows(0).Item("GRC_FINYEAR"))
                .GRC_DELNO = If(IsDBNull(_Dt.Rows(0).Item("GRC_DELNO")), "", _Dt.Rows(0).Item("GRC_DELNO"))
                .GRC_CANCEL = If(IsDBNull(_Dt.Rows(0).Item("GRC_CANCEL")), "", _Dt.Rows(0).Item("GRC_CANCEL"))
                .GR_NO = If(IsDBNull(_Dt.Rows(0).Item("GR_NO")), "", _Dt.Rows(0).Item("GR_NO"))
                .SupplierName = If(IsDBNull(_Dt.Rows(0).Item("SUC_NAME")), "", _Dt.Rows(0).Item("SUC_NAME"))
                .GRN_IGSTAMT = If(IsDBNull(_Dt.Rows(0).Item("GRN_IGSTAMT")), 0, _Dt.Rows(0).Item("GRN_IGSTAMT"))
                .GRN_CGSTAMT = If(IsDBNull(_Dt.Rows(0).Item("GRN_CGSTAMT")), 0, _Dt.Rows(0).Item("GRN_CGSTAMT"))
                .GRN_SGSTAMT = If(IsDBNull(_Dt.Rows(0).Item("GRN_SGSTAMT")), 0, _Dt.Rows(0).Item("GRN_SGSTAMT"))
                .GRC_IGSTBILL = If(IsDBNull(_Dt.Rows(0).Item("GRC_IGSTBILL")), "", _Dt.Rows(0).Item("GRC_IGSTBILL"))
                .GRC_GSTSUPPLIER = If(IsDBNull(_Dt.Rows(0).Item("GRC_GSTSUPPLIER")), "", _Dt.Rows(0).Item("GRC_GSTSUPPLIER"))
            End With

            TemperoryGrnMasterDTOlst.Add(TemperoryGrnMasterDTO)
            Return TemperoryGrnMasterDTOlst

        Catch ex As Exception
            If _Trans IsNot Nothing Then _Trans.Rollback()
            ' The log entry includes the raw URL of the current web request, so the method expects
            ' to run inside one.
            _appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection closes it whether the query succeeded or not.
            _SqlCmd.Dispose()
            _SqlConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the string "True" after every detail line has been processed, since the Boolean is
    ''' converted when assigned to the String; it returns Nothing after an exception. A line gets a
    ''' new barcode only when three conditions hold: GRNDETL has none for it, the store's GRN
    ''' parameters have PSC_BARCODE "Y", and PSTMEDSTOCK holds a 'G' row for this GRN, store and
    ''' item. Calling it again leaves lines that already have barcodes untouched.
    ''' </summary>
    Public Function GenerateBarcode(ByVal TempGRNMasterDTO As TemporaryGrnMasterDTO) As String
        Dim _appSettings As AppSettings = New AppSettings()
        Dim _resValue As String
        Dim _Strsql As String = ""
        Dim BatchListTable As New DataTable()
        Dim _SqlCmd As OleDbCommand = New OleDbCommand()
        Dim _SqlConn As OleDbConnection = New OleDbConnection()
        Try
            _SqlConn.ConnectionString = _appSettings.GetConnectionString()
            _SqlConn.Open()
            _SqlCmd.Connection = _SqlConn

            ' One command object is reused for every statement, so each step clears Parameters
            ' before adding its own. OleDb binds "?" markers by position, so the order of the Add
            ' calls must match the SQL.
            For Each TemporaryGrnDetailsDTO As TemporaryGrnDetailsDTO In TempGRNMasterDTO.ListDetailDTO
                With TemporaryGrnDetailsDTO

                    Dim StringValue As String = ""

                    ' Uses the same four-column key as the UPDATE further down, which identifies
                    ' one GRN detail line.
                    _Strsql = " SELECT  PDN_BARCODE FROM   GRNDETL  "
                    _Strsql += " WHERE     IT_CODE = ? "
                    _Strsql += "       AND GRC_TYPE = ? "
                    _Strsql += "       AND GRC_SLNO = ? "
                    _Strsql += "       AND ITC_SLNO = ? "

                    _SqlCmd.CommandText = _Strsql
                    _SqlCmd.Parameters.Clear()
                    _SqlCmd.Parameters.AddWithValue("?", .ItemCode.Trim())
                    _SqlCmd.Parameters.AddWithValue("?", If(CStr(.GRC_TYPE), ""))
                    _SqlCmd.Parameters.AddWithValue("?", TempGRNMasterDTO.GrcSLNO.Trim())
                    _SqlCmd.Parameters.AddWithValue("?", .ITC_SLNO.Trim())

                    ' A null barcode column counts as empty, so it leads on to generation. When no
                    ' row exists, ExecuteScalar gives Nothing, which VB also compares equal to "".
                    StringValue = If(IsDBNull(_SqlCmd.ExecuteScalar()), "", _SqlCmd.ExecuteScalar())
                    If (StringValue = "") Then

                        ''Storebatchno
                        Dim GrnParameters As DataTable = New DataTable()
                        ' GetGRNbasedParameters supplies the store's settings. Only the first
                        ' row's PSC_BARCODE flag is checked, and a Nothing or empty result skips
                        ' the line.
                        GrnParameters = GetGRNbasedParameters(.StoreCode.Trim())
                        If Not IsNothing(GrnParameters) AndAlso GrnParameters.Rows.Count > 0 Then
                            If GrnParameters.Rows(0).Item("PSC_BARCODE") = "Y" Then
                                ' Reads the stock rows posted by this GRN for the line's store and
                                ' item: document type 'G', with the GRN serial number as document
                                ' number. Sorting by earliest expiry decides which row is Rows(0)
                                ' below.
                                _Strsql = " SELECT  PSTMEDSTOCK.ITD_EXPDATE ,      "
                                _Strsql += "        PSTMEDSTOCK.IT_CODE ,          "
                                _Strsql += "        PSTMEDSTOCK.ITC_BATCHNO ,      "
                                _Strsql += "        PSTMEDSTOCK.ITN_MRP ,      "
                                _Strsql += "        PSTMEDSTOCK.ITN_STRIP ,     "
                                _Strsql += "        PSTMEDSTOCK.ITN_QTY ,       "
                                _Strsql += "        PSTMEDSTOCK.SU_CODE ,         "
                                _Strsql += "        PSTMEDSTOCK.ITC_DOCNO ,          "
                                _Strsql += "        PSTMEDSTOCK.ITD_DOCDT ,          "
                                _Strsql += "        PSTMEDSTOCK.ITC_DOCTYPE ,        "
                                _Strsql += "        PSTMEDSTOCK.ITC_SLNO ,          "
                                _Strsql += "        PSTMEDSTOCK.ITN_PRATE ,          "
                                _Strsql += "        PSTMEDSTOCK.ITN_PACK ,       "
                                _Strsql += "        PSTMEDSTOCK.TX_CODE ,       "
                                _Strsql += "        PSTMEDSTOCK.ITC_PURTYPE , "
                                _Strsql += "        PSTMEDSTOCK.ITC_MRPTYPE      "
                                _Strsql += "    FROM PSTMEDSTOCK       "
                                _Strsql += "    WHERE ( PSTMEDSTOCK.ITC_DOCNO = ? ) and   "
                                _Strsql += "        ( PSTMEDSTOCK.ITC_DOCTYPE ='G' )  and "
                                _Strsql += "        ( PSTMEDSTOCK.ST_CODE = ? )  and "
                                _Strsql += "        ( PSTMEDSTOCK.IT_CODE = ? )   "
                                _Strsql += "ORDER BY PSTMEDSTOCK.IT_CODE          ASC,     "
                                _Strsql += "            PSTMEDSTOCK.ITD_EXPDATE          ASC   "
                                _SqlCmd.CommandText = _Strsql
                                _SqlCmd.Parameters.Clear()
                                _SqlCmd.Parameters.AddWithValue("?", TempGRNMasterDTO.GrcSLNO.Trim())
                                _SqlCmd.Parameters.AddWithValue("?", .StoreCode.Trim())
                                _SqlCmd.Parameters.AddWithValue("?", .ItemCode.Trim())
                                BatchListTable = New DataTable()
                                Using dr As OleDbDataReader = _SqlCmd.ExecuteReader()
                                    BatchListTable.Load(dr)
                                End Using

                                If Not IsNothing(BatchListTable) And BatchListTable.Rows.Count > 0 Then
                                    ' last_barcode is a database function, called here with the
                                    ' database's current date; its result feeds the next
                                    ' statement.
                                    _Strsql = "SELECT last_barcode(SYSDATE) FROM DUAL "
                                    _SqlCmd.CommandText = _Strsql
                                    _SqlCmd.Parameters.Clear()
                                    Dim codetoInsert As Object = _SqlCmd.ExecuteScalar()

                                    ' Keeps characters 5 to 10 of the fetched value as a number,
                                    ' adds 1, and puts the application server's current year in
                                    ' front. For example, 2024000123 with year 2025 gives SUBSTR
                                    ' '000123', then 123 + 1 = 124, then 2025 || '124', which
                                    ' becomes 2025124. The year is written into the SQL text,
                                    ' while the fetched value is bound as the parameter.
                                    _Strsql = " SELECT TO_NUMBER (" & CStr(DateTime.Now.Year) & " || TO_CHAR (TO_NUMBER (SUBSTR (TO_CHAR (?), 5, 6)) + 1))  FROM DUAL "

                                    _SqlCmd.CommandText = _Strsql
                                    _SqlCmd.Parameters.Clear()
                                    _SqlCmd.Parameters.AddWithValue("?", If(codetoInsert, DBNull.Value))
                                    Dim codetoInsert1 As Object = _SqlCmd.ExecuteScalar()

                                    ' IT_TYPE is fixed to 'D' and EDIDATE to the database date.
                                    ' The user code comes from the session and is sent as null
                                    ' when the session has none.
                                    _Strsql = " INSERT INTO  PSTBARCODE  ( PDN_BARCODE ,   IT_CODE , ITC_DOCTYPE , "
                                    _Strsql += "                           ITC_DOCNO , ITC_SLNO , IT_TYPE , "
                                    _Strsql += "                           STCODE , USCODE ,EDIDATE ) "

                                    _Strsql += "     VALUES (?, ?, ?, "
                                    _Strsql += "             ?, ?, 'D', "
                                    _Strsql += "             ?, ?,SYSDATE) "
                                    _SqlCmd.CommandText = _Strsql
                                    _SqlCmd.Parameters.Clear()
                                    _SqlCmd.Parameters.AddWithValue("?", If(codetoInsert1, DBNull.Value))
                                    _SqlCmd.Parameters.AddWithValue("?", .ItemCode.Trim())
                                    ' Only the first stock row is used. BatchListTable is
                                    ' reloaded for each line with the current item's rows.
                                    _SqlCmd.Parameters.AddWithValue("?", BatchListTable.Rows(0)("ITC_DOCTYPE"))
                                    _SqlCmd.Parameters.AddWithValue("?", BatchListTable.Rows(0)("ITC_DOCNO"))
                                    _SqlCmd.Parameters.AddWithValue("?", BatchListTable.Rows(0)("ITC_SLNO"))
                                    _SqlCmd.Parameters.AddWithValue("?", .StoreCode.Trim())
                                    _SqlCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), DBNull.Value))
                                    _SqlCmd.ExecuteNonQuery()
                                    ' Writes the same new code back to the detail line, so the
                                    ' lookup at the top of the loop finds it on later calls.
                                    _Strsql = " UPDATE GRNDETL "
                                    _Strsql += "   SET PDN_BARCODE = ? "
                                    _Strsql += " WHERE     IT_CODE = ? "
                                    _Strsql += "       AND GRC_TYPE = ? "
                                    _Strsql += "       AND GRC_SLNO = ? "
                                    _Strsql += "       AND ITC_SLNO = ? "

                                    _SqlCmd.CommandText = _Strsql
                                    _SqlCmd.Parameters.Clear()
                                    _SqlCmd.Parameters.AddWithValue("?", If(codetoInsert1, DBNull.Value))
                                    _SqlCmd.Parameters.AddWithValue("?", .ItemCode.Trim())
                                    _SqlCmd.Parameters.AddWithValue("?", If(CStr(.GRC_TYPE), ""))
                                    _SqlCmd.Parameters.AddWithValue("?", TempGRNMasterDTO.GrcSLNO.Trim())
                                    _SqlCmd.Parameters.AddWithValue("?", .ITC_SLNO.Trim())
                                    _SqlCmd.ExecuteNonQuery()

                                End If

                            End If
                        End If
                    End If

                End With
            Next
            ' No transaction is used here, so the Catch does not undo inserts and updates already
            ' made for earlier lines.
            _resValue = True
            Return _resValue
        Catch ex As Exception
            ' Logs the same way as GetTemperoryGrnMasterBySlNo, including the raw URL of the
            ' current request.
            _appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _SqlCmd.Dispose()
            _SqlConn.Dispose()
        End Try
    End Function

End Class
