' Data access for portal packages and doctor mappings, run against an Oracle database that is
' reached mostly through OleDb. Active packages are read from PACKAGEMASTER, linked to a hospital
' code (MH_CODE) in PORTALPACKAGES, and unlinked by setting PPC_CANCEL to 'Y' rather than deleting
' the row. Each method opens and disposes its own connection, and the write methods run all their
' statements in one transaction that commits at the end. On any exception, the error is logged
' through AppSettings.SaveTextToFile and the method returns Nothing, False or 0 instead of
' throwing, so callers must check the result. The log message reads HttpContext.Current.Request,
' so these methods expect to run inside a web request.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Data.OracleClient

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Returns packages whose status is 'Y' and whose type is 'B', sorted by description. An empty
    ''' table means no package matched, while Nothing means the query failed and was logged.
    ''' </summary>
    Public Function GetPackeges() As DataTable
        Dim DtData As New DataTable
        Dim ObjAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim strQuery As String = ""
        Try
            conn.ConnectionString = ObjAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strQuery = "   SELECT PK_CODE, "
            strQuery += "         PKC_DESC, "
            strQuery += "         PKN_AMOUNT, "
            strQuery += "         PKN_DURATION, "
            strQuery += "         PKC_DURTYPE "
            strQuery += "    FROM PACKAGEMASTER "
            ' NVL turns a null status into 'N', so packages with no status are left out.
            strQuery += "   WHERE NVL (PKC_STATUS, 'N') = 'Y' and  PKC_TYPE='B' "
            strQuery += " ORDER BY PKC_DESC "

            cmd.CommandText = strQuery
            ' The reader is disposed here, before the command and connection are disposed in
            ' Finally.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                Call DtData.Load(reader)
            End Using
            Return DtData
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers get True or False typed as Object. The Saved and
    ''' Removed flags on each DTO pick the statements that run. Both False inserts a link or cancels
    ''' an existing one. Removed True cancels the link and, if Saved is also False, inserts a fresh
    ''' row. Saved True with Removed False writes nothing.
    ''' </summary>
    Public Function SavePackages(ByVal PackageSettingsDto As List(Of PackageSettingsDTO), Optional ByVal RemoveStat As Boolean = False)
        Dim ObjAppSettings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim strSql As String = ""
        Dim ObjClassDbFunctions As New ClassDbFunctions
        Dim strStatCode As String = ""
        Dim strCodes As String = ""
        Try
            cn.ConnectionString = ObjAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            For Each PackageSetDto In PackageSettingsDto
                With PackageSetDto
                    Dim iResult As Integer
                    Dim iRes As Integer
                    ' For a new selection, the active-link count decides the action. On the first
                    ' call the count is 0, so a row is inserted. Sending the same unsaved item
                    ' again finds a count of 1 and cancels it instead, so the pair toggles.
                    If .Saved = False And .Removed = False Then
                        strSql = "SELECT COUNT(*) FROM PORTALPACKAGES WHERE PK_CODE=? AND MH_CODE=? AND PPC_CANCEL='N'"
                        cmd.CommandText = strSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                        cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                        ' COUNT(*) comes back as an Object, and the comparison with 0 relies on
                        ' late-bound numeric conversion.
                        Dim resStat = cmd.ExecuteScalar()
                        If resStat = 0 Then
                            ' PPC_CANCEL is not set here, so its value comes from the table
                            ' definition. GetSavedPackages lists the row only when that value is
                            ' 'N'.
                            strSql = " INSERT INTO PORTALPACKAGES (PK_CODE, MH_CODE) "
                            strSql += "     VALUES (?, ?) "
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                            cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                            cmd.ExecuteNonQuery()
                        Else
                            ' This update has no PPC_CANCEL filter, so it marks every row for the
                            ' package and hospital pair, including rows that were already
                            ' cancelled.
                            strSql = " UPDATE PORTALPACKAGES  SET PPC_CANCEL='Y'  WHERE  "
                            strSql += "   PK_CODE =? AND MH_CODE=? "
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                            cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                            iRes = cmd.ExecuteNonQuery()
                        End If
                    Else
                        ' This branch is reached when Saved or Removed is True. For example, Saved
                        ' False with Removed True cancels the old rows and then, below, inserts a
                        ' new active row.
                        If PackageSetDto.Removed = True Then
                            strSql = " UPDATE PORTALPACKAGES  SET PPC_CANCEL='Y'  WHERE  "
                            strSql += "   PK_CODE =? AND MH_CODE=? "
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                            cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                            iResult = cmd.ExecuteNonQuery()
                        End If
                        ' In this branch, Saved False implies Removed True, so the insert always
                        ' follows the cancel above for that item.
                        If .Saved = False Then
                            strSql = " INSERT INTO PORTALPACKAGES (PK_CODE, MH_CODE) "
                            strSql += "     VALUES (?, ?) "
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                            cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))
                            Dim nRows As Integer = cmd.ExecuteNonQuery()
                        End If
                    End If
                End With
            Next

            strCodes = strCodes.TrimEnd(",")
            strStatCode = Convert.ToString((From R In PackageSettingsDto Select R.PackageCode).Distinct()(0))

            ' The commit happens only after every item is processed. A failure on any item rolls
            ' back the changes made for all earlier items in the list.
            trans.Commit()
            cn.Close()

            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other methods, this one uses System.Data.OracleClient with the separate
    ''' GetConnectionStringForFunc string, and it binds a named :MhCode parameter instead of
    ''' positional ? markers. Nothing is returned on failure.
    ''' </summary>
    Public Function GetSavedPackages(ByVal MhCode As String) As DataTable
        Dim DtData As New DataTable
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OracleClient.OracleCommand
        Dim conn As New OracleClient.OracleConnection
        Dim strQuery As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionStringForFunc
            conn.Open()
            cmd.Connection = conn
            strQuery = " SELECT PORTALPACKAGES.PK_CODE, "
            strQuery += "       PACKAGEMASTER.PKC_DESC, "
            strQuery += "       NVL(PACKAGEMASTER.PKN_AMOUNT,0) PKN_AMOUNT, "
            ' The constant 1 and 0 columns mark every returned row as stored and not removed. In
            ' SavePackages' flag logic, that combination writes nothing.
            strQuery += "       1 SAVED, "
            strQuery += "       0 REMOVED, "
            strQuery += "       PPC_PACKAGEPORTALNAME, "
            strQuery += "       NVL(PPN_NOBOOKINGPERDAY,0) PPN_NOBOOKINGPERDAY, "
            strQuery += "       PPC_PACKAGEPORTALDESCRIPTION, "
            strQuery += "       PPC_PACKAGEPORTALDETAILS "
            strQuery += "  FROM PORTALPACKAGES, PACKAGEMASTER "
            ' The Oracle (+) outer join keeps links whose package is missing from PACKAGEMASTER.
            ' Those rows have a null description, and NVL gives them an amount of 0.
            strQuery += " WHERE PORTALPACKAGES.PK_CODE = PACKAGEMASTER.PK_CODE(+) "
            strQuery += "       AND PORTALPACKAGES.MH_CODE = :MhCode "
            strQuery += "       AND PORTALPACKAGES.PPC_CANCEL = 'N' "
            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))
            Using reader As OracleDataReader = cmd.ExecuteReader
                Call DtData.Load(reader)
            End Using

            Return DtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces all doctor mappings for mhcode inside one transaction: all existing rows are
    ''' deleted, then each item is inserted. An empty list therefore clears every mapping for that
    ''' code. The delete filters on the mhcode argument, but each insert uses the item's own MhCode,
    ''' so items with a different code are stored under that code. Returns True or False typed as
    ''' Object.
    ''' </summary>
    Public Function UpdateDoctorDetails(ByVal doctorMappingSetDto As List(Of DrMappingSettingsDTO), ByVal mhcode As String)
        Dim objAppSettings As New AppSettings()
        Dim objConn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim strSql As String = ""
        Dim ObjClassDbFunctions As New ClassDbFunctions

        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn
            trans = objConn.BeginTransaction
            objCmd.Transaction = trans
            strSql = "delete  from portalmultidoctor where mh_code = ?"
            objCmd.CommandText = strSql
            objCmd.Parameters.AddWithValue("", If(mhcode, ""))
            objCmd.ExecuteNonQuery()

            For Each doctorMappingItem In doctorMappingSetDto
                With doctorMappingItem
                    ' Each serial number comes from the database function fb_last_PPDslno, called
                    ' with the current year and the item's MhCode. The current year is written
                    ' into the SQL text, while MhCode is bound as a parameter.
                    strSql = "Select fb_last_PPDslno(" & DateTime.Now.Year & ",?) from dual"
                    objCmd.CommandText = strSql
                    ' The command object is reused, so Clear is needed. Without it, the delete's
                    ' parameter would still be attached on the first loop pass, and the previous
                    ' insert's ten parameters on later passes.
                    objCmd.Parameters.Clear()
                    objCmd.Parameters.AddWithValue("", If(.MhCode, ""))
                    ' The serial number is written back into the caller's DTO, so the list passed
                    ' in is changed even when the transaction is later rolled back.
                    .PmcSlNo = objCmd.ExecuteScalar

                    strSql = " INSERT INTO portalmultidoctor (pmc_slno , "
                    strSql += "                                   do_code , "
                    strSql += "                                   pmc_docname , "
                    strSql += "                                   dp_code , "
                    strSql += "                                   pmc_dpname , "
                    strSql += "                                   sp_code , "
                    strSql += "                                   pmc_spname , "
                    strSql += "                                   mh_code , "
                    strSql += "                                   pmc_status  , "
                    strSql += "                                   us_code   , "
                    strSql += "                                   pmd_eddate ) "
                    ' The statement has eleven columns but only ten ? markers, because pmd_eddate
                    ' takes SYSDATE on the database side.
                    strSql += "     VALUES (?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "             ?, "
                    strSql += "               SYSDATE  ) "
                    objCmd.CommandText = strSql
                    objCmd.Parameters.Clear()
                    ' OleDb binds parameters by position, so the order of these AddWithValue calls
                    ' must match the column list above exactly.
                    objCmd.Parameters.AddWithValue("", If(.PmcSlNo, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcDoCode, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcDocName, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcDpCode, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcDpname, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcSpCode, ""))
                    objCmd.Parameters.AddWithValue("", If(.PmcSpName, ""))
                    objCmd.Parameters.AddWithValue("", If(.MhCode, ""))
                    ' PmcStatus goes through CStr before the null check, so the value sent is its
                    ' string form.
                    objCmd.Parameters.AddWithValue("", If(CStr(.PmcStatus), ""))
                    objCmd.Parameters.AddWithValue("", If(.UsCode, ""))
                    objCmd.ExecuteNonQuery()
                End With
            Next

            trans.Commit()
            objConn.Close()

            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the portal name, description, details and daily booking limit for one package and
    ''' hospital pair. The WHERE clause does not check PPC_CANCEL, so cancelled rows for the pair
    ''' are updated too. True is returned even when no row matched, because the affected-row count
    ''' is not checked.
    ''' </summary>
    Public Function UpdatePackageDetails(ByVal packageSetDto As PackageSettingsDTO)
        Dim ObjAppSettings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim strSql, strStatSql As String
        Dim strStatCode As String = ""
        Dim ObjClassDbFunctions As New ClassDbFunctions
        strStatSql = ""
        strSql = ""

        Try
            cn.ConnectionString = ObjAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans
            With packageSetDto
                strSql = " UPDATE PORTALPACKAGES "
                strSql += "   SET PPC_PACKAGEPORTALNAME = ?, "
                strSql += "       PPC_PACKAGEPORTALDESCRIPTION = ?, "
                strSql += "       PPC_PACKAGEPORTALDETAILS = ?, "
                ' NoOfBookings is placed into the SQL text rather than bound. That leaves exactly
                ' five positional parameters, in the order the three text values, package code,
                ' hospital code.
                strSql += "       PPN_NOBOOKINGPERDAY = " & .NoOfBookings & " "
                strSql += " WHERE PORTALPACKAGES.PK_CODE = ? AND PORTALPACKAGES.MH_CODE = ? "

                cmd.CommandText = strSql

                Dim PackagePortalName As New OleDbParameter("", OleDbType.VarChar)
                PackagePortalName.Value = .PackagePortalName
                cmd.Parameters.Add(PackagePortalName)

                Dim PackagePortalDesc As New OleDbParameter("", OleDbType.VarChar)
                PackagePortalDesc.Value = .PackagePortalDesc
                cmd.Parameters.Add(PackagePortalDesc)

                ' The details value is typed as LongVarChar, while the name and description use
                ' VarChar. These three values are added without the empty-string fallback that the
                ' two codes get.
                Dim PackagePortalDetails As New OleDbParameter("", OleDbType.LongVarChar)
                PackagePortalDetails.Value = .PackagePortalDetails
                cmd.Parameters.Add(PackagePortalDetails)

                cmd.Parameters.AddWithValue("", If(.PackageCode, ""))
                cmd.Parameters.AddWithValue("", If(.MultiHospitalCode, ""))

                Dim iResult As Integer = cmd.ExecuteNonQuery()
            End With


            trans.Commit()
            cn.Close()

            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts bookings for a package and hospital on the calendar day of dBookDate, skipping
    ''' cancelled ones (a null cancel flag counts as not cancelled). An error also returns 0, which
    ''' callers cannot tell apart from having no bookings.
    ''' </summary>
    Public Function CheckAvailabiltyofPackage(ByVal PkCode As String, ByVal MhCode As String, ByVal dBookDate As Date) As Integer
        Dim DtData As New DataTable
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim strQuery As String = ""
        Dim iResult As Integer
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strQuery = " SELECT COUNT (*) "
            strQuery += "  FROM PORTALPACKAGEBOOKINGS "
            strQuery += " WHERE     PK_CODE = ? "
            strQuery += "       AND MH_CODE = ? "
            ' The day range runs from midnight to 23:59:59. GetDateString must format the date as
            ' dd/MM/yyyy so that it matches the TO_DATE masks. Any time part of dBookDate is
            ' dropped by that format.
            strQuery += "       AND PBD_BOOKINGDATE between TO_DATE ('" & New ClassDbFunctions().GetDateString(dBookDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strQuery += "       AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dBookDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strQuery += "       AND NVL(PBC_CANCEL,'N') = 'N' "

            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("", If(PkCode, ""))
            cmd.Parameters.AddWithValue("", If(MhCode, ""))

            Dim iCount = cmd.ExecuteScalar()

            ' The Object returned by ExecuteScalar is converted to Integer implicitly on this
            ' assignment.
            iResult = iCount

            Return iResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
