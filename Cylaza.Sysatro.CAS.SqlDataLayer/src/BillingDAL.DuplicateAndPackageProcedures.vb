' Looks up billing data through OleDb queries against Oracle-style tables: procedures already
' billed to a patient on one day, the list of referring doctors, and the procedures that make up a
' package. Each method opens its own connection from AppSettings, builds SQL with positional "?"
' parameters, loads the reader into a DataTable and disposes the command and connection in
' Finally. On any exception the method logs through AppSettings.SaveTextToFile and returns Nothing
' rather than an empty table, so callers must test for Nothing. The methods share no state and can
' be called in any order.
Imports System
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports System.Web


Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns the distinct descriptions of those procedures in pd_Code, a comma-separated list,
    ''' that already appear on a non-cancelled bill for the patient and mh_Code on bill_Date. The
    ''' caller can use the result to detect a procedure being billed twice on that day.
    ''' </summary>
    Public Function Billing_GetDuplicateProcedure(ByVal pt_No As String, ByVal ip_No As String, ByVal bill_Date As String, ByVal pd_Code As String, ByVal mh_Code As String) As DataTable
        Dim strQry As String = ""
        Dim objAppset As AppSettings = New AppSettings()
        Dim objconn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim objDbFun As ClassDbFunctions = New ClassDbFunctions
        Dim dtbAccCodes As DataTable = New DataTable


        Try
            objconn.ConnectionString = objAppset.GetConnectionString()
            objconn.Open()
            objCmd.Connection = objconn

            Dim dtFromTemp As New DateTime()
            Dim dtToTemp As New DateTime()
            Dim dateStrTemp As String = ""
            Dim datestr As String = ""
            ' Padding bill_Date, expected as dd/MM/yyyy, with the first and last second of the day
            ' makes the two BMD_DATE bounds cover the whole calendar day.
            dateStrTemp = bill_Date + " 12:00:00 AM"
            datestr = bill_Date + " 11:59:59 PM"
            objDbFun.ConvertToDate(dateStrTemp, dtFromTemp, "dd/MM/yyyy hh:mm:ss tt")
            objDbFun.ConvertToDate(datestr, dtToTemp, "dd/MM/yyyy hh:mm:ss tt")

            strQry = " SELECT distinct PDC_DESC "
            strQry = strQry + " FROM BILLDETL, BILLMAST,prodescription "
            ' OleDb binds "?" placeholders by position, not by name, so each AddWithValue must run
            ' in the same order its placeholder is appended to the SQL text.
            strQry = strQry & " WHERE BILLMAST.PT_NO=?"
            objCmd.Parameters.AddWithValue("?", If(pt_No, ""))
            ' The parsed DateTime is formatted back with InvariantCulture so the AM/PM marker
            ' matches the Oracle 'AM' mask whatever the server culture is.
            strQry = strQry & " AND BILLMAST.BMD_DATE >=TO_DATE('" & dtFromTemp.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY hh12:mi:ss AM') "
            strQry = strQry & " AND BILLMAST.BMD_DATE <=TO_DATE('" & dtToTemp.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY hh12:mi:ss AM')  "
            ' A null pd_Code throws here and ends in the Catch, returning Nothing. The parts are
            ' not trimmed, so "P1, P2" binds " P2" with its leading space, and an empty string
            ' yields one empty code.
            Dim pdCodes As String() = pd_Code.Split(","c)
            ' One placeholder per code is appended, so "P1,P2" becomes "in (?,?)" followed by two
            ' parameters.
            strQry = strQry & " AND BILLDETL.PD_CODE in (" & String.Join(",", Enumerable.Repeat("?", pdCodes.Length)) & ")"
            For Each pdCode As String In pdCodes
                objCmd.Parameters.AddWithValue("?", pdCode)
            Next
            strQry = strQry & " AND BILLMAST.MH_CODE=?"
            objCmd.Parameters.AddWithValue("?", If(mh_Code, ""))
            ' These conditions are the join predicates for the comma-separated FROM list; removing
            ' any of them would multiply rows across the tables.
            strQry = strQry & " AND BILLDETL.PD_CODE=prodescription.PD_CODE"
            ' NVL makes a null cancel flag count as 'N'. Without it, null <> 'C' evaluates to
            ' unknown and bills with no flag would be dropped.
            strQry = strQry & " AND NVL(BILLMAST.BMC_CANCEL,'N') <>'C'"
            strQry = strQry & " AND BILLDETL.BMC_SLNO=BILLMAST.BMC_SLNO"

            objCmd.CommandText = strQry
            Using objRdr As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dtbAccCodes.Load(objRdr)
            End Using
            Return dtbAccCodes

        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every REFDOCTOR code and name sorted by name. The query takes no filter.
    ''' </summary>
    Public Function GetReferenceDoctor(Optional ByVal Searchval As String = "") _
    As DataTable

        Dim strQry As String = ""
        Dim objAppset As AppSettings = New AppSettings()
        Dim objconn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim objDbFun As ClassDbFunctions = New ClassDbFunctions
        Dim dtbBanks As DataTable = New DataTable

        Try
            objconn.ConnectionString = objAppset.GetConnectionString()
            objconn.Open()
            objCmd.Connection = objconn

            strQry = "select REFDOCTOR.DO_CODE, "
            strQry += "  REFDOCTOR.DOC_NAME "
            strQry += "  FROM   REFDOCTOR "
            strQry += "  ORDER BY  DOC_NAME ASC "
            objCmd.CommandText = strQry
            Using objRdr As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dtbBanks.Load(objRdr)
            End Using
            Return dtbBanks

        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per active procedure in package pkcode for hospital mhcode, with units,
    ''' rate, tax and interval. When schemeCode has package rows, scheme values override the package
    ''' defaults. When reqSlno is given, approved request quantities take precedence for units.
    ''' </summary>
    Public Function Billing_GetProcedureByPackage _
    (ByVal mhcode As String, ByVal pkcode As String, Optional ByVal ipno As String = "", Optional ByVal schemeCode As String = "", Optional ByVal isPending As String = "", Optional ByVal itcode As String = "", Optional ByVal reqSlno As String = "") As DataTable

        Dim strQry As String = ""
        Dim dbt As DataTable
        dbt = New DataTable
        Dim objAppset As AppSettings = New AppSettings()
        Dim objconn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim objDbFun As ClassDbFunctions = New ClassDbFunctions
        Dim intSchemeDt As Integer

        Try
            objconn.ConnectionString = objAppset.GetConnectionString()
            objconn.Open()
            objCmd.Connection = objconn

            ' intSchemeDt stays 0 unless schemeCode is given and Packagedetail_Scheme has rows for
            ' this package and scheme. Every later scheme branch requires it to be greater than 0.
            intSchemeDt = 0
            If Not schemeCode = "" Then
                strQry = "Select Count(*) From Packagedetail_Scheme Where Pk_Code = ? And Sc_Code = ? "
                objCmd.Parameters.AddWithValue("?", If(pkcode, ""))
                objCmd.Parameters.AddWithValue("?", schemeCode)
                objCmd.CommandText = strQry
                ' ExecuteScalar returns an Object holding the count, which is implicitly converted
                ' to Integer.
                intSchemeDt = objCmd.ExecuteScalar
                ' The count query's two parameters must be cleared, otherwise they would be bound
                ' to the first placeholders of the main query.
                objCmd.Parameters.Clear()
            End If

            strQry = "Select Packagedetail_Op.Pk_Code,Procategory.Pc_Code Categorycode,"
            strQry = strQry & "Procategory.Pcc_Desc Category,Vw_Prodescription.Pd_Code Procedurecode,"
            strQry = strQry & "Vw_Prodescription.Pdc_Desc Procedure,'' Labcode,'' Lab,Nvl(Procategory.Pcc_Type,'') Pcc_Type,"
            ' Units fall back through Nvl from the most specific source to the least specific. For
            ' example, with no approved quantity, a scheme quantity of 2 and a package quantity of
            ' 3, Units is 2. If all of them are null, Units is 1.
            If Not reqSlno = "" Then

                If (Not schemeCode = "") And intSchemeDt > 0 Then
                    strQry = strQry & "Nvl(Patprocdreqdet.Prn_Doapprovedqty,Nvl(Packagedetail_Scheme.Pkn_Qty,Nvl(Packagedetail_Op.Pkn_Qty,1))) Units,"
                    strQry = strQry & "Nvl(Packagedetail_Scheme.Pkn_Rate,Nvl(Packagedetail_Op.Pkn_Rate,0)) Rate,"
                    strQry = strQry & "Packagedetail_Scheme.Sc_Code,"
                Else
                    strQry = strQry & "Nvl(Patprocdreqdet.Prn_Doapprovedqty,Nvl(Packagedetail_Op.Pkn_Qty,1)) Units,"
                    strQry = strQry & "Nvl(Packagedetail_Op.Pkn_Rate,0) Rate,"
                    strQry = strQry & "'' Sc_Code,"
                End If
            Else
                If (Not schemeCode = "") And intSchemeDt > 0 Then
                    strQry = strQry & "Nvl(Packagedetail_Scheme.Pkn_Qty,Nvl(Packagedetail_Op.Pkn_Qty,1)) Units,"
                    strQry = strQry & "Nvl(Packagedetail_Scheme.Pkn_Rate,Nvl(Packagedetail_Op.Pkn_Rate,0)) Rate,"
                    strQry = strQry & "Packagedetail_Scheme.Sc_Code,"
                Else
                    strQry = strQry & "Nvl(Packagedetail_Op.Pkn_Qty,1) Units,"
                    strQry = strQry & "Nvl(Packagedetail_Op.Pkn_Rate,0) Rate,"
                    strQry = strQry & "'' Sc_Code,"
                End If
            End If

            ' Constant columns give every row the same column set with fixed starting values,
            ' regardless of which branch built the quantity and rate columns.
            strQry = strQry & "'0.00' Disc,'0.00' Discamt,Nvl(Vw_Prodescription.Pdc_Dedcons,'N') Pdc_Dedcons,"
            strQry = strQry & "'' Discauthcode,'' Discauth,'' Pickupby,'' Bdc_Pickupdate,''Discountcategorycode,"
            strQry = strQry & "'' Discountcategory,Nvl(Vw_Prodescription.Pdc_Ratedit,'N') Pdc_Ratedit,"
            strQry = strQry & "Nvl(Packagedetail_Op.Do_Code,'') Do_Code,Tax.Tx_Code,Initcap(Tax.Txc_Desc) Txc_Desc,Nvl(Txn_Salper,0) Txn_Salper, "
            strQry = strQry & "Nvl(Pdn_Taxsplitper,0) Pdn_Taxsplitper,Nvl(Vw_Prodescription.Pdc_Allowzerorate,'N') Allowzerorate,"
            strQry = strQry & "'0' Removed,'0' Edited,'0' Saved,"

            ' With scheme rows, a missing interval falls back to 1; without them, Pkn_Interval
            ' falls back to 0.
            If (Not schemeCode = "") And intSchemeDt > 0 Then
                strQry = strQry & "Nvl(Packagedetail_Scheme.Pkn_Interval,Nvl(Packagedetail_Op.Pkn_Interval,1)) Pkn_Interval,"
            Else
                strQry = strQry & "Nvl(Packagedetail_Op.Pkn_Interval,0) Pkn_Interval,"
            End If

            strQry = strQry & "Nvl(Txn_Cessper,0) Cessper "
            strQry = strQry & "From Packagedetail_Op,Vw_Prodescription,Progroup,"
            strQry = strQry & "Procategory,Packagemaster,Tax "
            ' Patprocdreqdet is an inner join filtered by Pr_Slno, so only procedures present on
            ' that request are returned.
            If Not reqSlno = "" Then
                strQry = strQry & ",Patprocdreqdet "
            End If
            If (Not schemeCode = "") And intSchemeDt > 0 Then
                strQry = strQry & ", Packagedetail_Scheme "
            End If
            strQry = strQry & "Where Packagemaster.Pk_Code = Packagedetail_Op.Pk_Code "
            strQry = strQry & "And Packagedetail_Op.Pd_Code = Vw_Prodescription.Pd_Code "
            strQry = strQry & "And Vw_Prodescription.Pg_Code = Progroup.Pg_Code "
            ' Parameters are added right after their placeholders in this order: pkcode, mhcode,
            ' then reqSlno, schemeCode and itcode when they are used. This keeps the positional
            ' binding aligned.
            strQry = strQry & "And Packagedetail_Op.Pk_Code = ? "
            objCmd.Parameters.AddWithValue("?", If(pkcode, ""))
            strQry = strQry & "And Vw_Prodescription.Mh_Code = ? "
            objCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The outer join on Tax keeps procedures that have no tax code, and their tax
            ' percentages become 0 through Nvl.
            strQry = strQry & "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code(+)"
            If Not reqSlno = "" Then
                strQry = strQry & "And Patprocdreqdet.Pr_Slno = ? "
                objCmd.Parameters.AddWithValue("?", reqSlno)
                strQry = strQry & "And Patprocdreqdet.Pd_Code = Vw_Prodescription.Pd_Code "
            End If
            strQry = strQry & "And Vw_Prodescription.Pdc_Status = 'Y' "
            strQry = strQry & "And Progroup.Pc_Code = Procategory.Pc_Code "

            ' Every scheme condition, including the Sc_Code filter, carries (+). This keeps it an
            ' outer join, so procedures lacking a scheme row still appear with the
            ' Packagedetail_Op values.
            If (Not schemeCode = "") And intSchemeDt > 0 Then
                strQry = strQry & "And Packagedetail_Scheme.Pk_Code(+) = Packagedetail_Op.Pk_Code "
                strQry = strQry & "And Packagedetail_Op.Pd_Code = Packagedetail_Scheme.Pd_Code(+) "
                strQry = strQry & "And Packagedetail_Scheme.Sc_Code(+) = ? "
                objCmd.Parameters.AddWithValue("?", schemeCode)
            End If

            ' Only the exact value "Y" applies this filter, which restricts rows to procedures
            ' flagged Pdc_Reqinbillscrn.
            If isPending = "Y" Then
                strQry = strQry & "And Vw_Prodescription.Pdc_Reqinbillscrn = 'Y' "
                strQry = strQry & "And Vw_Prodescription. Pdc_Status = 'Y' "
            End If

            ' A non-empty itcode narrows the result to that single procedure code.
            If Not itcode = "" Then
                strQry = strQry & "And Vw_Prodescription.Pd_Code = ? "
                objCmd.Parameters.AddWithValue("?", itcode)
            End If
            strQry = strQry & "Order By Vw_Prodescription.Pdc_Desc Asc"

            objCmd.CommandText = strQry
            Using objRdr As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader()
                dbt.Load(objRdr)
            End Using

            ' Closing the connection here is followed by Dispose in Finally, which runs on both
            ' the success and the failure path.
            objconn.Close()
            Return dbt
        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objconn.Dispose()
        End Try
    End Function


End Class
