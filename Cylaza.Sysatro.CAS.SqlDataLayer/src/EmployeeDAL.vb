' Reads employee records and related reference lists from an Oracle database over OLE DB and
' returns each result as a DataTable. The main employee query joins employee master data with
' department, designation, type and grade, and outer-joins skill and patient rows so that
' dependents can be counted. Six lookup queries return the department, type, designation,
' qualification, skill and language lists, and a dependents query lists the patient rows linked to
' one employee code. Every method opens its own connection, loads the whole result through a
' reader, and on any exception logs through AppSettings and returns Nothing. No state is shared
' between calls, so the methods can be called in any order.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Has no fields; each method creates its own AppSettings, connection and command and disposes them
''' before returning.
''' </summary>
Public Class EmployeeDAL


    ''' <summary>
    ''' Builds one SQL text of two SELECTs joined by UNION ALL and runs it on the main connection.
    ''' The first SELECT gives one summary row per employee and skill row that has dependent
    ''' patients, with their count in depnCnt. The second gives rows where no dependent is matched,
    ''' one per non-dependent patient row or a single row when the employee has no patient at all.
    ''' Returns the loaded table, an empty table when nothing matches, or Nothing after a logged
    ''' failure.
    ''' </summary>
    Public Function GetEmpDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim fromQry As String

        Try
            ' Picks the string-aggregation syntax below. Only the exact value "10" takes the
            ' WM_CONCAT form; any other value takes LISTAGG.
            Dim versionNo = oAppSettings.GetOracleVersion()
            ' Concatenated directly in front of every payroll table name with no separator added,
            ' so a schema qualifier must carry its own trailing dot. The patient table is never
            ' prefixed and resolves in the connection's own schema.
            Dim strPayroll = oAppSettings.GetPayrollUser()

            ' Uses the main connection string, not the payroll one that the lookup methods use,
            ' and reaches the payroll tables only through the strPayroll prefix.
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The column list, aliases and their order here must match the second SELECT exactly,
            ' because UNION ALL pairs columns by position.
            sSql = sSql & "SELECT EMPLOYMAST.EMC_ALIAS EMPCODE, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NAME) EMPNAME, "
            sSql = sSql & "  Initcap(DEPTMAST.DPC_DESC) DEPARTMENT, "
            sSql = sSql & "  Initcap(DESIGMAST.DSC_DESC) DESIGNATION, "
            sSql = sSql & "  DESIGMAST.DS_CODE DESIGNATIONCODE, "
            sSql = sSql & "  Initcap(EMPTYPE.TYC_NAME) EMPTYPE, "
            sSql = sSql & "  EMPTYPE.TY_CODE EMPYPECODE, "
            sSql = sSql & "  EMPLOYMAST.EMC_BLDGRP BLOODGROUP, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAPHONE PHONE, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAMOBILE MOBILE, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_EMAIL) EMAIL, "
            ' DECODE maps M, F, T and O to words, and any other code, including NULL, falls to the
            ' last argument, 'Other'.
            sSql = sSql & "  DECODE (EMPLOYMAST.EMC_SEX, 'M', 'Male', 'F', 'Female', 'T', 'Transgender', 'O', 'Other', 'Other') GENDER, "
            ' Dates leave the query as dd-mm-yyyy text, so callers get strings rather than dates;
            ' VISAEXPIRYDATE is not converted and keeps the database date type.
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_DOB,'dd-mm-yyyy') DOB, "
            sSql = sSql & "  EMPLOYMAST.EMN_WEIGHT WEIGHT, "
            ' Only 'S' reads as Single; every other value, NULL included, reads as Married.
            sSql = sSql & "  DECODE (EMPLOYMAST.EMC_MARTIAL, 'S', 'Single', 'Married') MARITALSTATUS, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NATIONALITY) NATIONALITY, "
            sSql = sSql & "  EMC_PASSPORTNO PASSPORTNO, "
            sSql = sSql & "  EMPLOYMAST.EMC_VISANO VISANO, "
            sSql = sSql & "  EMD_VEXPIRYDATE VISAEXPIRYDATE, "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS IDMARK1, "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS2 IDMARK2, "
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_DOJ,'dd-mm-yyyy') DATEOFJOIN, "
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_EXPDAT,'dd-mm-yyyy') DATEOFRETIREMENT, "
            sSql = sSql & "  Initcap(GRADEMAST.GRC_DESC) EMPGRADE, "
            ' Only 'T' counts as Active; NULL or any other flag gives Inactive.
            sSql = sSql & "  DECODE (EMPLOYMAST.EML_ACTIVE, 'T', 'Active', 'Inactive') STATUS, "
            sSql = sSql & "  Initcap(REG_PROFSKILL.SUBJECT) SUBJECT, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NAME) EMC_NAME, "
            sSql = sSql & "  EMPLOYMAST.EM_CODE, "
            sSql = sSql & "  REG_PROFSKILL.REGID, "
            ' WM_CONCAT joins values with commas in no set order, while LISTAGG (available from
            ' Oracle 11g Release 2) joins them with commas sorted alphabetically. Each correlated
            ' subquery yields NULL when the employee has no qualification or the skill row has no
            ' language.
            If versionNo = "10" Then
                sSql = sSql & "  (SELECT WM_CONCAT(QUA_COURCE) "
                sSql = sSql & "  FROM  " & strPayroll & "TEMP_QUALI "
                sSql = sSql & "  WHERE TEMP_QUALI.EM_CODE= EMPLOYMAST.EM_CODE "
                sSql = sSql & "  ) AS QUALIFICATIONS , "
                sSql = sSql & "  (SELECT WM_CONCAT(LANGUAGE) "
                sSql = sSql & "  FROM  " & strPayroll & "REG_LANGMAST A, "
                sSql = sSql & "     " & strPayroll & "REG_LANG B "
                sSql = sSql & "  WHERE A.LANGUAGE_ID=B.LANGUAGE_ID "
                sSql = sSql & "  AND B.REGID        = REG_PROFSKILL.REGID "
                sSql = sSql & "  ) AS KNOWNLANGUAGES, "
            Else
                sSql = sSql & "  (SELECT LISTAGG(QUA_COURCE, ',')  WITHIN GROUP (ORDER BY QUA_COURCE) "
                sSql = sSql & "  FROM  " & strPayroll & "TEMP_QUALI "
                sSql = sSql & "  WHERE TEMP_QUALI.EM_CODE= EMPLOYMAST.EM_CODE "
                sSql = sSql & "  ) AS QUALIFICATIONS , "
                sSql = sSql & "  (SELECT LISTAGG(LANGUAGE, ',')  WITHIN GROUP (ORDER BY LANGUAGE) "
                sSql = sSql & "  FROM  " & strPayroll & "REG_LANGMAST A, "
                sSql = sSql & "     " & strPayroll & "REG_LANG B "
                sSql = sSql & "  WHERE A.LANGUAGE_ID=B.LANGUAGE_ID "
                sSql = sSql & "  AND B.REGID        = REG_PROFSKILL.REGID "
                sSql = sSql & "  ) AS KNOWNLANGUAGES, "
            End If
            ' An empty Oracle literal is NULL, so this branch returns no patient number and only
            ' keeps the column aligned with patient.PT_NO in the second SELECT.
            sSql = sSql & "  '' PT_NO,"
            ' Counts the matched dependent patient rows within each group. Example: an employee
            ' with three dependent rows and one skill row gets one row here with depnCnt 3.
            sSql = sSql & "  COUNT(PT_NO) depnCnt "
            sSql = sSql & "FROM  " & strPayroll & "EMPLOYMAST, "
            sSql = sSql & "   " & strPayroll & "DEPTMAST, "
            sSql = sSql & "   " & strPayroll & "EMPTYPE, "
            sSql = sSql & "   " & strPayroll & "DESIGMAST, "
            sSql = sSql & "   " & strPayroll & "GRADEMAST, "
            sSql = sSql & "   " & strPayroll & "REG_PROFSKILL, "
            ' The patient table is listed without the payroll prefix, so it is read from the
            ' schema of the main connection.
            sSql = sSql & "  patient "
            sSql = sSql & "WHERE EMPLOYMAST.DP_CODE   = DEPTMAST.DP_CODE "
            sSql = sSql & "AND EMPLOYMAST.DS_CODE     = DESIGMAST.DS_CODE "
            sSql = sSql & "AND EMPLOYMAST.TY_CODE     = EMPTYPE.TY_CODE "
            sSql = sSql & "AND EMPLOYMAST.GR_CODE     = GRADEMAST.GR_CODE "
            ' The (+) marks make the skill and patient joins outer, so an employee with no skill
            ' or patient row is still produced, with NULLs in those columns. An employee with
            ' several skill rows yields one group per skill row, because SUBJECT and REGID are in
            ' the GROUP BY.
            sSql = sSql & "AND EMPLOYMAST.EM_CODE     = REG_PROFSKILL.EM_CODE(+) "
            sSql = sSql & "AND patient.PTC_EMPID(+)   = EMPLOYMAST.EMC_ALIAS "
            ' The caller's filter is appended as raw SQL right after the join conditions, so it
            ' must begin with AND and name columns by their table-qualified form; it is appended
            ' to both SELECTs so the two halves stay filtered alike.
            If sFilterConditions.Length > 0 Then
                sSql = sSql & sFilterConditions
            End If
            ' Filtering on a patient column after the outer join drops employees with no dependent
            ' rows from this half, leaving them to the second SELECT.
            sSql = sSql & " AND patient.DEPPENDUNIQ IS NOT NULL  "

            ' Every non-aggregated column of the select list must appear here; a column added
            ' above without being grouped here makes Oracle reject the whole query.
            sSql = sSql & " GROUP BY EMPLOYMAST.EMC_ALIAS,  "
            sSql = sSql & "  EMPLOYMAST.EMC_NAME, "
            sSql = sSql & "  DEPTMAST.DPC_DESC, "
            sSql = sSql & "  DESIGMAST.DSC_DESC, "
            sSql = sSql & "  DESIGMAST.DS_CODE, "
            sSql = sSql & "  EMPTYPE.TYC_NAME, "
            sSql = sSql & "  EMPTYPE.TY_CODE, "
            sSql = sSql & "  EMPLOYMAST.EMC_BLDGRP, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAPHONE, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAMOBILE, "
            sSql = sSql & "  EMPLOYMAST.EMC_EMAIL, "
            sSql = sSql & "  EMPLOYMAST.EMC_SEX, "
            sSql = sSql & "  EMPLOYMAST.EMD_DOB, "
            sSql = sSql & "  EMPLOYMAST.EMN_WEIGHT , "
            sSql = sSql & "  EMPLOYMAST.EMC_MARTIAL, "
            sSql = sSql & "  EMPLOYMAST.EMC_NATIONALITY , "
            sSql = sSql & "  EMC_PASSPORTNO , "
            sSql = sSql & "  EMPLOYMAST.EMC_VISANO, "
            sSql = sSql & "  EMD_VEXPIRYDATE , "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS , "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS2 , "
            sSql = sSql & "  EMPLOYMAST.EMD_DOJ, "
            sSql = sSql & "  EMPLOYMAST.EMD_EXPDAT, "
            sSql = sSql & "  GRADEMAST.GRC_DESC, "
            sSql = sSql & "  REG_PROFSKILL.SUBJECT, "
            sSql = sSql & "  EMPLOYMAST.EMC_NAME, "
            sSql = sSql & "  EMPLOYMAST.EM_CODE, "
            sSql = sSql & "  REG_PROFSKILL.REGID, "
            sSql = sSql & "  EMPLOYMAST.EML_ACTIVE "
            ' UNION ALL keeps duplicates, so an employee with dependents and also a non-dependent
            ' patient row appears once in each half.
            sSql = sSql & "UNION ALL "
            sSql = sSql & "SELECT EMPLOYMAST.EMC_ALIAS EMPCODE, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NAME) EMPNAME, "
            sSql = sSql & "  Initcap(DEPTMAST.DPC_DESC) DEPARTMENT, "
            sSql = sSql & "  Initcap(DESIGMAST.DSC_DESC) DESIGNATION, "
            sSql = sSql & "  DESIGMAST.DS_CODE DESIGNATIONCODE, "
            sSql = sSql & "  Initcap(EMPTYPE.TYC_NAME) EMPTYPE, "
            sSql = sSql & "  EMPTYPE.TY_CODE EMPYPECODE, "
            sSql = sSql & "  EMPLOYMAST.EMC_BLDGRP BLOODGROUP, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAPHONE PHONE, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAMOBILE MOBILE, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_EMAIL) EMAIL, "
            sSql = sSql & "  DECODE (EMPLOYMAST.EMC_SEX, 'M', 'Male', 'F', 'Female', 'T', 'Transgender', 'O', 'Other', 'Other') GENDER, "
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_DOB,'dd-mm-yyyy') DOB, "
            sSql = sSql & "  EMPLOYMAST.EMN_WEIGHT WEIGHT, "
            sSql = sSql & "  DECODE (EMPLOYMAST.EMC_MARTIAL, 'S', 'Single', 'Married') MARITALSTATUS, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NATIONALITY) NATIONALITY, "
            sSql = sSql & "  EMC_PASSPORTNO PASSPORTNO, "
            sSql = sSql & "  EMPLOYMAST.EMC_VISANO VISANO, "
            sSql = sSql & "  EMD_VEXPIRYDATE VISAEXPIRYDATE, "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS IDMARK1, "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS2 IDMARK2, "
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_DOJ,'dd-mm-yyyy') DATEOFJOIN, "
            sSql = sSql & "  TO_CHAR(EMPLOYMAST.EMD_EXPDAT,'dd-mm-yyyy') DATEOFRETIREMENT, "
            sSql = sSql & "  Initcap(GRADEMAST.GRC_DESC) EMPGRADE, "
            sSql = sSql & "  DECODE (EMPLOYMAST.EML_ACTIVE, 'T', 'Active', 'Inactive') STATUS, "
            sSql = sSql & "  Initcap(REG_PROFSKILL.SUBJECT) SUBJECT, "
            sSql = sSql & "  Initcap(EMPLOYMAST.EMC_NAME) EMC_NAME, "
            sSql = sSql & "  EMPLOYMAST.EM_CODE, "
            sSql = sSql & "  REG_PROFSKILL.REGID, "
            ' Mirrors the aggregation branch of the first SELECT; both must change together or the
            ' column sets diverge.
            If versionNo = "10" Then
                sSql = sSql & "  (SELECT WM_CONCAT(QUA_COURCE) "
                sSql = sSql & "  FROM  " & strPayroll & "TEMP_QUALI "
                sSql = sSql & "  WHERE TEMP_QUALI.EM_CODE= EMPLOYMAST.EM_CODE "
                sSql = sSql & "  ) AS QUALIFICATIONS , "
                sSql = sSql & "  (SELECT WM_CONCAT(LANGUAGE) "
                sSql = sSql & "  FROM  " & strPayroll & "REG_LANGMAST A, "
                sSql = sSql & "     " & strPayroll & "REG_LANG B "
                sSql = sSql & "  WHERE A.LANGUAGE_ID=B.LANGUAGE_ID "
                sSql = sSql & "  AND B.REGID        = REG_PROFSKILL.REGID "
                sSql = sSql & "  ) AS KNOWNLANGUAGES, "
            Else
                sSql = sSql & "  (SELECT LISTAGG(QUA_COURCE, ',')  WITHIN GROUP (ORDER BY QUA_COURCE) "
                sSql = sSql & "  FROM  " & strPayroll & "TEMP_QUALI "
                sSql = sSql & "  WHERE TEMP_QUALI.EM_CODE= EMPLOYMAST.EM_CODE "
                sSql = sSql & "  ) AS QUALIFICATIONS , "
                sSql = sSql & "  (SELECT LISTAGG(LANGUAGE, ',')  WITHIN GROUP (ORDER BY LANGUAGE) "
                sSql = sSql & "  FROM  " & strPayroll & "REG_LANGMAST A, "
                sSql = sSql & "     " & strPayroll & "REG_LANG B "
                sSql = sSql & "  WHERE A.LANGUAGE_ID=B.LANGUAGE_ID "
                sSql = sSql & "  AND B.REGID        = REG_PROFSKILL.REGID "
                sSql = sSql & "  ) AS KNOWNLANGUAGES, "
            End If

            ' Here the real patient number is returned and depnCnt is NULL, the reverse of the
            ' first SELECT, so callers can tell the halves apart by which of the two is set.
            sSql = sSql & "  patient.PT_NO, "
            sSql = sSql & "  NULL  depnCnt "
            sSql = sSql & " FROM  " & strPayroll & "EMPLOYMAST, "
            sSql = sSql & "   " & strPayroll & "DEPTMAST, "
            sSql = sSql & "   " & strPayroll & "EMPTYPE, "
            sSql = sSql & "   " & strPayroll & "DESIGMAST, "
            sSql = sSql & "   " & strPayroll & "GRADEMAST, "
            sSql = sSql & "   " & strPayroll & "REG_PROFSKILL, "
            sSql = sSql & "  patient "
            sSql = sSql & "WHERE EMPLOYMAST.DP_CODE   = DEPTMAST.DP_CODE "
            sSql = sSql & "AND EMPLOYMAST.DS_CODE     = DESIGMAST.DS_CODE "
            sSql = sSql & "AND EMPLOYMAST.TY_CODE     = EMPTYPE.TY_CODE "
            sSql = sSql & "AND EMPLOYMAST.GR_CODE     = GRADEMAST.GR_CODE "
            sSql = sSql & "AND EMPLOYMAST.EM_CODE     = REG_PROFSKILL.EM_CODE(+) "
            sSql = sSql & "AND patient.PTC_EMPID(+)   = EMPLOYMAST.EMC_ALIAS "
            If sFilterConditions.Length > 0 Then
                sSql = sSql & sFilterConditions
            End If
            ' Keeps employees with no matched patient row (the outer join yields NULL) and patient
            ' rows with no dependent marker. Example: an employee with no patient rows returns one
            ' row with PT_NO and depnCnt both NULL.
            sSql = sSql & "AND patient.DEPPENDUNIQ IS NULL "
            sSql = sSql & "GROUP BY EMPLOYMAST.EMC_ALIAS, "
            sSql = sSql & "  EMPLOYMAST.EMC_NAME, "
            sSql = sSql & "  DEPTMAST.DPC_DESC, "
            sSql = sSql & "  DESIGMAST.DSC_DESC, "
            sSql = sSql & "  DESIGMAST.DS_CODE, "
            sSql = sSql & "  EMPTYPE.TYC_NAME, "
            sSql = sSql & "  EMPTYPE.TY_CODE, "
            sSql = sSql & "  EMPLOYMAST.EMC_BLDGRP, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAPHONE, "
            sSql = sSql & "  EMPLOYMAST.EMC_LAMOBILE, "
            sSql = sSql & "  EMPLOYMAST.EMC_EMAIL, "
            sSql = sSql & "  EMPLOYMAST.EMC_SEX, "
            sSql = sSql & "  EMPLOYMAST.EMD_DOB, "
            sSql = sSql & "  EMPLOYMAST.EMN_WEIGHT , "
            sSql = sSql & "  EMPLOYMAST.EMC_MARTIAL, "
            sSql = sSql & "  EMPLOYMAST.EMC_NATIONALITY , "
            sSql = sSql & "  EMC_PASSPORTNO , "
            sSql = sSql & "  EMPLOYMAST.EMC_VISANO, "
            sSql = sSql & "  EMD_VEXPIRYDATE , "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS , "
            sSql = sSql & "  EMPLOYMAST.EMC_IDMARKS2 , "
            sSql = sSql & "  EMPLOYMAST.EMD_DOJ, "
            sSql = sSql & "  EMPLOYMAST.EMD_EXPDAT, "
            sSql = sSql & "  GRADEMAST.GRC_DESC, "
            sSql = sSql & "  REG_PROFSKILL.SUBJECT, "
            sSql = sSql & "  EMPLOYMAST.EMC_NAME, "
            sSql = sSql & "  EMPLOYMAST.EM_CODE, "
            sSql = sSql & "  REG_PROFSKILL.REGID, "
            ' PT_NO is grouped in this half, so each non-dependent patient row stays a separate
            ' output row instead of being folded together.
            sSql = sSql & "  patient.PT_NO, "
            sSql = sSql & "  EMPLOYMAST.EML_ACTIVE "
            ' Applies to the combined result of both SELECTs and refers to the output alias, so
            ' rows of the same employee from either half sort together.
            sSql = sSql & "ORDER BY EMPCODE"
            oCommand.CommandText = sSql
            ' The reader is closed by Using before the connection is closed, and Load takes its
            ' columns from the query aliases.
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            ' Logs the class name, method name, message and raw request URL. The same pattern
            ' recurs in every method of this class, always returning Nothing, so callers must
            ' treat Nothing as a failure and an empty table as no data.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths; disposing a connection already closed
            ' above is harmless.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns DP_CODE and DPC_DESC for active departments, sorted by description, read through the
    ''' payroll connection.
    ''' </summary>
    Public Function GetEmpDepartment() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            ' The payroll connection lets the lookup queries use unqualified table names, unlike
            ' the main query, which prefixes them.
            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection
            ' NVL treats a NULL active flag as 'F', so only rows explicitly flagged 'T' are
            ' listed.
            sSql = "select DP_CODE,DPC_DESC from DEPTMAST where NVL(DPL_ACTIVE,'F')='T' order by DPC_DESC ASC "
            oCommand.CommandText = sSql

            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns TY_CODE and TYC_NAME for employee types whose active flag is 'T', sorted by name; it
    ''' follows the same connect, load, log-on-error flow as the department lookup.
    ''' </summary>
    Public Function GetEmpType() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection

            ' A NULL TYL_ACTIVE counts as inactive through NVL, matching the department rule.
            sSql = "select TY_CODE,TYC_NAME from emptype where NVL(TYL_ACTIVE,'F')='T' order by TYC_NAME ASC"
            oCommand.CommandText = sSql

            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns DS_CODE and DSC_DESC for designations sorted by description, filtered on GRL_ACTIVE
    ''' being 'T'.
    ''' </summary>
    Public Function GetEmpDesignation() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection

            ' As in the other lookups, a NULL flag becomes 'F' and the row is left out.
            sSql = "select DS_CODE,DSC_DESC from DESIGMAST where NVL(GRL_ACTIVE,'F')='T' order by DSC_DESC ASC "
            oCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every qualification row, TQ_CODE with QUA_COURCE, sorted by course; there is no
    ''' active filter, so all rows come back.
    ''' </summary>
    Public Function GetEmpQualification() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection

            ' This is the same table the main query aggregates into the QUALIFICATIONS column,
            ' here read unqualified through the payroll connection.
            sSql = "  select TQ_CODE,QUA_COURCE from temp_quali order by QUA_COURCE ASC"
            oCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns SUBJECT and REGID for every skill row, sorted by subject, with no filter; REGID is
    ''' the key the main query uses to link languages.
    ''' </summary>
    Public Function GetEmpProSkills() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection

            ' Repeated subjects are not collapsed, so the same subject can appear once per
            ' registration.
            sSql = "    select SUBJECT,REGID from REG_PROFSKILL ORDER BY SUBJECT ASC"
            oCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns LANGUAGE_ID and language for every language master row, sorted by name.
    ''' </summary>
    Public Function GetEmpLanguage() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            oConnection.ConnectionString = oAppSettings.GetConnectionStringPayroll
            oConnection.Open()
            oCommand.Connection = oConnection

            ' LANGUAGE_ID is the key that links this table to REG_LANG in the KNOWNLANGUAGES
            ' subquery of the main query.
            sSql = "select LANGUAGE_ID,language from reg_langmast ORDER BY language ASC"
            oCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the dependent patient rows for one employee code, matched against patient.PTC_EMPID,
    ''' with gender, date of birth, age and a joined address, from the main connection.
    ''' </summary>
    Public Function GetEmpDependents(ByVal empCoed As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim listupdateRes As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            ' Uses the main connection, the same one the main employee query uses to read the
            ' patient table.
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' Unlike the main query, this one is a single statement with one bound parameter and
            ' no caller-supplied SQL text.
            sSql = sSql & "SELECT PT_NO, "
            sSql = sSql & "  PTC_PTNAME, "
            ' Gender words here are 'MALE', 'Female', 'Transgender' and 'Other', with any unknown
            ' code or NULL falling to 'Other'.
            sSql = sSql & "  DECODE(PTC_SEX,'M','MALE','F','Female','T','Transgender','O','Other','Other') Gender, "
            ' Dates are returned as DD/MM/YYYY text, a different separator from the dd-mm-yyyy
            ' used by the main query.
            sSql = sSql & "  TO_CHAR(PTD_DOB,'DD/MM/YYYY') DOB, "
            sSql = sSql & "  PTN_YEARAGE Age, "
            ' Joins four address lines: a NULL line, or one whose text is literally 'N', becomes a
            ' single space, and lines two to four are prefixed by a comma when present. Example:
            ' '12 Main St.', NULL, 'City', NULL gives '12 Main St. ,City ', then the outer REPLACE
            ' gives '12 Main St  ,City '.
            sSql = sSql & "  (REPLACE( ( "
            sSql = sSql & "  CASE NVL(PTC_LOADD1,'N') "
            sSql = sSql & "    WHEN 'N' "
            sSql = sSql & "    THEN ' ' "
            sSql = sSql & "    ELSE NVL(PTC_LOADD1,'N') "
            sSql = sSql & "  END) "
            sSql = sSql & "  ||( "
            sSql = sSql & "  CASE NVL(PTC_LOADD2,'N') "
            sSql = sSql & "    WHEN 'N' "
            sSql = sSql & "    THEN ' ' "
            sSql = sSql & "    ELSE ',' "
            sSql = sSql & "      ||NVL(PTC_LOADD2,'N') "
            sSql = sSql & "  END) "
            sSql = sSql & "  ||( "
            sSql = sSql & "  CASE NVL(PTC_LOADD3,'N') "
            sSql = sSql & "    WHEN 'N' "
            sSql = sSql & "    THEN ' ' "
            sSql = sSql & "    ELSE ',' "
            sSql = sSql & "      ||NVL(PTC_LOADD3,'N') "
            sSql = sSql & "  END) "
            sSql = sSql & "  ||( "
            sSql = sSql & "  CASE NVL(PTC_LOADD4,'N') "
            sSql = sSql & "    WHEN 'N' "
            sSql = sSql & "    THEN ' ' "
            sSql = sSql & "    ELSE ',' "
            sSql = sSql & "      ||NVL(PTC_LOADD4,'N') "
            ' REPLACE turns every period in the joined address into a space, including periods
            ' inside the address text itself.
            sSql = sSql & "  END),'.',' ')) ADDR "
            sSql = sSql & "FROM patient "
            ' Rows count as dependents when DEPPENDUNIQ is set and not the text 'N'. The employee
            ' match also goes through NVL, so passing 'N' as the code would match patients with no
            ' employee id.
            sSql = sSql & "WHERE NVL(patient.DEPPENDUNIQ,'N') <>'N' and NVL(patient.PTC_EMPID,'N')=?"
            oCommand.CommandText = sSql
            ' OLE DB binds parameters by position, so the "?" name is only a label. A Nothing code
            ' is replaced by String.Empty before binding.
            oCommand.Parameters.AddWithValue("?", If(empCoed, String.Empty))
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oReader)
            End Using
            oConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
End Class
