' Saves a batch of outlet opening-stock entries to PHAMEDSTOP in one OLE DB transaction, then adds
' a single APPLOG audit row. For each entry, any matching PHAMEDSTOCK row sets its change flag.
' Unsaved entries get a new document number and pack data and are inserted, removed entries are
' deleted, and the rest are updated when the stock and entry quantities still agree. The method
' reads the outlet, user and HO codes from the ASP.NET session and calls GetOutlets from elsewhere
' in the partial class. Any exception rolls the whole batch back, is logged through
' AppSettings.SaveTextToFile, and the method returns False.
Imports System.Data.OleDb
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class IndentDAL


    ''' <summary>
    ''' Returns a boxed True when every entry and the audit row are written, and False otherwise. It
    ''' sets Flag on each entry. For unsaved entries it also sets ITC_DOCNO, the strip, pack and
    ''' batch-required values, and sometimes BatchNo and ExpDate. callfrom is only read, to pick the
    ''' module name written to the audit row.
    ''' </summary>
    Public Function SaveOpeningStock(ByVal OpeningStockList As List(Of OutletOpeningStockDTO), Optional ByRef callfrom As String = "IT") As Object
        Dim appSetting As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim cn As OleDbConnection = New OleDbConnection
        Dim strsql As String = ""
        Dim existingDt As New DataTable
        Dim StripDt As New DataTable
        Dim trans As OleDbTransaction
        Dim OldDocNo As String
        Dim NewDocNo As String = ""
        Dim BatchReqd As String = ""
        ' This is the account the server process runs under, not the web user. It is written to
        ' apc_osuser.
        Dim macname As String = Environment.UserName

        cn.ConnectionString = appSetting.GetConnectionString
        cn.Open()
        cmd.Connection = cn

        ' The transaction starts before the first read, so every query and write below runs on the
        ' same connection and transaction and is committed or rolled back as one unit.
        trans = cn.BeginTransaction
        cmd.Transaction = trans

        Dim outletname As Object

        Try
            ' The outlet description is taken from the first row GetOutlets returns for the
            ' session outlet and is used only in the audit text. If the lookup throws, nothing has
            ' been written yet and the catch block rolls back.
            outletname = GetOutlets(Web.HttpContext.Current.Session("IndentOutletCode"))(0)("OUC_DESC")

            For Each OpeningStock In OpeningStockList
                With OpeningStock
                    strsql = "   SELECT "
                    strsql += "         PHAMEDSTOCK.IT_CODE, "
                    strsql += "         PHAMEDSTOCK.ITC_BATCHNO, "
                    strsql += "         PHAMEDSTOCK.ITN_MRP, "
                    strsql += "         DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,1),0,1,NVL(PHAMEDSTOCK.ITN_STRIP,1)) ITN_STRIP , "
                    strsql += "         PHAMEDSTOCK.ITN_QTY, "
                    strsql += "         PHAMEDSTOCK.ITN_LOOSE, "
                    strsql += "         PHAMEDSTOCK.SU_CODE, "
                    strsql += "         PHAMEDSTOCK.ITC_DOCNO, "
                    strsql += "         PHAMEDSTOCK.ITD_DOCDT, "
                    strsql += "         PHAMEDSTOCK.ITC_DOCTYPE, "
                    strsql += "         PHAMEDSTOCK.ITC_SLNO, "
                    strsql += "         PHAMEDSTOCK.ITN_PRATE, "
                    strsql += "         DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK , "
                    strsql += "         PHAMEDSTOCK.TX_CODE, "
                    strsql += "         PHAMEDSTOCK.ITC_PURTYPE, "
                    strsql += "         PHAMEDSTOCK.ITC_MRPTYPE "
                    strsql += "    FROM PHAMEDSTOCK "
                    strsql += "   WHERE     "
                    ' Each text value is embedded with its single quotes doubled, so a code such
                    ' as O'B becomes 'O''B' in the SQL.
                    strsql += "        (PHAMEDSTOCK.IT_CODE = '" & Replace(.ItemCode, "'", "''") & "') "
                    strsql += "         AND PHAMEDSTOCK.OU_CODE = '" & Replace(.OuCode, "'", "''") & "' "
                    strsql += "         AND PHAMEDSTOCK.ITC_SLNO = '" & Replace(.ITC_SLNO, "'", "''") & "' "
                    strsql += "         AND PHAMEDSTOCK.ITC_DOCNO = '" & Replace(.ITC_DOCNO, "'", "''") & "' "
                    strsql += "ORDER BY PHAMEDSTOCK.IT_CODE ASC, PHAMEDSTOCK.ITD_EXPDATE ASC "
                    cmd.CommandText = strsql

                    ' One table is reused for every entry. Clearing it first makes sure Rows(0)
                    ' belongs to the current entry.
                    existingDt.Clear()
                    Using dr As OleDbDataReader = cmd.ExecuteReader
                        existingDt.Load(dr)
                    End Using

                    ' Flag "N" marks an entry with no stock row, or one whose submitted Qty and
                    ' LooseQty equal the stock row's. Flag "Y" marks an entry where either
                    ' quantity differs; for example, stock of 5 packs and 2 loose against an entry
                    ' of 5 and 3 gives "Y". The flag is written to ITC_FLAG.
                    If existingDt.Rows.Count <= 0 Or existingDt Is Nothing Then 'inserted
                        .Flag = "N"
                    ElseIf existingDt.Rows(0)("ITN_QTY") = .Qty And existingDt.Rows(0)("ITN_LOOSE") = .LooseQty Then  'no change
                        .Flag = "N"
                    Else
                        .Flag = "Y"
                    End If

                    ' Saved, then Removed, choose the branch: an unsaved entry is inserted, a
                    ' saved one that is not removed is updated, and a removed one is deleted.
                    If Not .Saved Then
                        cmd.Parameters.Clear()
                        strsql = " SELECT MIN (ITD_MONDATE) "
                        strsql &= "  FROM MONPHACLOSESTOCK "
                        strsql &= " WHERE OU_CODE = '" + Replace(.OuCode, "'", "''") + "' "
                        strsql = "SELECT FB_LSTPHOPDCNO FROM DUAL"
                        ' The document number comes from the value FB_LSTPHOPDCNO returns, read
                        ' inside the transaction once for each unsaved entry.
                        cmd.CommandText = strsql
                        NewDocNo = CStr(cmd.ExecuteScalar)
                        ' The returned value is parsed as a number, incremented and left-padded to
                        ' ten characters. For example, "0000000041" becomes 41, then 42, then
                        ' "0000000042".
                        .ITC_DOCNO = CDbl(NewDocNo) + 1
                        .ITC_DOCNO = .ITC_DOCNO.PadLeft(10, "0")

                        ' DECODE turns a null or zero pack or strip size into 1, and a category
                        ' with no batch-required flag is treated as "Y".
                        strsql = " SELECT DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK,DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP, NVL(MEDCATEGORY.MCC_BATCHRQD,'Y') MCC_BATCHRQD "
                        strsql &= "  FROM MEDDESC, MEDCATEGORY "
                        strsql &= " WHERE MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE AND MEDDESC.IT_CODE = '" + Replace(.ItemCode, "'", "''") + "'"
                        cmd.CommandText = strsql

                        StripDt.Clear()
                        Using Stripdr As OleDbDataReader = cmd.ExecuteReader
                            StripDt.Load(Stripdr)
                        End Using
                        ' If the item has no MEDDESC and MEDCATEGORY row, the entry keeps the
                        ' strip, pack and batch-required values it arrived with.
                        If StripDt.Rows.Count > 0 Then
                            .ITN_STRIP = StripDt.Rows(0)("ITN_STRIP")
                            .ITN_PACK = StripDt.Rows(0)("ITN_PACK")
                            .BatchReqd = StripDt.Rows(0)("MCC_BATCHRQD")
                        End If

                        ' Items that need no batch use the new document number as their batch
                        ' number. Their expiry is set to the same day ten years after the document
                        ' date.
                        If CStr(.BatchReqd) = "N" Then
                            .BatchNo = .ITC_DOCNO
                            .ExpDate = .DocDate.AddYears(10)
                        End If

                        strsql = " INSERT INTO PHAMEDSTOP (SU_CODE, "
                        strsql &= "                        ITC_BATCHNO, "
                        strsql &= "                        ITD_EXPDATE, "
                        strsql &= "                        ITN_QTY, "
                        strsql &= "                        ITN_LOOSE, "
                        strsql &= "                        ITC_PURTYPE, "
                        strsql &= "                        ITN_PRATE, "
                        strsql &= "                        ITC_MRPTYPE, "
                        strsql &= "                        ITN_MRP, "
                        strsql &= "                        TX_CODE, "
                        strsql &= "                        ITN_STRIP, "
                        strsql &= "                        ITC_DOCNO, "
                        strsql &= "                        ITN_PACK, "
                        strsql &= "                        IT_CODE, "
                        strsql &= "                        ITD_DOCDT, "
                        strsql &= "                        ITC_DOCTYPE, "
                        strsql &= "                        ITC_SLNO, "
                        strsql &= "                        ITC_FLAG, "
                        strsql &= "                        MCC_BATCHRQD, "
                        strsql &= "                        OU_CODE, "
                        strsql &= "                        PHC_MHCODE, "
                        strsql &= "                        ITN_ORIGINALMRP)"
                        strsql &= "     VALUES (" + "'" & Replace(.SupplierCode, "'", "''") & "', "
                        strsql &= "           '" & .BatchNo.Trim.Replace("'", "''") & "', "
                        ' Dates are formatted with the invariant culture in the same dd/MM/yyyy
                        ' pattern that to_date parses, so the server's culture does not change the
                        ' stored date.
                        strsql &= "             to_date('" & .ExpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        strsql &= "             " & .Qty & ", "
                        strsql &= "             " & .LooseQty & ", "
                        strsql &= "             '" & Replace(CStr(.PurType), "'", "''") & "', "
                        strsql &= "             '" & Replace(CStr(.PurRate), "'", "''") & "', "
                        strsql &= "             '" & Replace(CStr(.MrpType), "'", "''") & "', "
                        strsql &= "             " & .Mrp & ", "
                        strsql &= "             '" & Replace(.TaxCode, "'", "''") & "', "
                        strsql &= "             '" + Replace(CType(.ITN_STRIP, String), "'", "''") + "', "
                        strsql &= "             '" & Replace(.ITC_DOCNO, "'", "''") & "', "
                        strsql &= "             '" + Replace(CType(.ITN_PACK, String), "'", "''") + "', "
                        strsql &= "             '" & Replace(.ItemCode, "'", "''") & "', "
                        strsql &= "             to_date('" & .DocDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        ' Opening stock is always written with document type "O". The update and
                        ' delete below match on the same value.
                        strsql &= "             'O', "
                        ' The serial number is left-padded to three characters, so "7" is stored
                        ' as "007".
                        strsql &= "            '" + Replace(.SlNo.PadLeft(3, "0"), "'", "''") + "', "
                        strsql &= "             '" + CStr(.Flag) + "', "
                        strsql &= "             '" + Replace(CStr(.BatchReqd), "'", "''") + "', "
                        strsql &= "             '" + Replace(.OuCode, "'", "''") + "', "
                        strsql &= "             '" + Replace(.HoCode, "'", "''") + "', "
                        strsql &= "             " & .OrgMrp & ") "

                        cmd.CommandText = strsql
                        cmd.ExecuteNonQuery()

                    ElseIf Not .Removed Then
                        Dim flg As String = "Y"
                        ' The query joins the stock row to its PHAMEDSTOP row and returns "N" when
                        ' their quantity or loose quantity differ, and "Y" when both match.
                        strsql = "Select Case When (Phamedstock.Itn_Qty <> Phamedstop.Itn_Qty Or Phamedstock.Itn_Loose <> Phamedstop.Itn_Loose) Then 'N' Else 'Y' End IsUpdate From Phamedstock,Phamedstop Where Phamedstock.Ou_Code = Phamedstop.Ou_Code And Phamedstock.It_Code = Phamedstop.It_Code And Phamedstock.Itc_Doctype = Phamedstop.Itc_Doctype And Phamedstock.Itc_Docno = Phamedstop.Itc_Docno And Phamedstock.Itc_Slno = Phamedstop.Itc_Slno And Phamedstock.It_Code = '" + Replace(.ItemCode, "'", "''") + "' And Phamedstock.Ou_Code = '" + Replace(.OuCode, "'", "''") + "' And Phamedstock.Itc_Slno = '" + Replace(.ITC_SLNO, "'", "''") + "' And Phamedstock.Itc_Docno = '" + Replace(.ITC_DOCNO, "'", "''") + "' "
                        cmd.CommandText = strsql
                        ' Appending an empty string turns a missing row (Nothing) into "". Only an
                        ' explicit "Y" leads to the update.
                        flg = CStr(cmd.ExecuteScalar() & "")
                        ' The update runs only when the joined rows exist and their quantities
                        ' still agree. Otherwise the saved entry is left as it is.
                        If flg = "Y" Then
                            strsql = ""
                            strsql = "UPDATE PHAMEDSTOP SET SU_CODE='" & Replace(.SupplierCode, "'", "''") & "', "
                            strsql &= " ITC_BATCHNO='" & .BatchNo.Trim.Replace("'", "''") & "',"
                            strsql &= " ITD_EXPDATE=to_date('" & .ExpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                            strsql &= " ITN_QTY= " & .Qty & ",  "
                            strsql &= " ITN_LOOSE= " & .LooseQty & ",  "
                            strsql &= " ITC_PURTYPE=   '" & Replace(CStr(.PurType), "'", "''") & "',  "
                            strsql &= " ITN_PRATE='" & Replace(CStr(.PurRate), "'", "''") & "', "
                            strsql &= " ITC_MRPTYPE= '" & Replace(CStr(.MrpType), "'", "''") & "',  "
                            strsql &= " ITN_MRP=" & .Mrp & ",  "
                            strsql &= " TX_CODE='" & Replace(.TaxCode, "'", "''") & "',  "
                            strsql &= " ITN_STRIP=  " & .ITN_STRIP & ",  "
                            strsql &= " ITN_PACK= " & .ITN_PACK & ",  "
                            strsql &= " IT_CODE= '" & Replace(.ItemCode, "'", "''") & "',  "
                            strsql &= " ITD_DOCDT=to_date('" & .DocDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                            strsql &= " ITC_FLAG= '" + CStr(.Flag) + "',  "
                            strsql &= " MCC_BATCHRQD= '" + Replace(CStr(.BatchReqd), "'", "''") + "',  "
                            strsql &= " ITN_ORIGINALMRP=" & .OrgMrp
                            ' The row to change is found by document number, document type "O",
                            ' outlet, HO code and item code.
                            strsql &= " WHERE ITC_DOCNO='" & Replace(.ITC_DOCNO, "'", "''") & "'"
                            strsql &= " AND ITC_DOCTYPE=  'O' "
                            strsql &= " AND OU_CODE= '" & Replace(.OuCode, "'", "''") & "' "
                            strsql &= " AND PHC_MHCODE='" & Replace(.HoCode, "'", "''") & "' "
                            strsql &= " AND IT_CODE='" & Replace(.ItemCode, "'", "''") & "' "

                            cmd.CommandText = strsql
                            cmd.ExecuteNonQuery()
                        End If
                    Else
                        strsql = ""
                        ' Removed entries are deleted using the same key as the update.
                        strsql = "DELETE FROM PHAMEDSTOP "
                        strsql &= " WHERE ITC_DOCNO='" & Replace(.ITC_DOCNO, "'", "''") & "'"
                        strsql &= " AND ITC_DOCTYPE=  'O' "
                        strsql &= " AND OU_CODE= '" & Replace(.OuCode, "'", "''") & "' "
                        strsql &= " AND PHC_MHCODE='" & Replace(.HoCode, "'", "''") & "' "
                        strsql &= " AND IT_CODE='" & Replace(.ItemCode, "'", "''") & "' "

                        cmd.CommandText = strsql
                        Dim i As Integer = cmd.ExecuteNonQuery
                    End If

                End With
            Next OpeningStock


            ' A single audit row is written for the whole batch, after the loop, so it is only
            ' inserted when every entry has been written.
            strsql = " INSERT INTO APPLOG (APC_MODULE, "
            strsql &= "                    APD_DATE, "
            strsql &= "                    APC_DOCNO, "
            strsql &= "                    APC_TYPE, "
            strsql &= "                    APC_BEFORE, "
            strsql &= "                    APC_ACTION, "
            strsql &= "                    APC_AFTER, "
            strsql &= "                    PT_NO, "
            strsql &= "                    US_CODE, "
            strsql &= "                    APC_REASON, "
            strsql &= "                    apc_mhcode, "
            strsql &= "                    apc_machine, "
            strsql &= "                    apc_osuser, "
            strsql &= "                    apc_modulefrom) "
            strsql &= "     VALUES ('IT', "
            strsql &= "             SYSDATE, "
            strsql &= "             '', "
            strsql &= "             'OPENING STOCK', "
            ' Appending an empty string turns a missing outlet description into "" before its
            ' quotes are doubled.
            strsql &= "             'OPENING STOCK ENTERED OUTLET:  " & Replace(outletname & "", "'", "''") & " ', "
            strsql &= "             'M', "
            strsql &= "             'OPENING STOCK ENTEREDOUTLET:  " & Replace(outletname & "", "'", "''") & " ', "
            strsql &= "             '', "
            strsql &= "             '" & Web.HttpContext.Current.Session("UserCode") & "', "
            strsql &= "             '', "
            strsql &= "             '" & Web.HttpContext.Current.Session("HoCode") & "', "
            strsql &= "             '" + System.Net.Dns.GetHostName() + "', "
            strsql &= "             '" + macname.Trim() + "', "
            ' Only "PB" is logged as Pharmacy Billing. Any other value of callfrom is logged as
            ' Internal Indent.
            If callfrom = "PB" Then
                strsql &= "             'Pharmacy Billing'  "
            Else
                strsql &= "             'Internal Indent'  "
            End If
            strsql &= "        )  "

            cmd.CommandText = strsql
            cmd.ExecuteNonQuery()

            ' The commit comes only after every entry and the audit row have been written, so a
            ' partial batch is never saved.
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' Any failure undoes every write made so far in this call, is logged with the request
            ' URL, and reaches the caller as False rather than as an exception.
            trans.Rollback()
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The command and connection are disposed on both paths. On success the connection has
            ' already been closed before this runs.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
