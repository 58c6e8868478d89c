' Reads reference growth-chart percentile tables and a patient's own measurements from an Oracle
' database over OLE DB, and returns each result as a DataTable. The GetDefaultValue methods load
' per-sex percentile curves, optionally filtered by a chart type such as "US" or "IN". The
' GetPatient methods load one patient's measurements grouped by calendar month or by year of life.
' GetPatientDOBAndSex returns a one-row table whose PtDob and PtYrs columns GetPatient2To20BMI,
' GetPatient2To20Height and GetPatient2To20Weight need as their _dtDOB argument, so it must be
' called first. No state is shared between calls: each method opens, uses and disposes its own
' connection, logs any exception and returns Nothing.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreTier
Imports System.Reflection
''' <summary>
''' Holds no fields, so instances are interchangeable and each method call stands alone; callers
''' must treat a Nothing result as "query failed" and an empty table as "no data".
''' </summary>
Public Class GrowthChartDAL

    ''' -------------------------------- ADULT BMI GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns BMI weigth for Adult
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC2To20BMIForAge(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable
        ' A fresh AppSettings per call supplies the connection string, the schema prefix and the
        ' error log writer used in the Catch block.
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            ' This prefix is concatenated directly before each table name with nothing added
            ' between, so whatever separator a qualified name needs must already be part of the
            ' returned value.
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Every column is aliased to its own name, so the DataTable columns are named AGEMOS,
            ' SEX, P3 … P97, CURRENTBMI and STATUS whatever naming the provider would otherwise
            ' apply.
            sql = " SELECT GROWTHCHART2TO20_BMIFORAGE.AGEMOS as AGEMOS, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.SEX as SEX, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P3 as P3, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P5 as P5 , "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P10 as P10, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P25 as P25, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P50 as P50, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P75 as P75, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P85 as P85, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P90 as P90, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P95 as P95 , "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.P97 as P97, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.CURRENTBMI as CURRENTBMI, "
            sql &= "       GROWTHCHART2TO20_BMIFORAGE.STATUS as STATUS "
            sql &= "  FROM " & Clinical_User & "GROWTHCHART2TO20_BMIFORAGE "
            ' NVL treats a row with a null STATUS as active, so only rows explicitly marked with a
            ' value other than 'Y' are dropped.
            sql &= "  WHERE nvl(GROWTHCHART2TO20_BMIFORAGE.STATUS,'Y')='Y'"

            ' Only the exact uppercase "M" selects SEX=1; "F", "m", an empty string or Nothing all
            ' fall to SEX=2.
            If PtSex = "M" Then
                sql &= "  AND GROWTHCHART2TO20_BMIFORAGE.SEX=1 "
            Else
                sql &= "  AND GROWTHCHART2TO20_BMIFORAGE.SEX=2 "
            End If
            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and "" skip
            ' this filter and return rows of every chart type. Otherwise NVL maps a null GCC_TYPE
            ' to 'US', so the default "US" also matches untagged rows while "IN" matches only rows
            ' tagged IN.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                ' OLE DB binds "?" placeholders by position, not by name, so this parameter must
                ' be added in the same order as its placeholder appears in the text; the name
                ' "Type" is ignored by the provider.
                cmd.Parameters.AddWithValue("Type", Type)
            End If
            ' Sorting by age in months gives the caller the curve points in plotting order.
            sql &= "  ORDER BY AGEMOS"

            cmd.CommandText = sql

            ' The reader is closed by Using before the connection is closed, and Load copies all
            ' rows so the table stays usable after both are gone.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Closing here releases the connection on the success path; Finally disposes it again,
            ' which also covers the exception path.
            cn.Close()
            Return dt

        Catch ex As Exception
            ' Any failure, including a bad connection string or a missing table, is written to the
            ' log and turned into a Nothing return instead of an exception, so callers must test
            ' for Nothing before reading rows.
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            ' Runs on both paths; disposing the connection closes it if the Try block left it
            ' open.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' -------------------------------- ADULT BMI GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns  weigth and age for Adult
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC2To20WeightForAge(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Same shape as the BMI query but with no P85 column, and CURRENTWEIGHT and STATUS
            ' carry no alias, so their column names come from what the provider reports.
            sql = " SELECT GROWTHCHART2TO20_WEIGHTFORAGE.AGEMOS as AGEMOS, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.SEX as SEX, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P3 as P3, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P5 as P5, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P10 as P10, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P25 as P25, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P50 as P50, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P75 as P75, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P90 as P90, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P95 as P95, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.P97 as P97, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.CURRENTWEIGHT, "
            sql &= "       GROWTHCHART2TO20_WEIGHTFORAGE.STATUS "
            sql &= "  FROM " & Clinical_User & "GROWTHCHART2TO20_WEIGHTFORAGE "
            ' As in the BMI query, a null STATUS counts as active through NVL.
            sql &= "  WHERE  nvl(GROWTHCHART2TO20_WEIGHTFORAGE.STATUS,'Y')='Y' "
            ' SEX is compared as a number; "M" gives 1 and every other input gives 2.
            If PtSex = "M" Then
                sql &= "  AND  GROWTHCHART2TO20_WEIGHTFORAGE.SEX=1 "
            Else
                sql &= "  AND  GROWTHCHART2TO20_WEIGHTFORAGE.SEX=2 "
            End If
            ' Same chart-type rule as the BMI query: "" or Nothing returns all types, and a null
            ' GCC_TYPE is treated as 'US'.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If

            sql &= "  ORDER BY AGEMOS"

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Logs without the exception object itself and returns Nothing, matching the other
            ' percentile loaders.
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' -------------------------------- ADULT BMI GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns  Stature for Adult
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC2To20StatureForAge(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' No aliases are used here, so column names come from the provider; the set matches
            ' the weight query with CURRENTSTATURE in place of CURRENTWEIGHT.
            sql = " SELECT GROWTHCHART2TO20_STATUREFORAGE.AGEMOS, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.SEX, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P3, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P5, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P10, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P25, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P50, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P75, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P90, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P95, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.P97, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.CURRENTSTATURE, "
            sql &= "       GROWTHCHART2TO20_STATUREFORAGE.STATUS "
            sql &= "  FROM " & Clinical_User & "GROWTHCHART2TO20_STATUREFORAGE "
            ' Unlike the BMI and weight loaders, no NVL default is applied, so rows whose STATUS
            ' is null are not returned by this query.
            sql &= "  WHERE GROWTHCHART2TO20_STATUREFORAGE.STATUS='Y' "
            If PtSex = "M" Then
                ' SEX is compared with the quoted strings '1' and '2' here rather than numbers,
                ' leaving any conversion to the database.
                sql &= "  AND GROWTHCHART2TO20_STATUREFORAGE.SEX='1' "
            Else
                sql &= "  AND GROWTHCHART2TO20_STATUREFORAGE.SEX='2' "
            End If
            ' A non-empty Type adds the same NVL(GCC_TYPE,'US') filter, with the value bound to
            ' the single positional placeholder.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If
            sql &= "  ORDER BY AGEMOS"

            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Failure is logged and reported to the caller only as a Nothing result.
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' -------------------------------- 0-36 MONTH GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns default values for 0-36 month growth chart(age -weight)
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC36(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The L, M and S columns are returned alongside the fixed percentiles P3 to P97 and
            ' WEIGHT; this method passes them through unchanged.
            sql = " SELECT GROWTHCHART36.SEX, "
            sql &= "       GROWTHCHART36.AGEMOS, "
            sql &= "       GROWTHCHART36.L, "
            sql &= "       GROWTHCHART36.M, "
            sql &= "       GROWTHCHART36.S, "
            sql &= "       GROWTHCHART36.P3, "
            sql &= "       GROWTHCHART36.P5, "
            sql &= "       GROWTHCHART36.P10, "
            sql &= "       GROWTHCHART36.P25, "
            sql &= "       GROWTHCHART36.P50, "
            sql &= "       GROWTHCHART36.P75, "
            sql &= "       GROWTHCHART36.P90, "
            sql &= "       GROWTHCHART36.P95, "
            sql &= "       GROWTHCHART36.P97, "
            sql &= "       GROWTHCHART36.WEIGHT "
            ' The extra GCC_P1, GCC_P15, GCC_P85 and GCC_P99 columns are selected only for "IN",
            ' so for any other type the returned table lacks those columns and callers must not
            ' read them.
            If Type = "IN" Then
                sql &= "       ,GROWTHCHART36.GCC_P1,GROWTHCHART36.GCC_P15,GROWTHCHART36.GCC_P85,GROWTHCHART36.GCC_P99 "
            End If

            ' The leading comma lives in the optional fragment above, so the column list stays
            ' valid whether or not the IN columns are added.
            sql &= "  FROM " & Clinical_User & "GROWTHCHART36 "
            ' There is no STATUS filter on this table, so the sex test itself opens the WHERE
            ' clause and the type filter below is appended with AND.
            If PtSex = "M" Then
                sql &= " WHERE GROWTHCHART36.SEX=1 "
            Else
                sql &= " WHERE GROWTHCHART36.SEX=2 "
            End If
            ' With the default "US", rows whose GCC_TYPE is null are matched as US; passing ""
            ' returns every type mixed together.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If
            ' Rows come back ordered by age in months for plotting.
            sql &= "  ORDER BY AGEMOS"

            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' -------------------------------- 0-36 MONTH GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns the default values for 0-36 period (Head-cercumference)
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC36HeadCirc(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Head circumference percentiles by age; HEAD_CIRC is returned with P3 to P97.
            sql = " SELECT GROWTHCHART36_HEADCIRC.AGEMOS, "
            sql &= "       GROWTHCHART36_HEADCIRC.SEX, "
            sql &= "       GROWTHCHART36_HEADCIRC.P3, "
            sql &= "       GROWTHCHART36_HEADCIRC.P5, "
            sql &= "       GROWTHCHART36_HEADCIRC.P10, "
            sql &= "       GROWTHCHART36_HEADCIRC.P25, "
            sql &= "       GROWTHCHART36_HEADCIRC.P50, "
            sql &= "       GROWTHCHART36_HEADCIRC.P75, "
            sql &= "       GROWTHCHART36_HEADCIRC.P90, "
            sql &= "       GROWTHCHART36_HEADCIRC.P95, "
            sql &= "       GROWTHCHART36_HEADCIRC.P97, "
            sql &= "       GROWTHCHART36_HEADCIRC.HEAD_CIRC "
            ' As in GetDefaultValueGC36, the four GCC columns exist in the result only when Type
            ' is "IN".
            If Type = "IN" Then
                sql &= "       ,GROWTHCHART36_HEADCIRC.GCC_P1, " _
                          & "GROWTHCHART36_HEADCIRC.GCC_P15, " _
                          & "GROWTHCHART36_HEADCIRC.GCC_P85,GROWTHCHART36_HEADCIRC.GCC_P99"
            End If
            sql &= "  FROM " & Clinical_User & "GROWTHCHART36_HEADCIRC "
            ' "M" selects SEX 1 and every other value selects 2; this clause opens the WHERE
            ' because there is no status test here.
            If PtSex = "M" Then
                sql &= " WHERE GROWTHCHART36_HEADCIRC.SEX =1  "
            Else
                sql &= " WHERE GROWTHCHART36_HEADCIRC.SEX =2  "
            End If
            ' Chart-type filter with the same NVL default of 'US' and one positional parameter.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If
            sql &= "  ORDER BY AGEMOS"

            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' -------------------------------- 0-36 MONTH GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns the default values for 0-36 period (Height-Length)
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC36WeightForLength(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' This table is keyed by LENGTH_CM rather than AGEMOS, so each row is a percentile
            ' point at a given length, not at a given age.
            sql = " SELECT GROWTHCHART36_WEIGTFORLENGTH.LENGTH_CM, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.SEX, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P3, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P5, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P10, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P25, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P50, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P75, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P90, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P95, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.P97, "
            sql &= "       GROWTHCHART36_WEIGTFORLENGTH.CURRENTLENGTH "

            ' The outer test only guards the inner one; the GCC columns are added for "IN" alone,
            ' exactly as in the other 0-36 month loaders.
            If Type <> "" Then
                If Type = "IN" Then
                    sql &= "       ,GROWTHCHART36_WEIGTFORLENGTH.GCC_P1, "
                    sql &= "       GROWTHCHART36_WEIGTFORLENGTH.GCC_P15,"
                    sql &= "       GROWTHCHART36_WEIGTFORLENGTH.GCC_P85,"
                    sql &= "       GROWTHCHART36_WEIGTFORLENGTH.GCC_P99"
                End If
            End If

            ' Unlike the age-based loaders, no STATUS test is applied before the sex clause.
            sql &= "  FROM " & Clinical_User & "GROWTHCHART36_WEIGTFORLENGTH "
            If PtSex = "M" Then
                sql &= "  WHERE     GROWTHCHART36_WEIGTFORLENGTH.SEX=1 "
            Else
                sql &= "  WHERE     GROWTHCHART36_WEIGTFORLENGTH.SEX=2 "
            End If
            ' Same chart-type filter; an empty Type leaves rows of every type in the result.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If

            ' No ORDER BY is appended here, so rows arrive in whatever order the database returns
            ' and a caller that plots them must sort by LENGTH_CM itself.
            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' -------------------------------- 0-36 MONTH GROWTH CHART  --------------------------------
    ''' <summary>
    ''' This procedure returns the default values for 0-36 period (Height-Height)
    ''' 
    ''' </summary>
    Public Function GetDefaultValueGC36Height(ByVal PtSex As String, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Besides L, M, S and P3 to P97, this selects the PUB3 to PUB97 and PORDER columns and
            ' HEIGHT, all passed through unchanged.
            sql = " SELECT GROWTHCHART36HEIGHT.SEX, "
            sql &= "       GROWTHCHART36HEIGHT.AGEMOS, "
            sql &= "       GROWTHCHART36HEIGHT.L, "
            sql &= "       GROWTHCHART36HEIGHT.M, "
            sql &= "       GROWTHCHART36HEIGHT.S, "
            sql &= "       GROWTHCHART36HEIGHT.P3, "
            sql &= "       GROWTHCHART36HEIGHT.P5, "
            sql &= "       GROWTHCHART36HEIGHT.P10, "
            sql &= "       GROWTHCHART36HEIGHT.P25, "
            sql &= "       GROWTHCHART36HEIGHT.P50, "
            sql &= "       GROWTHCHART36HEIGHT.P75, "
            sql &= "       GROWTHCHART36HEIGHT.P90, "
            sql &= "       GROWTHCHART36HEIGHT.P95, "
            sql &= "       GROWTHCHART36HEIGHT.P97, "
            sql &= "       GROWTHCHART36HEIGHT.PUB3, "
            sql &= "       GROWTHCHART36HEIGHT.PUB5, "
            sql &= "       GROWTHCHART36HEIGHT.PUB10, "
            sql &= "       GROWTHCHART36HEIGHT.PUB25, "
            sql &= "       GROWTHCHART36HEIGHT.PUB50, "
            sql &= "       GROWTHCHART36HEIGHT.PUB75, "
            sql &= "       GROWTHCHART36HEIGHT.PUB90, "
            sql &= "       GROWTHCHART36HEIGHT.PUB95, "
            sql &= "       GROWTHCHART36HEIGHT.PUB97, "
            sql &= "       GROWTHCHART36HEIGHT.PORDER, "
            sql &= "       GROWTHCHART36HEIGHT.HEIGHT "

            ' The four GCC columns are appended only for "IN"; the leading comma on the first one
            ' keeps the list valid.
            If Type <> "" Then
                If Type = "IN" Then
                    sql &= "       ,GROWTHCHART36HEIGHT.GCC_P1, "
                    sql &= "       GROWTHCHART36HEIGHT.GCC_P15,"
                    sql &= "       GROWTHCHART36HEIGHT.GCC_P85,"
                    sql &= "       GROWTHCHART36HEIGHT.GCC_P99"
                End If
            End If

            sql &= "  FROM " & Clinical_User & "GROWTHCHART36HEIGHT "
            If PtSex = "M" Then
                sql &= " WHERE GROWTHCHART36HEIGHT.SEX=1 "
            Else
                sql &= " WHERE GROWTHCHART36HEIGHT.SEX=2 "
            End If
            ' Chart-type filter as in the other loaders, bound to the only placeholder in the
            ' text.
            If Type <> "" Then
                sql &= "  AND   NVL(GCC_TYPE,'US')=?"
                cmd.Parameters.AddWithValue("Type", Type)
            End If

            ' No ORDER BY is appended, so callers get rows in database order rather than by
            ' AGEMOS.
            cmd.CommandText = sql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' ------------------------------------- GET PATIENT DATE OF BIRTH AND SEX------------------------------------
    ''' <summary>
    ''' This procedure returns PATIENT DATE OF BIRTH AND SEX
    ''' 
    ''' </summary>
    Public Function GetPatientDOBAndSex(ByVal PtNo As String) As DataTable
        ' Returns one row per matching patient number, holding sex, date of birth and a stored age
        ' in years.
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' PtDob is returned as text in dd/MM/yyyy; the 2-to-20 patient loaders parse it with
            ' that same mask, so the two formats must change together. PtYrs is their fallback
            ' when the date is null.
            sql = " SELECT PTC_SEX as PtSex,to_char(PTD_DOB,'dd/MM/yyyy') as PtDob,ptn_yearage as PtYrs FROM PATIENT "
            sql &= "WHERE PT_NO=?"
            cmd.CommandText = sql
            ' If() turns a Nothing patient number into "", which binds a valid value and simply
            ' finds no patient, giving an empty table rather than an error.
            cmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Unlike the percentile loaders, this log line passes the exception object and reads
            ' HttpContext.Current.Request, so it expects to be running inside a web request.
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's largest recorded height for each calendar month, from nurse
    ''' assessments and from outpatient consults, as columns height, mon and yr.
    ''' </summary>
    Public Function GetPatient36Height(ByVal PtNo As String) As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The inner query keeps one row per distinct date and height with a positive height;
            ' the outer query then takes the maximum per year and month. For example, nurse
            ' entries of 80 and 82 in March 2020 become one row with height 82, mon '03' and yr
            ' '2020'. UNION ALL does not merge the two sources, so a month present in both yields
            ' two rows.
            sql = "  " _
                & "  SELECT nvl(MAX (opn_height),'0') height,     " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   opn_height,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "nurse_assessment where pt_no = ? and nvl(opn_height,0)>0 " _
                & "          GROUP BY vsd_date, pt_no, opn_height  " _
                & "          ORDER BY vsd_date)  " _
                & " GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                & " UNION ALL " _
                & "     SELECT nvl(MAX (opn_height),'0') height,     " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   opn_height,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "oppatientconsult where pt_no = ? and nvl(opn_height,0)>0" _
                & "          GROUP BY vsd_date, pt_no, opn_height  " _
                & "          ORDER BY vsd_date)  " _
                & "GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                & "ORDER BY yr, mon  "

            cmd.CommandText = sql
            ' Two placeholders appear in the text, one per source table, so the same patient
            ' number is bound twice in order.
            cmd.Parameters.AddWithValue("PtNo1", If(PtNo, ""))
            cmd.Parameters.AddWithValue("PtNo2", If(PtNo, ""))

            ' The final ORDER BY yr, mon sorts strings, which matches date order because 'YYYY'
            ' has four digits and 'mm' is zero-padded.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' Failure is logged with the request URL and reported to the caller as Nothing.
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Per-month maximum weight, built exactly like GetPatient36Height but on opn_weight; nulls and
    ''' non-positive weights are excluded before grouping.
    ''' </summary>
    Public Function GetPatient36Weight(ByVal PtNo As String) As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' Each source contributes at most one row per year and month; a month recorded in both
            ' nurse assessments and consults appears twice because UNION ALL keeps duplicates.
            sql = " SELECT nvl(MAX (opn_weight),'0') weight,     " _
                    & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                    & "         TO_CHAR (vsd_date, 'YYYY') yr           " _
                    & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                    & "                   opn_weight,  " _
                    & "                   vsd_date,  " _
                    & "                   pt_no,  " _
                    & "                   TO_CHAR (vsd_date, 'mm') month  " _
                    & "              FROM " & Clinical_User & "nurse_assessment where  pt_no = ? and nvl(opn_weight,0)>0" _
                    & "          GROUP BY vsd_date, pt_no, opn_weight  " _
                    & "          ORDER BY vsd_date)  " _
                    & " GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                    & " UNION ALL " _
                    & " SELECT nvl(MAX (opn_weight),'0') weight,     " _
                    & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                    & "         TO_CHAR (vsd_date, 'YYYY') yr           " _
                    & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                    & "                   opn_weight,  " _
                    & "                   vsd_date,  " _
                    & "                   pt_no,  " _
                    & "                   TO_CHAR (vsd_date, 'mm') month  " _
                    & "              FROM " & Clinical_User & "oppatientconsult where  pt_no = ? and nvl(opn_weight,0)>0" _
                    & "          GROUP BY vsd_date, pt_no, opn_weight  " _
                    & "          ORDER BY vsd_date)  " _
                    & "GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                    & "ORDER BY yr, mon  "

            cmd.CommandText = sql
            ' The patient number is bound once for each "?" in positional order.
            cmd.Parameters.AddWithValue("PtNo1", If(PtNo, ""))
            cmd.Parameters.AddWithValue("PtNo2", If(PtNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Per-month maximum head circumference from the HC column of both source tables, excluding
    ''' null and non-positive readings.
    ''' </summary>
    Public Function GetPatient36HeadCirc(ByVal PtNo As String) As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Same two-level grouping as the height query: distinct date and HC pairs first, then
            ' the largest HC per year and month; result columns are HC, mon and yr.
            sql = "  " _
                & "  SELECT nvl(MAX (HC),'0') HC,  " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   HC,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "nurse_assessment  where  pt_no = ? and nvl(HC,0)>0" _
                & "          GROUP BY vsd_date, pt_no, HC  " _
                & "          ORDER BY vsd_date)  " _
                & " GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                & " UNION ALL" _
                & " SELECT nvl(MAX (HC),'0') HC,  " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   HC,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "oppatientconsult  where  pt_no = ? and nvl(HC,0)>0" _
                & "          GROUP BY vsd_date, pt_no, HC  " _
                & "          ORDER BY vsd_date)  " _
                & "GROUP BY month, TO_CHAR (vsd_date, 'mm'), TO_CHAR (vsd_date, 'YYYY')  " _
                & "ORDER BY yr, mon  "

            cmd.CommandText = sql
            ' Both placeholders receive the same patient number, first for nurse_assessment and
            ' then for oppatientconsult.
            cmd.Parameters.AddWithValue("PtNo1", If(PtNo, ""))
            cmd.Parameters.AddWithValue("PtNo2", If(PtNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns height and weight pairs by month for BMI plotting, from both source tables.
    ''' </summary>
    Public Function GetPatient36BMI(ByVal PtNo As String) As DataTable
        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' The outer grouping also includes opn_weight, so a month yields one row per distinct
            ' weight, each with the largest height seen at that weight. For example, March 2020
            ' entries (80, 10), (82, 10) and (81, 11) give rows (82, 10) and (81, 11). The
            ' opn_height <> 0 test also drops null heights, while a null weight is reported as
            ' '0'.
            sql = "  " _
                & "  SELECT MAX (opn_height) height,  " _
                & "        nvl(opn_weight,'0') weight,  " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   opn_height,  " _
                & "                   opn_weight,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "nurse_assessment  where  pt_no = ? AND opn_height <> 0  " _
                & "          GROUP BY vsd_date,  " _
                & "                   pt_no,  " _
                & "                   opn_height,  " _
                & "                   opn_weight  " _
                & "          ORDER BY vsd_date)  " _
                & " GROUP BY month,  " _
                & "         TO_CHAR (vsd_date, 'mm'),  " _
                & "         TO_CHAR (vsd_date, 'YYYY'),  " _
                & "         opn_weight  " _
                & " UNION ALL " _
                & "  SELECT MAX (opn_height) height,  " _
                & "        nvl(opn_weight,'0') weight,  " _
                & "         TO_CHAR (vsd_date, 'mm') mon,  " _
                & "         TO_CHAR (vsd_date, 'YYYY') yr  " _
                & "    FROM (  SELECT MAX (opn_key) opn_key,  " _
                & "                   opn_height,  " _
                & "                   opn_weight,  " _
                & "                   vsd_date,  " _
                & "                   pt_no,  " _
                & "                   TO_CHAR (vsd_date, 'mm') month  " _
                & "              FROM " & Clinical_User & "oppatientconsult  where  pt_no = ? AND opn_height <> 0  " _
                & "          GROUP BY vsd_date,  " _
                & "                   pt_no,  " _
                & "                   opn_height,  " _
                & "                   opn_weight  " _
                & "          ORDER BY vsd_date)  " _
                & " GROUP BY month,  " _
                & "         TO_CHAR (vsd_date, 'mm'),  " _
                & "         TO_CHAR (vsd_date, 'YYYY'),  " _
                & "         opn_weight  " _
                & "ORDER BY yr, mon  "

            cmd.CommandText = sql
            ' Two positional parameters carry the same patient number into the two halves of the
            ' UNION ALL.
            cmd.Parameters.AddWithValue("PtNo1", If(PtNo, ""))
            cmd.Parameters.AddWithValue("PtNo2", If(PtNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            Objappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Builds one row per year of life holding the largest BMI recorded by nurses in that year.
    ''' _dtDOB must be the table from GetPatientDOBAndSex with at least one row; a Nothing or empty
    ''' table raises inside the Try and the method returns Nothing.
    ''' </summary>
    Public Function GetPatient2To20BMI(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim BMI As Double = Nothing
        Dim PtDobdt As Date
        Dim dtBMI As New DataTable
        Dim Yrs As Integer
        Dim row As DataRow
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Dim CDB As New ClassDbFunctions

            ' Only the first row is read. A non-null PtDob is parsed with the dd/MM/yyyy mask it
            ' was produced with.
            If IsDBNull(_dtDOB.Rows(0).Item("PtDob")) = False Then
                CDB.ConvertToDate(CStr(_dtDOB.Rows(0).Item("PtDob")), PtDobdt, "dd/MM/yyyy")
            Else
                ' With no date of birth, it is estimated as today minus PtYrs whole years; for
                ' example PtYrs 7 read on 10/05/2024 gives 10/05/2017.
                PtDobdt = Date.Now.Date.AddYears(CInt(-Val(_dtDOB.Rows(0).Item("PtYrs"))))
            End If

            ' This is a calendar-year difference, not an exact age: born 20/12/2010 and run on
            ' 05/01/2021 gives 11 although the child is 10. A date of birth in the future makes it
            ' negative, the loop below never runs, and an empty table is returned.
            Yrs = Date.Now.Year - PtDobdt.Year
            ' The window count is capped at 18 for "IN" and 20 for every other Type; Type is not
            ' used in the query itself.
            If Type = "IN" Then
                If Yrs > 18 Then Yrs = 18
            Else
                If Yrs > 20 Then Yrs = 20
            End If

            ' tmpdt walks forward one birthday at a time and marks the start of each year-of-life
            ' window.
            Dim tmpdt As Date = PtDobdt
            ' Columns added by name only get the String type, so BMI and yr values are stored as
            ' text and callers must convert them.
            dtBMI.Columns.Add("BMI")
            dtBMI.Columns.Add("yr")
            ' The bound is inclusive, so Yrs 3 queries four windows: the years starting at birth
            ' and at the first, second and third birthdays.
            For i As Integer = 0 To Yrs
                BMI = Nothing
                ' Each window runs from one birthday to the day before the next, e.g. 15/06/2015
                ' to 14/06/2016. The dates are formatted with the invariant culture so the text
                ' always matches the dd/MM/yyyy mask given to to_date, whatever the server's
                ' culture.
                sql = "   SELECT nvl(MAX (BMI),'0') BMI " _
                & "              FROM " & Clinical_User & "nurse_assessment" _
                & "            WHERE pt_no =? " _
                & "            AND VSD_DATE BETWEEN to_date('" & tmpdt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') " _
                & "            AND to_date('" & tmpdt.AddYears(1).AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

                cmd.CommandText = sql
                ' The command is reused across iterations, so clearing first keeps exactly one
                ' value bound to the single placeholder.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
                ' When no readings fall in the window, MAX yields null and NVL turns it into '0',
                ' so CDbl always receives a value.
                BMI = CDbl(cmd.ExecuteScalar)
                ' Windows without a positive reading add no row, so the result can have gaps and
                ' may be empty.
                If BMI > 0 Then
                    row = dtBMI.NewRow
                    row.Item("BMI") = BMI
                    ' The label is the calendar year in which the window starts, not the age; a
                    ' child born 15/06/2015 gets 2015, 2016 and so on.
                    row.Item("yr") = tmpdt.Year
                    dtBMI.Rows.Add(row)
                End If
                ' Moving by AddYears keeps each window aligned to the birthday; a 29 February
                ' birth date moves to 28 February in non-leap years.
                tmpdt = tmpdt.AddYears(1)
            Next
            cn.Close()
            Return dtBMI
        Catch ex As Exception
            ' Any failure, including a missing PtDob or PtYrs column, is logged and returns
            ' Nothing.
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same year-of-life walk as GetPatient2To20BMI, but takes the largest nurse-recorded
    ''' opn_height in each window. The BMI-named variables here hold heights.
    ''' </summary>
    Public Function GetPatient2To20Height(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim BMI As Double = Nothing
        Dim PtDobdt As Date
        Dim dtBMI As New DataTable
        Dim Yrs As Integer
        Dim row As DataRow
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        BMI = Nothing
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Dim CDB As New ClassDbFunctions

            ' Reads only the first row of the date-of-birth table; its PtDob text must use
            ' dd/MM/yyyy.
            If IsDBNull(_dtDOB.Rows(0).Item("PtDob")) = False Then
                CDB.ConvertToDate(CStr(_dtDOB.Rows(0).Item("PtDob")), PtDobdt, "dd/MM/yyyy")
            Else
                PtDobdt = Date.Now.Date.AddYears(CInt(-Val(_dtDOB.Rows(0).Item("PtYrs"))))
            End If

            ' Calendar-year difference capped at 18 for "IN" and 20 otherwise, giving up to 19 or
            ' 21 windows.
            Yrs = Date.Now.Year - PtDobdt.Year
            If Type = "IN" Then
                If Yrs > 18 Then Yrs = 18
            Else
                If Yrs > 20 Then Yrs = 20
            End If

            Dim tmpdt As Date = PtDobdt
            ' Both columns are String-typed because no type is given.
            dtBMI.Columns.Add("height")
            dtBMI.Columns.Add("yr")
            For i As Integer = 0 To Yrs
                BMI = Nothing
                ' Window bounds are inlined as dd/MM/yyyy text built with the invariant culture to
                ' match the to_date mask, while the patient number stays a bound parameter.
                sql = "   SELECT nvl(MAX (opn_height),'0') height " _
                & "              FROM " & Clinical_User & "nurse_assessment" _
                & "            WHERE pt_no =? " _
                & "            AND VSD_DATE BETWEEN to_date('" & tmpdt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') " _
                & "            AND to_date('" & tmpdt.AddYears(1).AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
                ' NVL guarantees '0' for an empty window, which the positive test below then
                ' skips.
                BMI = CDbl(cmd.ExecuteScalar)
                If BMI > 0 Then
                    row = dtBMI.NewRow
                    ' The height is stored under "height" and labelled with the starting calendar
                    ' year of its window.
                    row.Item("height") = BMI
                    row.Item("yr") = tmpdt.Year
                    dtBMI.Rows.Add(row)
                End If
                tmpdt = tmpdt.AddYears(1)
            Next
            cn.Close()
            Return dtBMI
        Catch ex As Exception
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same year-of-life walk as the other 2-to-20 loaders, returning the largest opn_Weight per
    ''' window in columns opn_Weight and yr.
    ''' </summary>
    Public Function GetPatient2To20Weight(ByVal PtNo As String, ByVal _dtDOB As DataTable, Optional ByVal Type As String = "US") As DataTable

        Dim Objappsettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim BMI As Double = Nothing
        Dim PtDobdt As Date
        Dim dtBMI As New DataTable
        Dim Yrs As Integer
        Dim row As DataRow
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Try
            Dim Clinical_User As String = Objappsettings.GetClinicalUser()
            cn.ConnectionString = Objappsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Dim CDB As New ClassDbFunctions

            ' A null PtDob falls back to today minus PtYrs whole years.
            If IsDBNull(_dtDOB.Rows(0).Item("PtDob")) = False Then
                CDB.ConvertToDate(CStr(_dtDOB.Rows(0).Item("PtDob")), PtDobdt, "dd/MM/yyyy")
            Else
                PtDobdt = Date.Now.Date.AddYears(CInt(-Val(_dtDOB.Rows(0).Item("PtYrs"))))
            End If

            ' Yrs decides how many one-year windows are queried: Yrs + 1 after the cap.
            Yrs = Date.Now.Year - PtDobdt.Year
            If Type = "IN" Then
                If Yrs > 18 Then Yrs = 18
            Else
                If Yrs > 20 Then Yrs = 20
            End If

            Dim tmpdt As Date = PtDobdt
            ' Columns are String-typed; callers convert opn_Weight and yr before numeric use.
            dtBMI.Columns.Add("opn_Weight")
            dtBMI.Columns.Add("yr")
            For i As Integer = 0 To Yrs
                BMI = Nothing
                ' Each window covers one birthday up to the day before the next, both bounds
                ' inclusive under BETWEEN.
                sql = "   SELECT nvl(MAX (opn_Weight),'0') opn_Weight " _
                & "              FROM " & Clinical_User & "nurse_assessment" _
                & "            WHERE pt_no =? " _
                & "            AND VSD_DATE BETWEEN to_date('" & tmpdt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') " _
                & "            AND to_date('" & tmpdt.AddYears(1).AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
                ' Reset to Nothing each pass and then assigned from the scalar, which NVL makes
                ' '0' when there is no reading.
                BMI = CDbl(cmd.ExecuteScalar)
                If BMI > 0 Then
                    row = dtBMI.NewRow
                    row.Item("opn_Weight") = BMI
                    row.Item("yr") = tmpdt.Year
                    dtBMI.Rows.Add(row)
                End If
                ' Advancing the start by one year keeps the windows contiguous with no overlap.
                tmpdt = tmpdt.AddYears(1)

            Next
            cn.Close()
            Return dtBMI
        Catch ex As Exception
            ' Errors are logged without the exception object and the caller receives Nothing.
            Objappsettings.SaveTextToFile("GrowthChartDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "") 'Exception Handler
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
