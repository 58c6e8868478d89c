' Reads blood groups, active agents and a patient's linked employee record over OLE DB, returning
' each result as a DataTable. Each method opens its own connection from AppSettings, builds SQL
' with positional "?" parameters, and loads a reader into a new table. On any error it logs the
' method name, message and request URL through AppSettings, then rethrows wrapped. Command and
' connection are disposed in Finally whether or not the query succeeded.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class RegistrationDAL

#Region "GetBloodGroup"

    ''' <summary>
    ''' Returns active blood groups with a display name built by the query, optionally narrowed by a
    ''' case-insensitive substring filter on that display name.
    ''' </summary>
    Public Function GetBloodGroup(Optional ByVal sFilter As String = "") As DataTable

        Dim appSettings As AppSettings = New AppSettings()

        Dim objOleConnection As OleDbConnection = New OleDbConnection()
        Dim objOleCommand As OleDbCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim sQuery As String = ""

        Try

            objOleConnection.ConnectionString = appSettings.GetConnectionString()
            objOleConnection.Open()

            objOleCommand.Connection = objOleConnection

            ' DECODE maps the Rh type to a suffix: 'P' gives "A +", 'N' gives "A -", and any other
            ' value gives "A  DU +".
            sQuery = "SELECT BG_CODE BLOODGROUPCODE, BGC_NAME|| ' '|| DECODE (BGC_RHTYPE,'P', '+',(DECODE (BGC_RHTYPE, 'N', '-', ' DU +')))BGRPNAME,BGC_RHTYPE "

            sQuery += " FROM BLOODGROUP"

            sQuery += " WHERE BGC_STATUS = 'Y'"
            ' The filter repeats the display-name expression because a column alias cannot be used
            ' in WHERE.
            If sFilter.Trim().Length > 0 Then
                sQuery += " And BGC_NAME|| ' '|| DECODE (BGC_RHTYPE,'P', '+',(DECODE (BGC_RHTYPE, 'N', '-', ' DU +'))) like ? "
                ' The filter is uppercased but not trimmed, so "a " becomes "%A %" and keeps its
                ' spaces.
                objOleCommand.Parameters.AddWithValue("?", "%" & sFilter.ToUpper() & "%")
            End If
            sQuery += "ORDER BY BGC_NAME, BGC_RHTYPE ASC"

            objOleCommand.CommandText = sQuery

            ' DataTable.Load takes its columns from the reader, so callers see BLOODGROUPCODE,
            ' BGRPNAME and BGC_RHTYPE.
            Using objOleReader As OleDbDataReader = objOleCommand.ExecuteReader()

                objDataTable.Load(objOleReader)

            End Using

            objOleConnection.Close()

            Return objDataTable

        Catch ex As Exception

            ' The log entry combines the declaring class, method name, exception message and the
            ' current request's raw URL.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Wrapping keeps the original exception as InnerException for the caller.
            Throw New Exception("Failed ", ex)

        Finally

            ' Disposing here also closes the connection when an exception skips the earlier Close.
            objOleCommand.Dispose()

            objOleConnection.Dispose()

        End Try

    End Function

#End Region

#Region "GetAgent"
    ''' <summary>
    ''' Returns code and name of active agents, optionally filtered by a case-insensitive substring
    ''' of the name.
    ''' </summary>
    Public Function GetAgent(Optional ByVal sFilter As String = "") As DataTable

        Dim appSettings As AppSettings = New AppSettings()

        Dim objOleConnection As OleDbConnection = New OleDbConnection()
        Dim objOleCommand As OleDbCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim sQuery As String = ""

        Try

            objOleConnection.ConnectionString = appSettings.GetConnectionString()
            objOleConnection.Open()

            sClinicalUser = appSettings.GetClinicalUser()

            objOleCommand.Connection = objOleConnection

            sQuery = " SELECT Ag_Code,Agc_Name"
            sQuery += "            FROM Agents  "
            ' NVL treats a null active flag as 'N', so only rows explicitly marked 'Y' are
            ' returned.
            sQuery += "WHERE NVL(Agc_Active,'N')='Y' "
            If sFilter.Trim().Length > 0 Then
                sQuery += " and upper(Agc_Name) like ?  "
                ' Unlike the blood group filter, this one is trimmed before wrapping, so " ram "
                ' becomes "%RAM%".
                objOleCommand.Parameters.AddWithValue("?", "%" & sFilter.Trim().ToUpper() & "%")
            End If
            sQuery += " order by Agc_Name ASC  "

            objOleCommand.CommandText = sQuery

            Using objOleReader As OleDbDataReader = objOleCommand.ExecuteReader()

                objDataTable.Load(objOleReader)

            End Using

            objOleConnection.Close()

            Return objDataTable

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed ", ex)

        Finally

            objOleCommand.Dispose()

            objOleConnection.Dispose()

        End Try

    End Function
