' Reads the procedure lines of a package from an Oracle database through OleDb and returns them as
' a DataTable shaped like billing rows. GetPackageDetlsPending picks one of five queries from the
' scheme code, payment type, pending flag and IP number, choosing among the OP, IP, scheme and
' scheme-IP detail tables. GetPendingPackageDetails always reads the OP table and applies no
' bill-at-first filter. Both methods open their own connection from AppSettings, bind values to
' positional placeholders in the order they are added and load the reader into a DataTable. On
' failure they log the error and rethrow it wrapped, and neither keeps state between calls.
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Partial Public Class BillingDAL

    ''' <summary>
    ''' Builds one query for package pkcode within mhcode and returns its rows. The branch is chosen
    ''' in this order: schemeCode empty and paymentType not "I" reads the OP table, split by the
    ''' bill-at-first flag; schemeCode empty and paymentType "I" reads the IP table filtered by
    ''' rccode; schemeCode set and ipno empty reads the scheme table; schemeCode set with any other
    ''' ipno reads the scheme-IP table filtered by rccode. ipno is only tested for emptiness and is
    ''' never bound. Example: schemeCode "", paymentType "I" and isPendingList "Y" still takes the
    ''' IP branch, because isPendingList is read only on the OP path.
    ''' </summary>
    Public Function GetPackageDetlsPending(ByVal mhcode As String, ByVal pkcode As String, Optional ByVal ipno As String = "", Optional ByVal schemeCode As String = "", Optional ByVal isPendingList As String = "", Optional ByVal rccode As String = "", Optional ByVal paymentType As String = "") As DataTable
        Dim appSettings = New AppSettings()
        Dim sqlResult As New DataTable
        Dim sqlText As String = ""
        Dim cmd As OleDbCommand
        Dim dbConnection As OleDbConnection
        Dim dbFunctions As ClassDbFunctions
        ' A new connection and command are made on every call, and the Finally block disposes both
        ' whether the query succeeds or throws.
        dbConnection = New OleDbConnection
        cmd = New OleDbCommand
        dbFunctions = New ClassDbFunctions
        Try
            ' The connection string comes from AppSettings on each call; if Open fails, control
            ' goes straight to the Catch block with no query built.
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            cmd.Connection = dbConnection

            ' Only an exactly empty schemeCode, which is the default, selects the plain package
            ' tables; any other value, even a single space, selects the scheme tables.
            If schemeCode = "" Then
                ' Any paymentType other than "I", including the default empty string, is handled
                ' as OP.
                If paymentType <> "I" Then

                    ' Only the exact string "Y" selects the pending list; "y", the default "" or
                    ' any other value falls to the Else branch.
                    If isPendingList = "Y" Then
                        'billatfirst update
                        sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
                        ' The discount, deduction and co-pay columns are fixed text '0.00' and the
                        ' flags are fixed literals ('N' Insured, 'Y' PK, '0'
                        ' Removed/Edited/Saved), so every row comes back with zero adjustments and
                        ' no edit state.
                        sqlText = sqlText + " '0.00' Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
                        ' Slno is Oracle's rownum and ItemSlno is rownum plus one, so the first
                        ' fetched row gets Slno 1 and ItemSlno 2. rownum is assigned before ORDER
                        ' BY pdc_desc is applied, so after sorting the numbers follow fetch order,
                        ' not description order.
                        sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
                        sqlText = sqlText + " PACKAGEDETAIL_OP.PK_CODE PK_CODE,PACKAGEMASTER.pkc_desc pkgDesc,   "
                        sqlText = sqlText + " PACKAGEDETAIL_OP.PD_CODE ProcedureCode,   "
                        ' Units defaults to the text '1' when PKN_QTY is null and Rate to 0 when
                        ' PKN_RATE is null; interval and activation days default to 0.
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_QTY,'1') Units ,   "
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_RATE,0) Rate  ,NVL(PKN_INTERVAL,0)  PKN_INTERVAL, NVL(PKN_ACTIVATIONDAYS,0) PKN_ACTIVATIONDAYS, "
                        ' NetAmt multiplies the same defaulted values shown as Units and Rate. If
                        ' PKN_QTY is null and PKN_RATE is 250, the row shows Units 1 and Rate 250
                        ' and NetAmt is 250.
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_QTY,1) * nvl(PACKAGEDETAIL_OP.PKN_RATE,0) NetAmt , PACKAGEDETAIL_OP.DO_CODE,'' sc_code "
                        ' Tables are listed with commas and joined by conditions in the WHERE
                        ' clause, in Oracle's older join style.
                        sqlText = sqlText + " FROM VW_PRODESCRIPTION PRODESCRIPTION, "
                        sqlText = sqlText + "  PROGROUP, "
                        sqlText = sqlText + "  PROCATEGORY, "
                        sqlText = sqlText + "  PACKAGEMASTER, "
                        sqlText = sqlText + "  PACKAGEDETAIL_OP, "
                        sqlText = sqlText + "  billcounter "
                        sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_OP.PK_CODE "
                        sqlText = sqlText + "AND PACKAGEDETAIL_OP.PD_CODE         =PRODESCRIPTION.PD_CODE "
                        ' The (+) makes billcounter an Oracle outer join, so a procedure whose
                        ' ou_code has no billcounter row is still returned rather than dropped.
                        sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
                        sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
                        sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
                        ' pdc_status and PDC_REQINBILLSCRN must both be 'Y'; a procedure failing
                        ' either check is left out even though the package lists it.
                        sqlText = sqlText + "AND pdc_status                       = 'Y' "
                        sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
                        ' OleDb binds the ? placeholders by position, not by the @ names, so each
                        ' AddWithValue must follow the placeholder it fills: pkcode first, then
                        ' mhcode. If(pkcode, "") binds an empty string when the argument is
                        ' Nothing.
                        sqlText = sqlText + "AND PACKAGEMASTER.PK_CODE            = ? "
                        cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
                        sqlText = sqlText + "AND prodescription.mh_code           = ? "
                        cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                        ' NVL turns a null PKC_BILLATFIRST into 'Y', so this branch returns only
                        ' lines flagged with some other value. A null flag counts as bill-at-first
                        ' and is excluded here.
                        sqlText = sqlText + "AND NVL(PACKAGEDETAIL_OP.PKC_BILLATFIRST,'Y') <> 'Y' "
                        sqlText = sqlText + "ORDER BY pdc_desc "
                    Else
                        sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
                        sqlText = sqlText + " '0.00'Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
                        sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
                        sqlText = sqlText + " PACKAGEDETAIL_OP.PK_CODE PK_CODE,PACKAGEMASTER.pkc_desc pkgDesc,   "
                        sqlText = sqlText + " PACKAGEDETAIL_OP.PD_CODE ProcedureCode,   "
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_QTY,'1') Units ,   "
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_RATE,0) Rate  ,NVL(PKN_INTERVAL,0)  PKN_INTERVAL, NVL(PKN_ACTIVATIONDAYS,0) PKN_ACTIVATIONDAYS,			"
                        sqlText = sqlText + " nvl(PACKAGEDETAIL_OP.PKN_QTY,1) * nvl(PACKAGEDETAIL_OP.PKN_RATE,0) NetAmt , PACKAGEDETAIL_OP.DO_CODE,'' sc_code  "
                        sqlText = sqlText + " FROM VW_PRODESCRIPTION PRODESCRIPTION, "
                        sqlText = sqlText + "  PROGROUP, "
                        sqlText = sqlText + "  PROCATEGORY, "
                        sqlText = sqlText + "  PACKAGEMASTER, "
                        sqlText = sqlText + "  PACKAGEDETAIL_OP, "
                        sqlText = sqlText + "  billcounter "
                        sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_OP.PK_CODE "
                        sqlText = sqlText + "AND PACKAGEDETAIL_OP.PD_CODE         =PRODESCRIPTION.PD_CODE "
                        sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
                        sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
                        sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
                        sqlText = sqlText + "AND pdc_status                       = 'Y' "
                        sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
                        sqlText = sqlText + "AND PACKAGEMASTER.PK_CODE            = ? "
                        cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
                        sqlText = sqlText + "AND prodescription.mh_code           = ? "
                        cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                        ' This is the complement of the pending branch: it returns lines flagged
                        ' 'Y' or with a null flag. Because the NVL result is never null, each OP
                        ' line falls into exactly one of the two branches.
                        sqlText = sqlText + "AND NVL(PACKAGEDETAIL_OP.PKC_BILLATFIRST,'Y') = 'Y' "

                        sqlText = sqlText + "ORDER BY pdc_desc "

                    End If
                Else
                    ' The IP branch reads PACKAGEDETAIL_IP, returns RC_CODE instead of pkgDesc and
                    ' never reads isPendingList, so bill-at-first lines are not separated here.
                    sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
                    sqlText = sqlText + " '0.00' Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
                    sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
                    sqlText = sqlText + " PACKAGEDETAIL_IP.PK_CODE PK_CODE,   "
                    sqlText = sqlText + " PACKAGEDETAIL_IP.RC_CODE RC_CODE,   "
                    sqlText = sqlText + " PACKAGEDETAIL_IP.PD_CODE ProcedureCode,   "
                    sqlText = sqlText + " nvl(PACKAGEDETAIL_IP.PKN_QTY,'1') Units,   "
                    sqlText = sqlText + " nvl(PACKAGEDETAIL_IP.PKN_RATE,'0') Rate  ,NVL(PKN_INTERVAL,0)  PKN_INTERVAL, NVL(PKN_ACTIVATIONDAYS,0) PKN_ACTIVATIONDAYS,"
                    sqlText = sqlText + " nvl(PACKAGEDETAIL_IP.PKN_QTY,1) * nvl(PACKAGEDETAIL_IP.PKN_RATE,0) NetAmt   ,DO_CODE,'' sc_code  "
                    sqlText = sqlText + " FROM VW_PRODESCRIPTION PRODESCRIPTION, "
                    sqlText = sqlText + "  PROGROUP, "
                    sqlText = sqlText + "  PROCATEGORY, "
                    sqlText = sqlText + "  PACKAGEMASTER, "
                    sqlText = sqlText + "  PACKAGEDETAIL_IP, "
                    sqlText = sqlText + "  billcounter "
                    sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_IP.PK_CODE "
                    sqlText = sqlText + "AND PACKAGEDETAIL_IP.PD_CODE         =PRODESCRIPTION.PD_CODE "
                    sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
                    sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
                    sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
                    sqlText = sqlText + "AND pdc_status                       = 'Y' "
                    sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
                    ' There are three placeholders here, bound in the order pkcode, mhcode,
                    ' rccode; a Nothing rccode binds an empty string.
                    sqlText = sqlText + "AND PACKAGEDETAIL_IP.PK_CODE = ?  "
                    cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
                    sqlText = sqlText + "AND prodescription.mh_code           = ? "
                    cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                    sqlText = sqlText + "AND PACKAGEDETAIL_IP.RC_CODE = ? "
                    cmd.Parameters.AddWithValue("@rccode", If(rccode, ""))

                    sqlText = sqlText + "ORDER BY pdc_desc "
                End If
            Else
                ' Only the emptiness of ipno matters here: any non-empty value selects the
                ' scheme-IP table.
                If ipno = "" Then
                    sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
                    sqlText = sqlText + " '0.00' Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
                    sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME.PK_CODE,   "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME.PD_CODE ProcedureCode,   "
                    ' The scheme branches do not wrap PKN_QTY or PKN_RATE in NVL. Units is null
                    ' when PKN_QTY is null, NetAmt is null when either column is null, and the
                    ' rate comes back under the name PKN_RATE rather than Rate.
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME.PKN_QTY Units,   "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME.PKN_RATE , "
                    sqlText = sqlText + "  NVL(PKN_INTERVAL,0)  PKN_INTERVAL, NVL(PKN_ACTIVATIONDAYS,0) PKN_ACTIVATIONDAYS	, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME.PKN_QTY *  PACKAGEDETAIL_SCHEME.PKN_RATE NetAmt ,DO_CODE,PACKAGEDETAIL_SCHEME.sc_code  "
                    sqlText = sqlText + " FROM VW_PRODESCRIPTION PRODESCRIPTION, "
                    sqlText = sqlText + "  PROGROUP, "
                    sqlText = sqlText + "  PROCATEGORY, "
                    sqlText = sqlText + "  PACKAGEMASTER, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME, "
                    sqlText = sqlText + "  billcounter "
                    sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_SCHEME.PK_CODE "
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME.PD_CODE     =PRODESCRIPTION.PD_CODE "
                    sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
                    sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
                    sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
                    sqlText = sqlText + "AND pdc_status                       = 'Y' "
                    sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME.PK_CODE = ?   "
                    cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
                    sqlText = sqlText + "AND prodescription.mh_code           = ? "
                    cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                    ' The placeholders here are bound in the order pkcode, mhcode, schemeCode,
                    ' matching the AddWithValue calls that follow each condition.
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME.SC_CODE =  ? "
                    cmd.Parameters.AddWithValue("@schemeCode", If(schemeCode, ""))
                    sqlText = sqlText + "ORDER BY pdc_desc "
                Else
                    sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
                    sqlText = sqlText + " '0.00' Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
                    sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP.PK_CODE,   "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP.PD_CODE ProcedureCode,   "
                    ' This branch has the same null handling and column names as the scheme branch
                    ' above: no NVL on quantity or rate, and the rate is returned as PKN_RATE.
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP.PKN_QTY Units,   "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP.PKN_RATE    ,NVL(PKN_INTERVAL,0)  PKN_INTERVAL, NVL(PKN_ACTIVATIONDAYS,0) PKN_ACTIVATIONDAYS, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP.PKN_QTY *  PACKAGEDETAIL_SCHEME_IP.PKN_RATE NetAmt ,DO_CODE,PACKAGEDETAIL_SCHEME_IP.sc_code "
                    sqlText = sqlText + " FROM VW_PRODESCRIPTION PRODESCRIPTION, "
                    sqlText = sqlText + "  PROGROUP, "
                    sqlText = sqlText + "  PROCATEGORY, "
                    sqlText = sqlText + "  PACKAGEMASTER, "
                    sqlText = sqlText + "  PACKAGEDETAIL_SCHEME_IP, "
                    sqlText = sqlText + "  billcounter "
                    sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_SCHEME_IP.PK_CODE "
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME_IP.PD_CODE  = PRODESCRIPTION.PD_CODE "
                    sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
                    sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
                    sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
                    sqlText = sqlText + "AND pdc_status                       = 'Y' "
                    sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME_IP.PK_CODE = ?  "
                    cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
                    sqlText = sqlText + "AND prodescription.mh_code           = ? "
                    cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME_IP.SC_CODE =  ? "
                    cmd.Parameters.AddWithValue("@schemeCode", If(schemeCode, ""))
                    ' There are four placeholders, bound in the order pkcode, mhcode, schemeCode,
                    ' rccode. Reordering the AddWithValue calls would shift values into the wrong
                    ' conditions.
                    sqlText = sqlText + "AND PACKAGEDETAIL_SCHEME_IP.RC_CODE = ? "
                    cmd.Parameters.AddWithValue("@rccode", If(rccode, ""))
                    sqlText = sqlText + "ORDER BY pdc_desc "

                End If
            End If
            ' Every branch has set sqlText and added its parameters by this point, so the command
            ' text is assigned once here for whichever query was chosen.
            cmd.CommandText = sqlText
            ' The Using block disposes the reader before the connection closes. DataTable.Load has
            ' already read every row, so the returned table does not depend on the connection.
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                sqlResult.Load(rdr)

            End Using

            dbConnection.Close()
            Return sqlResult
        Catch ex As Exception
            ' The log text gathers the class and method names by reflection, the exception message
            ' and the current request's RawUrl. This line therefore relies on HttpContext.Current
            ' being set, as it is inside an ASP.NET request.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caught exception is kept as InnerException, so callers can still reach the
            ' underlying database error.
            Throw New Exception("Failed to BillingDAL GetCounterDetails.", ex)
        Finally
            ' This runs after the Return as well as after the throw, so the command and connection
            ' are released on both paths.
            cmd.Dispose()
            dbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns every OP line of package pkcode within mhcode with no bill-at-first filter, which is
    ''' the union of the two OP branches of GetPackageDetlsPending. Only mhcode and pkcode reach the
    ''' query; the other parameters are accepted but never read. Rate and units are not defaulted,
    ''' so they come back null where the source columns are null.
    ''' </summary>
    Public Function GetPendingPackageDetails(ByVal mhcode As String, ByVal pkcode As String, Optional ByVal ipno As String = "", Optional ByVal schemeCode As String = "", Optional ByVal isPendingList As String = "", Optional ByVal rccode As String = "", Optional ByVal paymentType As String = "") As DataTable
        Dim appSettings = New AppSettings()
        Dim sqlResult As New DataTable
        Dim sqlText As String = ""
        Dim cmd As OleDbCommand
        Dim dbConnection As OleDbConnection
        Dim dbFunctions As ClassDbFunctions
        dbConnection = New OleDbConnection
        cmd = New OleDbCommand
        dbFunctions = New ClassDbFunctions
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            cmd.Connection = dbConnection

            sqlText = "   SELECT  rownum Slno,PROCATEGORY.pc_Code CategoryCode,PROCATEGORY.PCC_DESC Category,nvl(PRODESCRIPTION.pdc_desc,'') Procedure,'' LabCode,'' Lab,'0.00' Disc, '0.00' DiscAmt,  "
            sqlText = sqlText + " '0.00' Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'' pickupby,'N' Insured,'Y' PK, "
            sqlText = sqlText + " '' DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno , '' BDC_PICKUPDATE,nvl(PROCATEGORY.pcc_type,'')pcc_type, "
            ' The columns differ from GetPackageDetlsPending: this query adds description, alias,
            ' outlet, CPT code and fixed scheme fields ('' SchemeCode, 'N' ApprovalRequired, 'N'
            ' Scheme), and it has no NetAmt, interval or activation days.
            sqlText = sqlText + " PRODESCRIPTION.PD_CODE ProcedureCode, "
            sqlText = sqlText + "  PACKAGEMASTER.pkc_desc pkgDesc, "
            sqlText = sqlText + "  PDC_DESC Description, "
            sqlText = sqlText + "  PDC_ALIAS ALIAS, "
            sqlText = sqlText + "  PRODESCRIPTION.COUCODE, "
            sqlText = sqlText + "  PACKAGEDETAIL_OP.PKN_RATE rate, "
            sqlText = sqlText + "  PACKAGEDETAIL_OP.PKN_qty , "
            ' billcounter is outer joined below, so Outlet and OutletCode are null for procedures
            ' whose ou_code has no billcounter row.
            sqlText = sqlText + "  billcounter.bcc_desc Outlet, "
            sqlText = sqlText + "  billcounter.ou_code OutletCode, "
            sqlText = sqlText + "  PRODESCRIPTION.CPT_CODE CPT_CODE, "
            sqlText = sqlText + "  '' SchemeCode, "
            sqlText = sqlText + "  'N' ApprovalRequired, "
            sqlText = sqlText + "  'N' Scheme, "
            ' PKN_RATE and PKN_qty are selected a second time here under the aliases Rate and
            ' units, alongside the earlier rate and PKN_qty columns.
            sqlText = sqlText + "  PACKAGEDETAIL_OP.PKN_RATE Rate, "
            sqlText = sqlText + "  PACKAGEDETAIL_OP.PKN_qty units,'' sc_code "
            sqlText = sqlText + "FROM VW_PRODESCRIPTION PRODESCRIPTION, "
            sqlText = sqlText + "  PROGROUP, "
            sqlText = sqlText + "  PROCATEGORY, "
            sqlText = sqlText + "  PACKAGEMASTER, "
            sqlText = sqlText + "  PACKAGEDETAIL_OP, "
            sqlText = sqlText + "  billcounter "
            sqlText = sqlText + "WHERE PACKAGEMASTER.PK_CODE          = PACKAGEDETAIL_OP.PK_CODE "
            sqlText = sqlText + "AND PACKAGEDETAIL_OP.PD_CODE         =PRODESCRIPTION.PD_CODE "
            sqlText = sqlText + "AND PRODESCRIPTION.ou_code           = billcounter.ou_code (+) "
            sqlText = sqlText + "AND PROGROUP.pc_Code                 = PROCATEGORY.pc_Code "
            sqlText = sqlText + "AND PRODESCRIPTION.pg_code           = PROGROUP.pg_Code "
            sqlText = sqlText + "AND pdc_status                       = 'Y' "
            sqlText = sqlText + "AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
            ' The two placeholders are bound by position, pkcode then mhcode, so the AddWithValue
            ' calls must stay in this order.
            sqlText = sqlText + "AND PACKAGEMASTER.PK_CODE            = ? "
            cmd.Parameters.AddWithValue("@pkcode", If(pkcode, ""))
            sqlText = sqlText + "AND prodescription.mh_code           = ? "
            cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            ' The query text is fixed apart from its two bound values, so every call runs the same
            ' statement.
            cmd.CommandText = sqlText
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                sqlResult.Load(rdr)

            End Using

            dbConnection.Close()
            Return sqlResult
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetCounterDetails.", ex)
        Finally
            ' The command and connection are disposed on success and on failure alike, after the
            ' Return or the rethrow.
            cmd.Dispose()
            dbConnection.Dispose()

        End Try
    End Function

End Class
