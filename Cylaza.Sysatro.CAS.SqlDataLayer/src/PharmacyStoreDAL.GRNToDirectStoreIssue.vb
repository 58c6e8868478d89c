' Turns a goods-received note or purchase document into a direct store issue, writing an issue
' header into SISMEDMAST and one SISMEDDETL line per matching stock row, all inside one OleDb
' transaction. The source rows come from GRNDETL or PURDETL joined to PSTMEDSTOCK, depending on
' which serial number the DTO carries. The next issue number and the issue serial are read from
' the database, the header is inserted, then each detail line is inserted while MRP and
' purchase-rate totals are built up. Those totals replace the header amount at the end. The result
' is "True", "False" after a rollback, or a cancellation message when no rows match; Option Strict
' Off lets Object column values be multiplied and compared without casts.
Option Strict Off
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Data
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns a status string, not a Boolean: "True" on commit, "False" on any exception (after
    ''' rollback and logging), or a text message when the source document yields no stock rows.
    ''' </summary>
    Public Function SaveGRNConversionToDirectStoreIssue(ByVal GRNConvertDTO As GRNCoverionToDirectStoreIssueDTO) As String
        Dim objAppSettings As New AppSettings
        Dim strSql As String = ""
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        ' The transaction starts before the Try, so a failure to open the connection or begin the
        ' transaction is not caught here and reaches the caller as an exception.
        Dim objTransaction As System.Data.OleDb.OleDbTransaction
        ' Running total of quantity times MRP or purchase rate, chosen per row by
        ' PSTPARAM.PSC_SIAMT; it becomes SIN_AMOUNT in the final header update.
        Dim sistock As Double = 0

        ' Running total of quantity times purchase rate for every row, whatever the store setting;
        ' written to SIN_PRATEAMOUNT.
        Dim siPrateAmt As Double = 0
        objConnection.ConnectionString = objAppSettings.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        objTransaction = objConnection.BeginTransaction
        objCommand.Transaction = objTransaction
        Try

            'Retriving GRN Detail Table 
            Dim dtblGRNDETL As New DataTable

            Dim objGrnConvertDTO As GRNCoverionToDirectStoreIssueDTO
            objGrnConvertDTO = GRNConvertDTO
            ' A temporary GRN serial takes precedence: PucSlno is looked at only when GrcSlno is
            ' blank or whitespace. If both are blank, strSql stays empty, ExecuteReader throws,
            ' and the Catch returns "False".
            If Len(Trim(objGrnConvertDTO.GrcSlno)) > 0 Then
                strSql = " SELECT  GRNDETL.ITC_BATCHNO ,  "
                strSql = strSql & "        GRNDETL.ITD_EXPDATE ,   "
                strSql = strSql & "        PSTMEDSTOCK.ITC_PURTYPE ,      "
                strSql = strSql & "        GRNDETL.GRN_QTY ,         "
                strSql = strSql & "        GRNDETL.ITC_FRETYPE ,        "
                strSql = strSql & "          GRNDETL.GRN_FREE ,    "
                strSql = strSql & "        GRNDETL.GRN_RATE ,        "
                strSql = strSql & "        GRNDETL.GRN_TAXAMT ,  "
                strSql = strSql & "        GRNDETL.grn_disper , "
                strSql = strSql & "        GRNDETL.grn_disamt ,  "
                strSql = strSql & "        PSTMEDSTOCK.ITC_MRPTYPE ,   "
                strSql = strSql & "        PSTMEDSTOCK.ITN_ORIGINALMRP , "
                strSql = strSql & "        PSTMEDSTOCK.ITN_STRIP ,       "
                strSql = strSql & "        GRNDETL.GRD_DATE,         "
                strSql = strSql & "        GRNDETL.IT_CODE ,           "
                strSql = strSql & "        GRNDETL.GRC_TYPE ,          "
                strSql = strSql & "        PSTMEDSTOCK.ITN_PACK ,         "
                strSql = strSql & "        GRNDETL.GRC_DOCNO ,       "
                strSql = strSql & "        GRNDETL.GRC_SLNO ,       "
                strSql = strSql & "        GRNDETL.GRD_DOCDT ,      "
                strSql = strSql & "        GRNDETL.GRN_TAXPER ,    "
                strSql = strSql & "        GRNDETL.TX_CODE ,      "
                strSql = strSql & "        GRNDETL.GRC_CANCEL ,     "
                strSql = strSql & "        GRNDETL.ITC_SLNO ,      "
                strSql = strSql & "        GRNDETL.ITC_FLAG ,        "
                strSql = strSql & "        GRNDETL.MCC_BATCHRQD  , "
                strSql = strSql & "        '          ' docno, "
                strSql = strSql & "        GRNDETL.GRN_MRKQTY ,     "
                strSql = strSql & "        GRNDETL.GRN_MRKFREE, "
                strSql = strSql & "        grndetl.su_Code , "
                strSql = strSql & "        GRNDETL.ST_CODE  , "
                ' NVL turns missing stock quantity, purchase rate and MRP into zero, so the
                ' products computed later never multiply a DBNull.
                strSql = strSql & "        NVL(PSTMEDSTOCK.ITN_QTY,0.00)ITN_QTY,  "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PRATE,0.00)ITN_PRATE,  "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_MRP,0.00)ITN_MRP, "
                strSql = strSql & "        PSTMEDSTOCK.itc_docno,PSTMEDSTOCK.it_code ,PSTMEDSTOCK.itc_slno ,PSTMEDSTOCK.itC_DOCTYPE,PSTMEDSTOCK.pdn_barcode         "
                strSql = strSql & " FROM GRNDETL , pstmedstock      "
                ' Quotes are doubled before each DTO value is placed inside the literal, so a
                ' value such as O'Neil becomes O''Neil in the SQL text.
                strSql = strSql & "WHERE ( GRNDETL.GRC_SLNO = '" & objGrnConvertDTO.GrcSlno.Trim().Replace("'", "''") & "' )   AND "
                strSql = strSql & "        ( PSTMEDSTOCK.st_code = '" & objGrnConvertDTO.StCode.Trim().Replace("'", "''") & "' )   AND "
                strSql = strSql & "      ( PSTMEDSTOCK.PSC_MHCODE = '" & objGrnConvertDTO.MhCode.Trim().Replace("'", "''") & "' )   AND "
                ' The stock row must match the GRN line on document number, item code, item serial
                ' and store, so each GRN line joins to its own stock entry and not to other
                ' batches of the same item.
                strSql = strSql & "            ( GRNDETL.GRC_SLNO = PSTMEDSTOCK.itc_docno) and "
                strSql = strSql & "          ( GRNDETL.it_code  = PSTMEDSTOCK.it_code)  AND "
                strSql = strSql & "          ( GRNDETL.itc_slno  = PSTMEDSTOCK.itc_slno)  AND  "
                strSql = strSql & "          ( GRNDETL.st_code  = PSTMEDSTOCK.st_code) and  "
                ' Only stock entries created from a GRN (doc type G) are picked up on this branch;
                ' the purchase branch below requires doc type P.
                strSql = strSql & "        ( PSTMEDSTOCK.itC_DOCTYPE  = 'G')   "
            ElseIf Len(Trim(objGrnConvertDTO.PucSlno)) > 0 Then
                strSql = "     SELECT PURDETL.ITC_BATCHNO , "
                strSql = strSql & "       PURDETL.ITD_EXPDATE , "
                strSql = strSql & "       PSTMEDSTOCK.ITC_PURTYPE , "
                strSql = strSql & "       PURDETL.PDN_QTY , "
                strSql = strSql & "       PURDETL.ITC_FRETYPE , "
                strSql = strSql & "       PURDETL.PDn_FREE , "
                strSql = strSql & "       PURDETL.PDN_RATE , "
                strSql = strSql & "       PURDETL.PDN_TAXAMT , "
                strSql = strSql & "       PURDETL.PDN_DISPER , "
                strSql = strSql & "       PURDETL.PDN_DISAMT , "
                strSql = strSql & "       PSTMEDSTOCK.ITC_MRPTYPE , "
                strSql = strSql & "       PSTMEDSTOCK.ITN_ORIGINALMRP , "
                strSql = strSql & "       PSTMEDSTOCK.ITN_STRIP , "
                strSql = strSql & "       PURDETL.PUD_DATE, "
                strSql = strSql & "       PURDETL.IT_CODE , "
                strSql = strSql & "       PURDETL.pdC_TYPE , "
                strSql = strSql & "       PSTMEDSTOCK.ITN_PACK , "
                strSql = strSql & "       PURDETL.PDC_DOCNO , "
                strSql = strSql & "       PURDETL.puc_SLNO , "
                strSql = strSql & "       PURDETL.PDD_DOCDT , "
                strSql = strSql & "       PURDETL.pdn_TAXPER , "
                strSql = strSql & "       PURDETL.TX_CODE , "
                strSql = strSql & "       PURDETL.PDC_CANCEL , "
                strSql = strSql & "       PURDETL.ITC_SLNO , "
                strSql = strSql & "       PURDETL.ITC_FLAG , "
                strSql = strSql & "       PURDETL.MCC_BATCHRQD , "
                strSql = strSql & "       '          ' docno, "
                strSql = strSql & "       PURDETL.su_Code , "
                strSql = strSql & "       PURDETL.ST_CODE , "
                strSql = strSql & "       NVL(PSTMEDSTOCK.ITN_QTY,0.00)ITN_QTY, "
                strSql = strSql & "       NVL(PSTMEDSTOCK.ITN_PRATE,0.00)ITN_PRATE, "
                strSql = strSql & "       NVL(PSTMEDSTOCK.ITN_MRP,0.00)ITN_MRP, "
                strSql = strSql & "       PSTMEDSTOCK.itc_docno, "
                strSql = strSql & "       PSTMEDSTOCK.it_code , "
                strSql = strSql & "       PSTMEDSTOCK.itc_slno , "
                strSql = strSql & "       PSTMEDSTOCK.itC_DOCTYPE, "
                strSql = strSql & "       PSTMEDSTOCK.pdn_barcode,PURDETL.PDC_DOCNO "
                strSql = strSql & "     FROM PURDETL , "
                strSql = strSql & "       pstmedstock "
                strSql = strSql & "     WHERE "
                strSql = strSql & "        PURDETL.PUC_SLNO      = '" & objGrnConvertDTO.PucSlno.Replace("'", "''") & "'  "
                strSql = strSql & "       AND  PSTMEDSTOCK.st_code     = '" & Replace(objGrnConvertDTO.StCode, "'", "''") & "'   "
                strSql = strSql & "      and PSTMEDSTOCK.PSC_MHCODE = '" & objGrnConvertDTO.MhCode.Trim().Replace("'", "''") & "' "
                strSql = strSql & "       and  PURDETL.PUC_SLNO          = PSTMEDSTOCK.itc_docno  "
                strSql = strSql & "     AND ( PURDETL.it_code         = PSTMEDSTOCK.it_code) "
                strSql = strSql & "     AND ( PURDETL.itc_slno        = PSTMEDSTOCK.itc_slno) "
                strSql = strSql & "     AND ( PURDETL.st_code         = PSTMEDSTOCK.st_code) "
                ' Besides the detail columns, this branch returns PDC_DOCNO a second time; the
                ' detail insert reads its values by column name, so it does not depend on this
                ' duplicate.
                strSql = strSql & "     AND ( PSTMEDSTOCK.itC_DOCTYPE = 'P')"

            End If
            ' The command is already enlisted in the transaction, so every read and write below
            ' sees the same uncommitted state.
            objCommand.CommandText = strSql
            Using dtrGRNDetl As OleDbDataReader = objCommand.ExecuteReader
                dtblGRNDETL.Load(dtrGRNDetl)
            End Using

            ' Zero rows means the document has no matching stock for this store and MH code; the
            ' Else branch reports it as cancelled without writing anything.
            If dtblGRNDETL.Rows.Count > 0 Then
                ' TO_CHAR with a six-zero format gives the next issue number with leading zeros
                ' and a leading sign blank, e.g. psn_lsino 41 gives " 000042"; the value is
                ' trimmed wherever it is used.
                strSql = " select psc_siamt , to_char ( psn_lsino + 1 , '000000' ) Slno from pstparam where st_code ='" & objGrnConvertDTO.StCode.Trim().Replace("'", "''") & "'  "
                objCommand.CommandText = strSql
                Dim dtblStore As New DataTable()
                Using dtrStore As OleDbDataReader = objCommand.ExecuteReader()
                    dtblStore.Load(dtrStore)
                End Using
                Dim IntSINO As Object
                ' Rows(0) assumes PSTPARAM has a row for the store; with none, this throws and the
                ' Catch rolls back and returns "False".
                IntSINO = dtblStore.Rows(0).Item("Slno")
                Dim dtbstoreno As DataTable = Getstoreno(objGrnConvertDTO.StCode.Trim())

                Dim siAmount As Double = 0

                ' Provisional header amount: with PSC_SIAMT "M", two rows of 10 at MRP 5 and 4 at
                ' MRP 2.5 give 50 + 10 = 60; any other value uses ITN_PRATE. The UPDATE after the
                ' loop overwrites this figure.
                For Each r As DataRow In dtblGRNDETL.Rows
                    ' The comparison is late-bound under Option Strict Off; the first row of the
                    ' Getstoreno result decides the pricing basis for every line.
                    If dtbstoreno.Rows(0)("PSC_SIAMT") = "M" Then
                        siAmount = siAmount + (r("ITN_QTY") * r("ITN_MRP"))
                    Else
                        siAmount = siAmount + (r("ITN_QTY") * r("ITN_PRATE"))
                    End If
                Next

                Dim intStockAdjMasterID As Object
                ' The current year goes in as an unquoted number, and the MH code as a quoted
                ' string. The scalar returned is the issue serial stored as SIC_SLNO on the header
                ' and on every detail line, and later used as the key of the final UPDATE.
                strSql = "select FB_LAST_SISLNO(" & New ClassDbFunctions().GetDateString(Now.Date, "yyyy") & ",'" & objGrnConvertDTO.MhCode.Trim().Replace("'", "''") & "') from dual"
                objCommand.CommandText = strSql
                intStockAdjMasterID = objCommand.ExecuteScalar()
                '------------------store Details----------------------------------
                Dim objSettingsDAL As New SettingsDAL
                Dim finYear As String
                ' Financial year for today's date, stored in SIC_FINYEAR on the header.
                finYear = objSettingsDAL.GetFinancialYear(Now.Date)
                Dim dtblStorePrms As DataTable
                ' The store counter comes from the web session, so this method needs a current
                ' HttpContext with that session key set.
                dtblStorePrms = GetStoreParams(CStr(HttpContext.Current.Session("StoreCounter")))
                Dim acknowFlg As String = "N"
                ' The acknowledgment flag stays "N" when the store has no parameter row or the
                ' column is NULL.
                If (dtblStorePrms.Rows.Count > 0) Then
                    If (IsDBNull(dtblStorePrms.Rows(0)("PSC_DIRECTISS_ACKMNT")) = False) Then
                        acknowFlg = CType(dtblStorePrms.Rows(0)("PSC_DIRECTISS_ACKMNT"), String)
                    End If
                End If
                '-----------------------------------------------------------------
                strSql = " INSERT INTO ""SISMEDMAST"" (""OU_CODE"", "
                strSql = strSql & "                          ""SIC_ISSUEDBY"", "
                strSql = strSql & "                          ""SIC_RECVDBY"", "
                strSql = strSql & "                          ""DO_CODE"", "
                strSql = strSql & "                          ""SIC_MANINNO"", "
                strSql = strSql & "                          ""SI_NO"", "
                strSql = strSql & "                          ""SID_DATE"", "
                strSql = strSql & "                          ""SRD_DATE"", "
                strSql = strSql & "                          ""SIN_AMOUNT"", "
                strSql = strSql & "                          ""SIC_SLNO"", "
                strSql = strSql & "                          ""SIC_CANCEL"", "
                strSql = strSql & "                          ""US_CODE"", "
                strSql = strSql & "                          ""SR_NO"", "
                strSql = strSql & "                          ""OUC_STOCK"", "
                strSql = strSql & "                          ""SIC_FINYEAR"", "
                strSql = strSql & "                          ""ST_CODE"", "
                strSql = strSql & "                          ""SIC_MARK"", "
                strSql = strSql & "                          ""SIC_MHCODE"",""SIC_DESTMHCODE"") "
                ' OU code, user code, store and MH codes are spliced in as quoted literals, while
                ' the issued-by and received-by names go in as the two ? placeholders bound below.
                strSql = strSql & "     VALUES ('" & objGrnConvertDTO.OuCode.Trim().Replace("'", "''") & "', "
                strSql = strSql & "            ?, "
                strSql = strSql & "            ?, "
                strSql = strSql & "             NULL, "
                strSql = strSql & "             NULL, "
                ' The trimmed issue number from PSTPARAM becomes SI_NO on the header and on each
                ' detail line.
                strSql = strSql & "             '" & IntSINO.ToString().Trim() & "', "
                strSql = strSql & "             sysdate, "
                strSql = strSql & "             NULL, "
                ' This provisional amount is written here and then replaced by the sistock total
                ' once all detail lines are in.
                strSql = strSql & "             '" & siAmount & "', "
                ' Serial from FB_LAST_SISLNO; the same value links the header to its detail rows.
                strSql = strSql & "             '" & intStockAdjMasterID & "', "
                strSql = strSql & "             NULL, "
                strSql = strSql & "             '" & objGrnConvertDTO.UsCode.Trim().Replace("'", "''") & "', "
                strSql = strSql & "             NULL, "
                strSql = strSql & "             'N', "
                strSql = strSql & "             '" & finYear.Trim() & "', "
                strSql = strSql & "             '" & objGrnConvertDTO.StCode.Trim().Replace("'", "''") & "', "
                ' SIC_MARK is the inverse of the acknowledgment setting: a store that requires
                ' acknowledgment ("Y") gets "N" here. The detail lines use the same rule.
                If acknowFlg = "Y" Then
                    strSql = strSql & "             'N', "
                Else
                    strSql = strSql & "             'Y', "
                End If
                strSql = strSql & "             '" & objGrnConvertDTO.MhCode.Trim().Replace("'", "''") & "','" & Replace(objGrnConvertDTO.DestMhCode, "'", "''") & "') "
                objCommand.CommandText = strSql
                ' OleDb binds ? placeholders by position, not by name, so the issued-by parameter
                ' must be added before the received-by one to match the column order above.
                objCommand.Parameters.Clear()
                'Adding Parameters added
                Dim param As New OleDb.OleDbParameter("", OleDbType.LongVarChar)
                param.Value = objGrnConvertDTO.IssuedBy.Trim().ToString()
                objCommand.Parameters.Add(param)
                Dim param1 As New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                param1.Value = objGrnConvertDTO.ReceivedBy.Trim().ToString()
                objCommand.Parameters.Add(param1)
                '---------------------------------------
                objCommand.ExecuteNonQuery()
                ' i counts detail lines from 1 and feeds the zero-padded SIC_ITCSLNO value.
                Dim i As Integer = 0
                Dim intSlsliNo As String = ""
                ' Each pass rebuilds the whole INSERT text, because the row values are
                ' concatenated into it along with the positional placeholders.
                For Each r As DataRow In dtblGRNDETL.Rows
                    i = i + 1
                    strSql = " INSERT INTO ""SISMEDDETL"" (""ITC_BATCHNO"", "
                    strSql = strSql & "                          ""ITD_EXPDATE"", "
                    strSql = strSql & "                          ""SIN_QTY"", "
                    strSql = strSql & "                          ""ITN_MRP"", "
                    strSql = strSql & "                          ""SIC_SLNO"", "
                    strSql = strSql & "                          ""SI_NO"", "
                    strSql = strSql & "                          ""SID_DATE"", "
                    strSql = strSql & "                          ""IT_CODE"", "
                    strSql = strSql & "                          ""ITC_DOCTYPE"", "
                    strSql = strSql & "                          ""ITD_DOCDT"", "
                    strSql = strSql & "                          ""ITN_PRATE"", "
                    strSql = strSql & "                          ""ITN_STRIP"", "
                    strSql = strSql & "                          ""ITC_SLNO"", "
                    strSql = strSql & "                          ""SIC_CANCEL"", "
                    strSql = strSql & "                          ""ITC_DOCNO"", "
                    strSql = strSql & "                          ""SU_CODE"", "
                    strSql = strSql & "                          ""ITN_PACK"", "
                    strSql = strSql & "                          ""TX_CODE"", "
                    strSql = strSql & "                          ""SR_NO"", "
                    strSql = strSql & "                          ""ITC_PURTYPE"", "
                    strSql = strSql & "                          ""ITC_MRPTYPE"", "
                    strSql = strSql & "                          ""SIC_ITCSLNO"", "
                    strSql = strSql & "                          ""OU_CODE"", "
                    strSql = strSql & "                          ""OUC_STOCK"", "
                    strSql = strSql & "                          ""SIC_MARK"", "
                    strSql = strSql & "                          ""SIN_ORDER"", "
                    strSql = strSql & "                          ""ST_CODE"", "
                    strSql = strSql & "                          ""ITN_ORIGINALMRP"", "
                    strSql = strSql & "                          ""PDN_BARCODE"", "
                    strSql = strSql & "                          ""SIC_MHCODE"",""SIC_DESTMHCODE"") "

                    strSql = strSql & "     VALUES (?, "
                    ' Expiry and document dates are formatted as dd/MM/yyyy strings and parsed
                    ' back with TO_DATE using the same mask, so the database does not depend on
                    ' its session date format.
                    strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(r("ITD_EXPDATE"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    strSql = strSql & "             '" & r("itn_qty") & "', "
                    strSql = strSql & "             '" & r("ITN_MRP") & "', "
                    strSql = strSql & "             '" & intStockAdjMasterID.ToString().Trim() & "', "
                    strSql = strSql & "             '" & IntSINO.ToString().Trim() & "', "
                    strSql = strSql & "            sysdate, "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             ?, "
                    ' The document date column differs by source: GRD_DOCDT for a GRN and
                    ' PDD_DOCDT for a purchase. A NULL date is written as NULL rather than passed
                    ' to TO_DATE.
                    If (Len(Trim(objGrnConvertDTO.GrcSlno)) > 0) Then
                        If (IsDBNull(r("GRD_DOCDT"))) Then
                            strSql = strSql & "          NULL, "
                        Else
                            strSql = strSql & "           to_date('" & New ClassDbFunctions().GetDateString(r("GRD_DOCDT"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        End If
                    ElseIf (Len(Trim(objGrnConvertDTO.PucSlno)) > 0) Then
                        If (IsDBNull(r("PDD_DOCDT"))) Then
                            strSql = strSql & "          NULL, "
                        Else
                            strSql = strSql & "           to_date('" & New ClassDbFunctions().GetDateString(r("PDD_DOCDT"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        End If
                    End If
                    strSql = strSql & "             '" & r("ITN_PRATE") & "', "
                    strSql = strSql & "             '" & r("ITN_STRIP") & "', "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             NULL, "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             '" & r("ITN_PACK") & "', "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             NULL, "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             ?, "
                    ' Pads the line counter to three digits: 7 becomes "007", 42 becomes "042",
                    ' 123 stays "123". A counter of 1000 or more falls to the last branch and gets
                    ' "00" in front, e.g. "001000".
                    If i.ToString().Trim().Length = 3 Then
                        intSlsliNo = i
                    ElseIf i.ToString().Trim().Length = 2 Then
                        intSlsliNo = "0" + i.ToString

                    Else
                        intSlsliNo = "00" + i.ToString
                    End If
                    strSql = strSql & "             '" & intSlsliNo & "', "
                    strSql = strSql & "             '" & objGrnConvertDTO.OuCode.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "             ?, "
                    ' Same inverted acknowledgment rule as the header, so the header and its lines
                    ' carry the same SIC_MARK.
                    If acknowFlg = "Y" Then
                        strSql = strSql & "             'N', "
                    Else
                        strSql = strSql & "             'Y', "
                    End If
                    strSql = strSql & "             NULL, "
                    strSql = strSql & "             '" & objGrnConvertDTO.StCode.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "             '" & r("ITN_ORIGINALMRP") & "', "
                    strSql = strSql & "             ?, "
                    strSql = strSql & "             '" & objGrnConvertDTO.MhCode.Trim().Replace("'", "''") & "','" & Replace(objGrnConvertDTO.DestMhCode, "'", "''") & "') "
                    objCommand.CommandText = strSql
                    objCommand.Parameters.Clear()
                    ' The order here must match the eleven ? placeholders in the INSERT: batch,
                    ' item code, doc type, item serial, doc number, supplier, tax code, purchase
                    ' type, MRP type, OucType for OUC_STOCK, and barcode. Reordering either side
                    ' shifts values into the wrong columns.
                    Dim detlValues() As Object = {r("ITC_BATCHNO"), r("IT_CODE"), r("ITC_DOCTYPE"), r("ITC_SLNO"), r("ITC_DOCNO"), r("SU_CODE"), r("TX_CODE"), r("ITC_PURTYPE"), r("ITC_MRPTYPE"), Convert.ToString(objGrnConvertDTO.OucType), r("pdn_barcode")}
                    For Each detlValue As Object In detlValues
                        Dim detlParam As New System.Data.OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.VarChar)
                        detlParam.Value = detlValue
                        objCommand.Parameters.Add(detlParam)
                    Next
                    objCommand.ExecuteNonQuery()
                    ' The parameters are cleared before the next query, so the scalar lookup below
                    ' runs with none left over from the insert.
                    objCommand.Parameters.Clear()

                    '---------------------update sismedMast with cost price and mrp--------------  
                    strSql = "SELECT PSTPARAM.PSC_SIAMT FROM PSTPARAM WHERE ST_CODE = '" & objGrnConvertDTO.StCode.Trim.Replace("'", "''") & "'"
                    objCommand.CommandText = strSql
                    Dim getStktype As String
                    getStktype = objCommand.ExecuteScalar
                    Select Case getStktype
                        Case "M"
                            sistock = sistock + (r("itn_qty") * r("ITN_MRP"))
                        Case "P"
                            sistock = sistock + (r("itn_qty") * r("ITN_PRATE"))
                    End Select

                    ' Cost total at purchase rate, e.g. rows of 10 at 3 and 4 at 2 give 30 + 8 =
                    ' 38, regardless of the store's pricing basis.
                    siPrateAmt = siPrateAmt + (r("itn_qty") * r("ITN_PRATE"))

                Next

                ' Calls the PST_PROCESSDATE procedure with today's date and the store code inside
                ' the same transaction, before the header amounts are finalised.
                strSql = " BEGIN PST_PROCESSDATE(SYSDATE,'" & objGrnConvertDTO.StCode.Trim().Replace("'", "''") & "'); END; "
                objCommand.CommandText = strSql : objCommand.ExecuteNonQuery()
                ' Writes the final totals onto the header found by its issue serial. The Doubles
                ' are concatenated as plain numbers, e.g. 60 and 38.
                strSql = "UPDATE SISMEDMAST SET SIN_AMOUNT=" & sistock & ",SIN_PRATEAMOUNT=" & siPrateAmt & " WHERE SIC_SLNO='" & intStockAdjMasterID.ToString().Trim() & "' "
                objCommand.CommandText = strSql
                objCommand.ExecuteNonQuery()

            Else
                ' GrcSlno is checked first, so when both serials are filled the temporary-GRN
                ' message wins. These returns leave the Try without calling Commit, and no rows
                ' have been inserted at this point.
                If (Len(Trim(objGrnConvertDTO.GrcSlno)) > 0) Then
                    Return " Temparory GRN seems to be cancelled "
                End If
                If (Len(Trim(objGrnConvertDTO.PucSlno)) > 0) Then
                    Return " GRN seems to be cancelled "
                End If
            End If
            objGrnConvertDTO = Nothing
            ' Commit happens only once the header, every detail line, the procedure call and the
            ' amount update have all succeeded.
            objTransaction.Commit()
            objConnection.Close()
            Return "True"
        Catch objExp As Exception
            ' Any exception from the queries, inserts, late-bound arithmetic or session lookup
            ' undoes the whole issue and is logged along with the method name and the request URL.
            objTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & objExp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, objExp, "", "")
            Return "False"
        Finally
            ' Runs on every exit path, including the early message returns, releasing the command
            ' and connection whether or not Close was reached.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


End Class
