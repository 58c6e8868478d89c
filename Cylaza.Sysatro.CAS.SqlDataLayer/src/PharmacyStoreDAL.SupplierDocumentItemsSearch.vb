' Returns the item lines of one supplier document as a DataTable. It builds one Oracle-dialect SQL
' statement chosen by a document-type string, binds the document serial number as its only
' positional parameter, and runs it through the class's shared OleDb command and connection. The
' purchase-order and goods-receipt queries also work out pending quantities in the line's purchase
' unit. They alias columns so callers can read several result shapes under the same names. The
' command and connection are shared class state: they are set up at the start of each call and
' disposed in Finally, and any failure is logged and returned as Nothing.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreEntity
Imports Cylaza.Sysatro.CAS.CoreUtility
Imports System.Data.OleDb
Imports System.Text.RegularExpressions


Partial Public Class PharmacyStoreDAL

#Region " Global Variables "

#End Region


#Region " Public Methods "


#Region "Pharmacy PO"
    ''' <summary>
    ''' Picks the result shape from type, which is case-sensitive: "PO", "PendPO", "TmpGRN", "GRN"
    ''' or "Quotation". Every branch except Quotation also needs a non-empty slno. With any other
    ''' combination no SQL is built and the call returns Nothing through the Catch block. A
    ''' successful call can still return an empty table when no line matches.
    ''' </summary>
    Public Function GetSupplierInDetailsforCommonSearch(Optional ByVal slno As String = "", Optional ByVal type As String = "") As DataTable
        Dim objtable As DataTable
        Dim strsql As String = ""
        objtable = New DataTable
        Try
            ' The connection string is re-read from the application settings on each call. The
            ' connection is opened and bound to the command before any SQL is chosen, so even an
            ' unrecognised type opens a connection, which Finally then disposes.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' PO returns every non-cancelled line of the order. PendPO returns the same columns
            ' but keeps only lines whose ordered or free quantity is still outstanding, through
            ' the extra clause appended below.
            If (type = "PO" Or type = "PendPO") And slno <> "" Then
                strsql = " SELECT PORDDETL.IT_CODE, "
                strsql = strsql & "         MEDDESC.ITC_DESC, "
                ' Purchase and free unit codes are shown as labels. DECODE has no default here, so
                ' any code other than N, B or P comes back as null.
                strsql = strsql & "           DECODE( PORDDETL.ITC_PURTYPE,'N','No','B', 'Box','P','Pack')ITC_PURTYPE,"
                strsql = strsql & "          DECODE(PORDDETL.ITC_FRETYPE,'N','No','B', 'Box','P','Pack')ITC_FRETYPE,"
                strsql = strsql & "         PORDDETL.TX_CODE, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         PORDDETL.PDN_VALUE, "
                strsql = strsql & "         PORDDETL.POC_SLNO, "
                strsql = strsql & "         to_char(PORDDETL.POD_DATE,'dd/MM/yyyy')POD_DATE, "
                strsql = strsql & "         PORDDETL.PO_NO, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                strsql = strsql & "         PORDDETL.POC_CANCEL, "
                strsql = strsql & "         porddetl.st_code, "
                strsql = strsql & "         porddetl.PDC_QUOTDOCNO, "
                strsql = strsql & "         PDN_MRP, "
                strsql = strsql & "         porddetl.PDN_ORDER, "
                strsql = strsql & "         porddetl.poC_MHCODE, "
                strsql = strsql & "         uom.unc_alias, "
                strsql = strsql & "         PDN_QTY, "
                strsql = strsql & "         PDN_FREE, "
                strsql = strsql & "         PDN_SUPQTY, "
                strsql = strsql & "         PDN_SUPFRQTY, "
                strsql = strsql & "         PDN_RATE, "
                ' pendqty is the undelivered quantity, pon_actqty minus pdn_supqty with nulls read
                ' as 0, expressed in the line's purchase unit. Example: actqty 100, supqty 40,
                ' itn_strip 10 and itn_pack 2 give 'B' 60/(10*2) = 3, 'P' 60/10 = 6, and 60 for
                ' 'N' or any other code. A null or zero strip or pack count is replaced by 1, so
                ' the division never divides by zero. Results can be fractional.
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (porddetl.ITC_PURTYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0))) "
                strsql = strsql & "            pendqty, "
                ' pendfree applies the same unit conversion to the free quantity. It uses
                ' pon_actfree minus pdn_supfrqty, and the free-goods type ITC_FRETYPE instead of
                ' the purchase type.
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (porddetl.ITC_FRETYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (porddetl.pon_actfree, 0) "
                strsql = strsql & "                  - NVL (porddetl.pdn_supfrqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (porddetl.pon_actfree, 0) "
                strsql = strsql & "                  - NVL (porddetl.pdn_supfrqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (porddetl.pon_actfree, 0) - NVL (porddetl.pdn_supfrqty, 0))) "
                strsql = strsql & "            pendfree "
                strsql = strsql & "    FROM porddetl, "
                strsql = strsql & "         meddesc, "
                strsql = strsql & "         uom, "
                strsql = strsql & "         TAX,pordmast,SUPPLIER "
                ' This ? is the statement's only placeholder and is bound by position to the
                ' trimmed slno after the branches.
                strsql = strsql & "   WHERE     (porddetl.POC_SLNO = ?) "
                strsql = strsql & "         AND (MEDDESC.IT_CODE = porddetl.IT_CODE) "
                strsql = strsql & "         AND (UOM.UN_CODE = MEDDESC.UN_CODE) "
                strsql = strsql & "         AND (PORDDETL.TX_CODE = TAX.TX_CODE) "
                strsql = strsql & "            AND (PORDDETL.POC_SLNO = pordmast.POC_SLNO)"
                ' The supplier name is reached through the order master row, which is matched to
                ' the detail line on POC_SLNO.
                strsql = strsql & "          AND (pordmast.SU_CODE(+) = SUPPLIER.SU_CODE) "
                ' A null cancel flag counts as not cancelled, so only lines flagged with something
                ' other than N are dropped.
                strsql = strsql & "         And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
                ' This clause must stay between the WHERE conditions and GROUP BY. It converts the
                ' supplied quantity by the detail row's own PON_PACK and ITN_STRIP, not by the
                ' item master values used for pendqty. Example for a 'B' line: PDN_QTY 3,
                ' PDN_SUPQTY 40, PON_PACK 2 and ITN_STRIP 10 give 3 - 40/2/10 = 1, which is above
                ' 0, so the line is kept.
                If type = "PendPO" Then
                    strsql = strsql & " AND ( (PORDDETL.PDN_QTY - DECODE(NVL(PORDDETL.ITC_PURTYPE,'N'),'N', PORDDETL.PDN_SUPQTY, 'B', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.PON_PACK,1),0,1,"
                    strsql = strsql & " PORDDETL.PON_PACK) / DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0 "
                    ' The free-quantity test is ORed with the quantity test, so a line stays while
                    ' either one is outstanding. This DECODE has no default, so a type code
                    ' outside N, B and P makes that side null, and that side alone cannot keep the
                    ' row.
                    strsql = strsql & " OR       (PORDDETL.PDN_FREE -  DECODE(NVL(PORDDETL.ITC_FRETYPE,'N'),'N', PORDDETL.PDN_SUPFRQTY, 'B', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.PON_PACK,0),0,1,PORDDETL.PON_PACK) / "
                    strsql = strsql & " DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0 )"
                End If
                ' No aggregate is selected, so this GROUP BY only merges identical result rows.
                ' Oracle needs every selected expression listed here and does not accept the
                ' SELECT aliases, which is why pendqty and pendfree are repeated in full. Any
                ' column added to or changed in the SELECT must be mirrored in this list.
                strsql = strsql & "GROUP BY PORDDETL.IT_CODE, "
                strsql = strsql & "         PORDDETL.ITC_PURTYPE, "
                strsql = strsql & "         PORDDETL.ITC_FRETYPE, "
                strsql = strsql & "         PORDDETL.TX_CODE, "
                strsql = strsql & "         PORDDETL.PDN_VALUE, "
                strsql = strsql & "         PORDDETL.POC_SLNO, "
                strsql = strsql & "         PORDDETL.POD_DATE, "
                strsql = strsql & "         PORDDETL.PO_NO, "
                strsql = strsql & "         PORDDETL.POC_CANCEL, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         MEDDESC.ITC_DESC, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                strsql = strsql & "         porddetl.st_code, "
                strsql = strsql & "         porddetl.PDC_QUOTDOCNO, "
                strsql = strsql & "         PDN_MRP, "
                strsql = strsql & "         porddetl.PDN_ORDER, "
                strsql = strsql & "         porddetl.poC_MHCODE, "
                strsql = strsql & "         uom.unc_alias, "
                strsql = strsql & "         PDN_QTY, "
                strsql = strsql & "         PDN_FREE, "
                strsql = strsql & "         PDN_SUPQTY, "
                strsql = strsql & "         PDN_SUPFRQTY, "
                strsql = strsql & "         PDN_RATE, "
                ' These two expressions must stay identical to the pendqty and pendfree
                ' expressions in the SELECT.
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (porddetl.ITC_PURTYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (porddetl.pon_actqty, 0) - NVL (porddetl.pdn_supqty, 0))), "
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (porddetl.ITC_FRETYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (porddetl.pon_actfree, 0) "
                strsql = strsql & "                  - NVL (porddetl.pdn_supfrqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (porddetl.pon_actfree, 0) "
                strsql = strsql & "                  - NVL (porddetl.pdn_supfrqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (porddetl.pon_actfree, 0) - NVL (porddetl.pdn_supfrqty, 0))) "
                ' Lines come back in their stored entry order, pdn_order.
                strsql = strsql & "ORDER BY porddetl.pdn_order "

            ElseIf type = "TmpGRN" And slno <> "" Then
                ' TmpGRN reads goods-receipt lines with the same pending logic, where pending
                ' means actual minus marked (grn_actqty minus grn_mrkqty, and the same for free).
                ' Columns are aliased to the purchase-order names POC_SLNO, PDN_RATE, PDN_QTY and
                ' PDN_FREE, so callers can read both results alike. No cancel filter is applied,
                ' and GRD_DATE comes back as a date, not formatted text.
                strsql = "  SELECT GRNDETL.IT_CODE, "
                strsql = strsql & "         MEDDESC.ITC_DESC, "
                strsql = strsql & "         GRNDETL.ITC_SLNO, "
                ' The labels here are 'NO', 'Box' and 'Pack', so the N label differs in case from
                ' the 'No' of the PO branch.
                strsql = strsql & "            DECODE(GRNDETL.ITC_PURTYPE,'N','NO','B','Box','P','Pack')ITC_PURTYPE,"
                strsql = strsql & "          DECODE(GRNDETL.ITC_FRETYPE,'N','NO','B','Box','P','Pack')ITC_FRETYPE,"
                strsql = strsql & "         GRNDETL.TX_CODE, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         GRNDETL.GRC_SLNO POC_SLNO, "
                strsql = strsql & "         GRNDETL.GRD_DATE, "
                strsql = strsql & "         GRNDETL.GR_NO, "
                strsql = strsql & "         GRNDETL.GRN_RATE PDN_RATE, "
                strsql = strsql & "         GRNDETL.GRC_CANCEL, "
                strsql = strsql & "         GRNDETL.st_code, "
                strsql = strsql & "         GRNDETL.GRC_DOCNO, "
                strsql = strsql & "         GRNDETL.ITN_MRP, "
                strsql = strsql & "         GRNDETL.GRC_MHCODE, "
                strsql = strsql & "         uom.unc_alias, "
                strsql = strsql & "         GRN_QTY PDN_QTY, "
                strsql = strsql & "         GRN_FREE PDN_FREE, "
                strsql = strsql & "         GRN_MRKQTY, "
                strsql = strsql & "         GRN_MRKFREE, "
                ' The conversion matches the PO branch: a 'P' line with actqty 50, mrkqty 20 and
                ' itn_strip 10 gives pendqty 30/10 = 3.
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (GRNDETL.ITC_PURTYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0))) "
                strsql = strsql & "            pendqty, "
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (GRNDETL.ITC_FRETYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0))) "
                strsql = strsql & "            pendfree "
                strsql = strsql & "    FROM GRNDETL, "
                strsql = strsql & "         meddesc, "
                strsql = strsql & "         uom, "
                strsql = strsql & "         TAX,grnmast,SUPPLIER "
                ' This is the statement's only placeholder and is bound by position to the trimmed
                ' slno.
                strsql = strsql & "   WHERE     (GRNDETL.GRC_SLNO = ?) "
                strsql = strsql & "         AND (MEDDESC.IT_CODE = GRNDETL.IT_CODE) "
                strsql = strsql & "         AND (UOM.UN_CODE = MEDDESC.UN_CODE) "
                strsql = strsql & "         AND (GRNDETL.TX_CODE = TAX.TX_CODE) "
                strsql = strsql & "              AND (GRNDETL.GRC_SLNO = grnmast.GRC_SLNO)"
                strsql = strsql & "          AND (grnmast.SU_CODE(+) = SUPPLIER.SU_CODE) "
                ' As in the PO branch, every selected expression is listed, including the full
                ' DECODE expressions, and only identical rows collapse.
                strsql = strsql & "GROUP BY GRNDETL.IT_CODE, "
                strsql = strsql & "         MEDDESC.ITC_DESC, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                strsql = strsql & "         GRNDETL.ITC_SLNO, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         GRNDETL.ITC_PURTYPE,"
                strsql = strsql & "         GRNDETL.ITC_FRETYPE,"
                strsql = strsql & "         GRNDETL.TX_CODE, "
                strsql = strsql & "         GRNDETL.GRC_SLNO, "
                strsql = strsql & "         GRNDETL.GRD_DATE, "
                strsql = strsql & "         GRNDETL.GR_NO, "
                strsql = strsql & "         GRNDETL.GRN_RATE, "
                strsql = strsql & "         GRNDETL.GRC_CANCEL, "
                strsql = strsql & "         GRNDETL.st_code, "
                strsql = strsql & "         GRNDETL.GRC_DOCNO, "
                strsql = strsql & "         GRNDETL.ITN_MRP, "
                strsql = strsql & "         GRNDETL.GRC_MHCODE, "
                strsql = strsql & "         uom.unc_alias, "
                strsql = strsql & "         GRN_QTY, "
                strsql = strsql & "         GRN_FREE, "
                strsql = strsql & "         GRN_MRKQTY, "
                strsql = strsql & "         GRN_MRKFREE, "
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (GRNDETL.ITC_PURTYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (GRNDETL.grn_actqty, 0) - NVL (GRNDETL.grn_mrkqty, 0))), "
                strsql = strsql & "         DECODE ( "
                strsql = strsql & "            NVL (GRNDETL.ITC_FRETYPE, 'N'), "
                strsql = strsql & "            'B', (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0)) "
                strsql = strsql & "                 / (DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip) * DECODE (NVL (meddesc.itn_pack, 0), 0, 1, meddesc.itn_pack)), "
                strsql = strsql & "            'P', (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0)) "
                strsql = strsql & "                 / DECODE (NVL (meddesc.itn_strip, 0), 0, 1, meddesc.itn_strip), "
                strsql = strsql & "            (NVL (GRNDETL.grn_actfree, 0) - NVL (GRNDETL.grn_mrkfree, 0))) "
                ' Lines come back ordered by their item serial, ITC_SLNO.
                strsql = strsql & "ORDER BY GRNDETL.ITC_SLNO "
            ElseIf type = "GRN" And slno <> "" Then
                ' The GRN type reads purchase-entry lines from PURDETL, keyed by PUC_SLNO, not the
                ' goods-receipt tables. PDC_TYPE becomes the label Direct, PO or GRN, with null
                ' for any other code. The document date is returned as dd/MM/yyyy text.
                strsql = " SELECT DECODE (PURDETL.PDC_TYPE,  'D', 'Direct',  'P', 'PO',  'G', 'GRN') "
                strsql = strsql & "            PDC_TYPE, "
                strsql = strsql & "         PURDETL.PDC_DOCNO, MEDDESC.ITC_DESC,"
                strsql = strsql & "         to_char(PURDETL.PDD_DOCDT,'dd/MM/yyyy')PDD_DOCDT, "
                strsql = strsql & "         PURDETL.IT_CODE, "
                strsql = strsql & "         PURDETL.TX_CODE, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                ' PUC_SLNO is aliased to POC_SLNO, the serial column name the other branches
                ' return.
                strsql = strsql & "         PURDETL.PUC_SLNO POC_SLNO, "
                strsql = strsql & "         PURDETL.ITC_TMP, "
                strsql = strsql & "         PURDETL.PDC_DOCtype, "
                ' PDC_DOCNO is returned a second time as docno, and scrl is a constant single
                ' space on every row.
                strsql = strsql & "         PURDETL.PDC_DOCNO docno, "
                strsql = strsql & "         purdetl.pdn_order, "
                strsql = strsql & "         ' ' scrl, "
                strsql = strsql & "         uom.unc_alias unc_alias "
                strsql = strsql & "    FROM PURDETL, meddesc, uom,TAX,purmast,SUPPLIER "
                strsql = strsql & "   WHERE     (PURDETL.PUC_SLNO = ?) "
                strsql = strsql & "         AND (MEDDESC.IT_CODE = PURDETL.IT_CODE) "
                strsql = strsql & "         AND (UOM.UN_CODE = MEDDESC.UN_CODE) "
                strsql = strsql & "         AND (PURDETL.TX_CODE = TAX.TX_CODE) "
                strsql = strsql & "            AND (PURDETL.PUC_SLNO = purmast.PUC_SLNO)"
                strsql = strsql & "          AND (purmast.SU_CODE(+) = SUPPLIER.SU_CODE) "
                strsql = strsql & "GROUP BY PURDETL.PDC_TYPE, "
                strsql = strsql & "         PURDETL.PDC_DOCNO, "
                strsql = strsql & "         PURDETL.PDD_DOCDT, "
                strsql = strsql & "         PURDETL.ITC_TMP, "
                strsql = strsql & "         TAX.TXC_DESC, "
                strsql = strsql & "         PURDETL.PUC_SLNO, MEDDESC.ITC_DESC,"
                strsql = strsql & "         PURDETL.IT_CODE, "
                ' ITN_PACK is grouped on but not selected, so two lines that differ only in pack
                ' size stay as separate rows that look identical in the result.
                strsql = strsql & "         PURDETL.ITN_PACK, "
                strsql = strsql & "         SUPPLIER.SUC_NAME, "
                strsql = strsql & "         PURDETL.TX_CODE, "
                strsql = strsql & "         TAX.TXC_STATUS, "
                strsql = strsql & "         PURDETL.PDC_DOCtype, "
                strsql = strsql & "         purdetl.pdn_order, "
                strsql = strsql & "         uom.unc_alias "
                strsql = strsql & "ORDER BY purdetl.pdn_order "
            ElseIf type = "Quotation" Then
                ' Quotation is the only branch that does not need a non-empty slno, so it always
                ' builds SQL and binds the trimmed slno. IT_CODE is returned twice, the second
                ' copy as PreItCode.
                strsql = " SELECT QUOTATIONDETL.IT_CODE,QUOTATIONDETL.IT_CODE PreItCode, "
                strsql = strsql & "         MEDDESC.ITC_DESC, "
                strsql = strsql & "         QUOTATIONDETL.QUN_QTY, "
                strsql = strsql & "         QUOTATIONDETL.QUN_FREEQTY, "
                strsql = strsql & "         QUOTATIONDETL.QUN_RATE, "
                strsql = strsql & "         QUOTATIONDETL.TX_CODE, "
                ' Tax, manufacturer and category values come from scalar subqueries, not joins. A
                ' line whose codes match no row still appears, with those columns null. A subquery
                ' that matches more than one row raises an Oracle error, which ends in the Catch
                ' block.
                strsql = strsql & "         (SELECT TAX.TXC_ALIAS "
                strsql = strsql & "            FROM tax "
                strsql = strsql & "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
                strsql = strsql & "            TXC_ALIAS, "
                strsql = strsql & "         (SELECT TAX.TXC_DESC "
                strsql = strsql & "            FROM tax "
                strsql = strsql & "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
                strsql = strsql & "            TXC_DESC, "
                strsql = strsql & "         QUOTATIONDETL.QUN_DISPER, "
                strsql = strsql & "         QUOTATIONDETL.QUC_SLNO, "
                strsql = strsql & "         QUOTATIONDETL.QUD_DATE, "
                strsql = strsql & "         QUOTATIONDETL.QU_NO, "
                strsql = strsql & "         QUOTATIONDETL.QUC_CANCEL, "
                strsql = strsql & "         (SELECT MEDMANUF.MFC_DESC "
                strsql = strsql & "            FROM MEDMANUF "
                strsql = strsql & "           WHERE MEDMANUF.MF_CODE = MEDDESC.MF_CODE) "
                strsql = strsql & "            MFC_DESC, "
                strsql = strsql & "         (SELECT MEDCATEGORY.MCC_ALIAS "
                strsql = strsql & "            FROM MEDCATEGORY "
                strsql = strsql & "           WHERE MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
                strsql = strsql & "            MCC_ALIAS, "
                strsql = strsql & "         MEDDESC.MC_CODE, "
                strsql = strsql & "         MEDDESC.MF_CODE, "
                strsql = strsql & "         QUOTATIONDETL.QUC_MHCODE, "
                ' MRP, tax amount and the tax-on-MRP flag are defaulted to 0 when null.
                strsql = strsql & "         QUOTATIONDETL.QUN_DISAMT,nvl(QUN_MRP,0) QUN_MRP,nvl(QUN_TAXAMT,0) QUN_TAXAMT,nvl(QUC_TAXONMRP,0) QUC_TAXONMRP, "
                ' The NVL defaults (0 for the percentages, 'N' for TXC_FREEQTYTAX) apply only when
                ' a tax row exists but its field is null. With no matching tax row, these columns
                ' are still null.
                strsql = strsql & "        (SELECT NVL (TXN_PURPER, 0)  "
                strsql = strsql & "          FROM tax "
                strsql = strsql & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_PURPER, "

                strsql = strsql & "          (SELECT NVL (TXN_MRPPER, 0)  "
                strsql = strsql & "          FROM tax "
                strsql = strsql & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_MRPPER, "

                strsql = strsql & "          ( SELECT NVL (TXC_FREEQTYTAX, 'N')  "
                strsql = strsql & "          FROM tax "
                strsql = strsql & "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXC_FREEQTYTAX, "
                ' SAVED is a constant 1 and REMOVED a constant 0 on every row. DiscAmount repeats
                ' QUN_DISAMT with null read as 0. FreeType and QtyType return the raw unit codes,
                ' not labels.
                strsql = strsql & "         1 SAVED, "
                strsql = strsql & "         0 REMOVED, "
                strsql = strsql & "         nvl(QUN_DISAMT,0) DiscAmount,quotationdetl.QUC_FRETYPE FreeType,quotationdetl.QUC_PURTYPE QtyType "
                ' The inner join to MEDDESC drops any quotation line whose item code has no item
                ' master row.
                strsql = strsql & "    FROM QUOTATIONDETL, MEDDESC "
                strsql = strsql & "   WHERE (QUOTATIONDETL.QUC_SLNO = ?) "
                strsql = strsql & "         AND QUOTATIONDETL.IT_CODE = MEDDESC.IT_CODE "
                strsql = strsql & "ORDER BY QUOTATIONDETL.QUC_SLNO ASC "
            End If
            ' CommandText is set even when no branch matched and strsql is still empty.
            ' ExecuteReader then raises an exception for the uninitialised command text, and the
            ' Catch turns that into a Nothing result.
            _OleDbCommand.CommandText = strsql
            ' The command is a shared field, so parameters left from an earlier use are cleared
            ' before binding.
            _OleDbCommand.Parameters.Clear()
            If strsql <> "" Then
                ' OleDb binds ? placeholders by position, so the name slno does not link the value
                ' to the SQL. Each statement here has exactly one placeholder; any new placeholder
                ' needs its parameter added in the same order.
                _OleDbCommand.Parameters.AddWithValue("slno", slno.Trim)
            End If
            ' Using closes the reader once Load has read all rows, before Finally disposes the
            ' command and connection.
            Using oledbReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                objtable.Load(oledbReader)
            End Using
            ' The DataTable holds its rows in memory, so it stays usable after Finally disposes
            ' the connection.
            Return objtable
        Catch ex As Exception
            ' The log entry records the class and method name, the exception message and the raw
            ' URL of the current web request, and passes the exception itself to the logger.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are not rethrown. Callers must treat Nothing as failure, which differs from
            ' an empty table, meaning no matching lines.
            Return Nothing
        Finally
            ' The command and connection are disposed on success and failure alike. The next call
            ' sets the connection string again and reopens the connection at its start.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#End Region

End Class
