' Reads purchase, order and stock tables through OLE DB in Oracle SQL (NVL, DECODE, ROWNUM, the
' (+) marker) and returns DataTables or a Y/N flag to callers. Each public function opens its own
' connection from AppSettings.GetConnectionString, builds SQL text, loads one or more readers into
' DataTables, and disposes the command and connection in Finally, so no connection or state is
' shared between calls. CheckingItcFlagOnBatchAdding is the one function that calls another
' member, GetItemDetailsFroTempgrn, before querying. On any exception every function logs through
' AppSettings.SaveTextToFile and returns Nothing, so callers must test for Nothing rather than
' catch errors.
Imports System
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core.StoreDataTransfer
Imports Cylaza.Sysatro.CAS.Core.PharmacyStoreTranfers
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.BmeTransfers
Imports System.Data.SqlClient

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns the non-cancelled PUROTHR charge rows for one PUC_SLNO, each joined to its CHARGES
    ''' row for name, alias and type text.
    ''' </summary>
    Public Function GetCommonOtherCharges(ByVal PUC_SLNO As String) As DataTable
        Dim otData As New DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim sSQL As String = ""
        Try
            Connection.ConnectionString = AppSettings.GetConnectionString()
            Connection.Open()
            ocmd.Connection = Connection

            ' slno is computed by the query, numbering rows 1..n in ascending charge description
            ' order, so it is a display sequence and not a stored key.
            sSQL = "SELECT row_number() over (order by CHARGES.CHC_DESC asc) slno, PUROTHR.CH_CODE ChargesCode, "
            sSQL = sSQL & "  CHARGES.CHC_DESC ChargesName, "
            sSQL = sSQL & "  CHARGES.CHC_ALIAS ChargesAlias, PUROTHR.CHC_TYPE TypeCode, "
            ' DECODE has no default here, so a CHARGES.CHC_TYPE other than 'A' or 'D' gives a NULL
            ' TypeName; TypeCode comes from PUROTHR instead, so the two columns can disagree.
            sSQL = sSQL & "  decode(CHARGES.CHC_TYPE,'A','Addition','D','Deduction') TypeName, PUROTHR.PUN_AMOUNT Amount, "
            sSQL = sSQL & "  nvl(PUROTHR.PUC_EXCLUDESTOCKVAL,'N') EXCLUDESTOCKVAL "
            sSQL = sSQL & "FROM PUROTHR, "
            sSQL = sSQL & "  CHARGES "
            ' A NULL PUC_CANCEL counts as not cancelled, the same as 'N'.
            sSQL = sSQL & "WHERE NVL(PUC_CANCEL,'N') ='N' "
            ' The value is trimmed and each single quote doubled before it is placed in the
            ' literal, so an input of AB'1 becomes 'AB''1' in the SQL text.
            sSQL = sSQL & "AND PUC_SLNO  ='" & Trim(PUC_SLNO).Replace("'", "''") & "' "
            sSQL = sSQL & "AND PUROTHR.CH_CODE =CHARGES.CH_CODE"
            ocmd.CommandText = sSQL

            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' Finally disposes the command and connection.
            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                otData.Load(objReader)
            End Using
            Return otData
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this error path expects
            ' to run inside a web request.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns "Y" when the stock quantity for a received batch equals the quantity derived from
    ''' its receipt line, or when neither row exists; otherwise "N", and Nothing on error.
    ''' </summary>
    Public Function CheckingItcFlagOnBatchAdding(ByVal GrcSlno As String, ByVal ITC_SLNO As String, ByVal StoreCode As String, ByVal ItemCode As String) As String
        Dim otData As New DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim StripQty As Object
        Dim PackQty As Object
        Dim sSQL As String = ""
        Dim tempBatchQty As Double
        Try
            Connection.ConnectionString = AppSettings.GetConnectionString()
            Connection.Open()
            ocmd.Connection = Connection

            ' Rows(0) is read with no count check, so an empty item table raises an exception here
            ' and the function returns Nothing from the Catch.
            Dim oTempItem As DataTable = GetItemDetailsFroTempgrn(ItemCode)
            ' A strip or pack size of zero or less falls back to 1, so the multiplications below
            ' never scale a quantity to zero; ITN_STRIP 10 stays 10, while 0 becomes 1.
            StripQty = IIf(CInt(Val(oTempItem.Rows(0).Item("ITN_STRIP"))) > 0, CInt(Val(oTempItem.Rows(0).Item("ITN_STRIP"))), 1)
            PackQty = IIf(CInt(Val(oTempItem.Rows(0).Item("ITN_PACK"))) > 0, CInt(Val(oTempItem.Rows(0).Item("ITN_PACK"))), 1)


            Dim dtStk As New DataTable

            ' Stock rows of document type 'G' for this document number, line, store and item; the
            ' sort by expiry puts the earliest-expiring batch in Rows(0), which is the only row
            ' compared below.
            sSQL = " SELECT  PSTMEDSTOCK.ITD_EXPDATE ,      "
            sSQL = sSQL & "        PSTMEDSTOCK.IT_CODE ,          "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_BATCHNO ,      "
            sSQL = sSQL & "        PSTMEDSTOCK.ITN_MRP ,      "
            sSQL = sSQL & "        PSTMEDSTOCK.ITN_STRIP ,     "
            sSQL = sSQL & "        nvl(PSTMEDSTOCK.ITN_QTY,0) ITN_QTY,       "
            sSQL = sSQL & "        PSTMEDSTOCK.SU_CODE ,         "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_DOCNO ,          "
            sSQL = sSQL & "        PSTMEDSTOCK.ITD_DOCDT ,          "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_DOCTYPE ,        "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_SLNO ,          "
            sSQL = sSQL & "        PSTMEDSTOCK.ITN_PRATE ,          "
            sSQL = sSQL & "        PSTMEDSTOCK.ITN_PACK ,       "
            sSQL = sSQL & "        PSTMEDSTOCK.TX_CODE ,       "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_PURTYPE , "
            sSQL = sSQL & "        PSTMEDSTOCK.ITC_MRPTYPE      "
            sSQL = sSQL & "    FROM PSTMEDSTOCK       "
            sSQL = sSQL & "    WHERE ( PSTMEDSTOCK.ITC_DOCNO = '" & GrcSlno.Trim().Replace("'", "''") & "' )    "
            sSQL = sSQL & "  and PSTMEDSTOCK.ITC_SLNO='" & ITC_SLNO.Trim().Replace("'", "''") & "'"
            sSQL = sSQL & "   and      ( PSTMEDSTOCK.ITC_DOCTYPE ='G' )   "
            sSQL = sSQL & "    and    ( PSTMEDSTOCK.ST_CODE = '" & StoreCode.Trim().Replace("'", "''") & "' )   "
            sSQL = sSQL & " and  PSTMEDSTOCK.IT_CODE = '" & ItemCode.Trim().Replace("'", "''") & "' "
            sSQL = sSQL & "ORDER BY PSTMEDSTOCK.IT_CODE          ASC,     "
            sSQL = sSQL & "            PSTMEDSTOCK.ITD_EXPDATE          ASC   "
            ocmd.CommandText = sSQL
            Using ObjReader As OleDbDataReader = ocmd.ExecuteReader()
                dtStk.Load(ObjReader)
            End Using

            Dim dtRetItem As New DataTable

            ' The receipt line for the same item, document and line number; unlike the stock query
            ' it has no store filter.
            sSQL = "SELECT GRN_QTY,ITC_PURTYPE,GRN_FREE,ITC_FRETYPE,(select Itc_desc from meddesc where meddesc.IT_CODE = GRNDETL.IT_CODE ) Itc_desc,ITC_BATCHNO  "
            sSQL = sSQL & "FROM GRNDETL "
            sSQL = sSQL & "WHERE GRNDETL.IT_CODE = '" & ItemCode.Trim().Replace("'", "''") & "' "
            sSQL = sSQL & "AND GRNDETL.GRC_SLNO  = '" & GrcSlno.Trim().Replace("'", "''") & "' "
            sSQL = sSQL & "AND GRNDETL.ITC_SLNO  = '" & ITC_SLNO.Trim().Replace("'", "''") & "'"
            ocmd.CommandText = sSQL
            Using ObjReader As OleDbDataReader = ocmd.ExecuteReader()
                dtRetItem.Load(ObjReader)
            End Using

            ' Only the first row of each table is used, whatever the row counts are.
            If dtRetItem.Rows.Count > 0 And dtStk.Rows.Count > 0 Then
                tempBatchQty = 0
                ' The purchase type picks the unit: 'N' keeps GRN_QTY as is, 'B' multiplies by
                ' pack and strip, and any other value multiplies by strip only. With GRN_QTY 2,
                ' type 'B', pack 10 and strip 15, the quantity is 300.
                Select Case dtRetItem.Rows(0).Item("ITC_PURTYPE")
                    Case "N"
                        tempBatchQty = dtRetItem.Rows(0).Item("GRN_QTY")
                    Case "B"
                        tempBatchQty = dtRetItem.Rows(0).Item("GRN_QTY") * PackQty * StripQty
                    Case Else
                        tempBatchQty = dtRetItem.Rows(0).Item("GRN_QTY") * StripQty
                End Select
                ' Free quantity is added only when positive, converted by ITC_FRETYPE under the
                ' same three rules; continuing the example, GRN_FREE 1 of type 'S' adds 15, giving
                ' 315.
                If dtRetItem.Rows(0).Item("GRN_FREE") > 0 Then
                    Select Case dtRetItem.Rows(0).Item("ITC_FRETYPE")
                        Case "N"
                            tempBatchQty += dtRetItem.Rows(0).Item("GRN_FREE")
                        Case "B"
                            tempBatchQty += dtRetItem.Rows(0).Item("GRN_FREE") * PackQty * StripQty
                        Case Else
                            tempBatchQty += dtRetItem.Rows(0).Item("GRN_FREE") * StripQty
                    End Select
                End If

                ' ITN_QTY was NVL'd to 0 in the query, so a NULL stock quantity compares as 0;
                ' with 315 above, a stock quantity of 315 returns "Y" and anything else "N".
                If tempBatchQty <> dtStk.Rows(0).Item("ITN_QTY") Then
                    Return "N"
                Else
                    Return "Y"
                End If
            ElseIf dtRetItem.Rows.Count > 0 And dtStk.Rows.Count <= 0 Then
                Return "N"
            ElseIf dtRetItem.Rows.Count <= 0 And dtStk.Rows.Count <= 0 Then
                Return "Y"
            Else
                Return "N"
            End If

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error result is Nothing, not "N", so callers must handle three outcomes.
            Return Nothing
        Finally
            ocmd.Dispose()
            Connection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns pack, strip and CGST/SGST percentages for active items, optionally limited to a set
    ''' of item codes; the percentages default to 0 when NULL.
    ''' </summary>
    Public Function GetPackStripQty(ByVal ItcCodes As String) As DataTable
        Dim otData As New DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim sSQL As String = ""
        Try
            Connection.ConnectionString = AppSettings.GetConnectionString()
            Connection.Open()
            ocmd.Connection = Connection

            sSQL = "Select It_Code, Itn_Pack, Itn_Strip, Nvl(Itn_Cgstper,0) Itn_Cgstper, Nvl(Itn_Sgstper,0) Itn_Sgstper From Meddesc Where Itc_Status='Y' "
            ' An empty ItcCodes adds no IN filter, so every active item is returned.
            If Len(ItcCodes) > 0 Then
                ' Codes are expected to be separated by quote-comma-quote, so "A01','A02" splits
                ' into A01 and A02; StringSplitOptions.None keeps empty entries, which are bound
                ' as empty strings.
                Dim codes As String() = ItcCodes.Split(New String() {"','"}, StringSplitOptions.None)
                Dim placeholders(codes.Length - 1) As String
                For i As Integer = 0 To codes.Length - 1
                    placeholders(i) = "?"
                    ' OLE DB binds parameters by position and ignores the "?" name, so the order
                    ' of AddWithValue calls must match the placeholder order built alongside.
                    ocmd.Parameters.AddWithValue("?", codes(i))
                Next
                sSQL = sSQL & " And It_Code In (" & String.Join(",", placeholders) & ") "
            End If

            ocmd.CommandText = sSQL

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                otData.Load(objReader)
            End Using
            Return otData
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 active, stockable items listed in MEDSTORE for the store, with tax,
    ''' category, unit, quantity-on-hand and rack details, sorted by description.
    ''' </summary>
    Public Function GetMedicineDetailsForIssue(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal sFrom As String = "") As DataTable

        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim AppSettings As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oconn.ConnectionString = AppSettings.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn

            sSql = " Select * from ( SELECT MEDDESC.ITC_DESC, "
            sSql = sSql & "         MEDDESC.IT_CODE, "
            sSql = sSql & "         MEDDESC.ITC_ALIAS, "
            sSql = sSql & "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            sSql = sSql & "         MEDDESC.TX_CODE, "
            sSql = sSql & "         MEDDESC.ITN_STRIP, "
            ' BoxQty treats a NULL strip or pack as 0, so strip 10 and pack 15 give 150, while a
            ' missing pack gives 0.
            sSql = sSql & "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            sSql = sSql & "         MEDDESC.ITC_SALTAX, "
            sSql = sSql & "         MEDDESC.ITN_MRPACK, "
            sSql = sSql & "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            sSql = sSql & "         TAX.TXC_DESC, "
            sSql = sSql & "         TAX.TXN_PURPER, "
            sSql = sSql & "         TAX.TXN_SALPER, "
            sSql = sSql & "         MEDCATEGORY.MCC_STOCKABLE, "
            sSql = sSql & "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            sSql = sSql & "         MEDDESC.ITC_MRPTYPE, "
            sSql = sSql & "         MEDDESC.ITC_PURTYPE, "
            sSql = sSql & "         MEDDESC.ITC_FRETYPE, "
            sSql = sSql & "         MEDCATEGORY.MCC_ALIAS, "
            sSql = sSql & "         PSTMEDDETL.ITN_QOH, "
            sSql = sSql & "         MEDDESC.MC_CODE, "
            sSql = sSql & "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            sSql = sSql & "                  MEDDESC.UN_CODE, "
            sSql = sSql & "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sSql = sSql & "         ITC_LPTAX, "
            sSql = sSql & "         MEDDESC.MF_CODE, "
            sSql = sSql & "        MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN,ITC_MANUBARCODE, "
            ' The rack description is a scalar subquery, so an item with no matching rack row
            ' still appears with a NULL RKC_DESC.
            sSql = sSql & "    (SELECT PSRACKMAST.RKC_DESC FROM PSRACKMAST WHERE PSTMEDDETL.RK_CODE = PSRACKMAST.RK_CODE ) RKC_DESC  "
            sSql = sSql & "    FROM MEDDESC, "
            sSql = sSql & "         PSTMEDDETL, "
            sSql = sSql & "         TAX, "
            sSql = sSql & "         MEDCATEGORY, "
            sSql = sSql & "         UOM "
            sSql = sSql & "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "

            sSql = sSql & "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            sSql = sSql & "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            sSql = sSql & "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE) "
            sSql = sSql & "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            ' Unless sFrom is "Q", an item must hold positive total quantity across its batches
            ' expiring after SYSDATE in the same store; if every batch has expired, SUM is NULL,
            ' the comparison is not true and the item is dropped.
            If sFrom <> "Q" Then
                sSql = sSql & "      AND (SELECT SUM(pstmedstock.itn_qty) "
                sSql = sSql & "      FROM pstmedstock "
                sSql = sSql & "     WHERE pstmedstock.it_code=pstmeddetl.it_code "
                sSql = sSql & "     AND pstmedstock.st_code  =pstmeddetl.st_code AND PSTMEDSTOCK.ITD_EXPDATE > (SYSDATE))>0 "
            End If
            ' Limits the PSTMEDDETL rows joined to the requested store; the same trimmed,
            ' quote-doubled store code also limits the MEDSTORE item list below.
            sSql = sSql & "         AND PSTMEDDETL.st_code(+) = '" & stcode.Trim.Replace("'", "''") & "' "
            sSql = sSql & "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            sSql = sSql & "                                   FROM medstore "
            sSql = sSql & "                                  WHERE medstore.st_code = '" & stcode.Trim.Replace("'", "''") & "') "
            ' sFilter is appended as raw SQL after AND, so it must be a complete condition over
            ' columns visible in the inner query, such as MEDDESC.ITC_DESC.
            If sFilter.Length > 0 Then
                sSql = sSql & " AND " & sFilter.Trim
            End If
            ' ROWNUM is applied in the outer query after the inner ORDER BY, so the 50 rows kept
            ' are the first 50 by description rather than an arbitrary 50.
            sSql = sSql & " ORDER BY MEDDESC.ITC_DESC ASC ) where ROWNUM <= 50"
            ocmd.CommandText = sSql
            Using ods As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(ods)
            End Using

            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the non-cancelled item-level charges for one POC_SLNO and item code, with charge
    ''' description and alias; rows come back in no set order.
    ''' </summary>
    Public Function GetPOItemWiseOtherCharges(ByVal POC_SLNO As String, ByVal IT_CODE As String) As DataTable
        Dim otData As New DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim sSQL As String = ""
        Try
            Connection.ConnectionString = AppSettings.GetConnectionString()
            Connection.Open()
            ocmd.Connection = Connection

            sSQL = "SELECT POITEMCHARGES.CH_CODE, "
            sSQL = sSQL & "  CHARGES.CHC_DESC, "
            sSQL = sSQL & "  CHARGES.CHC_ALIAS, "
            sSQL = sSQL & "  POITEMCHARGES.PON_AMOUNT "
            sSQL = sSQL & "FROM POITEMCHARGES, "
            sSQL = sSQL & "  CHARGES "
            sSQL = sSQL & "WHERE POC_SLNO           ='" & Trim(POC_SLNO).Replace("'", "''") & "' "
            sSQL = sSQL & "AND IT_CODE              ='" & Trim(IT_CODE).Replace("'", "''") & "' "
            sSQL = sSQL & "AND NVL(POC_CANCEL,'N')  ='N' "
            sSQL = sSQL & "AND POITEMCHARGES.CH_CODE=CHARGES.CH_CODE"
            ocmd.CommandText = sSQL

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                otData.Load(objReader)
            End Using
            Return otData
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as GetCommonOtherCharges but for order-level charges, and it accepts several
    ''' order numbers at once.
    ''' </summary>
    Public Function GetPOCommonOtherCharges(ByVal POC_SLNO As String) As DataTable
        Dim otData As New DataTable
        Dim AppSettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim sSQL As String = ""
        Try
            Connection.ConnectionString = AppSettings.GetConnectionString()
            Connection.Open()
            ocmd.Connection = Connection

            sSQL = "SELECT row_number() over (order by CHARGES.CHC_DESC ASC) slno, "
            sSQL = sSQL & "  PORDOTHR.CH_CODE ChargesCode, "
            sSQL = sSQL & "  CHARGES.CHC_DESC ChargesName, "
            sSQL = sSQL & "  CHARGES.CHC_ALIAS ChargesAlias, "
            sSQL = sSQL & "  PORDOTHR.CHC_TYPE TypeCode, "
            sSQL = sSQL & "  DECODE(CHARGES.CHC_TYPE,'A','Addition','D','Deduction') TypeName, "
            ' EXCLUDESTOCKVAL here is read from CHARGES, whereas GetCommonOtherCharges reads it
            ' from PUROTHR.
            sSQL = sSQL & "  PORDOTHR.PON_AMOUNT Amount,nvl(CHARGES.CHC_EXCLUDESTOCKVAL,'N') EXCLUDESTOCKVAL "
            sSQL = sSQL & "FROM PORDOTHR, "
            sSQL = sSQL & "  CHARGES "
            sSQL = sSQL & "WHERE NVL(POC_CANCEL,'N') ='N' "
            ' Quotes are doubled before commas and tildes become list separators, so the inserted
            ' quotes are not doubled themselves; "P1,P2~P3" becomes IN ('P1','P2','P3').
            sSQL = sSQL & "AND POC_SLNO in ('" & Trim(POC_SLNO).Replace("'", "''").Replace(",", "','").Replace("~", "','") & "') "
            sSQL = sSQL & "AND PORDOTHR.CH_CODE      =CHARGES.CH_CODE"
            ocmd.CommandText = sSQL

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                otData.Load(objReader)
            End Using
            Return otData
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            Connection.Dispose()
        End Try
    End Function

End Class
