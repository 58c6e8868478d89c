' Turns a goods-received note (GRN) or a purchase into a direct store-to-store issue, in one OleDb
' transaction. SaveGRNConversionToStoretoStoreIssue reads the stock rows tied to the source
' document and takes an issue number and a slip number. It then writes one SISMEDMAST header and
' one SISMEDDETL row per stock row, runs PST_PROCESSDATE, and rewrites the header totals. All
' commands share one command object whose positional parameters are cleared and re-added before
' each statement through AddTextParameter. The result is "True", "False" after a rollback, or a
' message when no stock rows match.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.text

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns a status string, not a Boolean: "True" after commit, "False" after any exception, or
    ''' a cancellation message when the source query finds no rows. GrcSlno takes priority over
    ''' PucSlno when both are filled, and the same priority is applied again inside the detail loop,
    ''' so both tests must stay in step.
    ''' </summary>
    Public Function SaveGRNConversionToStoretoStoreIssue(ByVal GRNConvertDTO As GRNCoverionToDirectStoreIssueDTO) As String
        Dim objAppSettings As New AppSettings
        Dim oOdbcCommand As New OleDb.OleDbCommand
        Dim oOdbcConnection As New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Dim oOdbcTran As OleDb.OleDbTransaction
        ' Running issue value from the per-row PSC_SIAMT lookup; it is written to SIN_AMOUNT by
        ' the final UPDATE.
        Dim Costx As Double = 0
        ' Running value at purchase rate for every row, regardless of the store's amount type; it
        ' is written to SIN_PRATEAMOUNT.
        Dim Costp As Double = 0

        ' The connection is opened and the transaction begun before the Try, so every later
        ' statement runs on this one transaction through the shared command.
        oOdbcConnection.ConnectionString = objAppSettings.GetConnectionString
        oOdbcConnection.Open()
        oOdbcCommand.Connection = oOdbcConnection
        oOdbcTran = oOdbcConnection.BeginTransaction
        oOdbcCommand.Transaction = oOdbcTran
        Try

            Dim dt As New DataTable
            With GRNConvertDTO
                ' A non-blank GRN serial selects the GRNDETL source; otherwise the purchase serial
                ' selects PURDETL.
                If (Len(Trim(.GrcSlno)) > 0) Then
                    cmdText = " SELECT  GRNDETL.ITC_BATCHNO ,  "
                    cmdText = cmdText + "        GRNDETL.ITD_EXPDATE ,   "
                    cmdText = cmdText + "        PSTMEDSTOCK.ITC_PURTYPE ,      "
                    cmdText = cmdText + "        GRNDETL.GRN_QTY ,         "
                    cmdText = cmdText + "        GRNDETL.ITC_FRETYPE ,        "
                    cmdText = cmdText + "          GRNDETL.GRN_FREE ,    "
                    cmdText = cmdText + "        GRNDETL.GRN_RATE ,        "
                    cmdText = cmdText + "        GRNDETL.GRN_TAXAMT ,  "
                    cmdText = cmdText + "        GRNDETL.grn_disper , "
                    cmdText = cmdText + "        GRNDETL.grn_disamt ,  "
                    cmdText = cmdText + "        PSTMEDSTOCK.ITC_MRPTYPE ,   "
                    cmdText = cmdText + "        nvl(PSTMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP  , "
                    cmdText = cmdText + "        PSTMEDSTOCK.ITN_STRIP ,       "
                    cmdText = cmdText + "        GRNDETL.GRD_DATE,         "
                    cmdText = cmdText + "        GRNDETL.IT_CODE ,           "
                    cmdText = cmdText + "        GRNDETL.GRC_TYPE ,          "
                    cmdText = cmdText + "        PSTMEDSTOCK.ITN_PACK ,         "
                    cmdText = cmdText + "        GRNDETL.GRC_DOCNO ,       "
                    cmdText = cmdText + "        GRNDETL.GRC_SLNO ,       "
                    cmdText = cmdText + "        GRNDETL.GRD_DOCDT ,      "
                    cmdText = cmdText + "        GRNDETL.GRN_TAXPER ,    "
                    cmdText = cmdText + "        GRNDETL.TX_CODE ,      "
                    cmdText = cmdText + "        GRNDETL.GRC_CANCEL ,     "
                    cmdText = cmdText + "        GRNDETL.ITC_SLNO ,      "
                    cmdText = cmdText + "        GRNDETL.ITC_FLAG ,        "
                    cmdText = cmdText + "        GRNDETL.MCC_BATCHRQD  , "
                    cmdText = cmdText + "        '          ' docno, "
                    cmdText = cmdText + "        GRNDETL.GRN_MRKQTY ,     "
                    cmdText = cmdText + "        GRNDETL.GRN_MRKFREE, "
                    cmdText = cmdText + "        grndetl.su_Code , "
                    cmdText = cmdText + "        GRNDETL.ST_CODE  , "
                    ' NVL turns missing stock quantity, rate and MRP into zero, so the cost sums
                    ' below add zero for such rows instead of failing on DBNull.
                    cmdText = cmdText + "        NVL(PSTMEDSTOCK.ITN_QTY,0.00)ITN_QTY,  "
                    cmdText = cmdText + "         NVL(PSTMEDSTOCK.ITN_PRATE,0.00)ITN_PRATE,  "
                    cmdText = cmdText + "         NVL(PSTMEDSTOCK.ITN_MRP,0.00)ITN_MRP, "
                    cmdText = cmdText + "        PSTMEDSTOCK.itc_docno,PSTMEDSTOCK.it_code ,PSTMEDSTOCK.itc_slno ,PSTMEDSTOCK.itC_DOCTYPE,PSTMEDSTOCK.pdn_barcode         "
                    ' Old-style comma join: each GRN line must match a PSTMEDSTOCK row on document
                    ' number, item code, item serial and store. Only stock rows posted from a GRN
                    ' (doc type 'G') for the given store and PSC_MHCODE are returned.
                    cmdText = cmdText + " FROM GRNDETL , pstmedstock      "
                    cmdText = cmdText + "WHERE ( GRNDETL.GRC_SLNO = ? )   AND "
                    cmdText = cmdText + "        ( PSTMEDSTOCK.st_code = ? )   AND "
                    cmdText = cmdText + "      ( PSTMEDSTOCK.PSC_MHCODE = ? )   AND "
                    cmdText = cmdText + "            ( GRNDETL.GRC_SLNO = PSTMEDSTOCK.itc_docno) and "
                    cmdText = cmdText + "          ( GRNDETL.it_code  = PSTMEDSTOCK.it_code)  AND "
                    cmdText = cmdText + "          ( GRNDETL.itc_slno  = PSTMEDSTOCK.itc_slno)  AND  "
                    cmdText = cmdText + "          ( GRNDETL.st_code  = PSTMEDSTOCK.st_code) and  "
                    cmdText = cmdText + "        ( PSTMEDSTOCK.itC_DOCTYPE  = 'G')   "
                    oOdbcCommand.Parameters.Clear()
                    ' The three positional markers bind in order: GRN serial, store code, then the
                    ' PSC_MHCODE value, each trimmed.
                    AddTextParameter(oOdbcCommand, .GrcSlno.Trim().ToString)
                    AddTextParameter(oOdbcCommand, .StCode.Trim().ToString)
                    AddTextParameter(oOdbcCommand, .MhCode.Trim.ToString)

                ElseIf (Len(Trim(.PucSlno)) > 0) Then

                    ' Same shape as the GRN query, but against PURDETL joined on PUC_SLNO, keeping
                    ' only stock rows of doc type 'P'. Later code reads columns by name, so names
                    ' used in both branches (ITN_QTY, ITN_MRP, ITC_DOCNO and others) must keep the
                    ' same aliases here.
                    cmdText = "     SELECT PURDETL.ITC_BATCHNO , "
                    cmdText = cmdText + "       PURDETL.ITD_EXPDATE , "
                    cmdText = cmdText + "       PSTMEDSTOCK.ITC_PURTYPE , "
                    cmdText = cmdText + "       PURDETL.PDN_QTY , "
                    cmdText = cmdText + "       PURDETL.ITC_FRETYPE , "
                    cmdText = cmdText + "       PURDETL.PDn_FREE , "
                    cmdText = cmdText + "       PURDETL.PDN_RATE , "
                    cmdText = cmdText + "       PURDETL.PDN_TAXAMT , "
                    cmdText = cmdText + "       PURDETL.PDN_DISPER , "
                    cmdText = cmdText + "       PURDETL.PDN_DISAMT , "
                    cmdText = cmdText + "       PSTMEDSTOCK.ITC_MRPTYPE , "
                    cmdText = cmdText + "       nvl(PSTMEDSTOCK.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP , "
                    cmdText = cmdText + "       PSTMEDSTOCK.ITN_STRIP , "
                    cmdText = cmdText + "       PURDETL.PUD_DATE, "
                    cmdText = cmdText + "       PURDETL.IT_CODE , "
                    cmdText = cmdText + "       PURDETL.pdC_TYPE , "
                    cmdText = cmdText + "       PSTMEDSTOCK.ITN_PACK , "
                    cmdText = cmdText + "       PURDETL.PDC_DOCNO , "
                    cmdText = cmdText + "       PURDETL.puc_SLNO , "
                    cmdText = cmdText + "       PURDETL.PDD_DOCDT , "
                    cmdText = cmdText + "       PURDETL.pdn_TAXPER , "
                    cmdText = cmdText + "       PURDETL.TX_CODE , "
                    cmdText = cmdText + "       PURDETL.PDC_CANCEL , "
                    cmdText = cmdText + "       PURDETL.ITC_SLNO , "
                    cmdText = cmdText + "       PURDETL.ITC_FLAG , "
                    cmdText = cmdText + "       PURDETL.MCC_BATCHRQD , "
                    cmdText = cmdText + "       '          ' docno, "
                    cmdText = cmdText + "       PURDETL.su_Code , "
                    cmdText = cmdText + "       PURDETL.ST_CODE , "
                    cmdText = cmdText + "       NVL(PSTMEDSTOCK.ITN_QTY,0.00)ITN_QTY, "
                    cmdText = cmdText + "       NVL(PSTMEDSTOCK.ITN_PRATE,0.00)ITN_PRATE, "
                    cmdText = cmdText + "       NVL(PSTMEDSTOCK.ITN_MRP,0.00)ITN_MRP, "
                    cmdText = cmdText + "       PSTMEDSTOCK.itc_docno, "
                    cmdText = cmdText + "       PSTMEDSTOCK.it_code , "
                    cmdText = cmdText + "       PSTMEDSTOCK.itc_slno , "
                    cmdText = cmdText + "       PSTMEDSTOCK.itC_DOCTYPE, "
                    cmdText = cmdText + "       PSTMEDSTOCK.pdn_barcode,PURDETL.PDC_DOCNO "
                    cmdText = cmdText + "     FROM PURDETL , "
                    cmdText = cmdText + "       pstmedstock "
                    cmdText = cmdText + "     WHERE "
                    cmdText = cmdText + "        PURDETL.PUC_SLNO      = ?  "
                    cmdText = cmdText + "       AND  PSTMEDSTOCK.st_code     = ?   "
                    cmdText = cmdText + "      and PSTMEDSTOCK.PSC_MHCODE = ? "
                    cmdText = cmdText + "       and  PURDETL.PUC_SLNO          = PSTMEDSTOCK.itc_docno  "
                    cmdText = cmdText + "     AND ( PURDETL.it_code         = PSTMEDSTOCK.it_code) "
                    cmdText = cmdText + "     AND ( PURDETL.itc_slno        = PSTMEDSTOCK.itc_slno) "
                    cmdText = cmdText + "     AND ( PURDETL.st_code         = PSTMEDSTOCK.st_code) "
                    cmdText = cmdText + "     AND ( PSTMEDSTOCK.itC_DOCTYPE = 'P')"
                    oOdbcCommand.Parameters.Clear()
                    ' Unlike the GRN branch, the purchase serial and store code are bound without
                    ' trimming.
                    AddTextParameter(oOdbcCommand, .PucSlno)
                    AddTextParameter(oOdbcCommand, .StCode)
                    AddTextParameter(oOdbcCommand, .MhCode.Trim.ToString)

                End If
                oOdbcCommand.CommandText = cmdText

                ' The reader is loaded fully into a DataTable and closed before the next command,
                ' because the same command and connection are reused for every later statement.
                Using ODbDR As OleDb.OleDbDataReader = oOdbcCommand.ExecuteReader
                    dt.Load(ODbDR)
                End Using

                ' Zero rows means no stock is linked to the source document, and the method
                ' returns a message without inserting anything.
                If (dt.Rows.Count > 0) Then

                    ' Reads the next slip number from PSTPARAM. Oracle's '000000' mask pads to six
                    ' digits with a leading sign space, so a stored value of 41 comes back as "
                    ' 000042". This is why SiSlNo is trimmed wherever it is bound.
                    cmdText = " SELECT psc_siamt , to_char ( psn_lsino + 1 , '000000' ) Slno "
                    cmdText = cmdText + "  FROM PSTPARAM "
                    cmdText = cmdText + " WHERE ST_CODE = ? "
                    oOdbcCommand.CommandText = cmdText
                    oOdbcCommand.Parameters.Clear()
                    AddTextParameter(oOdbcCommand, .StCode.Trim().ToString)
                    Dim dtpistp As New DataTable
                    Using odrinn As OleDb.OleDbDataReader = oOdbcCommand.ExecuteReader
                        dtpistp.Load(odrinn)
                    End Using
                    Dim paratype As DataTable
                    Dim paratypinn As DataTable
                    Dim SiSlNo As Object
                    ' Taking Rows(0) assumes the store has a PSTPARAM row; without one, the index
                    ' throws and the whole transaction rolls back.
                    SiSlNo = dtpistp.Rows(0).Item("Slno")

                    ' The store row from Getstoreno supplies the PSC_SIAMT amount type used to
                    ' price the first, provisional total.
                    paratype = Getstoreno(.StCode.Trim)
                    Dim Cost As Double = 0
                    Dim dr As DataRow
                    For Each dr In dt.Rows
                        ' "M" prices each row at quantity × MRP; any other value prices it at
                        ' quantity × purchase rate. For example, quantity 10, MRP 12.5 and rate 9
                        ' add 125 under "M" and 90 otherwise.
                        If paratype.Rows(0).Item("PSC_SIAMT") = "M" Then
                            Cost += dr.Item("ITN_QTY") * (dr.Item("ITN_MRP"))
                        Else
                            Cost += dr.Item("ITN_QTY") * (dr.Item("ITN_PRATE"))
                        End If
                    Next
                    ' The current year is spliced into the SQL text, and the manufacturer/home
                    ' code is bound. The scalar result becomes the issue serial (SIC_SLNO) shared
                    ' by the header, every detail row and the final UPDATE.
                    cmdText = "select FB_LAST_SISLNO(" & New ClassDbFunctions().GetDateString(System.DateTime.Now.Date(), "yyyy") & ",?) from dual"
                    oOdbcCommand.CommandText = cmdText
                    oOdbcCommand.Parameters.Clear()
                    AddTextParameter(oOdbcCommand, .MhCode.Trim)

                    Dim ginno As Object
                    ginno = oOdbcCommand.ExecuteScalar()
                    Dim finyear As String
                    ' The financial year is derived from today's date and stored on the header as
                    ' SIC_FINYEAR.
                    finyear = New SettingsDAL().GetFinancialYear(System.DateTime.Now.Date)
                    ' Store parameters come from the session's StoreCounter, not from StCode, so
                    ' this needs a live HttpContext with that session key.
                    paratypinn = GetStoreParams(HttpContext.Current.Session("StoreCounter"))
                    ' The acknowledgement flag defaults to "N" when the store has no parameter row
                    ' or the column is null.
                    Dim SINAckmnt As String = "N"
                    If paratypinn.Rows.Count > 0 Then
                        If Not IsDBNull(paratypinn.Rows(0).Item("PSC_DIRECTISS_ACKMNT")) Then
                            SINAckmnt = paratypinn.Rows(0).Item("PSC_DIRECTISS_ACKMNT")
                        End If
                    End If
                    ' Header insert. Literals (NULL, sysdate and the SIC_MARK constant) sit
                    ' between the markers, so the parameters added below must follow the markers
                    ' strictly in order: OU_CODE, SIC_ISSUEDBY, SIC_RECVDBY, SI_NO, SIN_AMOUNT,
                    ' SIC_SLNO, US_CODE, OUC_STOCK, SIC_FINYEAR, ST_CODE, SIC_MHCODE,
                    ' SIC_DESTMHCODE, SIC_DESTSTCODE.
                    cmdText = " INSERT INTO ""SISMEDMAST"" (""OU_CODE"", "
                    cmdText = cmdText + "                          ""SIC_ISSUEDBY"", "
                    cmdText = cmdText + "                          ""SIC_RECVDBY"", "
                    cmdText = cmdText + "                          ""DO_CODE"", "
                    cmdText = cmdText + "                          ""SIC_MANINNO"", "
                    cmdText = cmdText + "                          ""SI_NO"", "
                    cmdText = cmdText + "                          ""SID_DATE"", "
                    cmdText = cmdText + "                          ""SRD_DATE"", "
                    cmdText = cmdText + "                          ""SIN_AMOUNT"", "
                    cmdText = cmdText + "                          ""SIC_SLNO"", "
                    cmdText = cmdText + "                          ""SIC_CANCEL"", "
                    cmdText = cmdText + "                          ""US_CODE"", "
                    cmdText = cmdText + "                          ""SR_NO"", "
                    cmdText = cmdText + "                          ""OUC_STOCK"", "
                    cmdText = cmdText + "                          ""SIC_FINYEAR"", "
                    cmdText = cmdText + "                          ""ST_CODE"", "
                    cmdText = cmdText + "                          ""SIC_MARK"", "
                    cmdText = cmdText + "                          ""SIC_MHCODE"",""SIC_DESTMHCODE"",SIC_DESTSTCODE) "
                    cmdText = cmdText + "     VALUES (?, "
                    cmdText = cmdText + "            ?, "
                    cmdText = cmdText + "            ?, "
                    cmdText = cmdText + "             NULL, "
                    cmdText = cmdText + "             NULL, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             sysdate, "
                    cmdText = cmdText + "             NULL, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             NULL, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             NULL, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             ?, "
                    cmdText = cmdText + "             ?, "
                    ' SIC_MARK is the inverse of the acknowledgement setting. A store needing
                    ' direct-issue acknowledgement gets 'N' (still to be acknowledged); otherwise
                    ' the issue is written already marked 'Y'. The detail rows repeat the same
                    ' rule.
                    If SINAckmnt = "Y" Then
                        cmdText = cmdText + "             'N', "
                    Else
                        cmdText = cmdText + "             'Y', "
                    End If
                    cmdText = cmdText + "             ?,?,?) "
                    oOdbcCommand.CommandText = cmdText
                    oOdbcCommand.Parameters.Clear()
                    AddTextParameter(oOdbcCommand, .OuCode.Trim.ToString)
                    Dim param1 As OleDb.OleDbParameter
                    ' The issuer and receiver are bound as LongVarChar rather than through
                    ' AddTextParameter's VarChar.
                    param1 = New OleDb.OleDbParameter("", OleDb.OleDbType.LongVarChar)
                    param1.Value = .IssuedBy.Trim().ToString
                    oOdbcCommand.Parameters.Add(param1)
                    Dim param2 As OleDb.OleDbParameter
                    param2 = New OleDb.OleDbParameter("", OleDb.OleDbType.LongVarChar)
                    param2.Value = .ReceivedBy.Trim().ToString
                    oOdbcCommand.Parameters.Add(param2)
                    ' SiSlNo fills SI_NO, while ginno, bound two markers later, fills SIC_SLNO.
                    AddTextParameter(oOdbcCommand, SiSlNo.ToString.Trim)
                    ' This provisional amount from the first loop is replaced by Costx in the
                    ' UPDATE at the end.
                    AddTextParameter(oOdbcCommand, CStr(Cost))
                    AddTextParameter(oOdbcCommand, ginno)
                    AddTextParameter(oOdbcCommand, .UsCode.Trim.ToString)
                    AddTextParameter(oOdbcCommand, CStr(.OucType))
                    AddTextParameter(oOdbcCommand, finyear.Trim)
                    AddTextParameter(oOdbcCommand, .StCode.Trim.ToString)
                    AddTextParameter(oOdbcCommand, .MhCode.Trim.ToString)
                    AddTextParameter(oOdbcCommand, .DestMhCode)
                    AddTextParameter(oOdbcCommand, .SIC_DESTSTCODE)
                    ' From here, each stock row adds one detail line; i numbers the lines from 1
                    ' in DataTable order.
                    oOdbcCommand.ExecuteNonQuery()
                    Dim i As Integer = 0
                    Dim tmpid As String = ""
                    Dim drow As DataRow


                    For Each drow In dt.Rows
                        i = i + 1

                        ' The detail insert is built in pieces, with each marker's parameter added
                        ' right after its text. The optional document date can become a NULL
                        ' literal with no parameter, so text and parameters must be built together
                        ' to keep the positions aligned.
                        cmdText = " INSERT INTO ""SISMEDDETL"" (""ITC_BATCHNO"", "
                        cmdText = cmdText + "                          ""ITD_EXPDATE"", "
                        cmdText = cmdText + "                          ""SIN_QTY"", "
                        cmdText = cmdText + "                          ""ITN_MRP"", "
                        cmdText = cmdText + "                          ""SIC_SLNO"", "
                        cmdText = cmdText + "                          ""SI_NO"", "
                        cmdText = cmdText + "                          ""SID_DATE"", "
                        cmdText = cmdText + "                          ""IT_CODE"", "
                        cmdText = cmdText + "                          ""ITC_DOCTYPE"", "
                        cmdText = cmdText + "                          ""ITD_DOCDT"", "
                        cmdText = cmdText + "                          ""ITN_PRATE"", "
                        cmdText = cmdText + "                          ""ITN_STRIP"", "
                        cmdText = cmdText + "                          ""ITC_SLNO"", "
                        cmdText = cmdText + "                          ""SIC_CANCEL"", "
                        cmdText = cmdText + "                          ""ITC_DOCNO"", "
                        cmdText = cmdText + "                          ""SU_CODE"", "
                        cmdText = cmdText + "                          ""ITN_PACK"", "
                        cmdText = cmdText + "                          ""TX_CODE"", "
                        cmdText = cmdText + "                          ""SR_NO"", "
                        cmdText = cmdText + "                          ""ITC_PURTYPE"", "
                        cmdText = cmdText + "                          ""ITC_MRPTYPE"", "
                        cmdText = cmdText + "                          ""SIC_ITCSLNO"", "
                        cmdText = cmdText + "                          ""OU_CODE"", "
                        cmdText = cmdText + "                          ""OUC_STOCK"", "
                        cmdText = cmdText + "                          ""SIC_MARK"", "
                        cmdText = cmdText + "                          ""SIN_ORDER"", "
                        cmdText = cmdText + "                          ""ST_CODE"", "
                        cmdText = cmdText + "                          ""ITN_ORIGINALMRP"", "
                        cmdText = cmdText + "                          ""PDN_BARCODE"", "
                        cmdText = cmdText + "                          ""SIC_MHCODE"",""SIC_DESTMHCODE"",SIC_DESTSTCODE) "
                        ' Clearing here drops the previous row's parameters before this row's are
                        ' added.
                        oOdbcCommand.Parameters.Clear()
                        cmdText = cmdText + "     VALUES (?, "
                        ' The expiry date is sent as dd/MM/yyyy text and parsed back by to_date
                        ' with the matching mask.
                        cmdText = cmdText + "            to_date(?,'dd/MM/yyyy'), "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "            sysdate, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_BATCHNO"))
                        AddTextParameter(oOdbcCommand, New ClassDbFunctions().GetDateString(CDate(drow.Item("ITD_EXPDATE")), "dd/MM/yyyy"))
                        ' SIN_QTY takes the stock quantity (ITN_QTY), not the GRN or purchase
                        ' quantity, and the same field drives the cost sums.
                        AddTextParameter(oOdbcCommand, drow.Item("itn_qty"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITN_MRP"))
                        AddTextParameter(oOdbcCommand, ginno.ToString.Trim)
                        AddTextParameter(oOdbcCommand, SiSlNo.ToString.Trim)
                        AddTextParameter(oOdbcCommand, drow.Item("IT_CODE"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_DOCTYPE"))
                        ' The document date column differs by source (GRD_DOCDT for GRN, PDD_DOCDT
                        ' for purchase). A null date emits a NULL literal and skips the parameter,
                        ' which is why this check sits between the SQL fragments.
                        If Len(Trim(.GrcSlno)) > 0 Then

                            If IsDBNull(drow.Item("GRD_DOCDT")) Then
                                cmdText = cmdText + "          NULL, "
                            Else
                                cmdText = cmdText + "           to_date(?,'dd/MM/yyyy'), "
                                AddTextParameter(oOdbcCommand, New ClassDbFunctions().GetDateString(CDate(drow.Item("GRD_DOCDT")), "dd/MM/yyyy"))
                            End If

                        ElseIf Len(Trim(.PucSlno)) > 0 Then

                            If IsDBNull(drow.Item("PDD_DOCDT")) Then
                                cmdText = cmdText + "          NULL, "
                            Else
                                cmdText = cmdText + "           to_date(?,'dd/MM/yyyy'), "
                                AddTextParameter(oOdbcCommand, New ClassDbFunctions().GetDateString(CDate(drow.Item("PDD_DOCDT")), "dd/MM/yyyy"))
                            End If
                        End If
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             NULL, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             NULL, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        ' These bind ITN_PRATE through ITC_MRPTYPE in column order. SIC_CANCEL and
                        ' SR_NO are the two NULL literals placed between them.
                        AddTextParameter(oOdbcCommand, drow.Item("ITN_PRATE"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITN_STRIP"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_SLNO"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_DOCNO"))
                        AddTextParameter(oOdbcCommand, drow.Item("SU_CODE"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITN_PACK"))
                        AddTextParameter(oOdbcCommand, drow.Item("TX_CODE"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_PURTYPE"))
                        AddTextParameter(oOdbcCommand, drow.Item("ITC_MRPTYPE"))
                        ' Pads the line counter to three digits for SIC_ITCSLNO: 7 becomes "007",
                        ' 42 becomes "042" and 123 stays "123".
                        If i.ToString.Trim.Length = 3 Then
                            tmpid = CStr(i)
                        ElseIf i.ToString.Trim.Length = 2 Then
                            tmpid = "0" + i.ToString
                        Else
                            tmpid = "00" + i.ToString
                        End If
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?, "
                        AddTextParameter(oOdbcCommand, tmpid)
                        AddTextParameter(oOdbcCommand, .OuCode.Trim.ToString)
                        AddTextParameter(oOdbcCommand, CStr(.OucType))
                        ' Must match the header's SIC_MARK rule so the header and its lines agree.
                        If SINAckmnt = "Y" Then
                            cmdText = cmdText + "             'N', "
                        Else
                            cmdText = cmdText + "             'Y', "
                        End If
                        ' SIN_ORDER is written as NULL; the markers after it bind ST_CODE,
                        ' ITN_ORIGINALMRP, PDN_BARCODE, SIC_MHCODE, SIC_DESTMHCODE and
                        ' SIC_DESTSTCODE, in that order.
                        cmdText = cmdText + "             NULL, "
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "?,"
                        cmdText = cmdText + "             ?, "
                        cmdText = cmdText + "             ?,?,?) "
                        AddTextParameter(oOdbcCommand, .StCode.Trim.ToString)
                        ' The original MRP is bound with AddWithValue, so it keeps its numeric
                        ' type instead of being sent as text.
                        oOdbcCommand.Parameters.AddWithValue("", drow.Item("ITN_ORIGINALMRP"))
                        AddTextParameter(oOdbcCommand, drow.Item("pdn_barcode"))
                        AddTextParameter(oOdbcCommand, .MhCode.Trim.ToString)
                        AddTextParameter(oOdbcCommand, .DestMhCode)
                        AddTextParameter(oOdbcCommand, .SIC_DESTSTCODE)
                        ' The command text is assigned only after all fragments are appended,
                        ' because the date branch can change it.
                        oOdbcCommand.CommandText = cmdText
                        oOdbcCommand.ExecuteNonQuery()
                        ' The store's amount type is read again for each row inside the
                        ' transaction, to price the final Costx.
                        cmdText = "SELECT PSTPARAM.PSC_SIAMT FROM PSTPARAM WHERE ST_CODE = ?"
                        oOdbcCommand.CommandText = cmdText
                        oOdbcCommand.Parameters.Clear()
                        AddTextParameter(oOdbcCommand, .StCode.Trim.ToString)
                        Dim pamtype As String = oOdbcCommand.ExecuteScalar()
                        ' "M" adds quantity × MRP and "P" adds quantity × purchase rate. Any other
                        ' value adds nothing, unlike the first loop, which fell back to purchase
                        ' rate.
                        Select Case pamtype
                            Case "M"
                                Costx += drow.Item("itn_qty") * (drow.Item("ITN_MRP"))
                            Case "P"
                                Costx += drow.Item("itn_qty") * (drow.Item("ITN_PRATE"))
                        End Select
                        ' Costp always uses purchase rate. With quantity 10, MRP 12.5 and rate 9
                        ' under "M", one row adds 125 to Costx and 90 to Costp.
                        Costp += drow.Item("itn_qty") * (drow.Item("ITN_PRATE"))
                    Next

                    ' The stored procedure runs inside the same transaction, so its effects commit
                    ' or roll back with the inserts.
                    cmdText = " BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                    oOdbcCommand.CommandText = cmdText
                    oOdbcCommand.Parameters.Clear()
                    AddTextParameter(oOdbcCommand, .StCode.Trim.ToString)
                    oOdbcCommand.ExecuteNonQuery()
                    ' Replaces the provisional header amount with the per-row totals, keyed by the
                    ' issue serial ginno. The two totals are bound as Doubles through
                    ' AddWithValue.
                    cmdText = "UPDATE SISMEDMAST SET SIN_AMOUNT=?,SIN_PRATEAMOUNT=? WHERE SIC_SLNO=? "
                    oOdbcCommand.CommandText = cmdText
                    oOdbcCommand.Parameters.Clear()
                    oOdbcCommand.Parameters.AddWithValue("", Costx)
                    oOdbcCommand.Parameters.AddWithValue("", Costp)
                    AddTextParameter(oOdbcCommand, ginno.ToString.Trim)
                    oOdbcCommand.ExecuteNonQuery()
                Else
                    ' These early returns leave the With block and Try without reaching Commit, so
                    ' nothing from this call is committed; the Finally still disposes the command
                    ' and connection.
                    If (Len(Trim(.GrcSlno)) > 0) Then
                        Return " Temparory GRN seems to be cancelled "
                    ElseIf Len(Trim(.PucSlno)) > 0 Then
                        Return " GRN seems to be cancelled "
                    End If
                End If
            End With
            ' The commit is reached only after every statement above succeeds; the header,
            ' details, procedure call and total update become durable together.
            oOdbcTran.Commit()
            oOdbcConnection.Close()
            Return "True"
        Catch ex As Exception
            ' Any failure (a missing PSTPARAM row, a bad date cast or a database error) undoes
            ' everything done in this call.
            oOdbcTran.Rollback()
            ' The log entry holds the declaring type and method name, the exception message and
            ' the request's raw URL. It reads HttpContext.Current, so this path also assumes a web
            ' request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return "False"
        Finally
            ' Disposal runs on every path, including the early message returns and the exception
            ' path.
            oOdbcCommand.Dispose()
            oOdbcConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends one positional VarChar parameter. Values are sent as their ToString text, so numbers
    ''' and other values rely on database-side conversion, and order of calls must match the marker
    ''' order in the SQL.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal command As OleDb.OleDbCommand, ByVal value As Object)
        Dim param As New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)
        ' Both Nothing and DBNull become a database NULL, so missing DataRow fields bind cleanly
        ' instead of becoming empty strings.
        If value Is Nothing OrElse IsDBNull(value) Then
            param.Value = DBNull.Value
        Else
            param.Value = value.ToString
        End If
        command.Parameters.Add(param)
    End Sub


End Class
