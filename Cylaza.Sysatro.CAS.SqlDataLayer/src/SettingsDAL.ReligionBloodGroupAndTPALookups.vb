' Reads lookup lists for religions, hospitals, blood groups, relations, TPAs, insurers and surgery
' rates from an Oracle database through OLE DB, and returns each as a DataTable. Every method
' opens a connection from the AppSettings connection string, builds its SQL text, loads the reader
' into a new DataTable and closes the connection. In all but the surgery query, an optional search
' term is bound as the only positional parameter. Most lists wrap their sorted query in an outer
' ROWNUM filter, so only the first 30 rows in sort order come back. No state is shared between
' calls, and any exception is logged through AppSettings and turned into a Nothing result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb


Partial Public Class SettingsDAL

    ''' <summary>
    ''' GetReligion() will read all Religions which are in Active state
    ''' </summary>
    ''' <returns>either DataTable or Nothing</returns>
    Public Function GetReligion(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal Orderby As String = "") As DataTable
        ' The same AppSettings instance supplies the connection string and writes the error log in
        ' the Catch block.
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' NVL and DECODE send a null or zero order to 99999, so unranked rows sort after
            ' ranked ones. For example, orders 2, null, 0 and 1 give ranks 2, 99999, 99999 and 1.
            ' They sort as 1, then 2, then the two unranked rows by description.
            strQuery = "SELECT RL_CODE RELIGIONCODE, RLC_DESC RELIGION,RLC_ALIAS RELIGIONALIAS,DECODE(NVL(RELIGION.RLN_ORDER,99999),0,99999,RLN_ORDER) RRANK"
            strQuery += " FROM RELIGION"
            strQuery += " WHERE RLC_STATUS ='Y' "
            ' A blank or whitespace-only filter adds no clause. A Nothing filter throws on Trim,
            ' so the method goes to the Catch and returns Nothing. The text is upper-cased and
            ' wrapped in % so it matches anywhere: "hin" binds as "%HIN%". The column is compared
            ' as stored, not upper-cased.
            If sFilter.Trim.Length > 0 Then
                strQuery += " And RLC_DESC like ?"
                ' OLE DB binds "?" by position, so the name FILTER plays no part in matching. This
                ' must stay the only parameter added to the command.
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If
            ' Nothing or an empty value gives alphabetical order. "Rank" sorts by RRANK, then by
            ' description. Any other non-empty value adds no ORDER BY clause.
            If Not Orderby Is Nothing AndAlso Orderby.Length > 0 Then

                If Orderby = "Rank" Then
                    strQuery += " ORDER BY RRANK,RLC_DESC ASC"
                End If
            Else
                strQuery += " ORDER BY RLC_DESC ASC"
            End If
            ' Sorting happens in the inner query before ROWNUM is applied, so the 30 rows kept are
            ' the first 30 in sort order. Any drop value other than "T" returns every matching
            ' row.
            If drop = "T" Then strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 30"
            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                ' Load reads the whole result set into the table before the reader is disposed, so
                ' the returned table does not need the connection.
                objDataTable.Load(objDR)
            End Using
            ' Close runs only on success. The Finally block disposes the command and connection on
            ' every path, including after an exception.
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            ' The log line records the class, the method and the current request's raw URL. The
            ' caller sees only a Nothing result, so callers must check for Nothing before using
            ' the table.
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns MH_CODE and MHC_DESC from multihospital with no status condition, so every hospital
    ''' row can appear. The filter and the drop limit behave as in GetReligion, but there is no
    ''' ordering option.
    ''' </summary>
    Public Function GetHospital(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery += "SELECT MH_CODE, MHC_DESC  FROM multihospital "
            ' The always-true condition gives the optional filter a WHERE clause to follow, so the
            ' filter text can always begin with And.
            strQuery += "WHERE 1 = 1 "
            If sFilter.Trim.Length > 0 Then
                strQuery += " And MHC_DESC like ? "
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If

            ' The sort is fixed to the description, and it sits inside the ROWNUM wrapper so the
            ' limit keeps the first 30 names.
            strQuery += "ORDER BY MHC_DESC ASC"
            If drop = "T" Then strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 30"

            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetBloodGroup() will read all Blood Groups which are in Active state
    ''' </summary>
    ''' <returns>either DataTable or Nothing</returns>
    Public Function GetBloodGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' The display name joins the group name, a space and an Rh sign. 'P' gives "+", 'N'
            ' gives "-", and any other code, including null, gives " DU +". For example, A with P
            ' becomes "A +", and A with another code becomes "A  DU +".
            strQuery = "SELECT BG_CODE BLOODGROUPCODE, BGC_NAME|| ' '|| DECODE (BGC_RHTYPE,'P', '+',(DECODE (BGC_RHTYPE, 'N', '-', ' DU +')))BGRPNAME"
            strQuery += " FROM BLOODGROUP"
            strQuery += " WHERE BGC_STATUS = 'Y'"

            ' The filter is matched against the same composed expression, not the bare name. A
            ' search for "b -" binds "%B -%", which matches both "B -" and "AB -".
            If sFilter.Trim.Length > 0 Then
                strQuery += " And BGC_NAME|| ' '|| DECODE (BGC_RHTYPE,'P', '+',(DECODE (BGC_RHTYPE, 'N', '-', ' DU +'))) like ? "
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If
            ' Ordering by the stored Rh code keeps each group's types together. This method
            ' applies no row limit.
            strQuery += "ORDER BY BGC_NAME, BGC_RHTYPE ASC"
            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetRelations() will read all Patient Relations which are in Active state
    ''' </summary>
    ''' <returns>either DataTable or Nothing</returns>

    Public Function GetRelations(Optional ByVal sFilter As String = "", Optional ByVal Orderby As String = "") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' REC_ALIAS is returned twice, once under its own name and once as RELATIONALIAS.
            ' RELATIONRANK follows the same null-or-zero-to-99999 rule as RRANK in GetReligion.
            strQuery = "SELECT RE_CODE RELATIONCODE, REC_DESC RELATIONSHIP, REC_ALIAS ,DECODE(NVL(RELATION.REN_ORDER,99999),0,99999,REN_ORDER) RELATIONRANK, REC_ALIAS RELATIONALIAS"
            strQuery += " FROM RELATION"
            strQuery += " WHERE REC_STATUS = 'Y'  "
            If sFilter.Trim.Length > 0 Then
                strQuery += " And REC_DESC like ? "
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If

            ' The default order is by code, not by description. "Rank" sorts by rank, then by
            ' code. Any other non-empty value adds no ORDER BY clause.
            If Not Orderby Is Nothing AndAlso Orderby.Length > 0 Then
                If Orderby = "Rank" Then
                    strQuery += " ORDER BY  RELATIONRANK,RE_CODE "
                End If
            Else
                strQuery += "ORDER BY RE_CODE ASC"
            End If
            ' Unlike GetReligion, the 30-row limit applies on every call, and no parameter lifts
            ' it.
            strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 30"


            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetTPA() will read all TPAs which are in Active state
    ''' </summary>
    ''' <returns>either DataTable or Nothing</returns>
    Public Function GetTPA(Optional ByVal sFilter As String = "") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery = "   SELECT A.TP_CODE TPACode, "
            strQuery += "         A.TPA_NAME TPAName, "
            strQuery += "         A.TPA_ADD1 TPAAddress1, "
            strQuery += "         A.TPA_ADD2 TPAAddress2, "
            strQuery += "         A.TPA_ADD3 TPAAddress3, "
            strQuery += "         A.TPA_PHNO TPAPhone, "
            strQuery += "         A.TPA_MOBILE TPAMobile, "
            strQuery += "         A.TPA_FAX TPAFax, "
            strQuery += "         A.TPA_WEBSITE TPAWebsite, "
            strQuery += "        A.TPC_RECEIVERID TPAReceiverID, "
            strQuery += "        A.TPA_SCCODE TPASchemeCode, "
            strQuery += "         A.TPC_REMARKS TPARemarks, "
            strQuery += "         B.SCC_DESC SCHEME  "
            ' The comma join combined with B.SC_CODE(+) below is an Oracle outer join. A TPA whose
            ' scheme code has no match in SCHEMEMAST is still returned, with SCHEME null.
            strQuery += "    FROM TPAMASTER A,SCHEMEMAST B  "
            strQuery += "   WHERE TPA_STATUS = 'Y'  "
            ' The filter clause falls between the status test and the join condition. Both are
            ' ANDed, so their order in the text does not change the result.
            If sFilter.Trim.Length > 0 Then
                strQuery += " And TPA_NAME like ? "
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If
            strQuery += "  AND A.TPA_SCCODE=B.SC_CODE(+)   "
            strQuery += " ORDER BY TPA_NAME "
            ' The limit wraps the sorted query, so the first 30 TPA names in order are kept on
            ' every call.
            strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 30"

            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' GetInsurance() will read all Insurances which are in Active state
    ''' </summary>
    ''' <returns>either DataTable or Nothing</returns>
    Public Function GetInsurance(Optional ByVal sFilter As String = "") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery = "SELECT IN_CODE InsuranceCode,INC_DESC InsuranceName,"
            strQuery += "INC_CONTACTNO InsuranceContactNumber,"
            strQuery += "INC_PERSON InsuranceContactPerson,"
            strQuery += " INC_PAYERID InsurancePayerID,"
            strQuery += "INC_RECEIVERID InsuranceReceiverID,"
            strQuery += "INC_BILLMODE InsuranceBillType,"
            strQuery += "ECLAIMFORMNOREQUIRED InsuranceForm"
            strQuery += " FROM INSURANCEMASTER"
            strQuery += " WHERE (INSURANCEMASTER.INC_STATUS = 'Y')"
            strQuery += " AND NVL (INSURANCEMASTER.INC_BILLMODE, 'I') IN ('I', 'B')  "
            If sFilter.Trim.Length > 0 Then
                strQuery += " And INC_DESC like ? "
                objCommand.Parameters.AddWithValue("FILTER", "%" & sFilter.ToUpper & "%")
            End If
            strQuery += "ORDER by INC_DESC"
            ' The sort by name is inside the wrapper, so the limit keeps the first 30 insurers
            ' alphabetically. The cap always applies.
            strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 30"
            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Combines inpatient surgery rates, one row per room category, with outpatient rates in one
    ''' table. SURType marks each row 'IP' or 'OP'. There is no row limit and no ORDER BY.
    ''' </summary>
    Public Function GetSurgeryDetails(Optional ByVal sFilter As String = "") As DataTable
        Dim objLogs As New AppSettings
        Dim objDataTable As DataTable
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objDataTable = New DataTable()
            objConnection.ConnectionString = objLogs.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strQuery = " SELECT DEPARTMENT.DP_CODE, "
            strQuery += "       DEPARTMENT.DPC_DESC, "
            strQuery += "       ROOMCATEGORY.RC_CODE, "
            strQuery += "       ROOMCATEGORY.RCC_DESC, "
            strQuery += "       SURMAST.SR_CODE, "
            strQuery += "       SURMAST.SRC_DESC, "
            strQuery += "       SURMAST.SRC_ALIAS, "
            strQuery += "       SUROPERATION.SR_CODE, "
            strQuery += "       SUROPERATION.RC_CODE, "
            strQuery += "       SURMAST.SRC_STATUS, "
            strQuery += "       SUROPERATION.SRN_AMOUNT, "
            strQuery += "       DEPARTMENT.DPC_STATUS, "
            strQuery += "       ROOMCATEGORY.RCC_STATUS, "
            strQuery += "       'IP' SURType "
            strQuery += "  FROM DEPARTMENT, "
            strQuery += "       SURMAST, "
            strQuery += "       SUROPERATION, "
            strQuery += "       ROOMCATEGORY "
            strQuery += " WHERE     (SURMAST.DP_CODE = DEPARTMENT.DP_CODE) "
            strQuery += "       AND (SUROPERATION.SR_CODE = SURMAST.SR_CODE) "
            strQuery += "       AND (SUROPERATION.RC_CODE = ROOMCATEGORY.RC_CODE) "
            strQuery += "       AND SURMAST.SRC_STATUS = 'Y' "
            strQuery += "       AND DEPARTMENT.DPC_STATUS = 'Y' "
            strQuery += "       AND ROOMCATEGORY.RCC_STATUS = 'Y' "
            ' sFilter is appended as SQL text, not bound, here and again at the end of the
            ' outpatient branch. It must start with its own AND and use only names valid in both
            ' branches, such as SURMAST or DEPARTMENT columns. It must also end with a space,
            ' because the next piece begins with Union without one.
            If sFilter.Trim.Length > 0 Then
                strQuery += sFilter
            End If
            ' UNION ALL matches columns by position, keeps duplicates and takes column names from
            ' the first branch. Both branches must keep the same 14 columns in the same order.
            strQuery += "Union ALL        "
            strQuery += "SELECT DEPARTMENT.DP_CODE, "
            strQuery += "       DEPARTMENT.DPC_DESC, "
            strQuery += "       ROOMCATEGORY.RC_CODE, "
            strQuery += "       ROOMCATEGORY.RCC_DESC, "
            strQuery += "       SURMAST.SR_CODE, "
            strQuery += "       SURMAST.SRC_DESC, "
            strQuery += "       SURMAST.SRC_ALIAS, "
            strQuery += "       OPSUROPERATION.SR_CODE, "
            ' An outpatient operation carries no room category code, so the literal 'None' holds
            ' that position in the union.
            strQuery += "       'None' as RC_CODE, "
            strQuery += "       SURMAST.SRC_STATUS, "
            strQuery += "       OPSUROPERATION.SRN_AMOUNT, "
            strQuery += "       DEPARTMENT.DPC_STATUS, "
            strQuery += "       ROOMCATEGORY.RCC_STATUS, "
            strQuery += "       'OP' SURType "
            strQuery += "  FROM DEPARTMENT, "
            strQuery += "       SURMAST, "
            strQuery += "       OPSUROPERATION, "
            strQuery += "       ROOMCATEGORY "
            strQuery += " WHERE     (SURMAST.DP_CODE = DEPARTMENT.DP_CODE) "
            strQuery += "       AND (OPSUROPERATION.SR_CODE = SURMAST.SR_CODE) "
            strQuery += "       AND SURMAST.SRC_STATUS = 'Y' "
            strQuery += "       AND DEPARTMENT.DPC_STATUS = 'Y' "
            strQuery += "       AND ROOMCATEGORY.RCC_STATUS = 'Y' "
            If sFilter.Trim.Length > 0 Then
                strQuery += sFilter
            End If

            objCommand.CommandText = strQuery
            Using objDR As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(objDR)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            ' As in the other methods, a failure is logged and turned into Nothing. An empty
            ' DataTable means no rows matched, while Nothing means the query or connection failed.
            objLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
