' Reads and updates blood bag stock and produces the counts shown on the home page, against an
' Oracle schema reached through OleDb (NVL, DECODE, SYSDATE, (+) outer joins). Each public method
' opens its own connection from AppSettings, builds SQL text with positional ? placeholders, and
' binds values through AddTextParameter and AddInListParameters in exactly the order the
' placeholders appear, because OleDb matches parameters by position, not by name. Exceptions
' inside the Try blocks are logged through SaveTextToFile and turned into Nothing, False or 0.
' Callers must therefore check for those values rather than catch exceptions.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class BloodBankDAL

#Region " Bag Issue "

    ''' <summary>
    ''' Method to Get Stocked Blood Bags which are not Issued
    ''' </summary>
    Public Function GetStockedBloodBags(Optional ByVal oprtr As String = " = ",
                                    Optional ByVal BleedingID As String = "",
                                    Optional ByVal BagNo As String = "",
                                    Optional ByVal Component As String = "",
                                    Optional ByVal BloodVolume As String = "",
                                    Optional ByVal AdditionalInfo As String = "",
                                    Optional ByVal ExpiredOnly As Boolean = False,
                                    Optional ByVal MHCODE As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon

            ' The (+) makes BloodRBCTypes an outer join, so bags with no matching type row still
            ' appear. Both dates are rendered by TO_CHAR, so BaggingDate and ExpiryTime come back
            ' as text on a 12-hour clock, not as DateTime values.
            Querystr = " SELECT BH.BCSH_BLEEDCODE BleedingID, "
            Querystr += "       BC.BCSD_FINALBAGNO BagNo, "
            Querystr += " C.BCC_COMPONENTNAME  Component, "
            Querystr += "      TO_CHAR( BH.BCSH_PROCESSDATE , 'dd/MM/yyyy hh:mi:ss AM') BaggingDate, "
            Querystr += "      TO_CHAR( BC.BCSH_EXPIRYDATE , 'dd/MM/yyyy hh:mi:ss AM') ExpiryTime, "
            Querystr += "       BC.BCSD_BLOODVOLUME BloodVolume, "
            Querystr += "       NVL (BC.BCSD_REMARKS, '--') AdditionalInfo "
            Querystr += "  FROM BloodComponentStockDetail BC, "
            Querystr += "       BloodRBCTypes T, "
            Querystr += "       bloodcomponent C, "
            Querystr += "       BloodComponentStockHeader BH "
            Querystr += " WHERE     BH.BCSH_PROCESSCODE = BC.BCSD_HEADERCODE "
            Querystr += "       AND C.BC_CODE = BC.BCSD_COMPONENT "
            Querystr += "       AND BC.BCSD_TYPE = T.BRT_TYPECODE(+) "
            ' A NULL status also fails this test, because comparing NULL yields unknown, so only
            ' rows with a non-null status other than Y survive.
            Querystr += "       AND UPPER (TRIM (BC.BCSD_ISSUEDSTATUS)) <> 'Y' "
            ' The operator cannot be bound as a parameter, so it goes into the SQL text, but only
            ' after GetSafeComparisonOperator has checked it against a fixed list. With the
            ' default " = " only status N remains. With "<>" the remaining rows have statuses
            ' other than N and Y, such as A. A blank operator drops the clause.
            If oprtr.Trim().Length > 0 Then
                Querystr += "       AND upper(trim(NVL(BC.BCSD_ISSUEDSTATUS,'N'))) " + GetSafeComparisonOperator(oprtr) + " 'N'"
            End If
            ' Text filters are case-insensitive substring matches: the column is uppercased in
            ' SQL, the value is trimmed and uppercased before binding, and % is concatenated
            ' around the placeholder. For example, " b12 " binds B12 and matches XB123.
            If BleedingID.Trim().Length > 0 Then
                Querystr += " and upper(BH.BCSH_BLEEDCODE) like '%' || ? || '%'"
                AddTextParameter(cmd, "BleedingID", BleedingID.Trim().ToUpper())
            End If
            If BagNo.Trim().Length > 0 Then
                Querystr += " and upper(BC.BCSD_FINALBAGNO) like '%' || ? || '%'"
                AddTextParameter(cmd, "BagNo", BagNo.Trim().ToUpper())
            End If
            If Component.Trim().Length > 0 Then
                Querystr += " and upper(C.BCC_COMPONENTNAME) like '%' || ? || '%'"
                AddTextParameter(cmd, "Component", Component.Trim().ToUpper())
            End If
            ' Volume is an exact match; it is bound as text and any conversion is left to the
            ' database.
            If BloodVolume.Trim().Length > 0 Then
                Querystr += " and BC.BCSD_BLOODVOLUME=?"
                AddTextParameter(cmd, "BloodVolume", BloodVolume.Trim())
            End If
            If AdditionalInfo.Trim().Length > 0 Then
                Querystr += " and UPPER(nvl(BC.BCSD_REMARKS,' ')) like '%' || ? || '%'"
                AddTextParameter(cmd, "AdditionalInfo", AdditionalInfo.Trim().ToUpper())
            End If
            ' Both sides are truncated to the day, so a bag that expires later today already
            ' counts as expired.
            If ExpiredOnly Then
                Querystr += " AND TRUNC(BC.BCSH_EXPIRYDATE) <= TRUNC (SYSDATE)  "
            End If
            ' Len treats Nothing as zero, so a missing hospital code skips the clause. A
            ' whitespace-only code still adds it, but it trims to empty and binds as DBNull, and
            ' the equality then matches no row.
            If Len(MHCODE) > 0 Then
                Querystr += " and upper(BC.MH_CODE) = ? "
                AddTextParameter(cmd, "MHCODE", Trim(MHCODE.ToUpper()))
            End If
            ' Sorting on to_number puts 10 above 9, where a text sort would not. A bleed code that
            ' is not numeric makes the query fail, and the Catch turns that into Nothing.
            Querystr += " order by to_number(BleedingID) desc, Component asc"
            cmd.CommandText = Querystr

            ' DataTable.Load drains the reader, and Using closes the reader before Finally
            ' disposes the command and connection.
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            ' Current.Request needs a live HTTP context. Returning Nothing lets callers tell a
            ' failure apart from a table with zero rows.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Method to Get Selected Blood Bags Details
    ''' </summary>
    Public Function GetSelectedBagDetails(ByVal BagNO As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon

            ' These are inner joins to the bleeding, donor and group tables, so a bag missing any
            ' of those rows returns no row at all. DECODE appends the RBC type name in parentheses
            ' only for component R001. Unlike GetStockedBloodBags, the bag number must match
            ' exactly and case-sensitively, and the dates come back as DateTime.
            Querystr = "select CSD.BCSD_FINALBAGNO BagNo, G.BGC_ALIAS||' [ Donor : '||trim(initcap(DL.DNC_NAME))||' ]' BloodGroupName, " &
                "decode(CSD.BCSD_COMPONENT ,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) Component, " &
                "CSD.BCSD_BLOODVOLUME BloodVolume, CSH.BCSH_PROCESSDATE BaggedTime, CSD.BCSH_EXPIRYDATE ExpiryTime " &
               "from BloodComponentStockDetail CSD, BloodComponentStockHeader CSH, bloodcomponent BC, BloodRBCTypes T, BloodBankBleedingDetails BD, DonorList DL, BloodGroup G  " &
                "where CSH.BCSH_PROCESSCODE=CSD.BCSD_HEADERCODE and BC.BC_CODE=CSD.BCSD_COMPONENT and BD.BBBD_BLEEDEDCODE=CSH.BCSH_BLEEDCODE and DL.DNC_CODE= " _
                 & " BD.BBBD_DONORID and DL.DNC_GROUP=G.BG_CODE and CSD.BCSD_TYPE=T.BRT_TYPECODE(+) and CSD.BCSD_FinalBagNo=? and CSD.MH_CODE=? "
            ' Binding order is bag number, then hospital code, matching the two placeholders; only
            ' the bag number is trimmed.
            AddTextParameter(cmd, "BagNo", BagNO.Trim)
            AddTextParameter(cmd, "MHCODE", MHCODE)

            cmd.CommandText = Querystr
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the given status, remarks, session user and current time onto the listed bags. When
    ''' bleeding IDs are given, it does the same for every bag under those bleedings, without
    ''' filtering on their current status. Both updates share one transaction, so either both apply
    ''' or neither does. Returns True after commit and False after rollback.
    ''' </summary>
    Public Function UpdateDamageUnusefulExpiredStatus(ByVal BagNo As String, ByVal BagStatus As String, ByVal StatusRemarks As String, ByVal BleedingIDS As String, ByVal MHCODE As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim objTx As OleDbTransaction

        ' Opening the connection and beginning the transaction happen before Try, so a failure
        ' here reaches the caller as an exception rather than as False.
        objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
        objOleDbCon.Open()
        cmd.Connection = objOleDbCon
        objTx = objOleDbCon.BeginTransaction()
        cmd.Transaction = objTx
        Try
            ' BagNo is a comma-separated list. Joining, uppercasing and splitting again uppercases
            ' every item, so "b1,b2" binds B1 and B2 against "?,?". Items are not trimmed, while
            ' the column side is.
            Dim bagItems() As String = BagNo.Split(","c)
            ' Parameters are added in SQL order: the four SET values, then one per bag, then the
            ' hospital code.
            cmd.Parameters.Clear()
            AddTextParameter(cmd, "BagStatus", BagStatus.Trim())
            AddTextParameter(cmd, "StatusRemarks", StatusRemarks.Trim())
            ' A missing session value becomes an empty string through CStr. AddTextParameter then
            ' stores it as NULL.
            AddTextParameter(cmd, "UserCode", Trim(CStr(Current.Session("UserCode"))))
            ' The invariant culture and 24-hour HH match the hh24 mask in TO_DATE, so 2:05 pm is
            ' sent as 14:05:00 whatever the server culture is.
            AddTextParameter(cmd, "DiscardDate", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            Dim bagList As String = AddInListParameters(cmd, "BagNo", UCase(String.Join(",", bagItems)).Split(","c))
            AddTextParameter(cmd, "MHCODE", MHCODE)
            Querystr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS=?, BCSD_REMARKS=?,BCSC_DISCARDUSCODE=?, BCSC_DISCARDDATE = " &
                "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss')  where upper(trim(BCSD_FINALBAGNO)) in (" & bagList & ") and MH_CODE=?"
            cmd.CommandText = Querystr
            cmd.ExecuteNonQuery()

            ' A Nothing BleedingIDS throws here, which rolls back the first update and returns
            ' False.
            If BleedingIDS.Length > 0 Then
                Dim objTemp As String = ""

                cmd.Parameters.Clear()
                Dim bleedingList As String = AddInListParameters(cmd, "BleedingID", BleedingIDS.Split(","c))
                AddTextParameter(cmd, "HeaderMHCODE", MHCODE)
                AddTextParameter(cmd, "DetailMHCODE", MHCODE)
                ' XMLAGG concatenates each bag number followed by a comma, and SUBSTR up to the
                ' last comma (INSTR searching from the end with -1) drops the trailing one, so
                ' bags B1 and B2 give "B1,B2". Header and detail are both restricted to the
                ' hospital, so its code is bound twice, after the bleeding IDs.
                Querystr = "select SUBSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , 1, INSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , ',', -1)-1) Bags from BloodComponentStockHeader H, BloodComponentStockDetail D" &
                    " where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and H.BCSH_BLEEDCODE in (" & bleedingList & ") and H.MH_CODE=? and D.MH_CODE=?"
                cmd.CommandText = Querystr
                ' With no matching rows the aggregate is NULL, and Convert.ToString turns DBNull
                ' into an empty string, which skips the second update.
                objTemp = Convert.ToString(cmd.ExecuteScalar)
                If objTemp.Length > 0 Then
                    ' Clear removed the earlier parameters, so the SET values are bound again in
                    ' the same order. Bags already updated in the first step are simply written
                    ' with the same values again.
                    cmd.Parameters.Clear()
                    AddTextParameter(cmd, "BagStatus", BagStatus.Trim())
                    AddTextParameter(cmd, "StatusRemarks", StatusRemarks.Trim())
                    AddTextParameter(cmd, "UserCode", Trim(CStr(Current.Session("UserCode"))))
                    AddTextParameter(cmd, "DiscardDate", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    Dim tempList As String = AddInListParameters(cmd, "BagNo", UCase(objTemp).Split(","c))
                    AddTextParameter(cmd, "MHCODE", MHCODE)
                    Querystr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS=?, BCSD_REMARKS=?,BCSC_DISCARDUSCODE=?, BCSC_DISCARDDATE =" &
                        "TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss')  where upper(trim(BCSD_FINALBAGNO)) in (" & tempList & ") and MH_CODE=?"
                    cmd.CommandText = Querystr
                    cmd.ExecuteNonQuery()
                End If
            End If

            ' Commit must come before Close; the Finally only disposes.
            objTx.Commit()
            objOleDbCon.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback follows logging, so the log entry is written even though the transaction is
            ' discarded.
            objTx.Rollback()
            Return False
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

#End Region

#Region "HOME PAGE"
    ''' <summary>
    ''' Lists every blood group with its number of unissued (status exactly N), unexpired bags for
    ''' the hospital, counting only active groups and active components. The (+) outer join keeps
    ''' groups that have no qualifying bags, and NVL shows those as 0. The outer BloodGroup is not
    ''' filtered on status, so inactive groups also appear with 0. Expiry is compared with SYSDATE
    ''' including the time of day.
    ''' </summary>
    Public Function GetBloodGroupBagCountForHome(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon

            Querystr = "select BG.BG_CODE BloodCode, BG.BGC_ALIAS BloodGroup, nvl(BagsInfo.NoOfBags,0) NoOfBags "
            Querystr += "from BloodGroup BG, (select D.BCSH_BG_CODE, count(*) NoOfBags "
            Querystr += "from BloodComponentStockDetail D, BloodGroup G ,BLOODCOMPONENT C "
            Querystr += "where G.BG_CODE=D.BCSH_BG_CODE  and D.BCSD_ISSUEDSTATUS='N' And Bcsh_Expirydate >= Sysdate and D.MH_CODE=? AND G.BGC_STATUS='Y' AND D.BCSD_COMPONENT=C.BC_CODE AND C.BCC_STATUS='Y' group by  D.BCSH_BG_CODE) BagsInfo where BagsInfo.BCSH_BG_CODE(+)=BG.BG_CODE  "
            Querystr += " order by BG.BGC_ALIAS "
            AddTextParameter(cmd, "MHCODE", MHCODE)

            cmd.CommandText = Querystr
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Method to Get Blood Components and Cross Major Match Bag conut available
    ''' </summary>
    Public Function GetBloodComponentCountForHome(ByVal Bgroup As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon
            ' The inner query yields one row per unexpired bag of the group and hospital. DECODE
            ' puts 1 in NoOfBags for status N and 1 in CrossNoOfBags for status A. Summing per
            ' active component then counts each status: three N bags and one A bag give 3 and 1,
            ' and other statuses add 0 to both. Components without bags survive the outer join and
            ' get 0 through NVL.
            Querystr = "select C.BC_CODE, C.BCC_COMPONENTNAME,nvl(Sum( StockBags.NoOfBags),0) NoOfBags,nvl(Sum( StockBags.CrossNoOfBags),0) CrossNoOfBags " _
                    & "from Bloodcomponent C, " _
                    & "(select D.BCSD_COMPONENT ComponentCode,Decode(D.BCSD_ISSUEDSTATUS,'N',1,0) NoOfBags,Decode(D.BCSD_ISSUEDSTATUS,'A',1,0) CrossNoOfBags " _
                    & " from  BloodComponentStockDetail D where  D.BCSH_BG_CODE=? and D.MH_CODE=? And Bcsh_Expirydate >= Sysdate "
            Querystr += ") StockBags  where StockBags.ComponentCode(+)=C.BC_CODE AND C.BCC_STATUS='Y' "
            Querystr += "Group By C.BC_CODE, C.BCC_COMPONENTNAME"
            ' Group code comes before hospital code because that is the order of their
            ' placeholders in the inner query.
            AddTextParameter(cmd, "Bgroup", Bgroup)
            AddTextParameter(cmd, "MHCODE", MHCODE)
            cmd.CommandText = Querystr
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts active donors per donor type for the hospital. The outer join keeps donors whose type
    ''' code has no row in BloodDonorTypes; they form a group with a NULL type name.
    ''' </summary>
    Public Function GetDonorCountForHome(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon

            Querystr = "select DL.DNC_DONORTYPE, DT.BDTC_NAME, count(DL.DNC_CODE) DonorCNT from DonorList DL, BloodDonorTypes DT " _
                     & " where DL.DNC_STATUS='Y' and DL.DNC_DONORTYPE=DT.BDTC_CODE(+) and DL.MH_CODE=? group by DL.DNC_DONORTYPE, DT.BDTC_NAME"
            AddTextParameter(cmd, "MHCODE", MHCODE)

            cmd.CommandText = Querystr
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' COUNT always returns one row, so a hospital with no camps yields 0 through CLng. A failure
    ''' also returns 0, so the two cases look the same to a caller.
    ''' </summary>
    Public Function GetCampCountForHome(ByVal MHCODE As String) As Long
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim lngCount As Long = 0
        Dim objTemp As Object
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon
            Querystr = "select Count(Distinct CAMPN_ID) NoOfCamps from BloodBankCamps where MH_CODE=?"
            AddTextParameter(cmd, "MHCODE", MHCODE)
            cmd.CommandText = Querystr
            objTemp = cmd.ExecuteScalar
            lngCount = CLng(objTemp)
            Return lngCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all upcoming camps, earliest first, so the first row is the next camp. A camp
    ''' earlier today is excluded because the comparison is strictly later than SYSDATE. In Oracle,
    ''' || treats NULL as empty, so a missing address gives a location like ", Place".
    ''' </summary>
    Public Function GetNextCampInfoForHome(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim ds As New DataTable

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon

            Querystr = "select CampD_Date CampDate, initcap(trim(trim(CampC_Address) || ', ' || trim(CampC_Place))) CampLocation from BloodBankCamps " _
                     & "where CampD_Date > sysdate and MH_CODE=? order by CampD_Date ASC"
            AddTextParameter(cmd, "MHCODE", MHCODE)

            cmd.CommandText = Querystr
            Using objOleDbDataReader = cmd.ExecuteReader()
                ds.Load(objOleDbDataReader)
            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts distinct donors whose DND_DATE falls on one day for the hospital. A DateTime compared
    ''' with Nothing means its default value, so passing that value counts the database server's
    ''' current day instead.
    ''' </summary>
    Public Function GetDonorCountTODAYForHome(ByVal SrchDT As DateTime, ByVal MHCODE As String) As Long
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim lngCount As Long = 0
        Dim objTemp As Object

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon
            Querystr = "select count(distinct DL.DNC_CODE) DonorCNT from DonorList DL  where MH_CODE=? "
            ' Adding the parameter before the date clause is appended is fine, because the date
            ' goes in as a literal and the hospital placeholder stays the only one.
            AddTextParameter(cmd, "MHCODE", MHCODE)

            If SrchDT = Nothing Then
                Querystr += " and trunc(DL.DND_DATE )=trunc(sysdate)"
            Else
                ' The literal is formatted from a DateTime with the invariant culture to match the
                ' DD/MM/YYYY mask, so text supplied by a caller never reaches the SQL here.
                Querystr += " and trunc(DL.DND_DATE )=to_date('" + SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','DD/MM/YYYY')"
            End If

            cmd.CommandText = Querystr
            objTemp = cmd.ExecuteScalar
            lngCount = CLng(objTemp)
            Return lngCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts screening test rows, not distinct donors, on the given day or on the server's current
    ''' day, in the same way as GetDonorCountTODAYForHome. CInt narrows to Int32, so a count above
    ''' Int32.MaxValue would throw and return 0.
    ''' </summary>
    Public Function GetScreenedTODAYForHome(ByVal SrchDT As DateTime, ByVal MHCODE As String) As Long
        Dim objAppSettings As New AppSettings
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Querystr As String = ""
        Dim lngCount As Int32 = 0
        Dim objTemp As Object
        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            cmd.Connection = objOleDbCon
            Querystr = "select count(BST.BST_CODE) ScreenedCNT from BloodScreeningTests BST where MH_CODE=? "
            AddTextParameter(cmd, "MHCODE", MHCODE)
            If SrchDT = Nothing Then
                Querystr += " and trunc(BST.BST_SCREENINGDATE)=trunc(sysdate)"
            Else
                Querystr += " and trunc(BST.BST_SCREENINGDATE)=to_date('" + SrchDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','DD/MM/YYYY')"
            End If
            cmd.CommandText = Querystr
            objTemp = cmd.ExecuteScalar
            lngCount = CInt(objTemp)
            Return lngCount
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function
#End Region

#Region " Query Parameters "

    ''' <summary>
    ''' Null or empty values bind DBNull, so an equality against them matches no row. The name only
    ''' labels the parameter; OleDb binds by position.
    ''' </summary>
    Private Sub AddTextParameter(ByVal cmd As OleDb.OleDbCommand, ByVal name As String, ByVal value As String)
        If String.IsNullOrEmpty(value) Then
            cmd.Parameters.AddWithValue(name, DBNull.Value)
        Else
            cmd.Parameters.AddWithValue(name, value)
        End If
    End Sub

    ''' <summary>
    ''' Adds one parameter per value, named name0, name1 and so on, and returns "?,?,?" for use
    ''' inside IN (...). String.Split always returns at least one element, so an empty list becomes
    ''' IN (?) bound to DBNull, which matches nothing. Empty items between commas bind DBNull the
    ''' same way.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal name As String, ByVal values() As String) As String
        Dim placeholders As New List(Of String)
        For i As Integer = 0 To values.Length - 1
            AddTextParameter(cmd, name & i.ToString(), values(i))
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders)
    End Function

    ''' <summary>
    ''' The check uses the trimmed, uppercased form but returns the caller's original string, so "
    ''' not like " keeps its spacing. LIKE against 'N' without wildcards behaves like equality. Any
    ''' other input, such as IN, falls back to " = ".
    ''' </summary>
    Private Function GetSafeComparisonOperator(ByVal oprtr As String) As String
        Select Case oprtr.Trim().ToUpper()
            Case "=", "<>", "!=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"
                Return oprtr
            Case Else
                Return " = "
        End Select
    End Function

#End Region

End Class
