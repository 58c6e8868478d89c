' Reads and writes production records, in which one item is made from the ingredient items listed
' for it in MEDPRODDETL, and CSSD kit records, using OleDb against an Oracle database (dual, NVL,
' DECODE, sysdate). Each lookup returns a DataTable, and Save and SaveReturn write header and
' detail rows inside one transaction each. Every method opens its own connection from AppSettings,
' builds SQL text with positional ? markers, and binds values through AddParameter in the exact
' order the markers appear. Numbers for new rows come from database functions called on the same
' connection before the inserts that use them. Failures are logged through
' AppSettings.SaveTextToFile and then rethrown, answered with Nothing, or answered with False,
' depending on the method. The methods read HttpContext.Current, so they expect to run inside an
' ASP.NET request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' Keeps no open connection or transaction between calls: each public method creates, uses and
''' disposes its own connection and command.
''' </summary>
Public Class MedProductionDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser() at the start of each lookup method; as an instance
    ''' field, the value is shared by every call on the same object.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Asks the database function GEN_PRODUCT_NO for the next production number of the outlet held
    ''' in the session's OutletCode, and falls back to "000001" when the function yields NULL. Save
    ''' calls the same function itself inside its transaction rather than receiving this result.
    ''' </summary>
    Public Function GetProductNo() As String
        ' A new AppSettings per call supplies the clinical user, the connection string and the
        ' error log used below.
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim ProdNo As String

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            ' The Finally block disposes both command and connection on every path, so an
            ' exception between Open and Close still releases the connection.
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' Selecting from dual returns exactly one row, so ExecuteScalar yields the function's
            ' result rather than Nothing.
            sSql = " select GEN_PRODUCT_NO(?) " & _
                                "from dual "

            oDbCommand.CommandText = sSql
            ' The outlet comes from the current HTTP session; a missing key passes Nothing, which
            ' AddParameter turns into an empty string.
            AddParameter(oDbCommand, System.Web.HttpContext.Current.Session("OutletCode"))
            ' A NULL result arrives as DBNull, whose ToString is an empty string; that is the case
            ' the check below catches.
            ProdNo = oDbCommand.ExecuteScalar().ToString

            'Added on 16/03/2014 to set default count as 1 (01)
            If ProdNo = "" Then
                ' Default used when the function returned NULL for this outlet.
                ProdNo = "000001"
            End If


            oDbConnection.Close()
            Return ProdNo

        Catch Ex As Exception
            ' Logs the declaring class, method name, message and request RawUrl; reading
            ' HttpContext.Current.Request here relies on an active request.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")

            ' The original exception is only logged above; callers see this fixed message instead.
            Throw New Exception("Failed to Get Product Number")

        Finally
            ' Runs after both the return and the throw, so the command and connection are released
            ' in every case.
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Lists active producible items: MEDPRODMAST rows joined to MEDDESC by item code and to
    ''' MEDCATEGORY by category code, kept only when both status flags are 'Y', sorted by
    ''' description. An optional case-insensitive substring filter narrows the description. On error
    ''' the failure is logged and Nothing is returned instead of an exception.
    ''' </summary>
    Public Function GetProducts(ByVal sFilter As String) As DataTable
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

             ' The joins sit in the WHERE clause, so a product without a MEDDESC row, or a
             ' description whose category code has no MEDCATEGORY row, drops out of the list.
             sSql = "   SELECT MEDDESC.ITC_DESC, " & _
                    "         MEDDESC.IT_CODE," & _
                    "         MEDCATEGORY.MCC_ALIAS, " & _
                    "         MEDPRODMAST.IT_CODE, " & _
                    "         MEDDESC.ITN_PACK, " & _
                    "         MEDDESC.ITN_STRIP, " & _
                    "         MEDDESC.TX_CODE, " & _
                    "         MEDCATEGORY.MCC_BATCHRQD, " & _
                    "         MEDDESC.ITC_MRPTYPE, " & _
                    "         MEDDESC.ITN_MRP, " & _
                    "         MEDPRODMAST.MPN_QTY, " & _
                    "         MEDDESC.itc_breakable, " & _
                    "         MEDDESC.itn_breakqty, " & _
                    "         MEDDESC.ITN_ORIGINALMRP " & _
                    "    FROM MEDPRODMAST, MEDDESC, MEDCATEGORY " & _
                    "   WHERE     (MEDPRODMAST.IT_CODE = MEDDESC.IT_CODE) " & _
                    "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) " & _
                    "         AND ( (MEDPRODMAST.MPC_STATUS = 'Y') AND (MEDDESC.ITC_STATUS = 'Y')) "

            ' Only an exactly empty string skips the filter; a string of spaces still adds the
            ' clause and matches descriptions containing those spaces.
            If sFilter <> "" Then
                sSql = sSql & "       AND UPPER(MEDDESC.ITC_DESC) LIKE ? "
                ' Both sides are upper-cased and the text is wrapped in %, so "para" becomes
                ' "%PARA%" and matches anywhere in the description regardless of case.
                AddParameter(oDbCommand, "%" & sFilter.ToUpper & "%")
            End If

            ' ORDER BY is appended after the optional AND clause so the clause order in the SQL
            ' stays valid either way.
            sSql = sSql & "ORDER BY MEDDESC.ITC_DESC ASC "

            oDbCommand.CommandText = sSql

            ' Load reads every row into memory; the Using block disposes the reader before the
            ' connection is closed.
            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using

            oDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than throwing, so callers must test the result before reading
            ' rows.
            Return Nothing

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Builds the batch list needed to produce nProdQuantity units of item sMedCode at outlet
    ''' sOutlet. Recipe rows come from MEDPRODDETL. For each ingredient, the need is recipe quantity
    ''' times nProdQuantity, and outlet stock in PHAMEDSTOCK is picked batch by batch until that
    ''' amount is covered. An ingredient without enough usable stock adds a line to sMessage and
    ''' contributes no rows. The others add their picked batches to the returned table, tagged with
    ''' category alias, description and returnable flag.
    ''' </summary>
    Public Function GetProductIngredients(ByVal sMedCode As String, ByVal sOutlet As String, ByVal nProdQuantity As String, ByRef sMessage As String) As DataTable
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        ' Reused for each ingredient's stock rows; its code-filled columns survive Clear, and Load
        ' adds the query's columns alongside them.
        Dim oDatatableCopy As New DataTable
        ' Accumulates the picked batches of every ingredient; the first Merge gives it the schema
        ' of dtTemp.
        Dim oDatatableCopy1 As New DataTable
        Dim sSql As String = ""
        Dim nQty As Integer = 0
        Dim QTy1 As Integer = 0
        Dim idx As Integer
        ' Columns filled in code rather than by the query, added once before the loop so every
        ' ingredient's rows have them.
        oDatatableCopy.Columns.Add("MedCategory")
        oDatatableCopy.Columns.Add("Medicine")
        oDatatableCopy.Columns.Add("ItemType")
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' Recipe query: each MEDPRODDETL row of the product names an ingredient in MPC_CODE,
            ' joined to its description and category; MPC_RETURNABLE defaults to 'N' when NULL.
            sSql = " SELECT MEDPRODDETL.IT_CODE, " & _
                   "       MEDPRODDETL.MPC_CODE, " & _
                   "       MEDPRODDETL.MPN_QTY, " & _
                   "       MEDPRODDETL.MPN_loose, " & _
                   "       medcategory.mcc_alias, " & _
                   "       meddesc.itc_desc, " & _
                   "       medcategory.mcc_batchrqd, " & _
                   "       meddesc.itn_breakqty, " & _
                   "       meddesc.itc_breakable, " & _
                   "       NVL(MEDPRODDETL.MPC_RETURNABLE,'N') MPC_RETURNABLE " & _
                   "  FROM MEDPRODDETL, meddesc, medcategory " & _
                   " WHERE     MEDPRODDETL.MPC_CODE = meddesc.IT_CODE " & _
                   "       AND medcategory.mc_code = meddesc.mc_code "


            ' sMedCode is the only parameter of this statement, so it binds to this single marker.
            sSql = sSql & "       AND MEDPRODDETL.IT_CODE = ? "
            oDbCommand.CommandText = sSql
            AddParameter(oDbCommand, sMedCode)
            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using
            ' When the product has no recipe rows the loop runs zero times and the method returns
            ' a new table with no columns.
            For idx = 0 To oDataTable.Rows.Count - 1
                ' Need = recipe quantity (0 when NULL) times nProdQuantity, stored as an Integer;
                ' e.g. MPN_QTY 2 and nProdQuantity "5" give nQty 10. With nQty 0 the picking loop
                ' exits at once and adds no batch, though an ingredient with no stock still gets a
                ' message.
                nQty = IIf(IsDBNull(oDataTable.Rows(idx)("MPN_QTY")) = True, 0, oDataTable.Rows(idx)("MPN_QTY")) * nProdQuantity


                ' Stock query per ingredient: batches with price, tax, supplier and document
                ' details, numbered in Slno by earliest expiry then batch number. QTY combines
                ' whole and loose counts. With no loose count it is ITN_QTY. With a whole ITN_QTY
                ' the two are joined as text, so 3 and 5 give 3.5. Otherwise the loose digits are
                ' added as a decimal fraction. Saved, Edited, Removed and ChkStatus are constant
                ' columns (0 or 'N').
                sSql = "   SELECT ROW_NUMBER()  OVER (ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC, PHAMEDSTOCK.ITC_BATCHNO ASC ) AS Slno," & _
                    "         PHAMEDSTOCK.ITC_BATCHNO Batch, " & _
                    "         to_char(PHAMEDSTOCK.ITD_EXPDATE,'dd/MM/yyyy') ExpiryDate, " & _
                    "         PHAMEDSTOCK.ITC_MRPTYPE MRPTYPE, " & _
                    "         PHAMEDSTOCK.ITN_MRP MRP, " & _
                    "         PHAMEDSTOCK.ITN_STRIP Strip, " & _
                    "         PHAMEDSTOCK.ITN_PACK PACK, " & _
                    "         PHAMEDSTOCK.TX_CODE TAXCODE, " & _
                    "         TAX.TXN_SALPER, " & _
                    "         PHAMEDSTOCK.ITC_DOCNO DOCNO, " & _
                    "         to_char(PHAMEDSTOCK.ITD_DOCDT,'dd/MM/yyyy') DOCDT, " & _
                    "         PHAMEDSTOCK.ITC_DOCTYPE DOCTYPE, " & _
                    "         PHAMEDSTOCK.ITC_SLNO, " & _
                    "         PHAMEDSTOCK.ITN_PRATE Rate, " & _
                    "         PHAMEDSTOCK.ITC_PURTYPE PurchaseType, " & _
                    "         PHAMEDSTOCK.SU_CODE SupplierCode, " & _
                    "         PHAMEDSTOCK.IT_CODE MedicineCode, " & _
                    "         PHAMEDSTOCK.OU_CODE, " & _
                    "         PHAMEDSTOCK.ITN_LOOSE LOOSE, " & _
                    "         DECODE ( NVL (PHAMEDSTOCK.ITN_LOOSE, 0), 0, PHAMEDSTOCK.ITN_QTY, " & _
                    "            DECODE ( NVL (PHAMEDSTOCK.ITN_QTY, 0) - TRUNC (NVL (PHAMEDSTOCK.ITN_QTY, 0)),0, NVL (PHAMEDSTOCK.ITN_QTY, 0) || '.' || PHAMEDSTOCK.ITN_LOOSE, " & _
                    "               TO_NUMBER (NVL (PHAMEDSTOCK.ITN_QTY, 0)) + TO_NUMBER (0 || '.' || PHAMEDSTOCK.ITN_LOOSE))) qty, " & _
                    "         TO_NUMBER (PHAMEDSTOCK.ITN_QTY) ITN_QTY, " & _
                    "         0 PRIORITY, " & _
                    "         PHAMEDSTOCK.ITN_ORIGINALMRP, " & _
                    "         PHAMEDSTOCK.pdn_barcode,0 as Saved,0 as Edited,0 as Removed,'N' as ChkStatus " & _
                    "    FROM PHAMEDSTOCK, TAX " & _
                    "   WHERE     (PHAMEDSTOCK.TX_CODE = TAX.TX_CODE) "

                ' The ingredient code and then the outlet are bound below, in the order of these
                ' two markers.
                sSql = sSql & "         AND phamedstock.it_code = ? "

                ' Leaves out batches expiring before today plus the largest PSN_DAYS in Pstparam
                ' (0 when none): with 30, a batch expiring in 20 days is excluded.
                sSql = sSql & "         AND PHAMEDSTOCK.ITD_EXPDATE >= Sysdate+(Select Nvl(Max(PSN_DAYS),0) From Pstparam ) "


                sSql = sSql & "         AND phamedstock.ou_code = ? "

                ' Batches with neither whole nor loose stock are skipped.
                sSql = sSql & "         AND ( (PHAMEDSTOCK.ITN_QTY > 0) OR phamedstock.itn_loose > 0) "

                ' PRIORITY is the constant 0, so ordering falls to expiry date then batch number,
                ' the same order as Slno.
                sSql = sSql & "ORDER BY PRIORITY DESC, " & _
               "         PHAMEDSTOCK.ITD_EXPDATE ASC, " & _
               "         PHAMEDSTOCK.ITC_BATCHNO ASC "

                oDbCommand.CommandText = sSql
                ' Clears the recipe query's parameter before rebinding; otherwise sMedCode would
                ' stay first and shift every marker by one.
                oDbCommand.Parameters.Clear()
                AddParameter(oDbCommand, oDataTable.Rows(idx)("MPC_CODE"))
                AddParameter(oDbCommand, sOutlet)

                ' Removes the previous ingredient's rows while keeping the columns for the next
                ' Load.
                oDatatableCopy.Clear()
                Using oDataReader = oDbCommand.ExecuteReader
                    oDatatableCopy.Load(oDataReader)
                End Using
                ' No usable batch: the ingredient is reported in sMessage, entries separated by an
                ' HTML line break, and skipped.
                If oDatatableCopy.Rows.Count = 0 Then
                    sMessage = sMessage & oDataTable.Rows(idx)("ITC_DESC") & " Stock Not Found <br/>"
                Else
                    ' The total QTY of all loaded batches is compared with the need; a shortfall
                    ' is reported the same way, and the ingredient is skipped rather than partly
                    ' filled.
                    If oDatatableCopy.Compute("SUM(QTY)", "") < nQty Then
                        sMessage = sMessage & oDataTable.Rows(idx)("ITC_DESC") & " Stock Not Found <br/>"
                    Else
                        ' Load can mark columns read-only from the reader's schema; QTY is
                        ' unlocked because the picking loop rewrites it.
                        oDatatableCopy.Columns("QTY").ReadOnly = False
                        Dim j, totqty As Integer
                        Dim i As Integer
                        ' Copies the recipe row's category alias, description and returnable flag
                        ' onto every batch row before picking, so rows copied into dtTemp carry
                        ' them.
                        For i = oDatatableCopy.Rows.Count - 1 To 0 Step -1
                            oDatatableCopy.Rows(i)("MedCategory") = oDataTable.Rows(idx)("MCC_ALIAS")
                            oDatatableCopy.Rows(i)("Medicine") = oDataTable.Rows(idx)("ITC_DESC")
                            oDatatableCopy.Rows(i)("ItemType") = IIf(IsDBNull(oDataTable.Rows(idx)("MPC_RETURNABLE")) = True, "N", oDataTable.Rows(idx)("MPC_RETURNABLE"))
                        Next

                        totqty = 0

                        ' Holds only the rows picked for this ingredient; a new table each pass
                        ' keeps earlier ingredients out of this Merge.
                        Dim dtTemp As New DataTable

                        ' Clone copies the columns without rows, so ItemArray copies line up
                        ' column for column.
                        dtTemp = oDatatableCopy.Clone()

                        ' Picks from the last row backwards, latest expiry first in the query's
                        ' order. Example with need 10 and batch QTYs 4, 5, 8: the 8 is taken whole
                        ' (total 8). The 5 would push the total to 13, so it is cut to 2 and the
                        ' total is set to 10. The next pass then exits, giving rows 8 and 2.
                        For i = oDatatableCopy.Rows.Count - 1 To 0 Step -1

                            ' Stops as soon as the running total equals the need, leaving
                            ' earlier-expiring batches untouched.
                            If totqty = nQty Then Exit For

                            ' Shortcut when the first examined batch covers the need alone: its
                            ' QTY becomes the need (8 available, 3 needed, row saved with 3) and
                            ' picking stops.
                            If oDatatableCopy.Rows(i)("QTY") >= nQty AndAlso totqty = 0 Then
                                totqty = totqty + nQty
                                oDatatableCopy.Rows(i)("QTY") = totqty
                                dtTemp.Rows.Add(oDatatableCopy.Rows(i).ItemArray)
                                Exit For
                            End If

                            ' Otherwise the whole batch is added to the running total and then
                            ' tested for overshoot.
                            totqty += oDatatableCopy.Rows(i)("QTY")
                            If Not totqty <= nQty Then
                                ' Keeps only the part still needed on this row (QTY minus the
                                ' excess) and caps the total at nQty, which ends the loop on the
                                ' next pass.
                                oDatatableCopy.Rows(i)("QTY") = oDatatableCopy.Rows(i)("QTY") - (totqty - nQty)
                                totqty = nQty
                                dtTemp.Rows.Add(oDatatableCopy.Rows(i).ItemArray)
                            Else
                                dtTemp.Rows.Add(oDatatableCopy.Rows(i).ItemArray)
                            End If

                        Next

                        ' Merge appends this ingredient's rows to the result, matching columns by
                        ' name, so all ingredients share one schema.
                        oDatatableCopy1.Merge(dtTemp)

                    End If
                End If

            Next

            oDbConnection.Close()
            ' Callers get an empty table, not Nothing, when no ingredient had enough stock; the
            ' reasons are in sMessage.
            Return oDatatableCopy1

        Catch Ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Unlike the list lookups, this method rethrows after logging.
            Throw New Exception("Failed to Load Medicine Ingredients")

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Writes one production: a PRODUCTIONMAST row for the produced item and one PRODUCTIONDETL row
    ''' per ingredient in IngredientsList, in a single transaction that commits only after every
    ''' insert succeeds. The serial from GEN_MEDPRODUCTION links the detail rows to the master
    ''' through PM_SLNO, and GEN_PRODUCT_NO supplies PM_NO. A non-blank cssdProdCode is also stored
    ''' in PRC_STCODE_CSSD. Any failure rolls back, is logged and is rethrown with a fixed message.
    ''' </summary>
    Public Function Save(ByVal _medProductionDto As MedProductionDto, Optional ByVal cssdProdCode As String = "") As Boolean
        Dim AppSettings As New AppSettings
        Dim ProdNo As String
        Dim Count As String

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim objDbl As New ClassDbFunctions
        Dim objSetting As New SettingsDAL()
        Dim oDbTransaction As OleDb.OleDbTransaction
        Dim oDatatableCopy As New DataTable
        Dim sSql As String = ""

        Try
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            ' The command must carry the transaction, because OleDb refuses to execute a command
            ' without it while the connection has a pending transaction.
            oDbTransaction = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            ' The current year is written into the SQL text rather than bound; the returned
            ' serial, kept in Count, becomes PM_SLNO of the master and of every detail row.
            sSql = " SELECT GEN_MEDPRODUCTION('" & Date.Today.Year & "') FROM DUAL "
            oDbCommand.CommandText = sSql
            Count = oDbCommand.ExecuteScalar
            ' The production number for the DTO's outlet is fetched inside the same transaction as
            ' the inserts that store it.
            sSql = " SELECT GEN_PRODUCT_NO(?) FROM DUAL "
            oDbCommand.CommandText = sSql
            oDbCommand.Parameters.Clear()
            AddParameter(oDbCommand, _medProductionDto.OutletCode)
            ProdNo = oDbCommand.ExecuteScalar().ToString

            'Added on 16/03/2014 to set default count as 1 (01)
            If ProdNo = "" Then
                ' Same default as GetProductNo when the function returns NULL.
                ProdNo = "000001"
            End If

            ' Pack, strip, original MRP and tax code of the produced item are copied from MEDDESC
            ' into the master row. Rows(0) is read below, so an unknown ProductMedCode fails with
            ' an index error and the whole save rolls back.
            sSql = "Select ITN_BREAKQTY,ITN_PACK,ITN_STRIP,ITN_ORIGINALMRP,TX_CODE from meddesc where it_code=? "
            oDbCommand.CommandText = sSql
            oDbCommand.Parameters.Clear()
            AddParameter(oDbCommand, _medProductionDto.ProductMedCode)
            Using oDataReader = oDbCommand.ExecuteReader
                oDatatableCopy.Load(oDataReader)
            End Using

            'Insert into ProductionMast
            ' added PMC_MHCODE  at 12/10/2013 ..
            sSql = " INSERT INTO PRODUCTIONMAST (IT_CODE, " & _
               "        PMN_QTY, " & _
               "        PMC_BATCHNO, " & _
               "        PMD_EXPDATE, " & _
               "        PMC_MRPTYPE, " & _
               "        PMN_MRP, " & _
               "        ITN_ORIGINALMRP, " & _
               "        PM_NO, " & _
               "        PMD_DATE, " & _
               "        ITN_PACK, " & _
               "        PM_SLNO, " & _
               "        ITN_STRIP, " & _
               "        OU_CODE, " & _
               "        ITN_PRATE, " & _
               "        PMC_FINYEAR, " & _
               "        US_CODE, " & _
               "        MPN_QTY, " & _
               "        PMC_CANCEL, " & _
               "        TX_CODE, " & _
               "        PMC_ITC_BREAKABLE, " & _
               "        PMN_ITN_BREAKQTY,PMC_MHCODE "
            ' The optional column here and its marker at the end of VALUES are added under the
            ' same condition, keeping column and marker counts equal; a blank or spaces-only code
            ' omits both.
            If cssdProdCode.Trim.Length > 0 Then
                sSql = sSql & "        ,PRC_STCODE_CSSD "
            End If
            ' Constant values fill MPN_QTY (1), PMC_CANCEL ('N'), PMC_ITC_BREAKABLE ('N') and
            ' PMN_ITN_BREAKQTY (0), and PMD_DATE takes the database's sysdate.
            sSql = sSql & "  )" & _
               "   VALUES (?, " & _
               "             ?, " & _
               "             ?, " & _
               "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             sysdate, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             ?, " & _
               "             1, " & _
               "             'N', " & _
               "             ?, " & _
               "             'N', " & _
               "             0, " & _
               "             ? "
            If cssdProdCode.Trim.Length > 0 Then
                sSql = sSql & "             ,?) "
            Else
                sSql = sSql & "              ) "
            End If


            oDbCommand.CommandText = sSql
            ' The bindings follow the marker order: item, quantity, batch, expiry, MRP type, MRP,
            ' original MRP, PM_NO, pack, PM_SLNO, strip, outlet, rate, financial year, user, tax
            ' code, MH code, then the optional CSSD code. OleDb binds by position, so reordering
            ' these calls misplaces values.
            oDbCommand.Parameters.Clear()
            AddParameter(oDbCommand, _medProductionDto.ProductMedCode)
            AddParameter(oDbCommand, _medProductionDto.Quantity)
            AddParameter(oDbCommand, _medProductionDto.BatchNo)
            ' Formatted with the invariant culture to match the to_date mask 'dd/MM/yyyy
            ' hh24:mi:ss', so the server's culture cannot swap day and month.
            AddParameter(oDbCommand, _medProductionDto.ExpiryDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            AddParameter(oDbCommand, CStr(_medProductionDto.MrpType))
            AddParameter(oDbCommand, _medProductionDto.Mrp)
            AddParameter(oDbCommand, oDatatableCopy.Rows(0)("ITN_ORIGINALMRP"))
            AddParameter(oDbCommand, ProdNo)
            AddParameter(oDbCommand, oDatatableCopy.Rows(0)("ITN_PACK"))
            AddParameter(oDbCommand, Count)
            AddParameter(oDbCommand, oDatatableCopy.Rows(0)("ITN_STRIP"))
            AddParameter(oDbCommand, _medProductionDto.OutletCode)
            AddParameter(oDbCommand, _medProductionDto.ProductRate)
            ' The financial year for today comes from SettingsDAL, not from the DTO.
            AddParameter(oDbCommand, objSetting.GetFinancialYear(Date.Today))
            AddParameter(oDbCommand, _medProductionDto.UserCode)
            AddParameter(oDbCommand, oDatatableCopy.Rows(0)("TX_CODE"))
            ' Trim is called directly, so a Nothing MedProMH_Code raises an exception and rolls
            ' the save back.
            AddParameter(oDbCommand, _medProductionDto.MedProMH_Code.Trim)
            If cssdProdCode.Trim.Length > 0 Then
                AddParameter(oDbCommand, cssdProdCode.Trim)
            End If
            ' The master row is inserted before the details; all of it stays uncommitted until
            ' Commit below.
            oDbCommand.ExecuteNonQuery()


            'Insert into ProductionDetl
            For Each _medIngredientsDto As MedIngredientsDto In _medProductionDto.IngredientsList
                ' One detail row per ingredient, tied to the master by PM_SLNO = Count and stamped
                ' with the same outlet. PDN_LOOSE is 0, ITN_BREAKQTY is NULL, PMC_CANCEL and
                ' PDC_ITC_BREAKABLE are 'N', PDN_ITN_BREAKQTY is 0, and PMD_DATE is sysdate. An
                ' empty IngredientsList saves the master alone.
                sSql = " INSERT INTO PRODUCTIONDETL (PM_SLNO, " & _
                   "         OU_CODE, " & _
                   "         IT_CODE, " & _
                   "         PDN_QTY, " & _
                   "         PDN_LOOSE, " & _
                   "         SU_CODE, " & _
                   "         ITC_DOCNO, " & _
                   "         ITD_DOCDT, " & _
                   "         ITC_DOCTYPE, " & _
                   "         ITC_SLNO, " & _
                   "         ITC_BATCHNO, " & _
                   "         ITD_EXPDATE, " & _
                   "         ITC_PURTYPE, " & _
                   "         ITN_PRATE, " & _
                   "         ITN_MRP, " & _
                   "         ITC_MRPTYPE, " & _
                   "         ITN_STRIP, " & _
                   "         ITN_PACK, " & _
                   "         ITN_BREAKQTY, " & _
                   "         TX_CODE, " & _
                   "         PMC_CANCEL, " & _
                   "         PMD_DATE, " & _
                   "         PDC_ITC_BREAKABLE, " & _
                   "         PDN_ITN_BREAKQTY,PDC_MHCODE) " & _
                   "     VALUES (?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             0, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             ?, " & _
                   "             NULL, " & _
                   "             ?, " & _
                   "             'N', " & _
                   "             sysdate, " & _
                   "             'N', " & _
                   "             0, " & _
                   "             ?)"

                oDbCommand.CommandText = sSql
                ' Cleared each pass so values from the master or the previous ingredient do not
                ' stay ahead of these 19 bindings.
                oDbCommand.Parameters.Clear()
                AddParameter(oDbCommand, Count)
                AddParameter(oDbCommand, _medProductionDto.OutletCode)
                AddParameter(oDbCommand, _medIngredientsDto.IngredientMedCode)
                AddParameter(oDbCommand, _medIngredientsDto.Quantity)
                AddParameter(oDbCommand, _medIngredientsDto.SupplierCode)
                AddParameter(oDbCommand, _medIngredientsDto.DocNo)
                ' Document and expiry dates use the same invariant format as the master's expiry
                ' to match their to_date masks.
                AddParameter(oDbCommand, _medIngredientsDto.DocDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                AddParameter(oDbCommand, CStr(_medIngredientsDto.DocType))
                AddParameter(oDbCommand, _medIngredientsDto.ItscSlno)
                AddParameter(oDbCommand, _medIngredientsDto.BatchNo)
                AddParameter(oDbCommand, _medIngredientsDto.ExpiryDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                AddParameter(oDbCommand, CStr(_medIngredientsDto.PurchaseType))
                AddParameter(oDbCommand, _medIngredientsDto.Rate)
                AddParameter(oDbCommand, _medIngredientsDto.Mrp)
                AddParameter(oDbCommand, CStr(_medIngredientsDto.MrpType))
                AddParameter(oDbCommand, _medIngredientsDto.Strip)
                AddParameter(oDbCommand, _medIngredientsDto.Pack)
                AddParameter(oDbCommand, _medIngredientsDto.TaxCode)
                AddParameter(oDbCommand, _medIngredientsDto.MedInc_MH_Code.Trim)
                oDbCommand.ExecuteNonQuery()
            Next


            ' Commit only after the master and every detail insert have succeeded; an exception
            ' before this point leaves nothing saved.
            oDbTransaction.Commit()

            oDbConnection.Close()

            Return ProdNo

        Catch Ex As Exception
            ' oDbTransaction is still Nothing if opening the connection or BeginTransaction
            ' failed, so rollback is attempted only once a transaction exists.
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()

            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed to Save Medicine Production.")

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Records consumption of a production's ingredients. It writes one DEPTCONSUMPTIONMAST header
    ''' and, per ingredient, a row in DEPTREUSABLEITEMDETL when Returnable is set or in
    ''' DEPTCONSUMPTIONDETL otherwise, all in one transaction. Header and details share the outlet,
    ''' the bill number RetNo and the serial consumptionSlNo. Returns True after commit; on any
    ''' failure it rolls back, logs and returns False instead of throwing.
    ''' </summary>
    Public Function SaveReturn(ByVal MedProductMast As MedProductionDto) As Boolean
        Dim AppSettings As New AppSettings
        Dim sSql As String = ""

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim objDbl As New ClassDbFunctions
        Dim objSetting As New SettingsDAL()
        Dim oDbTransaction As OleDb.OleDbTransaction
        Dim oDatatableCopy As New DataTable
        Dim influencedVal As Integer
        Dim RetNo As Object
        Dim consumptionSlNo As Object
        Try
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            oDbTransaction = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            '-----------------------------DEPTCONSUMPTIONMAST----------------------------------------------------
            'Get a new ConsumptionSlNo
            sSql = "SELECT GEN_CONSUMPTIONSLNO(" & Date.Now.Year & ",?) FROM DUAL"
            ' The serial comes from GEN_CONSUMPTIONSLNO for the current year (written into the
            ' text) and the DTO's MultiHospitalCode, and is bound as returned.
            oDbCommand.CommandText = sSql
            oDbCommand.Parameters.Clear()
            AddParameter(oDbCommand, MedProductMast.MultiHospitalCode)
            consumptionSlNo = oDbCommand.ExecuteScalar

            ' The bill number comes from FN_GETBILLNOST with the literal 'CON' and the session's
            ' HoCode. Session("HoCode").ToString throws when that key is absent, which ends in a
            ' rollback and False.
            sSql = " select FN_GETBILLNOST('CON',?) from DUAL "
            oDbCommand.CommandText = sSql
            oDbCommand.Parameters.Clear()
            AddParameter(oDbCommand, System.Web.HttpContext.Current.Session("HoCode").ToString)
            ' Appending "" turns the scalar result into a String before it is bound.
            RetNo = oDbCommand.ExecuteScalar() & ""
            '-----------------------------------------------------------------------------------
            'Insert into deptconsumptionmast
            ' added DEC_MHCODE  at 12/10/2013 ..
            With MedProductMast

                ' The header row takes DED_DATE from sysdate and DEN_AMOUNT from ProductRate. Its
                ' eight markers bind in the order outlet, RetNo, serial, amount, user, financial
                ' year, MH code, patient number.
                sSql = "INSERT INTO DEPTCONSUMPTIONMAST (OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,DEN_AMOUNT,US_CODE,DEC_FINYEAR,DEC_MHCODE,PT_NO) "
                sSql = sSql & " VALUES ( "
                sSql = sSql & " ?,?,?, "
                sSql = sSql & " SYSDATE,?,?,?,?,? ) "

                oDbCommand.CommandText = sSql
                oDbCommand.Parameters.Clear()
                AddParameter(oDbCommand, .OutletCode)
                AddParameter(oDbCommand, RetNo)
                AddParameter(oDbCommand, consumptionSlNo)
                AddParameter(oDbCommand, .ProductRate)
                AddParameter(oDbCommand, .UserCode)
                AddParameter(oDbCommand, CStr(.FinYear))
                AddParameter(oDbCommand, .MultiHospitalCode)
                AddParameter(oDbCommand, .PatientNo)
                influencedVal = oDbCommand.ExecuteNonQuery

            End With

            ' Each ingredient becomes exactly one detail row in one of two tables; the header is
            ' written even when the list is empty.
            For Each _medIngredientsDto As MedIngredientsDto In MedProductMast.IngredientsList

                With _medIngredientsDto

                    ' Both branches build the same column list and marker layout and differ only
                    ' in the target table, so the single binding sequence below serves either.
                    If .Returnable Then
                        'insert statement in DEPTREUSABLEITEMDETL
                        sSql = "INSERT INTO DEPTREUSABLEITEMDETL (OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,IT_CODE,ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,ITN_PRATE, "
                        sSql = sSql & " ITC_PURTYPE,ITN_MRP,ITC_MRPTYPE,ITN_STRIP,ITN_PACK,ITC_SLNO,SU_CODE,TX_CODE,TXN_SALPER,ITN_ORIGINALMRP,MCC_STOCKABLE, "
                        sSql = sSql & " MCC_BATCHRQD,ITC_BATCHNO,ITD_EXPDATE,DCN_QTY,DCN_QOH,DCN_AMOUNT,DCC_CANCEL,DTC_MHCODE,CONSUMREMARK)  "
                        sSql = sSql & " VALUES ( "
                        sSql = sSql & " ?,?,?, SYSDATE,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?, "
                        sSql = sSql & " ?,?,?,?,?,? , "
                        sSql = sSql & " ?,?,?,?,?,?,?, "
                        sSql = sSql & " TO_DATE(?,'dd/MM/yyyy'),?,?,?,'N',?,?) "


                    Else
                        'insert statement in DEPTCONSUMPTIONDETL
                        sSql = "INSERT INTO DEPTCONSUMPTIONDETL (OU_CODE,DEC_NO,DEC_SLNO,DED_DATE,IT_CODE,ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,ITN_PRATE, "
                        sSql = sSql & " ITC_PURTYPE,ITN_MRP,ITC_MRPTYPE,ITN_STRIP,ITN_PACK,ITC_SLNO,SU_CODE,TX_CODE,TXN_SALPER,ITN_ORIGINALMRP,MCC_STOCKABLE, "
                        sSql = sSql & " MCC_BATCHRQD,ITC_BATCHNO,ITD_EXPDATE,DCN_QTY,DCN_QOH,DCN_AMOUNT,DCC_CANCEL,DTC_MHCODE,CONSUMREMARK)  "
                        sSql = sSql & " VALUES ( "
                        sSql = sSql & " ?,?,?, SYSDATE,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?, "
                        sSql = sSql & " ?,?,?,?,?,? , "
                        sSql = sSql & " ?,?,?,?,?,?,?, "
                        sSql = sSql & " TO_DATE(?,'dd/MM/yyyy'),?,?,?,'N',?,?) "

                    End If

                    ' There are 27 bindings in marker order; reordering them shifts values into
                    ' the wrong columns.
                    oDbCommand.CommandText = sSql
                    oDbCommand.Parameters.Clear()
                    AddParameter(oDbCommand, MedProductMast.OutletCode)
                    AddParameter(oDbCommand, RetNo)
                    AddParameter(oDbCommand, consumptionSlNo)
                    AddParameter(oDbCommand, .IngredientMedCode)
                    AddParameter(oDbCommand, .DocNo)
                    ' The 'dd/MM/yyyy' invariant format matches the TO_DATE mask here and drops
                    ' any time of day.
                    AddParameter(oDbCommand, .DocDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    AddParameter(oDbCommand, CStr(.DocType))
                    AddParameter(oDbCommand, .Rate)
                    AddParameter(oDbCommand, CStr(.PurchaseType))
                    AddParameter(oDbCommand, .Mrp)
                    AddParameter(oDbCommand, CStr(.MrpType))
                    AddParameter(oDbCommand, .Strip)
                    AddParameter(oDbCommand, .Pack)
                    AddParameter(oDbCommand, .ItscSlno)
                    AddParameter(oDbCommand, .SupplierCode)
                    AddParameter(oDbCommand, .TaxCode)
                    AddParameter(oDbCommand, .Txnsalper)
                    AddParameter(oDbCommand, .OriginalMrp)
                    AddParameter(oDbCommand, .Stockable)
                    AddParameter(oDbCommand, .BatchReq)
                    AddParameter(oDbCommand, .BatchNo)
                    AddParameter(oDbCommand, .ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    AddParameter(oDbCommand, .Quantity)
                    AddParameter(oDbCommand, .Qoh)
                    AddParameter(oDbCommand, .Amount)
                    ' Each ingredient's own MultiHospitalCode fills DTC_MHCODE, while the header
                    ' took the production DTO's code.
                    AddParameter(oDbCommand, .MultiHospitalCode)
                    AddParameter(oDbCommand, .Remarks)
                    influencedVal = oDbCommand.ExecuteNonQuery

                End With

            Next

            ' Header and all detail rows become visible together here.
            oDbTransaction.Commit()

            oDbConnection.Close()

            Return True

        Catch Ex As Exception
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()

            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Returns False rather than throwing, so callers must check the result.
            Return False

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Works like GetProductIngredients, but draws batches from the PRODUCTIONDETL rows of one
    ''' saved production, selected by PM_SLNO = docno, instead of outlet stock. Each ingredient's
    ''' batches are trimmed from the latest expiry down toward the need. Unlike
    ''' GetProductIngredients, they are added to the result even when short, after the shortage is
    ''' noted in sMessage. Rows also carry the category's stockable and batch-required flags.
    ''' </summary>
    Public Function GetSubItemsForKit(ByVal sMedCode As String, ByVal sOutlet As String, ByVal nProdQuantity As String, ByRef sMessage As String, Optional ByVal docno As String = "") As DataTable

        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDatatableCopy As New DataTable
        Dim oDatatableCopy1 As New DataTable
        Dim sSql As String = ""
        Dim nQty As Integer = 0
        Dim QTy1 As Integer = 0
        Dim idx As Integer
        oDatatableCopy.Columns.Add("MedCategory")
        oDatatableCopy.Columns.Add("Medicine")
        oDatatableCopy.Columns.Add("ItemType")
        ' Two more code-filled columns than in GetProductIngredients, for the category's stockable
        ' and batch-required flags.
        oDatatableCopy.Columns.Add("stockable")
        oDatatableCopy.Columns.Add("BatchRqd")
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' The recipe query matches GetProductIngredients with mcc_stockable added.
            sSql = " SELECT MEDPRODDETL.IT_CODE, " & _
                     "       MEDPRODDETL.MPC_CODE, " & _
                     "       MEDPRODDETL.MPN_QTY, " & _
                     "       MEDPRODDETL.MPN_loose, " & _
                     "       medcategory.mcc_alias, " & _
                     "       meddesc.itc_desc, " & _
                     "       medcategory.mcc_batchrqd, " & _
                     "       medcategory.mcc_stockable, " & _
                     "       meddesc.itn_breakqty, " & _
                     "       meddesc.itc_breakable, " & _
                     "       NVL(MEDPRODDETL.MPC_RETURNABLE,'N') MPC_RETURNABLE " & _
                     "  FROM MEDPRODDETL, meddesc, medcategory " & _
                     " WHERE     MEDPRODDETL.MPC_CODE = meddesc.IT_CODE " & _
                     "       AND medcategory.mc_code = meddesc.mc_code "


            sSql = sSql & "       AND MEDPRODDETL.IT_CODE = ? "
            oDbCommand.CommandText = sSql
            AddParameter(oDbCommand, sMedCode)
            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using
            For idx = 0 To oDataTable.Rows.Count - 1
                ' The need is computed as in GetProductIngredients: e.g. MPN_QTY 2 and
                ' nProdQuantity "5" give 10.
                nQty = IIf(IsDBNull(oDataTable.Rows(idx)("MPN_QTY")) = True, 0, oDataTable.Rows(idx)("MPN_QTY")) * nProdQuantity


                ' The batch source is PRODUCTIONDETL: dates come back as dates rather than
                ' formatted text, and ITN_ORIGINALMRP is the row's ITN_MRP. QTY uses the same
                ' whole/loose combination built from PDN_QTY and PDN_LOOSE.
                sSql = " SELECT ROW_NUMBER()  OVER (ORDER BY PRODUCTIONDETL.ITD_EXPDATE ASC, PRODUCTIONDETL.ITC_BATCHNO ASC ) AS Slno, " & _
                       "PRODUCTIONDETL.ITC_BATCHNO Batch, " & _
                       "PRODUCTIONDETL.ITD_EXPDATE ExpiryDate, " & _
                       "PRODUCTIONDETL.ITC_MRPTYPE MRPTYPE, " & _
                       "PRODUCTIONDETL.ITN_MRP MRP, " & _
                       "PRODUCTIONDETL.ITN_STRIP Strip, " & _
                       "PRODUCTIONDETL.ITN_PACK PACK, " & _
                       "PRODUCTIONDETL.TX_CODE TAXCODE, " & _
                       "TAX.TXN_SALPER, " & _
                       "PRODUCTIONDETL.ITC_DOCNO DOCNO, " & _
                       "PRODUCTIONDETL.ITD_DOCDT DOCDT, " & _
                       "PRODUCTIONDETL.ITC_DOCTYPE DOCTYPE, " & _
                       "PRODUCTIONDETL.ITC_SLNO, " & _
                       "PRODUCTIONDETL.ITN_PRATE Rate, " & _
                       "PRODUCTIONDETL.ITC_PURTYPE PurchaseType, " & _
                       "PRODUCTIONDETL.SU_CODE SupplierCode, " & _
                       "PRODUCTIONDETL.IT_CODE MedicineCode, " & _
                       "PRODUCTIONDETL.OU_CODE , " & _
                       "PRODUCTIONDETL.PDN_LOOSE LOOSE,  " & _
                       "DECODE ( NVL (PRODUCTIONDETL.PDN_LOOSE, 0), 0, PRODUCTIONDETL.PDN_QTY,  " & _
                       "DECODE ( NVL (PRODUCTIONDETL.PDN_QTY, 0) - TRUNC (NVL (PRODUCTIONDETL.PDN_QTY, 0)),0, NVL (PRODUCTIONDETL.PDN_QTY, 0) || '.' || PRODUCTIONDETL.PDN_LOOSE,  " & _
                       "TO_NUMBER (NVL (PRODUCTIONDETL.PDN_QTY, 0)) + TO_NUMBER (0 || '.' || PRODUCTIONDETL.PDN_LOOSE))) qty,  " & _
                       "PRODUCTIONDETL.PDN_QTY ITN_QTY, " & _
                       "0 PRIORITY, " & _
                       "PRODUCTIONDETL.ITN_MRP  ITN_ORIGINALMRP, " & _
                       "PRODUCTIONDETL.PDN_BARCODE            " & _
                       "FROM productiondetl, TAX " & _
                       "WHERE PRODUCTIONDETL.TX_CODE = TAX.TX_CODE "

                sSql = sSql & "and  PRODUCTIONDETL.IT_CODE = ? "
                ' docno is compared with PM_SLNO, the serial Save writes on each detail row, so
                ' the batches come from one saved production.
                sSql = sSql & "AND PRODUCTIONDETL.PM_SLNO = ? "

                sSql = sSql & "         AND PRODUCTIONDETL.ITD_EXPDATE >= Sysdate+(Select Nvl(Max(PSN_DAYS),0) From Pstparam ) "


                sSql = sSql & "         AND ( (PRODUCTIONDETL.PDN_QTY > 0) OR PRODUCTIONDETL.PDN_loose > 0) "

                sSql = sSql & "ORDER BY PRIORITY DESC, " & _
               "         PRODUCTIONDETL.ITD_EXPDATE ASC, " & _
               "         PRODUCTIONDETL.ITC_BATCHNO ASC "

                oDbCommand.CommandText = sSql
                oDbCommand.Parameters.Clear()
                AddParameter(oDbCommand, oDataTable.Rows(idx)("MPC_CODE"))
                ' Two markers, bound in text order: ingredient code, then trimmed docno.
                AddParameter(oDbCommand, Trim(docno))

                oDatatableCopy.Clear()
                Using oDataReader = oDbCommand.ExecuteReader()
                    oDatatableCopy.Load(oDataReader)
                End Using
                ' Missing or short stock is reported in sMessage exactly as in
                ' GetProductIngredients.
                If oDatatableCopy.Rows.Count = 0 Then
                    sMessage = sMessage & oDataTable.Rows(idx)("ITC_DESC") & " Stock Not Found <br/>"
                Else
                    ' The shortage is noted, but the batches still go through trimming and into
                    ' the result.
                    If oDatatableCopy.Compute("SUM(QTY)", "") < nQty Then
                        sMessage = sMessage & oDataTable.Rows(idx)("ITC_DESC") & " Stock Not Found <br/>"
                    End If
                End If

                ' QTY is unlocked because the trimming loop rewrites it.
                oDatatableCopy.Columns("QTY").ReadOnly = False

                Dim i As Integer
                ' Walks from the last row, latest expiry first, and for each row sums QTY over the
                ' other remaining rows; Compute ignores rows already deleted. If the sum equals
                ' the need, this row is dropped and the loop stops. If it is less, this row keeps
                ' just the missing part and the loop stops. If it is more, the row is dropped and
                ' the loop goes on. Example with need 5 and QTYs 4, 5, 8: the 8 goes (others 9),
                ' then the 5 becomes 1 (others 4), leaving 4 and 1.
                For i = oDatatableCopy.Rows.Count - 1 To 0 Step -1
                    oDatatableCopy.Rows(i)("MedCategory") = oDataTable.Rows(idx)("MCC_ALIAS")
                    oDatatableCopy.Rows(i)("Medicine") = oDataTable.Rows(idx)("ITC_DESC")
                    ' The flags are written only on rows the loop reaches before it exits.
                    oDatatableCopy.Rows(i)("ItemType") = IIf(IsDBNull(oDataTable.Rows(idx)("MPC_RETURNABLE")) = True, "N", oDataTable.Rows(idx)("MPC_RETURNABLE"))
                    oDatatableCopy.Rows(i)("stockable") = oDataTable.Rows(idx)("MCC_STOCKABLE")
                    oDatatableCopy.Rows(i)("BatchRqd") = oDataTable.Rows(idx)("mcc_batchrqd")
                    ' The Slno filter excludes the current row; Val turns a DBNull sum (no other
                    ' rows left) into 0.
                    QTy1 = Val(oDatatableCopy.Compute("SUM(QTY)", "Slno<>'" & oDatatableCopy.Rows(i)("Slno") & "'").ToString)

                    If QTy1 = nQty Then
                        oDatatableCopy.Rows(i).Delete()
                        Exit For

                    ElseIf QTy1 < nQty Then
                        ' Example: need 10 and others summing to 7 leave this row with QTY 3.
                        oDatatableCopy.Rows(i)("QTY") = nQty - QTy1
                        Exit For

                    ElseIf QTy1 > nQty Then
                        oDatatableCopy.Rows(i).Delete()
                    End If
                Next
                ' AcceptChanges removes the deleted rows for good, so Merge copies only the kept
                ' batches.
                oDatatableCopy.AcceptChanges()
                ' The result accumulates across ingredients, with columns matched by name.
                oDatatableCopy1.Merge(oDatatableCopy)
            Next

            oDbConnection.Close()
            Return oDatatableCopy1

        Catch Ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Throw New Exception("Failed to Load Medicine Ingredients")

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the PHAMEDSTOCK rows for one item, document number and outlet, with every stock
    ''' column plus the category's stockable flag, a combined QTY and the tax percentage. All three
    ''' arguments are trimmed before binding. On error it logs and returns Nothing.
    ''' </summary>
    Public Function GetCSSDKitDetails(ByVal Kitcode As String, ByVal DocNo As String, ByVal Oucode As String) As DataTable
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            sSql = " SELECT PHAMEDSTOCK.*, MEDCATEGORY.MCC_STOCKABLE, "
            ' QTY is ITN_QTY when there is no loose count; with a whole ITN_QTY and a loose count
            ' the two are joined as text, so 3 and 5 give 3.5.
            sSql = sSql & " DECODE ( NVL (PHAMEDSTOCK.ITN_LOOSE, 0), 0, PHAMEDSTOCK.ITN_QTY, DECODE ( NVL (PHAMEDSTOCK.ITN_QTY, 0) - TRUNC (NVL (PHAMEDSTOCK.ITN_QTY, 0)),0, NVL (PHAMEDSTOCK.ITN_QTY, 0) || '.' || PHAMEDSTOCK.ITN_LOOSE)) QTY, "
            ' As a scalar subquery, a tax code absent from TAX yields NULL here instead of
            ' dropping the stock row.
            sSql = sSql & " (select TXN_SALPER from tax where   TAX.TX_CODE= PHAMEDSTOCK.TX_CODE) TXN_SALPER "
            sSql = sSql & "  FROM PHAMEDSTOCK, meddesc,medcategory "
            sSql = sSql & " WHERE     PHAMEDSTOCK.IT_CODE = ? "
            sSql = sSql & "       AND PHAMEDSTOCK.ITC_DOCNO = ? "
            sSql = sSql & "       AND PHAMEDSTOCK.OU_CODE = ? "
            sSql = sSql & "       AND meddesc.IT_CODE = PHAMEDSTOCK.IT_CODE "
            sSql = sSql & "        AND medcategory.mc_code = meddesc.mc_code  "
            oDbCommand.CommandText = sSql
            ' Bound in the order of the three markers: item, document number, outlet.
            AddParameter(oDbCommand, Trim(Kitcode))
            AddParameter(oDbCommand, Trim(DocNo))
            AddParameter(oDbCommand, Trim(Oucode))
            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using
            oDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists distinct items (code and description) that have at least one PRODUCTIONMAST row whose
    ''' PMC_CSSDSTATUS equals kitstatus ("N" by default) and whose MEDDESC entry is an active CSSD
    ''' item. An optional description filter narrows the list, which is ordered by description. On
    ''' error it logs and returns Nothing.
    ''' </summary>
    Public Function GetNonSteriliazedCSSDKits(ByVal sFilter As String, Optional ByVal kitstatus As String = "N") As DataTable
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            sSql = " SELECT PRODUCTIONMAST.IT_CODE, MEDDESC.ITC_DESC "
            sSql = sSql & "FROM PRODUCTIONMAST, MEDDESC "
            sSql = sSql & "WHERE     PRODUCTIONMAST.IT_CODE = MEDDESC.IT_CODE "
            sSql = sSql & "AND MEDDESC.ITC_CSSDITEM = 'Y' "
            sSql = sSql & "AND MEDDESC.ITC_STATUS = 'Y' "
            ' kitstatus is bound right away because its marker comes before the optional filter
            ' marker, and OleDb binds by position.
            sSql = sSql & "AND PRODUCTIONMAST.PMC_CSSDSTATUS = ? "
            AddParameter(oDbCommand, Trim(kitstatus))
            ' A blank or spaces-only filter is ignored; otherwise the trimmed text is wrapped in %
            ' and matched against ITC_DESC as given, without upper-casing.
            If Len(Trim(sFilter)) > 0 Then
                sSql = sSql & "AND MEDDESC.ITC_DESC like ? "
                AddParameter(oDbCommand, "%" & Trim(sFilter) & "%")
            End If
            ' GROUP BY collapses the many production rows of one item into one row.
            sSql = sSql & "GROUP BY PRODUCTIONMAST.IT_CODE, MEDDESC.ITC_DESC "
            sSql = sSql & "ORDER BY MEDDESC.ITC_DESC "

            oDbCommand.CommandText = sSql

            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using
            oDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists production batches of one item at one outlet with the given CSSD status ("N" by
    ''' default), newest expiry first, giving batch number, expiry and quantity. An optional
    ''' batch-number filter narrows the list. On error it logs and returns Nothing.
    ''' </summary>
    Public Function GetNonSteriliazedCSSDBatches(ByVal Kit As String, ByVal Outlet As String, ByVal sFilter As String, Optional ByVal kitstatus As String = "N") As DataTable
        Dim AppSettings As New AppSettings

        Dim oDbConnection As New OleDb.OleDbConnection
        Dim oDbCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = AppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            sSql = " SELECT PRODUCTIONMAST.IT_CODE, "
            sSql = sSql & "MEDDESC.ITC_DESC, "
            sSql = sSql & "PRODUCTIONMAST.PMC_BATCHNO, "
            sSql = sSql & "PRODUCTIONMAST.PMD_EXPDATE, "
            sSql = sSql & "PRODUCTIONMAST.PMN_QTY "
            sSql = sSql & "FROM PRODUCTIONMAST, MEDDESC "
            sSql = sSql & "WHERE     PRODUCTIONMAST.IT_CODE = MEDDESC.IT_CODE "
            sSql = sSql & "AND PRODUCTIONMAST.IT_CODE = ? "
            sSql = sSql & "AND PRODUCTIONMAST.OU_CODE = ? "
            ' Item and outlet are bound first, matching the first two markers.
            AddParameter(oDbCommand, Trim(Kit))
            AddParameter(oDbCommand, Trim(Outlet))

            ' The filter marker sits between the outlet and status markers, so its parameter is
            ' added here, between theirs; the trimmed text is upper-cased and wrapped in %.
            If Len(Trim(sFilter)) > 0 Then
                sSql = sSql & "AND PRODUCTIONMAST.PMC_BATCHNO like ? "
                AddParameter(oDbCommand, "%" & Trim(sFilter).ToUpper & "%")
            End If

            sSql = sSql & "AND MEDDESC.ITC_CSSDITEM = 'Y' "
            sSql = sSql & "AND MEDDESC.ITC_STATUS = 'Y' "
            ' The status marker is last in the text, so its parameter is added last.
            sSql = sSql & "AND PRODUCTIONMAST.PMC_CSSDSTATUS = ? order by PRODUCTIONMAST.PMD_EXPDATE desc"
            AddParameter(oDbCommand, Trim(kitstatus))

            oDbCommand.CommandText = sSql

            Using oDataReader = oDbCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using
            oDbConnection.Close()
            Return oDataTable

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Appends a positional parameter. OleDb ignores the "?" name and binds by call order, so every
    ''' caller adds values in the order the markers appear in the SQL. Nothing and DBNull are
    ''' replaced by an empty string before binding.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal oDbCommand As OleDb.OleDbCommand, ByVal oValue As Object)
        If oValue Is Nothing OrElse IsDBNull(oValue) Then
            oValue = ""
        End If
        ' AddWithValue infers the OleDb type from the value's .NET type, so strings, numbers and
        ' Objects from DataRows each bind as their own type.
        oDbCommand.Parameters.AddWithValue("?", oValue)
    End Sub


End Class