#End Region

#Region "GetPatientEmployeeDetails"
    ''' <summary>
    ''' Returns the employee, department, designation, company and relation details linked to an
    ''' in-house patient, or an empty table with no columns when the patient has no such link.
    ''' </summary>
    Public Function GetPatientEmployeeDetails(ByVal ptNo As String) As DataTable

        Dim appSettings As AppSettings = New AppSettings()

        Dim objOleConnection As OleDbConnection = New OleDbConnection()
        Dim objOleCommand As OleDbCommand = New OleDbCommand()
        Dim objDataTable As DataTable = New DataTable()
        Dim sQuery As String = ""
        Dim iEmpCount As Integer
        Try

            objOleConnection.ConnectionString = appSettings.GetConnectionString()
            objOleConnection.Open()

            objOleCommand.Connection = objOleConnection

            ' A cheap count first decides whether the join below is worth running.
            sQuery = "Select Count(Pt_No) From Patient Where Pt_No = ? And Ptc_Empid Is Not Null And Ptc_Inhouse = 'I'"
            ' A Nothing patient number is sent as an empty string rather than a null parameter.
            objOleCommand.Parameters.AddWithValue("?", If(ptNo, String.Empty))

            objOleCommand.CommandText = sQuery
            ' ExecuteScalar returns the single COUNT value from the first column of the first row.
            iEmpCount = CInt(objOleCommand.ExecuteScalar())

            If iEmpCount > 0 Then
                ' The single "?" here reuses the patient number parameter added for the count
                ' query, so the parameter collection must stay unchanged between the two commands.
                ' The age column is rebuilt as text, such as 35 and 'M' giving "35/Male", a null
                ' age giving "0/…", and any sex other than 'M' giving "/Female".
                sQuery = "Select Emc_Name,Emc_Alias,Emd_Doj,Dsc_Desc,Dpc_Desc,Coc_Name, Nvl(Emn_Ageyrs,0)|| " & _
                                        "Decode(Emc_Sex,'M','/Male','/Female') Emn_Ageyrs, Deppenduniq,Srm_Ed_Vc_Relation,Ptc_Empid, " & _
                                        "(Select Initcap(Rec_Desc) From Relation Where Re_Code = Srm_Ed_Vc_Relation) Rec_Desc From " & _
                                        "Patient,PAYEMPLOYMAST Employmast,Deptmast,Desigmast,Company Where Employmast.Co_Code = Company.Co_Code " & _
                                        "And Employmast.Dp_Code   = Deptmast.Dp_Code And Employmast.Ds_Code   = Desigmast.Ds_Code And " & _
                                        "Upper(Employmast.Emc_Alias) =Upper(Patient.Ptc_Empid) And Patient.Pt_No = ? And " & _
                                        "Patient.Ptc_Empid Is Not Null And Employmast.Eml_Active <> 'F' And " & _
                                        "Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R' And Patient.Ptc_Inhouse = 'I'"

                objOleCommand.CommandText = sQuery

                Using objOleReader As OleDbDataReader = objOleCommand.ExecuteReader()

                    objDataTable.Load(objOleReader)

                End Using
            End If

            objOleConnection.Close()

            ' When the count was zero, the table returned was never loaded.
            Return objDataTable

        Catch ex As Exception

            ' Logging mirrors the other methods so entries share one format.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                        System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed ", ex)

        Finally

            objOleCommand.Dispose()
            objOleConnection.Dispose()

        End Try

    End Function
#End Region

End Class
