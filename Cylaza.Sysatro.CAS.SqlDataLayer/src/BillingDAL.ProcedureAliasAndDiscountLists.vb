' Reads billing lookup data from an Oracle database. It covers procedure or category pick lists,
' lab, discount category and discount authority lists, advance numbers from database functions,
' pending procedure requests for a patient, the billing counter date and unmarked request lines.
' Every method opens its own OleDb connection from AppSettings.GetConnectionString, binds
' positional "?" parameters, loads a DataTable or reads a scalar, and disposes the command and
' connection in its Finally block. No state is shared between methods, so they can be called in
' any order. On an exception a method logs the message and request URL through
' AppSettings.SaveTextToFile and returns Nothing, so callers must check for Nothing before using
' the result.
Imports Cylaza.Sysatro.CAS.CoreFunctionality
Imports Cylaza.Sysatro.CAS.CoreFunctionality.ClassCollections
Imports System.Data.SqlClient
Imports System.IO


Partial Public Class BillingDAL

    ''' <summary>
    ''' Builds a search list for billing entry whose shape depends on three BILLCOUNTER flags for
    ''' the given OU_CODE and MH_CODE. With alias entry "A" it lists active procedures with their
    ''' category, alias, rate and tax data. With category selection "Y" and alias entry "N" it lists
    ''' up to 50 categories with blank procedure columns. Both branches return the same column names
    ''' in the same order, so one grid can bind either result.
    ''' </summary>
    Public Function GetProcedureAliasList(ByVal MhCode As String, ByVal OuCode As String, outletwiseitems As String, Optional ByVal Searchval As String = "") As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""

        Dim strbillnowiseitems As String = ""
        Dim dtAlias As New DataTable
        ' The flags are held as Char, so only the first character of each BILLCOUNTER value takes
        ' part in the comparisons below.
        Dim outltwise, billingitems, aliasentryinbilling As Char
        Try

            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            ' Each flag is read by its own query on the same command, and the parameters are
            ' cleared before each one because OleDb binds "?" markers by position, so leftover
            ' values would shift onto the wrong markers. NVL makes a NULL column read as "N".
            sqlstr = " Select NVL(OUTLETWISE_ITEMS,'N') OUTLETWISE_ITEMS FROM BILLCOUNTER "
            sqlstr += "where   OU_CODE= ? and MH_CODE =?"
            cmd.CommandText = sqlstr
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(OuCode, ""))
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            outltwise = cmd.ExecuteScalar

            sqlstr = " Select NVL(bcn_item_catg_selection,'N') bcn_item_catg_selection FROM BILLCOUNTER "
            sqlstr += "where   OU_CODE= ? and MH_CODE =?"
            cmd.CommandText = sqlstr
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(OuCode, ""))
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            billingitems = cmd.ExecuteScalar

            sqlstr = " Select NVL(bcc_aliasentryinbilling,'N') FROM BILLCOUNTER "
            sqlstr += "where   OU_CODE= ? and MH_CODE =?"
            cmd.CommandText = sqlstr
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(OuCode, ""))
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            aliasentryinbilling = cmd.ExecuteScalar

            If dtAlias.Rows.Count > 0 Then
                outltwise = IIf(IsDBNull(dtAlias.Rows(0)("OUTLETWISE_ITEMS")), "N", dtAlias.Rows(0)("OUTLETWISE_ITEMS"))
                billingitems = IIf(IsDBNull(dtAlias.Rows(0)("bcn_item_catg_selection")), "N", dtAlias.Rows(0)("bcn_item_catg_selection"))
                aliasentryinbilling = IIf(IsDBNull(dtAlias.Rows(0)("bcc_aliasentryinbilling")), "N", dtAlias.Rows(0)("bcc_aliasentryinbilling"))
            End If


            ' Alias entry "A" takes priority: when it is set, the category-selection flag is not
            ' consulted at all.
            If aliasentryinbilling = "A" Then

                ' Slno is numbered by pd_code while the rows come back ordered by description, so
                ' the serial numbers need not run in display order.
                sqlstr = "SELECT  ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pd_code ASC)  AS Slno ,"
                sqlstr = sqlstr & "  '' PC_CODE,VW_PRODESCRIPTION.pd_code,  "
                sqlstr = sqlstr & "  procategory.PCC_DESC,  "
                sqlstr = sqlstr & "  VW_PRODESCRIPTION.PDC_DESC, PROCATEGORY.PCC_ALIAS, "
                sqlstr = sqlstr & "  VW_PRODESCRIPTION.PDC_ALIAS, "
                sqlstr = sqlstr & "  VW_PRODESCRIPTION.PDN_RATE,  "
                sqlstr = sqlstr & "  'N' insured, "
                sqlstr = sqlstr & "  'N' SC_APPROVALREQ,NVL(procategory.PCC_TYPE,'')PCC_TYPE,  "
                sqlstr = sqlstr & "   nvl(VW_PRODESCRIPTION.PDC_TAXCODE,'') TAXCODE,Initcap(Tax.Txc_Desc) Txc_Desc,NVL (TAX.TXN_SALPER, 0) TXN_SALPER,NVL(VW_PRODESCRIPTION.PDC_ALLOWZERORATE,'N') ALLOWZERORATE "

                sqlstr = sqlstr & "  FROM   VW_PRODESCRIPTION,procategory,progroup,Tax "

                cmd.Parameters.Clear()
                ' The parameters are added in the same order as their markers appear in the SQL
                ' text: MH_CODE first, then OU_CODE only when its marker is appended, then the
                ' search text. Changing one side without the other would bind values to the wrong
                ' columns.
                sqlstr = sqlstr & " WHERE ( procategory.pc_code =progroup.pc_code ) AND(progroup.pg_code =VW_PRODESCRIPTION.pg_code) AND ( VW_PRODESCRIPTION.PDC_STATUS = 'Y')  AND (VW_PRODESCRIPTION.MH_CODE = ?) AND"
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                ' When outlet-wise items is "Y", procedures are limited to the caller's OU_CODE;
                ' otherwise procedures from every outlet under the MH_CODE match.
                If outltwise = "Y" Then
                    sqlstr = sqlstr & "   (VW_PRODESCRIPTION.OU_CODE = ?) AND "
                    cmd.Parameters.AddWithValue("?", If(OuCode, ""))
                End If
                ' The search text is wrapped in % on the server, so it matches anywhere in the
                ' description. An empty search value gives '%%', which matches every non-null
                ' description.
                sqlstr = sqlstr & "  (VW_PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%')"
                cmd.Parameters.AddWithValue("?", If(Searchval, ""))
                ' The (+) marks Tax as the outer-joined side, so a procedure with no matching tax
                ' row still appears, with a NULL tax description and TXN_SALPER read as 0 through
                ' NVL.
                sqlstr = sqlstr & "  AND TAX.TX_CODE(+)               = VW_PRODESCRIPTION.PDC_TAXCODE "
                sqlstr = sqlstr & "  ORDER BY  VW_PRODESCRIPTION.PDC_DESC ASC "
            ElseIf billingitems = "Y" And aliasentryinbilling = "N" Then

                ' Category rows fill the procedure columns with empty strings and a rate of '0',
                ' so the result has the same columns as the procedure branch.
                sqlstr = "SELECT  ROW_NUMBER() OVER (ORDER BY PROCATEGORY.PC_CODE ASC)  AS Slno ,"
                sqlstr = sqlstr & "  PROCATEGORY.PC_CODE,  '' pd_code, "
                sqlstr = sqlstr & "  PROCATEGORY.PCC_DESC, '' PDC_DESC, "
                sqlstr = sqlstr & "  PROCATEGORY.PCC_ALIAS, '' PDC_ALIAS, '0'  PDN_RATE, "
                sqlstr = sqlstr & "  'N' insured, "
                sqlstr = sqlstr & "  'N' SC_APPROVALREQ,NVL(procategory.PCC_TYPE,'')PCC_TYPE,'' TAXCODE,'' TXC_DESC,0 TXN_SALPER,'N' ALLOWZERORATE "
                sqlstr = sqlstr & "  FROM   procategory WHERE "
                cmd.Parameters.Clear()
                ' The same outlet rule applies to categories: with "Y" only the caller's OU_CODE
                ' rows match, and there is no MH_CODE filter in this branch.
                If outltwise = "Y" Then
                    sqlstr = sqlstr & "  (PROCATEGORY.OU_CODE = ?) AND "
                    cmd.Parameters.AddWithValue("?", If(OuCode, ""))
                End If
                sqlstr = sqlstr & " (PROCATEGORY.PCC_DESC LIKE '%' || ? || '%')"
                cmd.Parameters.AddWithValue("?", If(Searchval, ""))
                ' The ORDER BY sits in the inner query and the ROWNUM limit in the wrapping query
                ' because Oracle assigns ROWNUM before sorting. Limiting in the same query would
                ' pick 50 unsorted rows and only then order them.
                sqlstr = sqlstr & "  ORDER BY  PROCATEGORY.PCC_DESC ASC "
                ' Caps the category list at the first 50 rows by description.
                sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM <= 50"
            End If
            cmd.CommandText = sqlstr

            ' Load builds the table's columns from the reader's schema, so the returned columns
            ' are exactly the aliases in the SELECT text.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            ' Returning Nothing here separates a failure from a search with no matches, which
            ' comes back as a DataTable with zero rows.
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so the command and connection are
            ' released on success and on failure alike.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns LB_CODE and LBC_DESC for labs with LBC_Status 'Y' whose description contains the
    ''' search text, sorted by description. With the default empty search, every active lab that has
    ''' a description is returned.
    ''' </summary>
    Public Function GetLabList(Optional ByVal Searchval As String = "") As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = "SELECT  LB_CODE,"
            sqlstr = sqlstr & "  LBC_DESC  "
            sqlstr = sqlstr & "  FROM   Labmast "
            sqlstr = sqlstr & " WHERE (LBC_Status = 'Y') AND (LBC_DESC LIKE '%' || ? || '%')"
            sqlstr = sqlstr & "  ORDER BY  LBC_DESC ASC "
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(Searchval, ""))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as the lab list for DISCOUNTCATEGORY, keeping only rows with
    ''' DCC_STATUS 'Y' and matching the search text anywhere in DCC_DESC.
    ''' </summary>
    Public Function GetDiscCategoryList(Optional ByVal Searchval As String = "") As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = "SELECT  DC_CODE,"
            sqlstr = sqlstr & "  DCC_DESC  "
            sqlstr = sqlstr & "  FROM   DISCOUNTCATEGORY "
            sqlstr = sqlstr & " WHERE ( DCC_STATUS = 'Y') AND (DCC_DESC LIKE '%' || ? || '%')"
            sqlstr = sqlstr & "  ORDER BY  DCC_DESC ASC "
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(Searchval, ""))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern for DISCOUNTAUTHORITY, keeping only rows with DAC_STATUS 'Y' and
    ''' ordering by DAC_DESC.
    ''' </summary>
    Public Function GetDiscAuthorityList(Optional ByVal Searchval As String = "") As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = "SELECT  DISCOUNTAUTHORITY.DA_CODE,"
            sqlstr = sqlstr & "  DISCOUNTAUTHORITY.DAC_DESC  "
            sqlstr = sqlstr & "  FROM   DISCOUNTAUTHORITY "
            sqlstr = sqlstr & " WHERE (DISCOUNTAUTHORITY.DAC_STATUS = 'Y') AND (DISCOUNTAUTHORITY.DAC_DESC LIKE '%' || ? || '%')"
            sqlstr = sqlstr & "  ORDER BY  DISCOUNTAUTHORITY.DAC_DESC ASC "
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(Searchval, ""))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the value of the database function gen_opadvance_no for HoCode. The function is
    ''' selected from dual so that it runs as a one-row query and can be read with ExecuteScalar.
    ''' </summary>
    Public Function GetAdvNo(ByVal HoCode As String) As String
        Dim AppSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim temp As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = "Select gen_opadvance_no(?) from dual"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' Appending "" turns a NULL function result into an empty string, so the caller gets
            ' "" for a NULL result and Nothing only when an exception was logged.
            temp = cmd.ExecuteScalar & ""
            Return temp
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Has the same shape as GetAdvNo but calls FIND_OPADVANCE. Each call opens its own connection,
    ''' so the two methods do not share a session.
    ''' </summary>
    Public Function GetAdvSlNo(ByVal HoCode As String) As String
        Dim AppSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim temp As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = "Select FIND_OPADVANCE(?) from dual"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            temp = cmd.ExecuteScalar & ""
            Return temp
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one billing-grid row per detail line of the patient's uncancelled procedure
    ''' requests. It joins the request header and detail with the procedure view, doctor and
    ''' procedure group, and left-joins bed and admission. Columns such as Units '1.00', Disc
    ''' '0.00', Insured 'False' and Removed, Edited and Saved '0' are constant defaults that prefill
    ''' an editable row.
    ''' </summary>
    Public Function Billing_GetPatientTypeByPatientNo(ByVal ptno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            ' NetAmt is units times rate: for a PDN_RATE of 250, to_number('1.00')*250 gives 250.
            ' ItemSlno is rownum+1, so the first row gets 2. With no ORDER BY, the numbering
            ' follows whatever order the joins return.
            sqlstr = " select rownum Slno,G.PC_CODE  CategoryCode,G.PGC_DESC   Category,V.PD_CODE  ProcedureCode,  V.PDC_DESC  Procedure,'' LabCode, '' Lab,'1.00'   Units,V.PDN_RATE  Rate,'0.00' Disc,'0.00' DiscAmt, "
            sqlstr += " (to_number('1.00')*to_number(V.PDN_RATE)) NetAmt,'0.00'Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'False' Insured,'False' PK, "
            sqlstr += "  ''  DiscountCategoryCode,'' DiscountCategory,'0' Removed,'0' Edited,'0' Saved,(rownum+1) ItemSlno,B.BDC_NO, P.PT_NO ,P.DO_CODE,DC.DOC_NAME   "
            sqlstr += "  ,P.INS_SLNO ,I.IP_NO ,P.LB_CODE ,P.OU_CODE ,P.PK_CODE ,P.PR_SLNO , P.SR_SLNO,D.PD_CODE ,D.PRN_BILLQTY  "
            sqlstr += "  from patprocdreqmst p  "
            sqlstr += "  join PATPROCDREQDET d on D.PR_SLNO =P.PR_SLNO   "
            sqlstr += "  join VW_PRODESCRIPTION v on V.PD_CODE =D.PD_CODE   "
            sqlstr += "  join doctor dc on DC.DO_CODE =P.DO_CODE   "
            sqlstr += "  join progroup g on G.PG_CODE=V.PG_CODE  "
            ' Bed is left-joined, so a request with no BD_CODE still appears, with a NULL BDC_NO.
            sqlstr += "   left join bed b on B.BD_CODE =P.BD_CODE   "
            sqlstr += "  left join ipadmiss i on I.IP_NO =P.IP_NO  "

            ' The patient filter tests I.PT_NO on the left-joined ipadmiss table, so a request
            ' whose IP_NO finds no admission row gets NULL there, fails the test and is dropped.
            ' Only active procedures of the given MH_CODE are kept.
            sqlstr = sqlstr & "where   p.PRC_CANCEL is null and  nvl( p.PRC_CANCEL,'N')='N' and  I.PT_NO= ? and V.MH_CODE =? and V.PDC_STATUS ='Y'"
            cmd.CommandText = sqlstr
            ' The parameter order matches the markers: patient number first, then MH_CODE.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a single BCD_DATE column for the billing counter, as day/month/year text. When
    ''' BCD_DATE is NULL, the database's current date is used instead, so an existing counter row
    ''' always yields a date string, while a missing counter row yields an empty table.
    ''' </summary>
    Public Function Billing_GetBillDate(ByVal oucode As String, ByVal mhcode As String) As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = " Select TO_CHAR(Nvl(BCD_DATE,Sysdate),'dd/mm/yyyy') BCD_DATE FROM BILLCOUNTER "
            sqlstr = sqlstr & "where OU_CODE= ? and MH_CODE =?"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns PR_SLNO once for each detail line of the request whose PAC_MARK is NULL or 'N', so
    ''' the caller reads the count from Rows.Count. For example, three lines marked 'Y', 'N' and
    ''' NULL give two rows. Zero rows means every line is marked or the request has no lines.
    ''' </summary>
    Public Function Billing_GetBProcedureCount(ByVal slNo As String) As DataTable
        Dim ds As New DataTable
        Dim AppSettings As New AppSettings
        Dim ClsDbFun As New ClassDbFunctions
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sqlstr = " SELECT PR_SLNO FROM PATPROCDREQDET "
            sqlstr = sqlstr & "where   PR_SLNO= ? and  nvl(PAC_MARK,'N')='N'"
            cmd.CommandText = sqlstr
            cmd.Parameters.AddWithValue("?", If(slNo, ""))
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
