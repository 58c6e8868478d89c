' Reads one pharmacy store's configuration row, together with its MULTIHOSPITAL record and
' hospital-wide settings, into a StoreParameterDto. LoadCommonParameters builds a single SELECT
' over PSTPARAM joined to MULTIHOSPITAL and filtered by store code and hospital code. It runs the
' query over an OleDb connection whose string comes from AppSettings, then copies every column
' into the DTO by ordinal position. NVL in the SQL and DBNull checks in the copy loop replace many
' nulls with 'N', zero, empty text or today's date. Any exception is logged through
' AppSettings.SaveTextToFile and the caller gets Nothing.
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns a filled DTO when a row matches, a freshly constructed DTO with only its own
    ''' defaults when no row matches, and Nothing when anything throws. Callers must therefore check
    ''' for Nothing separately from checking for an empty result.
    ''' </summary>
    Public Function LoadCommonParameters(ByVal stcode As String, ByVal mhcode As String) As StoreParameterDto
        ' The same AppSettings instance supplies the connection string before the query and the
        ' log writer in the Catch block.
        Dim appset As New AppSettings
        ' The connection and command are created outside the Try so that the Finally block can
        ' dispose them on every path, including failures inside Open.
        Dim objOleDbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim objOleDbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim ListStoreParameter As New List(Of StoreParameterDto)
        Try

            ' The connection must be open before ExecuteReader, and the command is bound to it on
            ' the next line so the reader runs on this same connection.
            objOleDbConnection.ConnectionString = appset.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' The order of the selected columns is the contract with the reading loop below, which
            ' uses ordinals rather than names. Inserting or removing a column here shifts every
            ' later GetValue index. For example, a new column added after PSN_DAYS would move
            ' PSC_BARCODE from ordinal 9 to 10.
            Dim commandText As String = ""
            ' Ordinals 0 to 8 are numeric counters and day values wrapped in NVL(...,0), so the
            ' reader never sees DBNull for them and can convert them to Decimal directly.
            commandText = "     SELECT NVL(PSTPARAM.PSN_LPONO,0) PSN_LPONO,    "
            commandText += " NVL(PSTPARAM.PSN_LGRNO,0) PSN_LGRNO,  "
            commandText += " NVL(PSTPARAM.PSN_LPUNO,0) PSN_LPUNO,  "
            commandText += " NVL(PSTPARAM.PSN_LSINO,0) PSN_LSINO,  "
            commandText += " NVL(PSTPARAM.PSN_DAMAGE,0) PSN_DAMAGE,  "
            commandText += " NVL(PSTPARAM.PSN_PURET,0) PSN_PURET,  "
            commandText += " NVL(PSTPARAM.PSN_PCLNO,0) PSN_PCLNO,  "
            commandText += " NVL(PSTPARAM.PSN_LINDNO,0) PSN_LINDNO,  "
            commandText += " NVL(PSTPARAM.PSN_DAYS,0) PSN_DAYS,  "
            ' Flag columns wrapped in NVL(...,'N') arrive as 'N' when unset, which is why their
            ' assignments in the loop have no DBNull check.
            commandText += "  NVL(PSTPARAM.PSC_BARCODE,'N') PSC_BARCODE,  "
            commandText += " nvl(PSTPARAM.PSC_AUTOREFRESH,'N') PSC_AUTOREFRESH,  "
            ' The two date columns have no NVL. The loop substitutes today's date for them
            ' instead.
            commandText += " PSTPARAM.PSD_STDATE,  "
            commandText += " PSTPARAM.PSD_CUTOFFDT,  "
            commandText += " nvl(PSTPARAM.PSC_CESS,0) PSC_CESS,  "
            ' This scalar subquery repeats the Hospital value on the result row and defaults to 4
            ' when the column is null. If Hospital has no rows, the subquery itself yields null
            ' and the NVL inside it does not apply.
            commandText += " (select nvl(Hospital.HON_INVENTORYDECIMAL , 4) from Hospital) HON_INVENTORYDECIMAL ,"
            commandText += " nvl(PSTPARAM.PSN_A_VALUE,0) PSN_A_VALUE,  "
            commandText += " nvl(PSTPARAM.PSN_B_VALUE,0) PSN_B_VALUE,  "
            commandText += " nvl(PSTPARAM.PSN_C_VALUE,0) PSN_C_VALUE,  "
            commandText += " nvl(PSTPARAM.PSN_AGE1,0) PSN_AGE1,  "
            commandText += " nvl(PSTPARAM.PSN_AGE2,0) PSN_AGE2,  "
            commandText += " nvl(PSTPARAM.PSN_AGE3,0) PSN_AGE3,  "
            commandText += " nvl(PSTPARAM.PSN_AGE4,0) PSN_AGE4,  "
            ' Where the database treats '' as null, NVL(...,'') still returns null. For that
            ' reason the loop applies its own empty-string fallback to these footer and text
            ' columns.
            commandText += " nvl(PSTPARAM.PSC_FOOT_DAMAGE,'') PSC_FOOT_DAMAGE,  "
            commandText += " nvl(PSTPARAM.PSC_FOOT_PRETURN,'') PSC_FOOT_PRETURN,  "
            commandText += " nvl(PSTPARAM.PSC_VENDEREVLAUTO,'N') PSC_VENDEREVLAUTO ,  "
            commandText += " nvl(PSTPARAM.PSC_KEY,'N') PSC_KEY,  "
            ' ST_CODE is compared for equality in the WHERE clause, so a matched row never carries
            ' a null here. Ordinal 26 is converted without a DBNull check.
            commandText += " PSTPARAM.ST_CODE,  "
            commandText += " nvl(PSTPARAM.PSC_DLNO1,'') PSC_DLNO1,  "
            commandText += " nvl(PSTPARAM.PSC_DLNO2,'') PSC_DLNO2,  "
            commandText += " nvl(PSTPARAM.PSC_DLNO3,'') PSC_DLNO3,  "
            commandText += " nvl(PSTPARAM.PSC_DLNO4,'') PSC_DLNO4,  "
            commandText += " PSTPARAM.PSD_DLDATE , "
            commandText += " nvl(PSTPARAM.PSC_FOOT_GRN,'') PSC_FOOT_GRN,  "
            commandText += " PSTPARAM.PSC_AMTREQ,  "
            commandText += " PSTPARAM.PSN_PURCHDAYS,  "
            commandText += " PSTPARAM.PSN_GRN_NETROUND,  "
            commandText += " nvl(PSTPARAM.PSC_FOOT_PURCHASE,'') PSC_FOOT_PURCHASE,  "
            commandText += " nvl(PSTPARAM.PSC_PURAPPROVALFORPOST,'N') PSC_PURAPPROVALFORPOST, "
            commandText += " PSTPARAM.PSC_SUPP_ITEM,  "
            commandText += " PSTPARAM.PSC_UPDATE_GRNRATE,  "
            commandText += " PSTPARAM.PSC_CASHTYPE_GRN,  "
            commandText += " PSTPARAM.PSC_CREDITTYPE_GRN,  "
            commandText += " PSTPARAM.PSC_BARCODEQTY_IN_NUMBERS,  "
            commandText += " PSTPARAM.PSN_GRNQTYDECIMAL,  "
            commandText += " PSTPARAM.PSC_PO_REQAUTH,  "
            commandText += " nvl(PSTPARAM.PSC_PO_APPROVAL,'N') PSC_PO_APPROVAL,  "
            commandText += " nvl(PSTPARAM.PSC_MS_POGEN,'') PSC_MS_POGEN,  "
            commandText += " PSTPARAM.PSC_PO_BULKGENERATION,  "
            commandText += " PSTPARAM.PSC_POQTYCHECK,  "
            commandText += " nvl(PSTPARAM.PSC_FOOTER_PORDER,'') PSC_FOOTER_PORDER,  "
            commandText += " nvl(PSTPARAM.PSC_FOOT_PORDER,'') PSC_FOOT_PORDER,  "
            commandText += " nvl(PSTPARAM.PST_REMARKS_ORDER,'') PST_REMARKS_ORDER,  "
            commandText += " nvl(PSTPARAM.PSC_PORDER_APPROVEDBY,'') PSC_PORDER_APPROVEDBY,  "
            commandText += " PSTPARAM.PST_POPRINT,  "
            commandText += " PSTPARAM.PSC_POGENERATION,  "
            commandText += " PSTPARAM.PSN_PURISSDAYS,  "
            commandText += " nvl(PSTPARAM.PSN_POVALIDITYDAYS,0) PSN_POVALIDITYDAYS,  "
            commandText += " nvl(PSTPARAM.PSN_POEXPDAY,0) PSN_POEXPDAY,  "
            commandText += " nvl(PSTPARAM.PSN_QUOTMANUFWISE,0) PSN_QUOTMANUFWISE,  "
            commandText += " nvl(PSTPARAM.PSN_INDENTPENDDAYS,0) PSN_INDENTPENDDAYS,  "
            commandText += " nvl(PSTPARAM.PSN_POPENDDAYS,0) PSN_POPENDDAYS,  "
            commandText += " nvl(PSTPARAM.ST_INTENT,'N') ST_INTENT,  "
            commandText += " PSTPARAM.PSC_SHOWSTOREITEM,  "
            commandText += " nvl(PSTPARAM.PSC_HIGHPRIORITYLIST,'N') PSC_HIGHPRIORITYLIST,  "
            commandText += " PSTPARAM.PSC_STREQFULL,  "
            commandText += " nvl(PSTPARAM.PSC_OUTLET,'N') PSC_OUTLET,  "
            commandText += " PSTPARAM.PSC_SIAMT,  "
            commandText += " nvl(PSC_DIRECTISS_ACKMNT,'N') PSC_DIRECTISS_ACKMNT,  "
            commandText += " nvl(PSTPARAM.PSC_DIRECTISSUE,'N') PSC_DIRECTISSUE,  "
            commandText += " nvl(PSTPARAM.PSC_BATCHSELECTION,'N') PSC_BATCHSELECTION,  "
            commandText += " nvl(PSTPARAM.PSC_FOOT_STORE,'') PSC_FOOT_STORE,  "
            commandText += " nvl(PSTPARAM.PSN_STOREISS_PRINT,0) PSN_STOREISS_PRINT,  "
            commandText += " nvl(PSTPARAM.PSN_PSTSHORTEXP,0) PSN_PSTSHORTEXP,  "
            commandText += " nvl(PSTPARAM.PSN_PSTEXP,0) PSN_PSTEXP,  "
            commandText += "nvl(PSTPARAM.PSC_LIST_REORDLVLITEM,'Y') PSC_LIST_REORDLVLITEM , "
            ' This column comes from the joined MULTIHOSPITAL row rather than PSTPARAM, so it
            ' follows the hospital code passed in, not the store.
            commandText += "nvl ( MULTIHOSPITAL.MHC_STOCKADJ_PHYSICALQTY , 'N' ) MHC_STOCKADJ_PHYSICALQTY, "
            ' Like the other Hospital subqueries, this produces one value copied onto the store
            ' row, defaulting to empty text.
            commandText += "  (select nvl(Hospital.HOC_TINNUMBER,'') from Hospital ) HOC_TINNUMBER ,"
            commandText += " nvl(PSTPARAM.PSN_EXPBATCH,'N') PSN_EXPBATCH, "
            commandText += " (select nvl(Hospital.HOC_DEFLTDTINFIND,'N') from Hospital ) HOC_DEFLTDTINFIND, "
            commandText += " PSTPARAM.PSC_GRNNONSTOCKABLE,"
            ' This column has no alias. The loop reads it only by ordinal 80, so the missing name
            ' has no effect on the mapping.
            commandText += " nvl(PSTPARAM.PSC_FREEQTYCHK,'N') ,"
            ' The minimum date has no NVL. A null arrives at ordinal 81 and is replaced with
            ' today's date in the loop.
            commandText += "   (select Hospital.HOD_MINDATE from Hospital) HOD_MINDATE,"
            commandText += "PSTPARAM.PSN_EXPGRACE,"
            commandText += " nvl(PSTPARAM.PSL_POFORW,0) PSL_POFORW , "
            commandText += " nvl(PSTPARAM.PSL_POBACK,0) PSL_POBACK,"
            commandText += "PSTPARAM.PSC_EXCESSQTY,"
            commandText += "PSTPARAM.PSN_FORWARD,"
            commandText += "PSTPARAM.PSN_BACKWARD,"
            commandText += " nvl(PSTPARAM.PSC_REQREFRESH,0) PSC_REQREFRESH,"
            commandText += "PSTPARAM.PSN_MIN_DAYS,"
            commandText += "PSTPARAM.PSN_MAX_DAYS,"
            commandText += "PSTPARAM.PSN_REMIN_DAYS,"
            commandText += "PSTPARAM.PSN_REMED_DAYS,"
            commandText += "PSTPARAM.PSN_REMAX_DAYS,"
            ' Several unprefixed columns in this block resolve against whichever joined table owns
            ' that name. Their positions 94 to 98 are fixed by the order of these lines.
            commandText += "nvl(PSC_ISSUEDASLOGEDUSER,'N') PSC_ISSUEDASLOGEDUSER,"

            commandText += "nvl(PSC_PURCHDESPATCH,'N') PSC_PURCHDESPATCH,"
            commandText += "nvl(PSC_PURAPPROVALFORPOST,'N') PSC_PURAPPROVALFORPOST,"
            commandText += "(select NVL(Hospital.HOC_STOCKADJVALUE,'N') from Hospital) HOC_STOCKADJVALUE,"
            commandText += " nvl(PSC_SR_APPRVLREQ,'N') PSC_SR_APPRVLREQ,  "

            ' The four address columns at ordinals 99 to 102 are aliased PSC_ADD1 to PSC_ADD4, but
            ' the loop stores them in PSN_ADDRESS1 to PSN_ADDRESS4 by position.
            commandText += " nvl(PSTPARAM.PSC_ADD1,'') PSC_ADD1,  "
            commandText += " nvl(PSTPARAM.PSC_ADD2,'') PSC_ADD2,  "
            commandText += " nvl(PSTPARAM.PSC_ADD3,'') PSC_ADD3,  "
            commandText += " nvl(PSTPARAM.PSC_ADD4,'') PSC_ADD4,  "
            commandText += " nvl(PSC_STOCKAFTERAPPROVAL,'N') PSC_STOCKAFTERAPPROVAL,  "
            ' The GST flag comes from MULTIHOSPITAL and defaults to 'N'.
            commandText += " nvl(MULTIHOSPITAL.MHC_GST,'N') MHC_GST, "
            commandText += " NVL(PSTPARAM.PSC_QUOTBASEDONOFFERITEM,'N')PSC_QUOTBASEDONOFFERITEM,"
            commandText += " NVL(PSTPARAM.PSC_PAYMENTTERMMANDAT,'N')PSC_PAYMENTTERMMANDAT, "
            commandText += " NVL(PSTPARAM.Psc_PratebasedonMargin,'N') Psc_PratebasedonMargin, "
            commandText += " PSC_WorkOrderItem, "
            ' This correlated subquery looks up the description of the configured work order item
            ' in Meddesc by item code. It yields null when no item is set or no Meddesc row
            ' matches, and the loop turns that null into empty text.
            commandText += " (select ITC_DESC from Meddesc where PSTPARAM.PSC_WorkOrderItem=Meddesc.IT_CODE) PSC_WorkOrderItemDesc "
            ' The comma join with the condition on the next line keeps only store rows whose
            ' PSC_MHCODE has a matching MULTIHOSPITAL row. A store without one returns no row at
            ' all.
            commandText += " FROM  PSTPARAM ,MULTIHOSPITAL  "
            commandText += " where PSTPARAM.PSC_MHCODE =MULTIHOSPITAL.MH_CODE "


            ' Single quotes in both codes are doubled before being embedded, so a store code O'K
            ' becomes 'O''K' in the SQL. A Nothing stcode becomes '' through If. A Nothing mhcode
            ' makes Trim throw, which the Catch turns into a Nothing result. Only mhcode is
            ' trimmed: a store code with surrounding spaces is compared exactly as passed.
            commandText += " and ST_CODE ='" & If(stcode, "").Replace("'", "''") & "' and PSTPARAM.PSC_MHCODE ='" & mhcode.Trim.Replace("'", "''") & "'"
            objOleDbCommand.CommandText = commandText
            ' The DTO is created before reading so that a query with no matching row still returns
            ' an object holding only its initial property values.
            Dim ObjStoreParam As New StoreParameterDto
            ' The Using block closes the reader before the connection is closed and disposed.
            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader
                ' Each row read overwrites the same DTO, so if the filter matched several rows the
                ' values of the last row read are the ones returned.
                While objOleDbDataReader.Read()
                    ' Numeric columns arrive boxed and are converted with CType. This succeeds
                    ' here because the NVL in the query rules out DBNull, and CType of DBNull to
                    ' Decimal would throw InvalidCastException.
                    ObjStoreParam.PSN_LPONO = CType(objOleDbDataReader.GetValue(0), Decimal)
                    ObjStoreParam.PSN_LGRNO = CType(objOleDbDataReader.GetValue(1), Decimal)
                    ObjStoreParam.PSN_LPUNO = CType(objOleDbDataReader.GetValue(2), Decimal)
                    ObjStoreParam.PSN_LSINO = CType(objOleDbDataReader.GetValue(3), Decimal)
                    ObjStoreParam.PSN_DAMAGE = CType(objOleDbDataReader.GetValue(4), Decimal)
                    ObjStoreParam.PSN_PURET = CType(objOleDbDataReader.GetValue(5), Decimal)
                    ObjStoreParam.PSN_PCLNO = CType(objOleDbDataReader.GetValue(6), Decimal)
                    ObjStoreParam.PSN_LINDNO = CType(objOleDbDataReader.GetValue(7), Decimal)
                    ObjStoreParam.PSN_DAYS = CType(objOleDbDataReader.GetValue(8), Decimal)
                    ObjStoreParam.PSC_BARCODE = CType(objOleDbDataReader.GetValue(9), String)
                    ObjStoreParam.PSC_AUTOREFRESH = CType(objOleDbDataReader.GetValue(10), String)
                    ' IIf evaluates both branches, so GetValue(11) is called twice whichever way
                    ' it goes. A null start date becomes DateTime.Now.Date, which is today's date
                    ' at midnight.
                    ObjStoreParam.PSD_STDATE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(11)), DateTime.Now.Date, objOleDbDataReader.GetValue(11)), Date)
                    ObjStoreParam.PSD_CUTOFFDT = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(12)), DateTime.Now.Date, objOleDbDataReader.GetValue(12)), Date)
                    ObjStoreParam.PSC_CESS = CType(objOleDbDataReader.GetValue(13), Decimal)
                    ' Ordinal 14 is the Hospital subquery value. When the hospital column is null
                    ' it arrives as 4, so the property becomes 4D.
                    ObjStoreParam.HON_INVENTORYDECIMAL = CType(objOleDbDataReader.GetValue(14), Decimal)
                    ObjStoreParam.PSN_A_VALUE = CType(objOleDbDataReader.GetValue(15), Decimal)
                    ObjStoreParam.PSN_B_VALUE = CType(objOleDbDataReader.GetValue(16), Decimal)
                    ObjStoreParam.PSN_C_VALUE = CType(objOleDbDataReader.GetValue(17), Decimal)
                    ObjStoreParam.PSN_AGE1 = CType(objOleDbDataReader.GetValue(18), Decimal)
                    ObjStoreParam.PSN_AGE2 = CType(objOleDbDataReader.GetValue(19), Decimal)
                    ObjStoreParam.PSN_AGE3 = CType(objOleDbDataReader.GetValue(20), Decimal)
                    ObjStoreParam.PSN_AGE4 = CType(objOleDbDataReader.GetValue(21), Decimal)
                    ' The empty-string fallback here covers the null that NVL(...,'') can still
                    ' pass through, as described for the query's text columns.
                    ObjStoreParam.PSC_FOOT_DAMAGE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(22)), "", objOleDbDataReader.GetValue(22)), String)
                    ObjStoreParam.PSC_FOOT_PRETURN = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(23)), "", objOleDbDataReader.GetValue(23)), String)
                    ObjStoreParam.PSC_VENDEREVLAUTO = CType(objOleDbDataReader.GetValue(24), String)
                    ObjStoreParam.PSC_KEY = CType(objOleDbDataReader.GetValue(25), String)
                    ' No null check is needed because the WHERE clause matched this column against
                    ' the supplied store code.
                    ObjStoreParam.ST_CODE = CType(objOleDbDataReader.GetValue(26), String)
                    ObjStoreParam.PSC_DLNO1 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(27)), "", objOleDbDataReader.GetValue(27)), String)
                    ObjStoreParam.PSC_DLNO2 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(28)), "", objOleDbDataReader.GetValue(28)), String)
                    ObjStoreParam.PSC_DLNO3 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(29)), "", objOleDbDataReader.GetValue(29)), String)
                    ObjStoreParam.PSC_DLNO4 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(30)), "", objOleDbDataReader.GetValue(30)), String)
                    ' The licence date follows the same rule as the other dates: null becomes
                    ' today's date.
                    ObjStoreParam.PSD_DLDATE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(31)), DateTime.Now.Date, objOleDbDataReader.GetValue(31)), Date)
                    ObjStoreParam.PSC_FOOT_GRN = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(32)), "", objOleDbDataReader.GetValue(32)), String)
                    ObjStoreParam.PSC_AMTREQ = CType(objOleDbDataReader.GetValue(33), String)
                    ObjStoreParam.PSN_PURCHDAYS = CType(objOleDbDataReader.GetValue(34), Decimal)
                    ' Rounding setting without NVL in the query: a null becomes 0, then 0D.
                    ObjStoreParam.PSN_GRN_NETROUND = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(35)), 0, objOleDbDataReader.GetValue(35)), Decimal)
                    ObjStoreParam.PSC_FOOT_PURCHASE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(36)), "", objOleDbDataReader.GetValue(36)), String)
                    ObjStoreParam.PSC_PURAPPROVALFORPOST = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(37)), "", objOleDbDataReader.GetValue(37)), String)
                    ObjStoreParam.PSC_SUPP_ITEM = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(38)), "", objOleDbDataReader.GetValue(38)), String)
                    ObjStoreParam.PSC_UPDATE_GRNRATE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(39)), "", objOleDbDataReader.GetValue(39)), String)
                    ObjStoreParam.PSC_CASHTYPE_GRN = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(40)), "", objOleDbDataReader.GetValue(40)), String)
                    ObjStoreParam.PSC_CREDITTYPE_GRN = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(41)), "", objOleDbDataReader.GetValue(41)), String)
                    ' A null barcode-quantity flag becomes "N" here rather than in SQL.
                    ObjStoreParam.PSC_BARCODEQTY_IN_NUMBERS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(42)), "N", objOleDbDataReader.GetValue(42)), String)
                    ObjStoreParam.PSN_GRNQTYDECIMAL = CType(objOleDbDataReader.GetValue(43), String)
                    ObjStoreParam.PSC_PO_REQAUTH = CType(objOleDbDataReader.GetValue(44), String)
                    ObjStoreParam.PSC_PO_APPROVAL = CType(objOleDbDataReader.GetValue(45), String)
                    ObjStoreParam.PSC_MS_POGEN = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(46)), "", objOleDbDataReader.GetValue(46)), String)
                    ObjStoreParam.PSC_PO_BULKGENERATION = CType(objOleDbDataReader.GetValue(47), String)
                    ObjStoreParam.PSC_POQTYCHECK = CType(objOleDbDataReader.GetValue(48), String)
                    ObjStoreParam.PSC_FOOTER_PORDER = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(49)), "", objOleDbDataReader.GetValue(49)), String)
                    ObjStoreParam.PSC_FOOT_PORDER = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(50)), "", objOleDbDataReader.GetValue(50)), String)
                    ObjStoreParam.PST_REMARKS_ORDER = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(51)), "", objOleDbDataReader.GetValue(51)), String)
                    ObjStoreParam.PSC_PORDER_APPROVEDBY = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(52)), "", objOleDbDataReader.GetValue(52)), String)
                    ' The fallback is the number 0, so after the String conversion a null print
                    ' setting reads as "0", not as empty text.
                    ObjStoreParam.PST_POPRINT = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(53)), 0, objOleDbDataReader.GetValue(53)), String)
                    ObjStoreParam.PSC_POGENERATION = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(54)), 0, objOleDbDataReader.GetValue(54)), String)
                    ObjStoreParam.PSN_PURISSDAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(55)), 0, objOleDbDataReader.GetValue(55)), String)
                    ' These day counts are already NVL'd to 0 in SQL, so the DBNull branch only
                    ' repeats that default.
                    ObjStoreParam.PSN_POVALIDITYDAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(56)), 0, objOleDbDataReader.GetValue(56)), Decimal)
                    ObjStoreParam.PSN_POEXPDAY = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(57)), 0, objOleDbDataReader.GetValue(57)), Decimal)
                    ObjStoreParam.PSN_QUOTMANUFWISE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(58)), 0, objOleDbDataReader.GetValue(58)), String)
                    ' Converting a Decimal to Integer with CType rounds half to even, so 2.5
                    ' pending days would become 2 and 3.5 would become 4.
                    ObjStoreParam.PSN_INDENTPENDDAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(59)), 0, objOleDbDataReader.GetValue(59)), Integer)
                    ObjStoreParam.PSN_POPENDDAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(60)), 0, objOleDbDataReader.GetValue(60)), Integer)
                    ' ST_INTENT is NVL'd to 'N' in the query. The "N" fallback here matches it.
                    ObjStoreParam.ST_INTENT = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(61)), "N", objOleDbDataReader.GetValue(61)), String)
                    ObjStoreParam.PSC_SHOWSTOREITEM = CType(objOleDbDataReader.GetValue(62), String)
                    ObjStoreParam.PSC_HIGHPRIORITYLIST = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(63)), "N", objOleDbDataReader.GetValue(63)), String)
                    ObjStoreParam.PSC_STREQFULL = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(64)), "N", objOleDbDataReader.GetValue(64)), String)
                    ObjStoreParam.PSC_OUTLET = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(65)), "N", objOleDbDataReader.GetValue(65)), String)
                    ObjStoreParam.PSC_SIAMT = CType(objOleDbDataReader.GetValue(66), String)
                    ObjStoreParam.PSC_DIRECTISS_ACKMNT = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(67)), "N", objOleDbDataReader.GetValue(67)), String)
                    ObjStoreParam.PSC_DIRECTISSUE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(68)), "N", objOleDbDataReader.GetValue(68)), String)
                    ObjStoreParam.PSC_BATCHSELECTION = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(69)), "N", objOleDbDataReader.GetValue(69)), String)
                    ObjStoreParam.PSC_FOOT_STORE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(70)), "", objOleDbDataReader.GetValue(70)), String)
                    ' Ordinals 71 to 73 are numeric settings NVL'd to 0 and stored as Decimal.
                    ObjStoreParam.PSN_STOREISS_PRINT = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(71)), 0, objOleDbDataReader.GetValue(71)), Decimal)
                    ObjStoreParam.PSN_PSTSHORTEXP = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(72)), 0, objOleDbDataReader.GetValue(72)), Decimal)
                    ObjStoreParam.PSN_PSTEXP = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(73)), 0, objOleDbDataReader.GetValue(73)), Decimal)
                    ' The SQL defaults this reorder flag to 'Y', so the "N" fallback here applies
                    ' only if null still gets through.
                    ObjStoreParam.PSC_LIST_REORDLVLITEM = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(74)), "N", objOleDbDataReader.GetValue(74)), String)
                    ' Ordinal 75 is the MULTIHOSPITAL physical-quantity flag, and 76 to 78 follow
                    ' the Hospital subqueries in query order.
                    ObjStoreParam.MHC_STOCKADJ_PHYSICALQTY = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(75)), "N", objOleDbDataReader.GetValue(75)), String)
                    ObjStoreParam.HOC_TINNUMBER = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(76)), "", objOleDbDataReader.GetValue(76)), String)
                    ObjStoreParam.PSN_EXPBATCH = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(77)), "N", objOleDbDataReader.GetValue(77)), String)
                    ObjStoreParam.HOC_DEFLTDTINFIND = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(78)), "N", objOleDbDataReader.GetValue(78)), String)
                    ObjStoreParam.PSC_GRNNONSTOCKABLE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(79)), "N", objOleDbDataReader.GetValue(79)), String)
                    ObjStoreParam.PSC_FREEQTYCHK = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(80)), "N", objOleDbDataReader.GetValue(80)), String)
                    ' The Hospital minimum date uses the same today-at-midnight fallback as the
                    ' store dates.
                    ObjStoreParam.HOD_MINDATE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(81)), DateTime.Now.Date, objOleDbDataReader.GetValue(81)), Date)
                    ' The grace value is read as text, so a null becomes empty text rather than 0.
                    ObjStoreParam.PSN_EXPGRACE = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(82)), "", objOleDbDataReader.GetValue(82)), String)
                    ' Ordinals 83 to 93 are integer window and day settings. Each null becomes 0
                    ' before the conversion to Integer.
                    ObjStoreParam.PSL_POFORW = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(83)), 0, objOleDbDataReader.GetValue(83)), Integer)
                    ObjStoreParam.PSL_POBACK = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(84)), 0, objOleDbDataReader.GetValue(84)), Integer)
                    ObjStoreParam.PSC_EXCESSQTY = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(85)), "N", objOleDbDataReader.GetValue(85)), String)
                    ObjStoreParam.PSN_FORWARD = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(86)), 0, objOleDbDataReader.GetValue(86)), Integer)
                    ObjStoreParam.PSN_BACKWARD = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(87)), 0, objOleDbDataReader.GetValue(87)), Integer)
                    ObjStoreParam.PSC_REQREFRESH = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(88)), 0, objOleDbDataReader.GetValue(88)), Integer)
                    ObjStoreParam.PSN_MIN_DAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(89)), 0, objOleDbDataReader.GetValue(89)), Integer)
                    ObjStoreParam.PSN_MAX_DAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(90)), 0, objOleDbDataReader.GetValue(90)), Integer)
                    ObjStoreParam.PSN_REMIN_DAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(91)), 0, objOleDbDataReader.GetValue(91)), Integer)
                    ObjStoreParam.PSN_REMED_DAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(92)), 0, objOleDbDataReader.GetValue(92)), Integer)
                    ObjStoreParam.PSN_REMAX_DAYS = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(93)), 0, objOleDbDataReader.GetValue(93)), Integer)
                    ' Ordinal 94 is PSC_ISSUEDASLOGEDUSER, NVL'd to 'N' in the query. Converting
                    ' the string to Char keeps its first character, so "Y" becomes the Char Y.
                    ObjStoreParam.IssueByLoginUser = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(94)), 0, objOleDbDataReader.GetValue(94)), Char)
                    ObjStoreParam.PSC_PURAPPROVALFORPOST = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(96)), 0, objOleDbDataReader.GetValue(96)), String)
                    ' Ordinal 97 is the Hospital stock-adjustment subquery, stored as a single
                    ' Char flag.
                    ObjStoreParam.HOC_STOCKADJVAL = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(97)), "N", objOleDbDataReader.GetValue(97)), Char)
                    ObjStoreParam.PSC_SR_APPRVLREQ = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(98)), 0, objOleDbDataReader.GetValue(98)), Char)

                    ' The address lines land in the PSN_ADDRESS properties by position, and a null
                    ' becomes empty text.
                    ObjStoreParam.PSN_ADDRESS1 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(99)), "", objOleDbDataReader.GetValue(99)), String)
                    ObjStoreParam.PSN_ADDRESS2 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(100)), "", objOleDbDataReader.GetValue(100)), String)
                    ObjStoreParam.PSN_ADDRESS3 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(101)), "", objOleDbDataReader.GetValue(101)), String)
                    ObjStoreParam.PSN_ADDRESS4 = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(102)), "", objOleDbDataReader.GetValue(102)), String)
                    ' Ordinal 103 is stored as a Char.
                    ObjStoreParam.PSC_STOCKAFTERAPPROVAL = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(103)), "", objOleDbDataReader.GetValue(103)), Char)
                    ObjStoreParam.MHC_GST = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(104)), "", objOleDbDataReader.GetValue(104)), String)
                    ObjStoreParam.PSC_QUOTBASEDONOFFERITEM = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(105)), "", objOleDbDataReader.GetValue(105)), String)
                    ' Ordinal 106 is PSC_PAYMENTTERMMANDAT, stored under a differently named
                    ' property.
                    ObjStoreParam.PaymentTermsMandatoryinPO = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(106)), "", objOleDbDataReader.GetValue(106)), String)
                    ObjStoreParam.Psc_PratebasedonMargin = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(107)), "", objOleDbDataReader.GetValue(107)), Char)
                    ' Ordinals 108 and 109 are the last two selected columns: the work order item
                    ' code and its looked-up description.
                    ObjStoreParam.PSC_WorkOrderItem = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(108)), "", objOleDbDataReader.GetValue(108)), String)
                    ObjStoreParam.PSC_WorkOrderItemDesc = CType(IIf(IsDBNull(objOleDbDataReader.GetValue(109)), "", objOleDbDataReader.GetValue(109)), String)
                End While
            End Using
            ' Closing here only covers the success path. The Finally block still disposes the
            ' connection when an exception skips this line.
            objOleDbConnection.Close()
            ' The Finally block runs after this Return, so disposal happens before the caller
            ' receives the DTO.
            Return ObjStoreParam
        Catch ex As Exception
            ' The log entry names the declaring type and method, the exception message, and the
            ' raw URL of the current HTTP request. For example, it reads "Method :
            ' PharmacyStoreDAL : LoadCommonParameters , Exception: ... Exception Path : /page -
            ' PharmacyStoreDAL", and the exception object is passed along with it.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is the only failure signal. Callers cannot tell a conversion error from a
            ' connection error.
            Return Nothing
        Finally
            ' Disposing both objects on every path releases the OleDb connection even when Open,
            ' ExecuteReader or a column conversion threw.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class

'----------------End of PharmacyStoreDAL--------------
