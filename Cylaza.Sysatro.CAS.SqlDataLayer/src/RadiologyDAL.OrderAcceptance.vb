' This partial class reads radiology lookup lists and records order acceptance through OleDb.
' Every method builds a fresh connection from AppSettings.GetConnectionString, runs SQL bound with
' positional "?" parameters, and returns a DataTable, a scalar or a flag. Inside the Try, any
' exception is logged through SaveTextToFile, and the method then returns Nothing, or False for
' UpdateOrderAcceptance. GetNextOrderNo and UpdateOrderAcceptance both ask the database function
' gen_rad_orderno for a serial keyed by year and hospital. UpdateOrderAcceptance runs all of its
' statements in one transaction, so bill-line updates, film rows and the yearly last-serial
' counter commit or roll back together.
Imports System.Data
Imports System.Data.OleDb.OleDbConnection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class RadiologyDAL
    ''' <summary>
    ''' Returns the code and description of film sizes whose status is 'Y', sorted by description,
    ''' for use as a pick list.
    ''' </summary>
    Public Function GetFilmSize() As DataTable
        Dim Cls As New AppSettings
        Dim cnSQL As New OleDb.OleDbConnection
        Dim cmSQL As New OleDb.OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""
        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL
            strSQL = "Select fl_Code, flc_desc from filmsize where  filmsize.flc_status = 'Y' order by flc_desc"
            cmSQL.CommandText = strSQL
            ' DataTable.Load reads the whole reader, and the Using block closes the reader before
            ' the connection is closed.
            Using drSQL As OleDbDataReader = cmSQL.ExecuteReader
                dtSQL.Load(drSQL)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' On failure callers receive Nothing rather than an empty table, so they must test for
            ' Nothing before binding.
            Return Nothing
        Finally
            ' This Close also runs after the one in the Try, and closing an already closed
            ' OleDbConnection does not throw.
            cnSQL.Close()
            cmSQL.Dispose()
            cnSQL.Dispose()
            Cls = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose RadSerial column holds the next radiology order serial from
    ''' gen_rad_orderno; selecting from dual guarantees exactly one row.
    ''' </summary>
    Public Function GetNextOrderNo(ByVal baseYear As Integer, ByVal baseHospital As String) As DataTable
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""
        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL
            ' OleDb ignores parameter names and binds "?" markers by position, so the year must be
            ' added before the hospital.
            strSQL = "Select gen_rad_orderno (?,?) RadSerial from dual"
            cmSQL.CommandText = strSQL
            cmSQL.Parameters.AddWithValue("?", baseYear)
            cmSQL.Parameters.AddWithValue("?", If(baseHospital, ""))
            Using drSQL As System.Data.OleDb.OleDbDataReader = cmSQL.ExecuteReader
                dtSQL.Load(drSQL)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnSQL.Close()
            cmSQL.Dispose()
            cnSQL.Dispose()
            Cls = Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, this method keeps or regenerates its order serial, marks the bill line
    ''' accepted, records any film usage and stores the last six serial digits in the yearly
    ''' counter. LastDeliveryNumber is ByVal, so values assigned inside never reach the caller.
    ''' </summary>
    Public Function UpdateOrderAcceptance(ByVal orderList As List(Of RadiologyOrderAcceptanceDTO), ByVal LastDeliveryNumber As String, ByVal baseYear As Integer, ByVal baseHospital As String) As Boolean
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand

        Dim dtSQL, dtResult As New DataTable
        Dim trnSQL As System.Data.OleDb.OleDbTransaction
        Dim strSQL As String = ""
        ' The connection is opened and the transaction begun before the Try, so an exception from
        ' these lines reaches the caller instead of producing False.
        cnSQL.ConnectionString = Cls.GetConnectionString()
        cnSQL.Open()
        trnSQL = cnSQL.BeginTransaction()
        ' One command object is reused for every statement, so setting its Transaction once
        ' enlists all of them in trnSQL.
        cmSQL.Transaction = trnSQL
        cmSQL.Connection = cnSQL
        Try
            For Each ro As RadiologyOrderAcceptanceDTO In orderList
                ' Counts bill lines that already carry this DTO's serial. Any match, including the
                ' line being accepted if it already holds that number, causes a new serial to be
                ' generated.
                strSQL = "select count(*) from billdetl where bdc_radorderno=?"
                cmSQL.CommandText = strSQL
                ' Clearing is needed because the command is reused. Leftover parameters would
                ' shift every positional "?" binding.
                cmSQL.Parameters.Clear()
                cmSQL.Parameters.AddWithValue("?", If(ro.SerialNo, ""))
                Dim RadRecCount As Integer = CInt(cmSQL.ExecuteScalar)
                If RadRecCount > 0 Then
                    strSQL = "Select gen_rad_orderno (?,?) RadSerial from dual"
                    cmSQL.CommandText = strSQL
                    cmSQL.Parameters.Clear()
                    ' This call passes baseYear, as GetNextOrderNo and the counter row below
                    ' also do.
                    cmSQL.Parameters.AddWithValue("?", baseYear)
                    cmSQL.Parameters.AddWithValue("?", If(baseHospital, ""))
                    ' The new serial is the DTO prefix plus the trimmed function result. For
                    ' example, prefix "R" and result " 24000123" give "R24000123".
                    ro.SerialNo = ro.PrefixChar & Trim(cmSQL.ExecuteScalar)
                    If Len(ro.SerialNo) > 0 Then
                        ' Keeps the last six characters, so "R24000123" yields "000123". When no
                        ' new serial is generated, the caller's LastDeliveryNumber is kept
                        ' unchanged.
                        LastDeliveryNumber = Right(ro.SerialNo, 6)
                    End If
                End If

                ' Marks one bill line as accepted, using the database clock for the acceptance
                ' time. The line is identified by the bmc_slno, pd_code and bmc_cnt triple.
                strSQL = "UPDATE billdetl "
                strSQL &= "SET bdc_radaccepted = 'Y', "
                strSQL &= "bdd_radaccepteddt = SYSDATE, "
                strSQL &= "bdc_radaccepteduscode = ?, "
                strSQL &= "bdc_radorderno = ? "
                strSQL &= "WHERE bmc_slno = ? "
                strSQL &= "AND pd_code = ? AND bmc_cnt = ?"
                cmSQL.CommandText = strSQL
                cmSQL.Parameters.Clear()
                cmSQL.Parameters.AddWithValue("?", If(ro.User, ""))
                cmSQL.Parameters.AddWithValue("?", If(ro.SerialNo, ""))
                cmSQL.Parameters.AddWithValue("?", If(ro.BmcSlno, ""))
                cmSQL.Parameters.AddWithValue("?", If(ro.pdcode, ""))
                cmSQL.Parameters.AddWithValue("?", If(ro.BmcCnt, ""))
                cmSQL.ExecuteNonQuery()

                ' A film row is written only when a film code is present; Len of Nothing is 0 in
                ' VB, so a Nothing code also skips the insert.
                If Len(ro.FilimCode) > 0 Then
                    strSQL = "INSERT INTO RADIOLOGYFILMDETL (bmc_slno, "
                    strSQL &= "pd_code, "
                    strSQL &= "bmc_cnt, "
                    strSQL &= "bdc_radorderno, "
                    strSQL &= "fl_code, "
                    strSQL &= "fln_used, "
                    strSQL &= "us_code) "
                    strSQL &= "VALUES (?, "
                    strSQL &= "?, "
                    strSQL &= "?, "
                    strSQL &= "?, "
                    strSQL &= "?, "
                    strSQL &= "?, "
                    strSQL &= "?) "

                    cmSQL.CommandText = strSQL
                    cmSQL.Parameters.Clear()
                    cmSQL.Parameters.AddWithValue("?", If(ro.BmcSlno, ""))
                    cmSQL.Parameters.AddWithValue("?", If(ro.pdcode, ""))
                    cmSQL.Parameters.AddWithValue("?", If(ro.BmcCnt, ""))
                    cmSQL.Parameters.AddWithValue("?", If(ro.SerialNo, ""))
                    cmSQL.Parameters.AddWithValue("?", If(ro.FilimCode, ""))
                    ' Unlike the string fields, the film count is bound as given, with no
                    ' substitute value.
                    cmSQL.Parameters.AddWithValue("?", ro.NoOfFilims)
                    cmSQL.Parameters.AddWithValue("?", If(ro.User, ""))
                    cmSQL.ExecuteNonQuery()
                End If

                ' The RAD/RWL counter for this hospital and year is written on every iteration, so
                ' after the loop it holds the LastDeliveryNumber from the last DTO processed.
                strSQL = "UPDATE LASTSLNOBILYEARLY "
                strSQL &= "SET LAN_LASTSLNO = ? "
                strSQL &= "WHERE LNC_MODULE = 'RAD' "
                strSQL &= "AND LNC_TRANS = 'RWL' "
                strSQL &= "AND MH_CODE = ? "
                strSQL &= "AND la_year = ?"
                cmSQL.CommandText = strSQL
                cmSQL.Parameters.Clear()
                cmSQL.Parameters.AddWithValue("?", If(LastDeliveryNumber, ""))
                cmSQL.Parameters.AddWithValue("?", If(baseHospital, ""))
                cmSQL.Parameters.AddWithValue("?", baseYear)
                Dim i = cmSQL.ExecuteNonQuery
                ' Zero rows updated means no counter row exists yet, so one is inserted. Later
                ' iterations then update that row, because the transaction sees its own inserts.
                If i = 0 Then
                    strSQL = "Insert Into Lastslnobilyearly (La_Year,Mh_Code,Lnc_Trans,Lnc_Module,Lan_Lastslno) "
                    strSQL &= " Values (?,?,'RWL','RAD',?)"
                    cmSQL.CommandText = strSQL
                    cmSQL.Parameters.Clear()
                    cmSQL.Parameters.AddWithValue("?", baseYear)
                    cmSQL.Parameters.AddWithValue("?", If(baseHospital, ""))
                    cmSQL.Parameters.AddWithValue("?", If(LastDeliveryNumber, ""))
                    cmSQL.ExecuteNonQuery()
                End If
            Next

            ' Commits only after every DTO has succeeded. An empty list skips the loop, writes
            ' nothing and still returns True.
            trnSQL.Commit()
            cnSQL.Close()
            Return True
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Rolling back undoes the statements of every DTO already processed, not just the one
            ' that failed.
            trnSQL.Rollback()
            Return False
        Finally
            cnSQL.Close()
            cmSQL.Dispose()
            cnSQL.Dispose()
            Cls = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the hospital's radiology query back-days setting, with NVL supplying 7 when the
    ''' column is null. When no hospital row matches, ExecuteScalar gives Nothing and CInt turns it
    ''' into 0. The Nothing returned on error also becomes 0, so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Public Function GetRADBackdaysParameter(Optional ByVal MhCode As String = "") As Integer
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand

        Dim dtSQL As New DataTable
        Dim strSQL As String = ""
        Dim backdays As String = ""

        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL
            strSQL = " SELECT NVL (MHN_RADQUERYBACKDAYS, 7) MHN_RADQUERYBACKDAYS "
            strSQL &= "  FROM MULTIHOSPITAL "
            strSQL &= " WHERE MH_CODE = ? "

            cmSQL.CommandText = strSQL
            cmSQL.Parameters.AddWithValue("?", If(MhCode, ""))
            Dim result As Object = cmSQL.ExecuteScalar

            cnSQL.Close()
            Return CInt(result)
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' There is no Close here, but Dispose closes the connection as well.
            cmSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active patient types sorted by description, optionally filtered by a substring of the
    ''' description.
    ''' </summary>
    Public Function GetPatientTypes(Optional Searchval As String = "") As DataTable
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand

        Dim dtSQL As New DataTable
        Dim strSQL As String = ""
        Dim backdays As String = ""

        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL
            strSQL = "select pt_code, ptc_desc from pattype where ptc_status='Y'  "
            If Searchval.Length > 0 Then
                ' The value is uppercased before binding and wrapped in "%" in SQL. For example,
                ' "gen" matches any description containing "GEN", as LIKE compares it.
                strSQL &= " AND ptc_desc like '%' || ? || '%'"
                cmSQL.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            strSQL &= " order by ptc_desc"

            cmSQL.CommandText = strSQL

            Using drSQL As OleDbDataReader = cmSQL.ExecuteReader
                dtSQL.Load(drSQL)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists radiology bill lines with their scan-result details for a single outlet. When callfrom
    ''' is "OrderCancel", the query returns accepted lines that have no entered result. Otherwise it
    ''' returns lines whose result is both entered and checked. Both modes exclude results with a
    ''' sub-product code and results already delivered.
    ''' </summary>
    Public Function GetDataForResultCancellation(ByVal MhCode As String, ByVal OutletCode As String, ByVal UserCode As String, ByVal SearchVal As String, ByVal SearchType As String, ByVal dFrmDate As DateTime, ByVal dToDate As DateTime, Optional callfrom As String = "") As DataTable
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand

        Dim dtSQL As New DataTable
        Dim strSQL As String = ""
        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL
            ' Uses the scan result's order number when one exists, otherwise the number stored on
            ' the bill line.
            strSQL = " SELECT NVL(SCANRESULT.SRC_RADORDERNO, BILLDETL.BDC_RADORDERNO) SRC_RADORDERNO, "
            strSQL &= "       SCANRESULT.SCAN_CHECKEDDATE, "
            strSQL &= "       SCANRESULT.SCAN_CHECKUSCODE, "
            strSQL &= "       SCANRESULT.SCAN_ENTDATE, "
            strSQL &= "       SCANRESULT.SCAN_ENTUSCODE, "
            strSQL &= "       BILLDETL.BMC_CNT, "
            strSQL &= "       BILLDETL.BM_NO, "
            strSQL &= "       SCANRESULT.US_CODE, "
            strSQL &= "       SCANRESULT.SCAN_NO, "
            strSQL &= "       SCANRESULT.PT_NO, "
            strSQL &= "       NVL (SCANRESULT.SCAN_ENTERED, 'N') SCAN_ENTERED, "
            strSQL &= "       BILLDETL.BMD_DATE, "
            strSQL &= "       BILLDETL.BMC_SLNO, "
            strSQL &= "       BILLDETL.PD_CODE, "
            strSQL &= "       SALUTATION.SAC_ALIAS, "
            strSQL &= "       PRODESCRIPTION.PDC_DESC,SCANRESULT.PTC_PTNAME "
            strSQL &= "  FROM SCANRESULT, BILLDETL, PRODESCRIPTION,SALUTATION "
            If callfrom = "OrderCancel" Then

                ' The Oracle (+) outer joins keep accepted bill lines that have no scan result
                ' yet, with null scan and salutation columns.
                strSQL &= " WHERE     SCANRESULT.BMC_SLNO (+)= BILLDETL.BMC_SLNO "
                strSQL &= "       AND SALUTATION.SA_CODE(+) = SCANRESULT.SA_CODE "
                strSQL &= "       AND BILLDETL.PD_CODE = SCANRESULT.PD_CODE(+) "
                strSQL &= "       AND SCANRESULT.BMC_CNT(+) = BILLDETL.BMC_CNT "

            Else
                ' Inner joins here drop any bill line without a matching scan result and
                ' salutation.
                strSQL &= " WHERE     SCANRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
                strSQL &= "       AND SALUTATION.SA_CODE = SCANRESULT.SA_CODE "
                strSQL &= "       AND BILLDETL.PD_CODE = SCANRESULT.PD_CODE "
                strSQL &= "       AND SCANRESULT.BMC_CNT = BILLDETL.BMC_CNT "

            End If

            strSQL &= "       AND PRODESCRIPTION.PD_CODE = BILLDETL.PD_CODE "
            ' The subquery limits the lines to bills that are not cancelled, belong to the outlet
            ' and match the chosen search.
            strSQL &= "       AND BILLDETL.BMC_SLNO IN "
            strSQL &= "              (SELECT BILLMAST.BMC_SLNO "
            strSQL &= "                 FROM BILLMAST, BILLDETL "
            strSQL &= "                WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "

            ' B matches the bill number exactly, P the patient number exactly, O any part of the
            ' order number, and D a bill-date range. Any other SearchType adds no search filter.
            Select Case SearchType
                Case "B"
                    strSQL &= "        AND BILLMAST.BM_NO = ? "
                    cmSQL.Parameters.AddWithValue("?", If(SearchVal, ""))
                Case "P"
                    strSQL &= "        AND BILLMAST.PT_NO = ? "
                    cmSQL.Parameters.AddWithValue("?", If(SearchVal, ""))
                Case "O"
                    strSQL &= "        AND BILLDETL.BDC_RADORDERNO LIKE '%' || ? || '%' "
                    cmSQL.Parameters.AddWithValue("?", If(SearchVal, ""))
                Case "D"
                    ' Dates are inlined as dd/MM/yyyy literals rather than bound. The upper bound
                    ' is set to 23:59:59 so that bills from the whole final day are included.
                    strSQL &= "        AND BILLDETL.BMD_DATE >= TO_DATE ('" & New ClassDbFunctions().GetDateString(dFrmDate, "dd/MM/yyyy") & "', 'dd/mm/yyyy')"
                    strSQL &= "         AND BILLDETL.BMD_DATE <= TO_DATE ('" & New ClassDbFunctions().GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End Select

            ' The outlet parameter is added after any search parameter, matching the order of the
            ' "?" markers; the D case binds nothing before it.
            strSQL &= "                      AND (BILLDETL.ORIGINAL_OUCODE = ?) "
            cmSQL.Parameters.AddWithValue("?", If(OutletCode, ""))
            strSQL &= "                      AND BILLMAST.BMC_CANCEL IS NULL) "

            If callfrom = "OrderCancel" Then
                ' Keeps lines with no entered result, including outer-joined lines that have no
                ' scan row, but only if the line has been accepted.
                strSQL &= "             AND NVL (scanresult.SCAN_ENTERED, 'N') = 'N'"
                strSQL &= "  AND (NVL (billdetl.BDC_RADACCEPTED, 'N') = 'Y')"
            Else
                strSQL &= "       AND SCANRESULT.SCAN_ENTERED = 'Y' "
                strSQL &= "AND NVL(SCANRESULT.SCAN_CHECKED,'N') ='Y'"
            End If

            ' With the outer joins, a missing scan row yields nulls, so it passes both of these
            ' tests.
            strSQL &= "       AND SCANRESULT.TSC_PDCODESUB IS NULL AND NVL(SCANRESULT.SRC_DELIVERED,'N')='N' "
            ' Newest bill dates come first.
            strSQL &= " Order By Billdetl.Bmd_Date Desc"
            cmSQL.CommandText = strSQL

            Using drSQL As OleDbDataReader = cmSQL.ExecuteReader
                dtSQL.Load(drSQL)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnSQL.Close()
            cmSQL.Dispose()
            cnSQL.Dispose()
            Cls = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the active cancel reasons of type 'R', code and description, sorted by description.
    ''' </summary>
    Public Function GetErrorTypes() As DataTable
        Dim Cls As New AppSettings
        Dim cnSQL As New System.Data.OleDb.OleDbConnection
        Dim cmSQL As New System.Data.OleDb.OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = Cls.GetConnectionString()
            cnSQL.Open()
            cmSQL.Connection = cnSQL

            strSQL = " SELECT RS_CODE, RSC_DESC "
            strSQL &= "    FROM CANCELREASON "
            strSQL &= "   WHERE RSC_TYPE = 'R' AND RSC_STATUS = 'Y' "
            strSQL &= "ORDER BY RSC_DESC "
            cmSQL.CommandText = strSQL
            Using drSQL As System.Data.OleDb.OleDbDataReader = cmSQL.ExecuteReader
                dtSQL.Load(drSQL)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            Cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & ex.TargetSite.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnSQL.Close()
            cmSQL.Dispose()
            cnSQL.Dispose()
            Cls = Nothing
        End Try
    End Function
End Class
