' Records a reagent consumption against an outlet's pharmacy stock as one all-or-nothing database
' change. A consumption serial and a document number are first read from the database, through
' per-hospital functions when the central-hospital setting is on and through a year-based function
' and a running maximum otherwise. The header row and each item's detail row are then written with
' those two numbers, and after the last item both numbers are copied back into the DTO for the
' caller. Any error after the transaction starts rolls it back and is logged instead of thrown.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IndentDAL

    ''' <summary>
    ''' Saves a reagent consumption for the outlet in ReAgConspOuCode: one DEPTCONSUMPTIONMAST row
    ''' under a new DEC_SLNO and DEC_NO, numbered as GenStockConsumSlno and GetStockConsumDec_No do,
    ''' and one DEPTCONSUMPTIONDETL row per item, taking batch, price and tax values from the
    ''' PHAMEDSTOCK row the item names, as InsertStockConsum does. All rows go in one transaction.
    ''' Returns True after commit, or False after a logged failure, including an item whose stock
    ''' row is not found.
    ''' </summary>
    Public Function InsertReagentItemConsumption(ByVal _ReagentConsumptionDto As ReagentConsumptionDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oCon As New OleDbConnection
        Dim strSql As String = "", trans As OleDbTransaction
        Dim decSlno As String = "", decNo As String = ""

        ' Opening the connection and starting the transaction sit before the Try, so a failure
        ' here reaches the caller as an exception rather than a logged False.
        oCon.ConnectionString = objAppSettings.GetConnectionString()
        oCon.Open()
        oCmd.Connection = oCon
        trans = oCon.BeginTransaction
        oCmd.Transaction = trans
        Try
            ' Read once, this flag picks both numbering branches below, so the serial and the
            ' document number always follow the same scheme.
            Dim CentralHospital As Boolean = GetHospitalSettings().CentralHospital
            With _ReagentConsumptionDto
                ' The user and hospital of the entry fall back to the session ones when the DTO
                ' leaves them blank.
                Dim sUsCode As String = If(.ReAgConspUsCode <> "", .ReAgConspUsCode, CStr(HttpContext.Current.Session("UserCode")))
                Dim sMhCode As String = If(.ReAgConspHoCode <> "", .ReAgConspHoCode, CStr(HttpContext.Current.Session("HoCode")))

                If CentralHospital = True Then
                    ' OleDb binds ? markers by position, so values go in the order their markers
                    ' appear: the current year as text, then, for a central hospital, the hospital
                    ' code chosen above.
                    strSql = "Select Gen_Consumptionslno(?,?) Slno From Dual"
                    oCmd.Parameters.AddWithValue("?", CStr(Date.Now.Year))
                    oCmd.Parameters.AddWithValue("?", sMhCode)
                Else
                    strSql = "Select Gen_Consumptionslno(?) Slno From Dual"
                    oCmd.Parameters.AddWithValue("?", CStr(Date.Now.Year))
                End If
                oCmd.CommandText = strSql
                ' Concatenating with an empty string turns a null or DBNull result into text
                ' instead of raising an error.
                decSlno = oCmd.ExecuteScalar() & ""
                ' The same command object serves every statement, so its parameters are cleared
                ' after each run; leftovers would shift the positional binding of the next one.
                oCmd.Parameters.Clear()

                If CentralHospital = True Then
                    strSql = " select FN_GETBILLNOST('CON',?) from DUAL "
                    oCmd.Parameters.AddWithValue("?", sMhCode)
                Else
                    ' Without a central hospital the number is the highest DEC_NO of the current
                    ' financial year plus one, formatted with six digits, and no parameter is
                    ' bound. A maximum of 000041 gives 000042, and a year with no rows starts from
                    ' 000000 and gives 000001.
                    strSql = "SELECT TO_CHAR(TO_NUMBER(NVL(MAX(DEC_NO),'000000'))+1,'000000') FROM DEPTCONSUMPTIONMAST WHERE DEC_FINYEAR=(SELECT FN_GETFINYEAR(SYSDATE) FROM DUAL) "
                End If
                oCmd.CommandText = strSql
                ' TO_CHAR puts a sign space before the digits, which Trim removes before the
                ' number is stored.
                decNo = (oCmd.ExecuteScalar() & "").Trim
                oCmd.Parameters.Clear()

                ' Val yields 0 for a blank or non-numeric total rather than failing; the entry
                ' date comes from the database clock and DEC_CANCEL starts as 'N'.
                strSql = "insert into deptconsumptionmast(OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,DEN_AMOUNT,DEC_CANCEL,US_CODE,DEC_FINYEAR,PT_NO,DEC_MHCODE) "
                strSql = strSql & "values (?,?,?,sysdate,?,'N',?,?,?,?)"
                oCmd.Parameters.AddWithValue("?", .ReAgConspOuCode)
                oCmd.Parameters.AddWithValue("?", decNo)
                oCmd.Parameters.AddWithValue("?", decSlno)
                oCmd.Parameters.AddWithValue("?", Val(.ReAgConspTotAmount))
                oCmd.Parameters.AddWithValue("?", sUsCode)
                oCmd.Parameters.AddWithValue("?", .ReAgConspFinYear)
                oCmd.Parameters.AddWithValue("?", .Ptno)
                oCmd.Parameters.AddWithValue("?", sMhCode)
                oCmd.CommandText = strSql
                oCmd.ExecuteNonQuery()
                oCmd.Parameters.Clear()

                For Each _Item As ReagentItemConsumptionDto In .ReAgConspItem
                    ' Each detail row is built by an INSERT ... SELECT. Outlet, numbers,
                    ' quantities, amount, remarks and hospital come from parameters, while
                    ' document keys, batch, expiry, rates, pack sizes, tax code and percentage,
                    ' and the batch-required flag are copied from the matching stock, category and
                    ' tax rows. DCN_QOH records the stock row's ITN_QTY at this moment, ITN_ACTMRP
                    ' is written as 0 and MCC_STOCKABLE as 'Y'.
                    strSql = " insert into deptconsumptiondetl(OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,IT_CODE,ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,  "
                    strSql = strSql & "ITC_SLNO,ITD_EXPDATE,DCN_QTY,DCN_LOOSE,DCN_QOH,ITN_PRATE,ITC_PURTYPE,ITN_MRP,ITN_ACTMRP,ITC_MRPTYPE,  "
                    strSql = strSql & "ITN_STRIP,ITN_PACK,SU_CODE,TX_CODE,ITN_ORIGINALMRP,DCN_AMOUNT,DCC_CANCEL,ITC_BATCHNO,MCC_STOCKABLE,CONSUMREMARK ,Dtc_Mhcode ,txn_salper ,mcc_batchrqd )  "
                    strSql = strSql & " select ?, ?, ?, sysdate, phamedstock.IT_CODE, phamedstock.ITC_DOCNO, phamedstock.ITD_DOCDT, phamedstock.ITC_DOCTYPE, phamedstock.ITC_SLNO, "
                    strSql = strSql & " phamedstock.ITD_EXPDATE, ?, ?, phamedstock.ITN_QTY, phamedstock.ITN_PRATE, phamedstock.ITC_PURTYPE, phamedstock.ITN_MRP, 0, phamedstock.ITC_MRPTYPE, phamedstock.ITN_STRIP, phamedstock.ITN_PACK, "
                    strSql = strSql & " phamedstock.SU_CODE, phamedstock.TX_CODE, phamedstock.ITN_ORIGINALMRP, ?, 'N', phamedstock.ITC_BATCHNO, 'Y', ?, ?, TAX.TXN_SALPER, MEDCATEGORY.MCC_BATCHRQD "
                    strSql = strSql & "  from  phamedstock, medcategory, meddesc, tax  "
                    strSql = strSql & " where phamedstock.it_code = ? and phamedstock.ITC_BATCHNO = ? and phamedstock.ou_code = ? "
                    strSql = strSql & "    AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
                    strSql = strSql & " AND tax.tx_code = phamedstock.tx_code "
                    strSql = strSql & " and phamedstock.it_code  = meddesc.it_code  "
                    strSql = strSql & " and phamedstock.ITC_DOCTYPE = ? and phamedstock.ITC_DOCNO = ? and phamedstock.ITC_SLNO = ? "
                    ' Bound in marker order: first the eight values in the SELECT list, then the
                    ' six WHERE values (item, batch, outlet, document type, document number, stock
                    ' serial).
                    oCmd.Parameters.AddWithValue("?", .ReAgConspOuCode)
                    oCmd.Parameters.AddWithValue("?", decNo)
                    oCmd.Parameters.AddWithValue("?", decSlno)
                    oCmd.Parameters.AddWithValue("?", Val(_Item.ReAgConspQty))
                    oCmd.Parameters.AddWithValue("?", Val(_Item.ReAgConspLoose))
                    oCmd.Parameters.AddWithValue("?", Val(_Item.ReAgConspAmount))
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspRemarks)
                    oCmd.Parameters.AddWithValue("?", sMhCode)
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspItCode)
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspBatch)
                    oCmd.Parameters.AddWithValue("?", .ReAgConspOuCode)
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspDocType)
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspDocNo)
                    oCmd.Parameters.AddWithValue("?", _Item.ReAgConspItcSlno)
                    oCmd.CommandText = strSql
                    ' Zero rows means the stock row was not found or lacked a matching item,
                    ' category or tax row, since all four tables are inner-joined. The throw sends
                    ' control to the Catch, which also undoes the header and the earlier details.
                    If oCmd.ExecuteNonQuery() = 0 Then
                        Throw New Exception("Stock not found for item " & _Item.ReAgConspItCode & " batch " & _Item.ReAgConspBatch)
                    End If
                    oCmd.Parameters.Clear()
                Next
                ' These run only after every item has been written.
                .ReAgConspDecSlno = decSlno
                .ReAgConspDecNo = decNo
            End With
            trans.Commit()
            oCon.Close()
            Return True
        Catch ex As Exception
            ' Rolling back removes the header and any detail rows already inserted, so no partial
            ' consumption is left behind.
            trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposal runs on both paths, releasing the connection even when the Catch has
            ' returned False.
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
