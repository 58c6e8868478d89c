' These are the data-access routines of the IndentDAL partial class for store requisitions. They
' check whether a requisition can be cancelled at header and detail level, read hospital-wide
' settings, build a financial-year label, look up a user's group key, delete an outlet assignment
' inside a transaction, and total billed quantities per item for an outlet. Every method except
' GetFinancialYear opens its own OleDbConnection from AppSettings.GetConnectionString and disposes
' the command and connection in Finally. Where parameters are used they are positional "?"
' placeholders, so the order of AddWithValue calls must match the order of placeholders in the SQL
' text. On an exception each method logs through SaveTextToFile with the request URL and returns a
' fallback value rather than throwing.
Imports System
Imports System.Text
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Math
Imports System.Globalization

Partial Public Class IndentDAL


    ''' <summary>
    ''' Has no declared return type, so it returns Object: a Boolean True or False, or one of the
    ''' strings "NODATA", "ISSUED", "GEN_REJECTED", "DEP_REJECTED" and "AUTH". Callers must handle
    ''' both kinds. Checks run in order: the header exists, then the header cancel flag, then
    ''' supplied or cancelled quantities, then header rejections, then authorisation rows.
    ''' </summary>
    Public Function CheckForCancelRequisitionStatus(ByVal _storeReqDto As StoreNewRequisitionDto)
        Dim sSql As String
        '--------------------------Auth cancellation check start---------------------
        Dim objdb As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbConnection As New OleDbConnection
        Dim dtStore As New DataTable
        Dim dtStoreAuth As New DataTable
        Dim dtAuth As New DataTable
        Try
            sSql = ""
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            ' NVL maps a null cancel flag to 'N', so an unset flag is treated the same as "not
            ' cancelled".
            sSql = "SELECT NVL(STRMEDMAST.SRC_CANCEL,'N') STATUS "
            sSql &= "  FROM  STRMEDMAST WHERE SRC_SLNO=?"
            cmd.CommandText = sSql
            ' Appending "" turns a Nothing value into an empty string, so the positional parameter
            ' always has a value to bind.
            cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtStore.Load(dr)
            End Using
            If dtStore.Rows.Count > 0 Then
                ' A header row whose status is anything other than 'N' skips all further checks
                ' and falls through to the False return below.
                If dtStore.Select("STATUS='N'").Count > 0 Then
                    ' With no GROUP BY, the sums fold every detail line of the requisition into
                    ' one row. The DECODE terms count joined detail rows whose header flag is 'R',
                    ' so a header rejected by the department with 3 detail lines gives REJ_DEPAUTH
                    ' = 3.
                    sSql = "SELECT SUM(NVL(SRN_SUPQTY,0)) SRN_SUPQTY,SUM(NVL(SRN_CANQTY,0)) SRN_CANQTY, "
                    sSql &= " sum(decode(STRMEDMAST.SRD_DEPAUTH,'R',1,0)) REJ_DEPAUTH, "
                    sSql &= " sum(decode(STRMEDMAST.SRD_GENAUTH,'R',1,0)) REJ_GENAUTH "
                    sSql &= " FROM  STRMEDMAST,STRMEDDETL WHERE STRMEDMAST.SRC_SLNO=STRMEDDETL.SRC_SLNO AND STRMEDMAST.SRC_SLNO=?"
                    sSql &= " AND NVL(STRMEDMAST.SRC_CANCEL,'N')='N' "
                    cmd.CommandText = sSql
                    ' The command object is reused, so the header query's parameter must be
                    ' cleared before the new one is bound.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno & "")
                    Using dr1 As OleDbDataReader = cmd.ExecuteReader
                        dtStoreAuth.Load(dr1)
                    End Using

                    If dtStoreAuth.Rows.Count > 0 Then
                        ' Precedence matters here. Any supplied or cancelled quantity yields
                        ' "ISSUED" before rejections are looked at. A general rejection is tested
                        ' before a departmental one, so a requisition rejected at both levels
                        ' returns "GEN_REJECTED".
                        If dtStoreAuth.Select("SRN_SUPQTY>0").Count > 0 = True Or dtStoreAuth.Select("SRN_CANQTY>0").Count > 0 Then
                            Return "ISSUED"
                        ElseIf dtStoreAuth.Select("REJ_GENAUTH>0").Count > 0 Then

                            Return "GEN_REJECTED"
                        ElseIf dtStoreAuth.Select("REJ_DEPAUTH>0").Count > 0 Then
                            Return "DEP_REJECTED"
                        Else
                            ' Stays Nothing unless StoreRqtTo is "S". Nothing matches neither "G"
                            ' nor "D" below, and it is not equal to "N" either, so an
                            ' authorisation row then leads to "AUTH".
                            Dim lCheckStoreDir As String
                            If _storeReqDto.StoreRqtTo = "S" Then
                                sSql = " SELECT NVL(OUC_APPROVAL,'N') OUC_APPROVAL FROM OUTLETSTOREAPPROVAL   "
                                sSql &= " WHERE OU_CODE =?  "
                                ' Parameters are added in the same order as the placeholders:
                                ' outlet code first, then the store code only when that filter is
                                ' appended.
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", _storeReqDto.outletCode & "")
                                If _storeReqDto.StoreCode.Length > 0 Then
                                    sSql &= " AND ST_CODE =?  "
                                    cmd.Parameters.AddWithValue("?", _storeReqDto.StoreCode & "")
                                End If
                                cmd.CommandText = sSql
                                Dim objappr = cmd.ExecuteScalar()
                                lCheckStoreDir = IIf(Not IsDBNull(objappr) Or Not IsNothing(objappr), objappr, "N")
                                ' When no approval row matches, ExecuteScalar returns Nothing and
                                ' the IIf passes it through. This step turns that case into "N".
                                If IsNothing(lCheckStoreDir) Then
                                    lCheckStoreDir = "N"
                                End If
                            End If

                            ' Reads authorisation rows for the requisition. An approval mode of
                            ' "G" or "D" restricts them to that authorisation type; any other mode
                            ' reads every type.
                            sSql = "SELECT NVL(IAC_STATUS,'N')  IAC_STATUS,IAC_TYPE  FROM  INTENTAUTH WHERE "
                            sSql &= "   SRC_SLNO=?"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno & "")
                            If lCheckStoreDir = "G" Then
                                sSql &= " AND IAC_TYPE ='G' "
                            End If
                            If lCheckStoreDir = "D" Then
                                sSql &= " AND IAC_TYPE ='D' "
                            End If
                            cmd.CommandText = sSql
                            Using dr2 As OleDbDataReader = cmd.ExecuteReader
                                dtAuth.Load(dr2)
                            End Using

                            ' True when any authorisation row has status 'N' or 'Y', with a null
                            ' status already mapped to 'N'. Example: one row with status 'Y' and
                            ' mode "D" returns "AUTH", while the same row with mode "N" returns
                            ' True. With no rows, or only other statuses, the result is True.
                            If dtAuth.Select("IAC_STATUS = 'N'").Count > 0 Or dtAuth.Select("IAC_STATUS = 'Y'").Count > 0 Then
                                If lCheckStoreDir = "N" Then
                                    Return True
                                Else
                                    Return "AUTH"
                                End If

                            Else
                                Return True
                            End If

                        End If
                    Else
                        Return "NODATA"
                    End If
                Else
                    Return False
                End If
            Else
                Return "NODATA"
            End If
            '--------------------------Auth cancellation check end-----------------------
        Catch ex As Exception
            ' After logging, a failure returns False, which is the same value returned for a
            ' header whose cancel flag is not 'N'.
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally runs even after the early Returns above, so the connection is released on
            ' every path.
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the hospital's decimal-places setting, defaulting to 2 when it is null.
    ''' ExecuteScalar reads the first column of the first row, gives Nothing when HOSPITAL has no
    ''' rows, and the value is converted to the declared String.
    ''' </summary>
    Public Function GetDecimalFormat() As String
        Dim sSql As String
        Dim objdb As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbConnection As New OleDbConnection
        Dim dtStore As New DataTable
        Try
            sSql = ""
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            sSql = "SELECT NVL(HON_DECIMAL,2) HON_DECIMAL FROM HOSPITAL "
            cmd.CommandText = sSql
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one detail line of the requisition has a cancel flag of 'N' or
    ''' null. It returns False when every line is flagged otherwise, when there are no detail lines,
    ''' or on error. The ItCode argument does not enter the query.
    ''' </summary>
    Public Function CheckForCancelRequisitionDetailStatus(ByVal _storeReqDto As StoreNewRequisitionDto _
                                                  , Optional ByVal ItCode As String = "") As Boolean

        '--------------------------Auth cancellation check start---------------------
        Dim sSql As String
        Dim objdb As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbConnection As New OleDbConnection
        Dim dtStore As New DataTable
        Try
            sSql = ""
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            sSql = "SELECT NVL(STRMEDDETL.SRC_CANCEL,'N') STATUS "
            sSql &= "  FROM  STRMEDDETL WHERE SRC_SLNO=?"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtStore.Load(dr)
            End Using
            ' An empty result makes the count zero, so a requisition with no detail lines reports
            ' False.
            If dtStore.Select("STATUS='N'").Count > 0 Then
                Return True
            Else
                Return False
            End If
            '--------------------------Auth cancellation check end-----------------------
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataTable of GRP_KEY values, which may have zero rows, or Nothing on error. The
    ''' central-hospital flag decides whether the key comes per clinic from USERCLINICS or per user
    ''' from USERS.
    ''' </summary>
    Public Function GetgroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Dim objdb As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim dt As New DataTable
        Dim strsql As String = ""
        Dim lRes As String = ""
        Try
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection

            strsql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strsql
            ' Convert.ToString turns a Nothing or DBNull result into "", so a missing flag falls
            ' through to the USERS query.
            Dim res = Convert.ToString(cmd.ExecuteScalar)
            If res = "Y" Then
                strsql = "SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?"
                ' Two placeholders in the clinic query: user code first, then the MH code.
                cmd.Parameters.AddWithValue("?", UserCode & "")
                cmd.Parameters.AddWithValue("?", MhCode & "")
            Else
                strsql = "SELECT GRP_KEY FROM USERS WHERE US_CODE=?"
                cmd.Parameters.AddWithValue("?", UserCode & "")
            End If
            cmd.CommandText = strsql
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            dbConnection.Close()
            Return dt
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL text is logged as a second entry so the branch that was taken can be seen.
            objdb.SaveTextToFile(strsql, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds an IndentHospitalSettingsDto from HOSPITAL. The reader ordinals 0 to 7 depend on the
    ''' column order of this SELECT. The loop visits every row, so with several rows the last one
    ''' wins; with no rows the DTO keeps its constructor values. On error it returns Nothing.
    ''' </summary>
    Public Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim objdb As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strsql As String = ""
        Dim hospitalSettings As New IndentHospitalSettingsDto()
        Try
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection

            strsql = " SELECT "
            strsql = strsql & "       HO_CODE, "
            strsql = strsql & "       HOC_NAME as HospName, "
            strsql = strsql & "       NVL(HON_FMONTH,4) HON_FMONTH, "
            strsql = strsql & "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            strsql = strsql & "       NVL(HON_DECIMAL,'2') HON_DECIMAL,NVL(HOC_CENTRALSTORE,'N') HOC_CENTRALSTORE,  "
            strsql = strsql & "       NVL(HON_INVENTORYDECIMAL,'4') HON_INVENTORYDECIMAL,  "
            ' SYSDATE reads the database server's clock, not the web server's, and is stored in
            ' OracleDate.
            strsql = strsql & "       SYSDATE  "
            strsql = strsql & "  FROM HOSPITAL  "

            cmd.CommandText = strsql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                While (dr.Read())
                    If Not dr.IsDBNull(0) Then
                        hospitalSettings.HospitalCode = dr.GetValue(0)
                    End If
                    If Not dr.IsDBNull(1) Then
                        hospitalSettings.HospitalName = dr.GetValue(1)
                    End If
                    If Not dr.IsDBNull(2) Then
                        ' NVL only covers null, so a stored month of 0 is also mapped to 4 here.
                        hospitalSettings.FinYearStartingMonth = IIf(dr.GetValue(2) = 0, 4, dr.GetValue(2))
                    End If
                    If Not dr.IsDBNull(3) Then
                        hospitalSettings.CentralHospital = IIf(dr.GetString(3) = "Y", True, False)
                    End If
                    If Not dr.IsDBNull(4) Then
                        ' A floor of 2 decimals: a stored 0 or 1 becomes 2, while 3 stays 3.
                        hospitalSettings.HospitalDecimal = IIf(dr.GetValue(4) < 2, 2, dr.GetValue(4))
                    End If
                    If Not dr.IsDBNull(5) Then
                        hospitalSettings.CentralStore = IIf(dr.GetString(5) = "Y", True, False)
                    End If
                    If Not dr.IsDBNull(6) Then
                        ' A floor of 4 decimals for inventory quantities: a stored 2 becomes 4,
                        ' while 5 stays 5.
                        hospitalSettings.HospitalInventoryDecimal = IIf(dr.GetValue(6) < 4, 4, dr.GetValue(6))
                    End If
                    If Not dr.IsDBNull(7) Then
                        hospitalSettings.OracleDate = dr.GetValue(7)
                    End If
                End While
            End Using
            dbConnection.Close()
            Return hospitalSettings
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the financial-year label for a date using the hospital's starting month. A start
    ''' month of 1 gives the four-digit calendar year. Otherwise it gives two two-digit years, start
    ''' year then end year: with start month 4, a May date in year yy 23 gives "2324" and a February
    ''' date gives "2223".
    ''' </summary>
    Public Function GetFinancialYear(ByVal dDate As DateTime) As String
        Dim objdb As New AppSettings
        Try
            Dim lFinancialYear As String = ""
            Dim hospitalSettings As New IndentHospitalSettingsDto()

            ' If GetHospitalSettings fails it returns Nothing. The property read below then
            ' throws, and this method logs and returns "".
            hospitalSettings = GetHospitalSettings()

            If hospitalSettings.FinYearStartingMonth = 1 Then
                ' The Integer year is converted to a four-digit string on assignment.
                lFinancialYear = dDate.Year
            ElseIf dDate.Month >= hospitalSettings.FinYearStartingMonth Then
                lFinancialYear = dDate.ToString("yy", CultureInfo.InvariantCulture) & dDate.AddYears(1).ToString("yy", CultureInfo.InvariantCulture)
            Else
                lFinancialYear = dDate.AddYears(-1).ToString("yy", CultureInfo.InvariantCulture) & dDate.ToString("yy", CultureInfo.InvariantCulture)
            End If

            Return lFinancialYear
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        End Try
    End Function 'GetFinancialYear
    ''' <summary>
    ''' Deletes one user-outlet assignment inside a transaction and returns True on commit. The
    ''' result does not depend on how many rows were deleted, so no match still returns True. On
    ''' failure the transaction is rolled back and False is returned.
    ''' </summary>
    Public Function DeleteUsersOutletMarking(ByVal sUsCode As String, ByVal sOuCode As String, ByVal CModule As String) As Boolean
        Dim objdb As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ltrans As OleDbTransaction = Nothing
        Dim I As Integer = 0
        Dim strsql As String = ""
        Try
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            ltrans = dbConnection.BeginTransaction()
            cmd.Transaction = ltrans
            ' For module "PS" the third value is matched against OUC_STCODE; for any other module
            ' it is matched against OU_CODE. In both cases the parameter order is user, module,
            ' code.
            If CModule = "PS" Then
                strsql = "DELETE FROM ASSIGN_OUTLET where US_CODE=? AND OUC_CMODULE=? " & _
                " AND ASSIGN_OUTLET.OUC_STCODE=? " & _
                " "
                cmd.CommandText = strsql
                cmd.Parameters.AddWithValue("?", sUsCode & "")
                cmd.Parameters.AddWithValue("?", CModule & "")
                cmd.Parameters.AddWithValue("?", sOuCode & "")
                cmd.ExecuteNonQuery()
            Else
                strsql = "DELETE FROM ASSIGN_OUTLET where US_CODE=? AND OUC_CMODULE=? " & _
                " AND ASSIGN_OUTLET.OU_CODE=? " & _
                " "
                cmd.CommandText = strsql
                cmd.Parameters.AddWithValue("?", sUsCode & "")
                cmd.Parameters.AddWithValue("?", CModule & "")
                cmd.Parameters.AddWithValue("?", sOuCode & "")
                cmd.ExecuteNonQuery()
            End If
            ltrans.Commit()
            dbConnection.Close()
            ' Assigning to the function name sets the return value without leaving the method.
            DeleteUsersOutletMarking = True
        Catch ex As Exception
            If ltrans IsNot Nothing Then
                If ltrans IsNot Nothing Then ltrans.Rollback()
            End If
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            DeleteUsersOutletMarking = False
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    '9/05/2011
    Public Function GetOutletMedicineList(ByVal _OutReqDto As StoreNewRequisitionDto) As DataTable
        ' Totals billed quantities per item for the outlet in session "IndentOutletCode" over the
        ' requested date range. Only items stocked in the requested store and outlets of type 'N'
        ' are included. Returns the possibly empty table, or Nothing on error.
        Dim objdb As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            dbConnection.ConnectionString = objdb.GetConnectionString
            dbConnection.Open()
            cmd.Connection = dbConnection
            sSql = " SELECT  "
            sSql &= " PBILLMAST.OU_CODE,OUTLET.OUC_DESC,MEDDESC.ITC_DESC ITC_DESC, "
            sSql &= " MEDDESC.ITC_ALIAS,MEDCATEGORY.MCC_DESC, "
            sSql &= " PBILLDETL.IT_CODE,SUM(BDN_QTY) BDN_QTY,SUM(BDN_LOOSE) BDN_LOOSE, "
            ' Loose units are converted to whole packs, rounded up, only for breakable items with
            ' a non-zero break quantity, then added to the pack total. Example: BDN_QTY sum 5,
            ' BDN_LOOSE sum 7, ITN_BREAKQTY 10 gives CEIL(0.7) = 1, so QTY = 6.
            sSql &= " CEIL(DECODE(NVL(ITC_BREAKABLE,'N'),'N',0, "
            sSql &= " DECODE(NVL(SUM (BDN_LOOSE),0),0,0, "
            sSql &= " DECODE(NVL(ITN_BREAKQTY,0),0,0,SUM(BDN_LOOSE)/ITN_BREAKQTY)))) + "
            sSql &= " SUM(BDN_QTY) QTY   "
            sSql &= " FROM PBILLMAST,PBILLDETL,MEDDESC,OUTLET,MEDCATEGORY,MEDSTORE "
            sSql &= " WHERE PBILLMAST.BMC_SLNO=PBILLDETL.BMC_SLNO "
            sSql &= " AND PBILLDETL.IT_CODE=MEDDESC.IT_CODE "
            sSql &= " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sSql &= " AND PBILLMAST.OU_CODE=OUTLET.OU_CODE "
            sSql &= " AND OUTLET.OUC_TYPE='N' "
            sSql &= " AND PBILLDETL.IT_CODE=MEDSTORE.IT_CODE "
            sSql &= " AND MEDSTORE.ST_CODE=? "
            cmd.Parameters.AddWithValue("?", _OutReqDto.StoreCode & "")
            ' Placeholders are bound in text order: store code, then the session "HoCode" only for
            ' a central hospital, then the outlet code. Calling GetHospitalSettings here opens a
            ' second connection.
            If GetHospitalSettings().CentralHospital = True Then
                sSql &= " AND PBILLMAST.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode") & "")
            End If
            sSql &= " AND PBILLMAST.OU_CODE=? "
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("IndentOutletCode") & "")
            ' The bounds are inserted as literals formatted dd/MM/yyyy with the invariant culture.
            ' The time parts of the DTO dates are ignored, and each bound covers a whole day, from
            ' 00:00:00 to 23:59:59.
            sSql &= " AND PBILLMAST.BMD_DATE >= TO_DATE ('" & _OutReqDto.StoreReqFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql &= " AND PBILLMAST.BMD_DATE <= TO_DATE ('" & _OutReqDto.StoreReqToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSql &= " GROUP BY "
            sSql &= " PBILLMAST.OU_CODE,OUTLET.OUC_DESC,MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS, "
            sSql &= " MEDCATEGORY.MCC_DESC,PBILLDETL.IT_CODE,ITC_BREAKABLE,ITN_BREAKQTY "
            sSql &= " ORDER BY  MEDDESC.ITC_DESC,MEDCATEGORY.MCC_DESC "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objdb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
End Class
