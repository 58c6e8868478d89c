' Reads and saves supplier return statements (credit notes) in an Oracle database over OLE DB,
' using NVL, DUAL and TO_DATE. It lists a supplier's open purchase claims for a store, loads the
' detail lines of chosen purchase returns or claims, and lists active charges. It then saves one
' credit note, with its master row, detail rows and an optional other-charge row, in a single
' transaction. Each public method sets the connection string on the shared _sqlCon field, opens
' it, uses the shared _OleDbCommand and disposes both in Finally, so one call must finish before
' the next starts on the same instance. Parameters are positional ? marks, so each method adds
' values in the order the marks appear in the SQL text.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region "Return Statement"

    ''' <summary>
    ''' Returns one row per purchase claim of the given supplier and store that is not cancelled and
    ''' still has unsettled quantity, newest first. The claim columns are aliased to the return-side
    ''' names PR_NO and PRD_DATE, an empty PRC_SLNO is added, and TYPE is 'Claim', so callers can
    ''' treat the rows like a return-document list.
    ''' </summary>
    Public Function GetPendinPO(ByVal SuCode As String, ByVal StCode As String, Optional ByVal _Filter As String = "") As DataTable
        Dim dt As New DataTable
        Dim SqlStr As String = ""
        Try
            ' Every method repeats this setup because the previous call's Finally disposed both
            ' the shared connection and the shared command.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SqlStr &= "  SELECT DISTINCT "
            SqlStr &= "         'Claim' TYPE, "
            SqlStr &= "         purclaimast.PC_NO PR_NO, "
            SqlStr &= "         purclaimast.PCC_SLNO, "
            SqlStr &= "         '' PRC_SLNO, "
            SqlStr &= "         purclaimast.PCD_DATE PRD_DATE, "
            ' Sums only the open balance of each line. For example, lines with quantity 10 settled
            ' 4 and quantity 5 settled 5 give 6: the second line fails the WHERE test, and NVL
            ' treats a missing settled quantity as 0.
            SqlStr &= "         SUM (purclaiDETL.PDN_QTY - (NVL (purclaiDETL.PDN_SETTQTY, 0))) qty "
            SqlStr &= "    FROM purclaimast, purclaiDETL "
            SqlStr &= "   WHERE     purclaiDETL.PDN_QTY > NVL (purclaiDETL.PDN_SETTQTY, 0) "
            SqlStr &= "         AND purclaimast.PCC_SLNO = purclaidetl.PCC_SLNO "
            SqlStr &= "         AND purclaimast.su_code = ? "
            SqlStr &= "         AND purclaimast.pcc_cancel = 'N' "
            SqlStr &= "         AND purclaimast.st_code = ? "
            ' Grouping on claim number, serial and date collapses the detail lines into one row
            ' per claim, so DISTINCT adds nothing beyond that.
            SqlStr &= "GROUP BY purclaimast.PC_NO, purclaimast.PCC_SLNO, purclaimast.PCD_DATE "
            SqlStr &= " order by PRD_DATE desc ,PR_NO "

            _OleDbCommand.CommandText = SqlStr
            _OleDbCommand.Parameters.Clear()
            ' The first ? in the text is su_code and the second is st_code, so the supplier value
            ' must be added before the store value. Calling Trim on a Nothing argument throws,
            ' which ends in the Catch block.
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = SuCode.Trim
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = StCode.Trim
            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so these methods expect to run
            ' inside a web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see Nothing instead of an exception, so they must check for Nothing before
            ' using the table.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Asks the database function GEN_CREDITCRNO for the next credit-note number of a store and
    ''' returns it as a string, or Nothing after logging if the call fails.
    ''' </summary>
    Public Function GetDocNoForReturnStatement(ByVal StCode As String) As String
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' DUAL yields exactly one row, so ExecuteScalar gets the function's single result.
            SqlStr = " select GEN_CREDITCRNO(?) from dual  "

            _OleDbCommand.CommandText = SqlStr
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = StCode.Trim
            ' The scalar object is converted implicitly to String on assignment.
            Dim Serial As String = _OleDbCommand.ExecuteScalar
            Return Serial

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every detail line of the purchase returns whose serials are listed in PrcSlno,
    ''' restricted to one supplier and joined to their master rows. Descriptions come from scalar
    ''' subqueries, with the item name passed through INITCAP and the tax percentage defaulting to
    ''' 0.
    ''' </summary>
    Public Function GetPurchaseReturnData(ByVal SucCode As String, ByVal PrcSlno As String) As DataTable
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SqlStr = " select  'Purchase Return' Type, "
            SqlStr &= "            puretmast. PR_NO   ,        "
            SqlStr &= "            puretmast. PRN_AMOUNT  ,    "
            SqlStr &= "            puretmast. PRN_TAX  ,       "
            SqlStr &= "            puretdetl.PR_NO    ,       "
            SqlStr &= "            puretdetl.PRC_SLNO ,       "
            SqlStr &= "            puretdetl.PRD_DATE ,       "
            SqlStr &= "            puretdetl.IT_CODE  ,       "
            SqlStr &= "       initcap( (SELECT MEDDESC.ITC_DESC from MEDDESC where MEDDESC.IT_CODE=       puretdetl.IT_CODE )) ITC_DESC, "
            SqlStr &= "            puretdetl.ITC_DOCNO  ,     "
            SqlStr &= "            puretdetl.ITD_DOCDT ,      "
            SqlStr &= "            puretdetl.ITC_DOCTYPE ,    "
            SqlStr &= "            puretdetl.ITN_PRATE   ,    "
            SqlStr &= "            puretdetl.ITC_PURTYPE ,    "
            SqlStr &= "            puretdetl.ITN_MRP ,        "
            SqlStr &= "            puretdetl.ITN_ACTMRP ,     "
            SqlStr &= "            puretdetl.ITC_MRPTYPE ,    "
            SqlStr &= "            puretdetl.ITN_STRIP  ,     "
            SqlStr &= "            puretdetl.ITC_SLNO  ,      "
            SqlStr &= "            puretdetl.MCC_STOCKABLE ,  "
            SqlStr &= "            puretdetl.MCC_BATCHRQD ,   "
            SqlStr &= "            puretdetl.ITC_BATCHNO,     "
            SqlStr &= "            puretdetl.ITD_EXPDATE ,    "
            ' Paid and free quantities are merged into one PRN_QTY, so 10 paid plus 2 free returns
            ' 12, and a missing part counts as 0.
            SqlStr &= "                        (nvl(puretdetl.PRN_QTY,0) + nvl(puretdetl.PRN_FREE,0)) PRN_QTY ,  "
            SqlStr &= "             puretdetl.itn_pack,      "
            SqlStr &= "            puretdetl.PRN_QOH  ,       "
            SqlStr &= "            puretdetl.PRN_TAXPER  ,    "
            SqlStr &= "            puretdetl.PRN_TAXAMT ,     "
            SqlStr &= "            puretdetl.TX_CODE , "
            SqlStr &= "            (select TAX.TXC_DESC from tax where TAX.TX_CODE=  puretdetl.TX_CODE)  TXC_DESC,(select nvl(TAX.TXN_PURPER,0)  from tax where TAX.TX_CODE=puretdetl.TX_CODE) TXN_PURPER, "
            SqlStr &= "             puretdetl.SU_CODE  ,   "
            SqlStr &= "            puretdetl.PRN_AMOUNT ,puretdetl.PRN_SETTQTY, PDN_BARCODE,ITN_ORIGINALMRP,nvl(PRN_SETTQTY,0) PRN_SETTQTY "
            SqlStr &= "from    puretdetl,puretmast "
            SqlStr &= "where        puretdetl.prc_slno=puretmast.prc_slno and "

            ' The parameters are cleared before the IN list is built because AddInListParameters
            ' appends its values straight to the shared command. Those values must come first,
            ' since their marks precede su_code in the text.
            _OleDbCommand.Parameters.Clear()
            SqlStr &= "        puretmast.prc_slno in (" & AddInListParameters(PrcSlno) & ") and "
            SqlStr &= "        puretmast.su_code=?  "


            _OleDbCommand.CommandText = SqlStr
            ' The supplier parameter goes last to match the final ? after the IN list.
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = SucCode.Trim
            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every detail line of the purchase claims whose serials are listed in PccSlno for one
    ''' supplier, with NVL defaults of 0 on quantity, MRP, pack, quantity on hand, purchase rate and
    ''' settled quantity. Descriptions are looked up as in the return query.
    ''' </summary>
    Public Function GetPurchaseClaimData(ByVal SucCode As String, ByVal PccSlno As String) As DataTable
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SqlStr = " select  'Purchase Claim' Type, "
            SqlStr &= "            purclaimast.PCC_SLNO ,   purclaimast.PC_NO ,     "
            SqlStr &= "            purclaimast.PCN_AMOUNT ,     "
            SqlStr &= "            purclaidetl.IT_CODE ,  initcap( (SELECT MEDDESC.ITC_DESC from MEDDESC where MEDDESC.IT_CODE=       purclaidetl.IT_CODE )) ITC_DESC,       "
            SqlStr &= "            purclaidetl.SU_CODE ,        "
            SqlStr &= "            purclaidetl.ITN_STRIP,       "
            SqlStr &= "            purclaidetl.ITN_PACK,        "
            SqlStr &= "            purclaidetl.ITC_BATCHNO ,    "
            SqlStr &= "            purclaidetl.ITD_EXPDATE,     "
            SqlStr &= "            purclaidetl.ITC_DOCNO,       "
            SqlStr &= "            purclaidetl.ITD_DOCDT,       "
            SqlStr &= "            purclaidetl.ITC_DOCTYPE ,    "
            SqlStr &= "            purclaidetl.ITC_SLNO ,       "
            SqlStr &= "         nvl(purclaidetl.PDN_QTY,0) PDN_QTY ,        "
            SqlStr &= "            purclaidetl.PDN_RATE ,       "
            SqlStr &= "            purclaidetl.PDN_TAXPER ,     "
            SqlStr &= "            purclaidetl.PDN_TAXAMT,      "
            SqlStr &= "            purclaidetl.TX_CODE,(select TAX.TXC_DESC from tax where TAX.TX_CODE=  purclaidetl.TX_CODE)  TXC_DESC,(select nvl(TAX.TXN_PURPER,0)  from tax where TAX.TX_CODE=PURCLAIDETL.TX_CODE) TXN_PURPER,nvl(PURCLAIDETL.ITN_MRP,0) ITN_MRP,      "
            SqlStr &= "            purclaidetl.ITN_MRP ,   nvl(PURCLAIDETL.ITN_PACK,0) ITN_PACK, nvl(PURCLAIDETL.PDN_QOH,0) PDN_QOH,nvl( PURCLAIDETL.ITN_PRATE,0) ITN_PRATE,    "
            SqlStr &= "            purclaidetl.PDC_CANCEL , PURCLAIDETL.ITC_BATCHNO,    "
            SqlStr &= "            purclaidetl.ITC_MRPTYPE,     "
            SqlStr &= "            purclaidetl.ITC_PURTYPE,     "
            SqlStr &= "            purclaidetl.PDN_AMOUNT,      "
            SqlStr &= "            purclaidetl.ITN_PRATE,       "
            SqlStr &= "          purclaidetl.PCD_DATE ,     "
            SqlStr &= "          nvl(purclaidetl.PDN_SETTQTY,0) PDN_SETTQTY  ,PDN_BARCODE ,ITN_ORIGINALMRP   ,PRC_RETTYPE "
            SqlStr &= "from    purclaidetl,purclaimast "
            SqlStr &= "where        purclaidetl.pcc_slno=purclaimast.pcc_slno and "
            ' As in the return query, the IN-list parameters are added before su_code, so
            ' parameter order follows the order of the marks.
            _OleDbCommand.Parameters.Clear()
            SqlStr &= "        purclaimast.pcc_slno in(" & AddInListParameters(PccSlno) & ") and "
            SqlStr &= "        purclaimast.su_code=?  "

            _OleDbCommand.CommandText = SqlStr
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = SucCode.Trim
            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the charges with status 'Y' in ascending order of description, for choosing other
    ''' charges on a return statement. No parameters are set.
    ''' </summary>
    Public Function GetCharges() As DataTable
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SqlStr = "  SELECT ""CHARGES"".""CHC_DESC"", "
            SqlStr &= "         ""CHARGES"".""CH_CODE"", "
            SqlStr &= "         ""CHARGES"".""CHC_ALIAS"", "
            SqlStr &= "         ""CHARGES"".""CHC_TYPE"", "
            SqlStr &= "         ""CHARGES"".""CHC_STATUS"" "
            SqlStr &= "    FROM ""CHARGES"" "
            SqlStr &= "   WHERE (CHARGES.CHC_STATUS = 'Y') "
            SqlStr &= "ORDER BY ""CHARGES"".""CHC_DESC"" ASC  "
            _OleDbCommand.CommandText = SqlStr
            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves one credit note as a master row, one row for each detail DTO and an optional
    ''' other-charge row, all in one transaction. It returns the generated serial on success and the
    ''' string "False" on any failure, so callers must test for that text.
    ''' </summary>
    Public Function SaveReturnStatement(ByVal mastDTO As ReturnStatementMasterDTO, ByVal DetlDTOList As List(Of ReturnStatementDetailDTO), ByVal otherDTO As ReturnStatementOtherDTO) As String
        Dim Trans As OleDbTransaction = Nothing
        Dim sqlStr As String = ""
        Dim _Paramater As OleDbParameter
        Dim _Paramater1 As OleDbParameter

        Try

            ' The credit-note number is fetched before the transaction starts, because that helper
            ' opens and then disposes the shared connection. Calling it later would close the
            ' connection that holds the transaction, and the lookup itself runs outside the
            ' transaction.
            Dim CRnoteNo As String = GetDocNoForReturnStatement(mastDTO.StCode.Trim)
            ' A Nothing result means the helper logged a failure, and throwing here sends control
            ' to the Catch before any transaction exists.
            If IsNothing(CRnoteNo) Then Throw New Exception("Credit note number could not be generated.")
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Every statement from here on shares this transaction through the command, so the
            ' commit or rollback covers the serial lookup and all inserts together.
            Trans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = Trans

            With mastDTO
                ' The serial comes from GEN_CREDITSLNO, given the current year as four digits and
                ' the MhCode. It is stored back on the DTO so the detail and other-charge inserts
                ' can reuse it.
                sqlStr = "select GEN_CREDITSLNO('" + New ClassDbFunctions().GetDateString(Date.Now.Date, "yyyy") + "',?) from dual"
                _OleDbCommand.CommandText = sqlStr
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .MhCode.Trim
                .CrSlno = _OleDbCommand.ExecuteScalar

                ' Nine ? marks bind, in order, supplier, bill number, remarks, serial, credit-note
                ' number, financial year, user, store and MhCode. The two dates and four amounts
                ' are written into the text, and CRC_CANCEL is left NULL.
                sqlStr = " INSERT INTO CRNOTEMAST (SU_CODE, "
                sqlStr &= "                         CRC_BILLNO, "
                sqlStr &= "                         CRD_BILLDT, "
                sqlStr &= "                          CRC_REMARKS, "
                sqlStr &= "                          CR_SLNO, "
                sqlStr &= "                          CR_NO, "
                sqlStr &= "                          CRD_DATE, "
                sqlStr &= "                          CRN_CRAMT, "
                sqlStr &= "                          CRN_REPAMT, "
                sqlStr &= "                          CRN_REJAMT, "
                sqlStr &= "                          CRN_OTHAMT, "
                sqlStr &= "                          CRC_CANCEL, "
                sqlStr &= "                          CRC_FINYEAR, "
                sqlStr &= "                          US_CODE, "
                sqlStr &= "                          ST_CODE, "
                sqlStr &= "                          CRC_MHCODE) "
                sqlStr &= "     VALUES (?, "
                sqlStr &= "             ?, "
                ' The date is formatted as day/month/year and read back by TO_DATE with the same
                ' mask, so it does not depend on the database's date settings.
                sqlStr &= "             to_date('" + New ClassDbFunctions().GetDateString(.BillDate, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                sqlStr &= "             ?, "
                sqlStr &= "             ?, "
                sqlStr &= "             ?, "
                sqlStr &= "             to_date('" + New ClassDbFunctions().GetDateString(.CrDate, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                sqlStr &= "             '" & .CrAmount & "', "
                sqlStr &= "             '" & .CrRepAmount & "', "
                sqlStr &= "             '" & .CrRejAmount & "', "
                sqlStr &= "             '" & .CrOtherAmount & "', "
                sqlStr &= "             NULL, "
                ' The financial year is resolved for today's date, not for the bill or credit-note
                ' date.
                Dim FinYear As String = (New SettingsDAL).GetFinancialYear(Date.Now.Date)
                sqlStr &= "             ?, "
                sqlStr &= "             ?, "
                sqlStr &= "             ?, "
                sqlStr &= "             ?) "
                _OleDbCommand.CommandText = sqlStr
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .SuCode.Trim
                _Paramater = New OleDbParameter("", OleDbType.VarChar)
                _Paramater.Value = .RefNo.Trim
                _OleDbCommand.Parameters.Add(_Paramater)
                _Paramater1 = New OleDbParameter("", OleDbType.VarChar)
                _Paramater1.Value = .Remark.Trim
                _OleDbCommand.Parameters.Add(_Paramater1)
                ' Wrapping a value in CObj and falling back to DBNull sends a missing value as SQL
                ' NULL. Fields read with Trim instead must not be Nothing, or Trim throws and the
                ' save rolls back.
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CrSlno), DBNull.Value)
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(CRnoteNo), DBNull.Value)
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(FinYear), DBNull.Value)
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .usCode.Trim
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .StCode.Trim
                _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .MhCode.Trim

                _OleDbCommand.ExecuteNonQuery()
            End With
            ' An empty detail list still saves the master row and any other-charge row.
            For Each o In DetlDTOList
                With o
                    sqlStr = " INSERT INTO CRNOTEDETL (CRN_QTY, "
                    sqlStr &= "                          RPN_QTY, "
                    sqlStr &= "                          RJN_QTY, "
                    sqlStr &= "                          CR_SLNO, "
                    sqlStr &= "                          CRC_DOCSLNO, "
                    sqlStr &= "                          CRC_TYPE, "
                    sqlStr &= "                          CRC_DOCNO, "
                    sqlStr &= "                         CRC_DOCTYPE, "
                    sqlStr &= "                          CRC_ITCSLNO, "
                    sqlStr &= "                          CRC_ITCDOCNO, "
                    sqlStr &= "                          IT_CODE, "
                    sqlStr &= "                          ITN_STRIP, "
                    sqlStr &= "                          ITN_PACK, "
                    sqlStr &= "                          ITC_BATCHNO, "
                    sqlStr &= "                          ITC_SLNO, "
                    sqlStr &= "                          ITD_EXPDATE, "
                    sqlStr &= "                          PDN_QTY, "
                    sqlStr &= "                          PDN_FREE, "
                    sqlStr &= "                          PDN_RATE, "
                    sqlStr &= "                          PDN_TAXPER, "
                    sqlStr &= "                         PDN_TAXAMT, "
                    sqlStr &= "                          TX_CODE, "
                    sqlStr &= "                          ITN_MRP, "
                    sqlStr &= "                          ITC_MRPTYPE, "
                    sqlStr &= "                          ITC_PURTYPE, "
                    sqlStr &= "                         CRC_CANCEL, "
                    sqlStr &= "                          SU_CODE, "
                    sqlStr &= "                          CRD_DATE, "
                    sqlStr &= "                         ST_CODE, "
                    sqlStr &= "                          PDN_BARCODE, "
                    sqlStr &= "                          ITN_ORIGINALMRP, "
                    sqlStr &= "                          PRC_RETTYPE, "
                    sqlStr &= "                          CDN_IGSTPER, "
                    sqlStr &= "                          CDN_CGSTPER, "
                    sqlStr &= "                          CDN_SGSTPER, "
                    sqlStr &= "                          CRC_MHCODE) "
                    ' The quantity and pack values here are written straight into the text, some
                    ' quoted and some not, using the default string form of the DTO values. Only
                    ' the ? marks are bound as parameters.
                    sqlStr &= "     VALUES ('" & .CrnQuantity & "', "
                    sqlStr &= "             " & .RPN_QTY & ", "
                    sqlStr &= "             " & .RJN_QTY & ", "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             '" & .ITN_STRIP & "', "
                    sqlStr &= "             '" & .ITN_PACK & "', "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             to_date('" + New ClassDbFunctions().GetDateString(.ITD_EXPDATE, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                    sqlStr &= "             '" & .PDN_QTY & "', "
                    sqlStr &= "             '" & .PDN_FREE & "', "
                    sqlStr &= "             '" & .PDN_RATE & "', "
                    sqlStr &= "             '" & .PDN_TAXPER & "', "
                    sqlStr &= "             '" & .PDN_TAXAMT & "', "
                    sqlStr &= "             ?, "
                    sqlStr &= "             '" & .ITN_MRP & "', "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "              to_date('" + New ClassDbFunctions().GetDateString(.CRD_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy'), "
                    sqlStr &= "             ?, "
                    sqlStr &= "            ?, "
                    sqlStr &= "             '" & .ITN_ORIGINALMRP & "', "
                    ' A return type that is a single space or Chr(0) writes a literal null and
                    ' adds no parameter. The same test guards the parameter below, so the number
                    ' of ? marks always equals the number of parameters added.
                    If .PRC_RETTYPE <> " " AndAlso .PRC_RETTYPE <> Chr(0) Then
                        sqlStr &= "             ?, "
                    Else
                        sqlStr &= "             null, "
                    End If
                    sqlStr &= "            '" & .IGSTPER & "', "
                    sqlStr &= "            '" & .CGSTPER & "', "
                    sqlStr &= "            '" & .SGSTPER & "', "
                    sqlStr &= "             ?) "
                    _OleDbCommand.CommandText = sqlStr
                    _OleDbCommand.Parameters.Clear()
                    ' The parameters follow the marks in order: the master serial, seven document
                    ' and item fields, batch, item serial, tax code, MRP type, purchase type,
                    ' cancel flag, supplier, store, barcode, an optional return type and MhCode.
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = mastDTO.CrSlno.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .CRC_DOCSLNO.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_TYPE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .CRC_DOCNO.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_DOCTYPE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_ITCSLNO), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_ITCDOCNO), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.IT_CODE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .ITC_BATCHNO.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .ITC_SLNO.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .TX_CODE.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.ITC_MRPTYPE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.ITC_PURTYPE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_CANCEL), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(mastDTO.SuCode), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.ST_CODE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.PDN_BARCODE), DBNull.Value)
                    If .PRC_RETTYPE <> " " AndAlso .PRC_RETTYPE <> Chr(0) Then
                        _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.PRC_RETTYPE), DBNull.Value)
                    End If
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_MHCODE), DBNull.Value)
                    ' Each detail statement's SQL text is written to the log file before it runs;
                    ' the bound values are not included.
                    _appSetting.SaveTextToFile(sqlStr, Nothing, "", "")
                    _OleDbCommand.ExecuteNonQuery()
                End With
            Next
            ' The other-charge row is optional; a Nothing otherDTO skips it.
            If Not IsNothing(otherDTO) Then
                With otherDTO
                    ' Six ? marks bind charge code, charge type, cancel flag, master serial, store
                    ' and MhCode, while the amount is written into the text.
                    sqlStr = " INSERT INTO ""CRNOTEOTHR"" (""CH_CODE"", "
                    sqlStr &= "                          ""CRN_AMOUNT"", "
                    sqlStr &= "                          ""CHC_TYPE"", "
                    sqlStr &= "                          ""CRC_CANCEL"", "
                    sqlStr &= "                          ""CR_SLNO"", "
                    sqlStr &= "                          ""ST_CODE"", "
                    sqlStr &= "                          ""CRC_MHCODE"") "
                    sqlStr &= "     VALUES (?, "
                    sqlStr &= "             '" & .CRN_AMOUNT & "', "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?, "
                    sqlStr &= "             ?) "
                    _OleDbCommand.CommandText = sqlStr
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .CH_CODE.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CHC_TYPE), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = If(CObj(.CRC_CANCEL), DBNull.Value)
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = mastDTO.CrSlno.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .ST_CODE.Trim
                    _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = .CRC_MHCODE.Trim
                    _OleDbCommand.ExecuteNonQuery()
                End With
            End If

            ' Nothing is committed until the master row, all detail rows and the optional charge
            ' row have been inserted.
            Trans.Commit()
            Return mastDTO.CrSlno
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Trans is still Nothing if the failure came before BeginTransaction, such as a
            ' missing credit-note number, so there is nothing to roll back then.
            If Trans IsNot Nothing Then Trans.Rollback()
            Return "False"
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into matching ? marks for an IN clause and appends one VarChar
    ''' parameter per item to the shared command. The caller must clear parameters first and call
    ''' this at the point its marks fall in the SQL.
    ''' </summary>
    Private Function AddInListParameters(ByVal values As String) As String
        Dim marks As New List(Of String)
        ' Splitting an empty string yields one empty item, so an empty input still gives one ?
        ' bound to an empty string.
        For Each item As String In values.Split(","c)
            Dim v As String = item.Trim()
            ' Removes one pair of surrounding single quotes and turns doubled quotes into single
            ' ones. For example, 'A1', 'B''2',C3 gives the values A1, B'2 and C3 and returns
            ' ?,?,?. A lone ' stays as it is because it is shorter than two characters.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            marks.Add("?")
            _OleDbCommand.Parameters.Add("", OleDbType.VarChar).Value = v
        Next
        Return String.Join(",", marks.ToArray())
    End Function

#End Region

End Class
