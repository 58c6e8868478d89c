' Loads lookup lists and configuration rows for billing through OLE DB. Each function opens its
' own connection, runs one query into a DataTable, then closes and disposes the connection. The
' lists keep only active rows, treating a null status flag as 'N', and are sorted by description.
' GetBillCounterNameAndCode, GetParamDetails and GetCounterDetails bind caller values as
' positional ? parameters, while GetItemCategoryNameAndCode appends a caller-written condition to
' its text. Unlike the refund queries of this class, these functions log a failure and then throw
' it again wrapped in a new Exception, so callers get an exception, not Nothing.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.CoreLayer
Imports System.Web
Imports FentaVo.Sysatro.CAS.CoreLayer.ClassDbFunctions
Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns Mc_Code and Mcc_Desc of active general categories. sString, when not empty, is added
    ''' after " And ", so it must be a bare SQL condition without its own AND and is written into
    ''' the query as given.
    ''' </summary>
    Public Function GetItemCategoryNameAndCode(ByVal sString As String) As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection


            ' Nvl(Mcc_Status,'N') = 'Y' keeps only rows flagged exactly 'Y', so categories with a
            ' null status are excluded.
            strSQLString = "Select Mc_Code,Mcc_Desc From Gencategory Where Nvl(Mcc_Status,'N') = 'Y' "

            If sString <> "" Then
                strSQLString += " And " & sString
            End If

            strSQLString += " Order By Mcc_Desc Asc"

            oDBCommand.CommandText = strSQLString

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            ' Close is only reached on success. Dispose in Finally is what releases the connection
            ' when the query throws, and calling it after Close is allowed.
            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The caught exception becomes the InnerException, so the logged error and the thrown
            ' one share the same cause.
            Throw New Exception("Failed to BillingDAL GetItemCategoryNameAndCode.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of each active patient type, in alphabetical order of
    ''' description.
    ''' </summary>
    Public Function GetPattypeNameAndCode() As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection


            strSQLString = "Select Pt_Code,Ptc_Desc From Pattype Where Nvl(Ptc_Status,'N') = 'Y' Order By Ptc_Desc Asc"

            oDBCommand.CommandText = strSQLString

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetPattypeNameAndCode.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns Ou_Code with Bcc_Desc for active bill counters, so the value column is the outlet
    ''' code, not a counter code. A non-empty Mh_Code limits the list to counters with that MH_CODE.
    ''' Left empty, counters of every MH_CODE are listed.
    ''' </summary>
    Public Function GetBillCounterNameAndCode(Optional ByVal Mh_Code As String = "") As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection


            strSQLString = "Select Ou_Code,Bcc_Desc From Billcounter Where Nvl(Bcc_Status,'N') = 'Y'"

            If Mh_Code <> "" Then
                ' OLE DB binds the single ? by position, so the name "?" is not significant. Any
                ' further parameter must be added in the same order as its mark in the text.
                strSQLString += " and MH_CODE = ?"
                oDBCommand.Parameters.AddWithValue("?", Mh_Code)
            End If

            ' The ORDER BY is appended after the optional condition so that it stays last whether
            ' or not Mh_Code was given.
            strSQLString += "  Order By Bcc_Desc"

            oDBCommand.CommandText = strSQLString

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetBillCounterNameAndCode.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active OP counters, leaving out those whose Opc_Casualty is 'Y'. A null casualty
    ''' flag counts as 'N', so such counters are listed.
    ''' </summary>
    Public Function GetOpCounterNameAndCode() As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection


            strSQLString = "Select Cn_Code,Cnc_Desc From Opcounter Where Nvl(Cnc_Status,'N') = 'Y' And Nvl(Opc_Casualty,'N') = 'N' Order By Cnc_Desc"

            oDBCommand.CommandText = strSQLString

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetOpCounterNameAndCode.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active IP counters. No casualty filter applies here, unlike the OP list.
    ''' </summary>
    Public Function GetIpCounterNameAndCode() As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection


            strSQLString = "Select Cn_Code,Cnc_Desc From Ipcounter Where Nvl(Cnc_Status,'N') = 'Y' Order By Cnc_Desc"

            oDBCommand.CommandText = strSQLString

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetIpCounterNameAndCode.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the settings row of one bill counter selected by Bc_Code. The row also carries the
    ''' descriptions of its outlet and category and the Laboutlet and Radoutlet values of the
    ''' Multihospital row matching its Mh_Code.
    ''' </summary>
    Public Function GetParamDetails(ByVal bcCode As String) As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection

            ' The two scalar subqueries return a description only when the outlet or category row
            ' is active; otherwise the column is null while the counter row still comes back.
            ' Multihospital is an inner join, so a counter whose Mh_Code has no Multihospital row
            ' returns nothing. The two NVL'd block flags default to 'N'.
            strSQLString = "Select Bcc_Desc,Bcc_Alias,Bcc_Add1,Bcc_Add2,Bcc_Add3,Bcc_Add4, Ou_Code,Mc_Code,Bcc_Billform,Bcn_For,Bcn_Back,Bcn_Advform, " & _
            "Bcn_Advbak,Bcn_Advfor,Bcn_Preprint,Bcc_Colorprint,Bcc_Status, Bcc_Refundrequest_Req,Hoc_Nonptdefault_Ptcode,Hoc_Hmsweblinkpath, " & _
            "Bcc_Cashtype,Bcc_Complitype,Bcc_Credittype,Bcc_Ipcredittype,Bcc_Opcredittype, Blc_Billno,Bcc_Bilsep,Bcn_Cash,Bcn_Credit,Bcn_Compli,Bcn_Inpat,Bcn_Oppat, " & _
            "Bcn_Refcash,Bcn_Refcredit,Bcn_Refcompli,Bcn_Refinpat,Bcd_Stockdate, Bcn_Netdecround,Bcc_Inpat_Defpaymode,Hoc_Cinnumber,Bcc_Partpend, " & _
            "Mhc_Retassamebilltype,Bcc_Iprate,Bcc_Samepttypebill,Mhc_Printlonglogo, Bcc_Sep_Cashcollection,Mhc_Blpartialpay,Bcc_Nameedit,Bcc_Diableallratefield, " & _
            "Bcn_Item_Catg_Selection,Outletwise_Items,Scheme_Itemsonly,Scheme_Procedurename, Bcc_Acceptauthority,Bcc_Reqselection,Bcc_Outletwiseadvsettlement, " & _
            "Bcc_Acceptcategory,Bcc_Aliasentryinbilling,Bcc_Ptnomust,Hoc_Autopackagebillapproval, Mhc_Billingprocroom,Mhc_Creditbillvalidation,Bcc_Validinsurance_Check, " & _
            "Bcc_Tokengen_Bill,Bcc_Modifyrate_Billing, " & _
            "(Select Ouc_Desc From Outlet Where Nvl(Ouc_Status,'N') = 'Y' And Outlet.Ou_Code = Billcounter.Ou_Code) Ouc_Desc, " & _
            "(Select Mcc_Desc From Gencategory Where Nvl(Mcc_Status,'N') = 'Y' And Gencategory.Mc_Code = Billcounter.Mc_Code) Mcc_Desc, " & _
            "Multihospital.Laboutlet,Multihospital.Radoutlet,nvl(bcc_blrefundblckresultentry,'N') bcc_blrefundblckresultentry, " & _
            "nvl(BCC_BLOCKCREDITNONREGPAT,'N') BCC_BLOCKCREDITNONREGPAT,Bcn_Creditdecround From Billcounter,Multihospital,Hospital" & _
            " Where Billcounter.Mh_Code = Multihospital.Mh_Code And Billcounter.Bc_Code = ?"

            oDBCommand.CommandText = strSQLString
            ' If(bcCode, String.Empty) replaces Nothing with an empty string, so the bound
            ' parameter value is never Nothing.
            oDBCommand.Parameters.AddWithValue("?", If(bcCode, String.Empty))

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetParamDetails.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the IP and OP partial-payment flags from the Blcounter row with the given Cn_Code.
    ''' Nothing is bound as an empty string, and an unknown code gives an empty table.
    ''' </summary>
    Public Function GetCounterDetails(ByVal cnCode As String) As DataTable
        Dim oDataset As New DataTable
        Dim strSQLString As String = ""
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBFunctions As New ClassDbFunctions
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString

            oDBConnection.Open()

            oDBCommand.Connection = oDBConnection

            strSQLString = "Select Bcc_Partialpay_Ipcounter,Bcc_Partialpay_Opcounter From Blcounter Where Cn_Code = ?"

            oDBCommand.CommandText = strSQLString
            oDBCommand.Parameters.AddWithValue("?", If(cnCode, String.Empty))

            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                oDataset.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataset
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetCounterDetails.", ex)
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

End Class
