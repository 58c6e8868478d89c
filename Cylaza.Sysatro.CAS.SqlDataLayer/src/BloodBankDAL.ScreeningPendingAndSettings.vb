' Data-access methods for a blood bank module, run as Oracle-dialect SQL over OleDb with
' positional "?" parameters. Each method opens its own connection from the AppSettings connection
' string and disposes the command and connection in Finally, so no state is shared between calls.
' Failures are logged through SaveTextToFile and turned into Nothing, 0 or False instead of being
' rethrown. UpdateReScreening sets the BCSH_OSOBSCREENING flag to 'N', and that value is exactly
' what puts an unissued bag into the GetScreeningPendingList results. The other methods look up
' issued crossmatched bags, crossmatch counts, outlets that have active bill counters, and the
' parameter settings row.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb


Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Returns at most 50 issued crossmatched bags (BBCM_ISSUE = 'T') whose final bag number
    ''' contains sWord, optionally limited to one patient, with donor and patient display names.
    ''' OleDb binds "?" by position, so each AddWithValue must run in the same order its placeholder
    ''' is appended to the text.
    ''' </summary>
    Public Function GetBagNumberListForReactionNotes(Optional ByVal sWord As String = "", Optional ByVal PatientId As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim myConnection As System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        myConnection = New System.Data.OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection

            strQuery = " SELECT BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO, "
            strQuery &= "       BLOODCOMPONENTSTOCKDETAIL.BCSD_BLOODVOLUME, "
            strQuery &= "       BLOODBANKBLEEDINGDETAILS.BBBD_DONORID, "
            ' The scalar subquery fetches the salutation alias, and INITCAP recases the result.
            ' For example, alias "MR" and name "JOHN DOE" become "Mr.John Doe". When no salutation
            ' row matches, Oracle concatenation treats the null as empty and yields ".John Doe".
            strQuery &= "       initcap(( select sac_alias from salutation where salutation.sa_code  = DONORLIST.sa_code) || '.' ||  DONORLIST.DNC_NAME) DNC_NAME, "
            strQuery &= "       BLOODREQUESTHDR.BR_PATIENTID, "
            strQuery &= "       initcap(( select sac_alias from salutation where salutation.sa_code  = patient.sa_code) || '.' || PATIENT.PTC_PTNAME) PTC_PTNAME, "
            strQuery &= "       BLOODREQUESTHDR.BR_CODE, "
            strQuery &= "       BLOODREQUESTHDR.BR_IPNO, "
            strQuery &= "       BLOODBANKCROSSMATCH.BBCM_TIMEOFACTION, "
            strQuery &= "       BLOODREQUESTHDR.BR_REQUESTEDDT "
            strQuery &= "  FROM BLOODCOMPONENTSTOCKDETAIL, "
            strQuery &= "       BLOODBANKCROSSMATCH, "
            strQuery &= "       BLOODREQUESTHDR, "
            strQuery &= "       BLOODCOMPONENTSTOCKHEADER, "
            strQuery &= "       BLOODBANKBLEEDINGDETAILS, "
            strQuery &= "       DONORLIST, "
            strQuery &= "       PATIENT "
            strQuery &= " WHERE BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE = "
            strQuery &= "          BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE "
            strQuery &= "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO = "
            strQuery &= "              BLOODBANKCROSSMATCH.BBCM_BAGNO "
            strQuery &= "       AND BLOODBANKCROSSMATCH.BBCM_REQUESTCODE = BLOODREQUESTHDR.BR_CODE "
            strQuery &= "       AND BLOODCOMPONENTSTOCKHEADER.BCSH_BLEEDCODE = "
            ' The (+) outer joins keep a bag when its stock header has no bleeding record, or that
            ' record has no donor row. The donor columns then come back null.
            strQuery &= "              BLOODBANKBLEEDINGDETAILS.BBBD_BLEEDEDCODE(+) "
            strQuery &= "       AND BLOODBANKBLEEDINGDETAILS.BBBD_DONORID = DONORLIST.DNC_CODE(+) "
            ' A request whose patient id has no PATIENT row is still listed, with a null patient
            ' name.
            strQuery &= "       AND BLOODREQUESTHDR.BR_PATIENTID = PATIENT.PT_NO(+) "
            strQuery &= "       AND BLOODBANKCROSSMATCH.BBCM_ISSUE = 'T' "

            ' In VB, Nothing compares equal to "", so a Nothing PatientId also skips this filter.
            ' The patient parameter must be added before the bag-number parameter to match
            ' placeholder order.
            If PatientId <> "" Then
                strQuery &= "       AND BLOODREQUESTHDR.BR_PATIENTID = ? "
                Command.Parameters.AddWithValue("?", PatientId)
            End If

            strQuery &= "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO LIKE '%' || ? || '%' "
            ' Nothing is turned into an empty string, so the parameter always holds a string
            ' value.
            Command.Parameters.AddWithValue("?", If(sWord, ""))
            ' There is no ORDER BY. The 50-row ROWNUM cap therefore keeps whichever matching rows
            ' the database produces first. Unlike the patient filter, the MH_CODE filter is always
            ' applied.
            strQuery &= "       AND ROWNUM <= 50 and BLOODCOMPONENTSTOCKDETAIL.MH_CODE=? "
            Command.Parameters.AddWithValue("?", If(MHCODE, ""))

            Command.CommandText = strQuery
            Using objReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(objReader)
                ' Returning inside Using still closes the reader, and Finally then disposes the
                ' command and connection.
                Return dt
            End Using
        Catch ex As Exception
            ' The log message reads the current HTTP request's raw URL, so this method expects to
            ' run during a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must handle Nothing, which means the query failed. An empty table means
            ' nothing matched.
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, sets BCSH_OSOBSCREENING to 'N' on the unissued stock row with that trimmed bag
    ''' number and MH_CODE. All updates share one transaction. The connection is opened and the
    ''' transaction begun before Try, so a failure there reaches the caller as an exception instead
    ''' of returning False. An empty list commits nothing and returns True. The affected-row count
    ''' is not checked, so a bag number that matches no row, or is already issued, still counts as
    ''' success.
    ''' </summary>
    Function UpdateReScreening(ByVal DToList As List(Of BloodBankBagRescreeningDto), MHCODE As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim line As String = ""
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        myConnection.ConnectionString = objAppSettings.GetConnectionString
        myConnection.Open()
        Command.Connection = myConnection
        Dim tran As System.Data.OleDb.OleDbTransaction = myConnection.BeginTransaction
        Command.Transaction = tran
        Try
            For Each DTo As BloodBankBagRescreeningDto In DToList
                line = "UPDATE BloodComponentStockDetail  SET "
                line = line & " BCSH_OSOBSCREENING='N' "
                line = line & " WHERE "
                line = line & "  BCSD_ISSUEDSTATUS='N' and BCSD_FINALBAGNO=? and MH_CODE=? "
                ' The same command is reused for every bag, so the previous iteration's parameters
                ' must be cleared. Otherwise they would pile up and shift the positional bindings.
                Command.Parameters.Clear()
                ' A DTO whose BagNo is Nothing throws here, which goes to the Catch and rolls back
                ' every earlier update.
                Command.Parameters.AddWithValue("?", DTo.BagNo.Trim)
                Command.Parameters.AddWithValue("?", If(MHCODE, ""))
                Command.CommandText = line
                Command.ExecuteNonQuery()
            Next
            ' Commit runs only after every bag has been updated, so the batch is applied all or
            ' nothing.
            tran.Commit()
            myConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back undoes the updates already made for earlier bags in the list, so a
            ' partial batch never persists.
            tran.Rollback()
            Return False
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists unissued stock bags flagged BCSH_OSOBSCREENING = 'N', with rack, group, component and
    ''' expiry details. Each non-empty filter adds a clause and a parameter in that same order.
    ''' Filter values are upper-cased, but only MH_CODE is compared through UPPER on the column
    ''' side. The other LIKE filters therefore match only stored text that is already upper case.
    ''' </summary>
    Public Function GetScreeningPendingList(ByVal Rack As String, ByVal BagNo As String, ByVal Segment As String, ByVal Lot As String, ByVal BloodGroup As String, ByVal Component As String, ByVal TypeCode As String, ByVal MHCODE As String, ByVal BloodVolume As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myConnection As System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        myConnection = New System.Data.OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection

            ' SlNo is numbered by rack name alone. Within one rack, its sequence is not tied to
            ' the segment, lot and bag sort of the final ORDER BY.
            strQuery = "SELECT ROW_NUMBER () OVER (ORDER BY R.BBRC_RACKNAME ASC) SlNo, "
            strQuery &= "R.BBRC_RACKNAME RackName, "
            strQuery &= "R.BBRC_RACKID RackID, "
            strQuery &= "D.BCSD_FINALBAGNO BagNo, "
            strQuery &= "D.BCSD_SEGMENTNO SegmentNo, "
            strQuery &= "D.BCSH_LOTNO LotNo, "
            strQuery &= "D.BCSH_BG_CODE BloodGroupCode, "
            strQuery &= "G.BGC_ALIAS BloodGroupName, "
            strQuery &= "D.BCSD_BLOODVOLUME BloodVolume, "
            strQuery &= "D.BCSD_COMPONENT ComponentCode, "
            strQuery &= "T.BRT_TYPECODE ComponetTypeCode, "
            ' For component code 'R001', the trimmed RBC type name is appended in parentheses. For
            ' example, name "X" with type " Y " gives "X(Y)". Every other code shows the plain
            ' component name.
            strQuery &= "DECODE ( "
            strQuery &= "C.BC_CODE, "
            strQuery &= "'R001', C.BCC_COMPONENTNAME || '(' || TRIM (T.BRT_TYPENAME) || ')', "
            strQuery &= "C.BCC_COMPONENTNAME) "
            strQuery &= "ComponentName, "
            ' Expiry is returned as dd/MM/yyyy text, not as a date, so callers that sort or
            ' compare it get string order.
            strQuery &= "TO_CHAR (D.BCSH_EXPIRYDATE, 'dd/MM/yyyy') ExpiryDate "
            strQuery &= "FROM BloodComponentStockDetail D, "
            strQuery &= "BloodComponentStockHeader H, "
            strQuery &= "BloodGroup G, "
            strQuery &= "BloodComponent C, "
            strQuery &= "BloodRBCTypes T, "
            strQuery &= "BloodBankRacks R "
            strQuery &= "WHERE     H.BCSH_PROCESSCODE = D.BCSD_HEADERCODE "
            strQuery &= "AND G.BG_CODE = D.BCSH_BG_CODE "
            strQuery &= "AND D.BCSD_COMPONENT = C.BC_CODE "
            strQuery &= "AND R.BBRC_RACKID = D.BCSD_RACKID "
            ' Outer join to the RBC types, so components with no type code are kept. An 'R001' row
            ' without a type then shows as "X()", because the null type name adds nothing between
            ' the parentheses.
            strQuery &= "AND D.BCSD_TYPE = T.BRT_TYPECODE(+) "
            strQuery &= "AND D.BCSH_OSOBSCREENING = 'N' "
            strQuery &= "AND D.BCSD_ISSUEDSTATUS = 'N' "

            ' Len(Nothing) is 0, so a Nothing filter argument is skipped just like an empty one.
            If Len(Rack) > 0 Then
                strQuery &= "AND R.BBRC_RACKNAME like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", Rack.ToUpper)
            End If

            If Len(BagNo) > 0 Then
                strQuery &= "AND D.BCSD_FINALBAGNO like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", BagNo.ToUpper)
            End If

            If Len(Segment) > 0 Then
                strQuery &= "AND D.BCSD_SEGMENTNO like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", Segment.ToUpper)
            End If

            If Len(Lot) > 0 Then
                strQuery &= "AND D.BCSH_LOTNO like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", Lot.ToUpper)
            End If

            If Len(BloodGroup) > 0 Then
                strQuery &= "AND G.BGC_ALIAS like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", BloodGroup.ToUpper)
            End If

            If Len(Component) > 0 Then
                ' The DECODE expression is repeated because Oracle does not allow a select-list
                ' alias such as ComponentName in WHERE.
                strQuery &= "AND DECODE (C.BC_CODE,'R001', C.BCC_COMPONENTNAME || '(' || TRIM (T.BRT_TYPENAME) || ')',C.BCC_COMPONENTNAME) like '%' || ? || '%' "
                Command.Parameters.AddWithValue("?", Component.ToUpper)
                ' TypeCode is applied only together with a Component filter. On its own, it is
                ' ignored.
                If Len(TypeCode) > 0 Then
                    strQuery &= "AND T.BRT_TYPECODE = ? "
                    Command.Parameters.AddWithValue("?", TypeCode.ToUpper)
                End If
            End If

            If Len(BloodVolume) > 0 Then
                ' Blood volume is matched exactly, not by substring. Upper-casing has no effect on
                ' digits.
                strQuery &= "AND D.BCSD_BLOODVOLUME = ? "
                Command.Parameters.AddWithValue("?", BloodVolume.ToUpper)
            End If

            ' Unlike the other methods, MH_CODE is optional here. When it is empty, rows for every
            ' MH_CODE are returned.
            If Len(MHCODE) > 0 Then
                strQuery &= " and upper(H.MH_CODE) = ? "
                Command.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If

            ' ORDER BY is appended last, after every optional filter clause.
            strQuery &= "ORDER BY R.BBRC_RACKNAME, "
            strQuery &= "D.BCSD_SEGMENTNO, "
            strQuery &= "D.BCSH_LOTNO, "
            strQuery &= "D.BCSD_FINALBAGNO "

            Command.CommandText = strQuery
            Using objReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(objReader)
                Return dt
            End Using
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts crossmatch rows for one request code and MH_CODE. A failure, including a Nothing
    ''' RequestCode throwing on Trim, also returns 0, so callers cannot tell an error apart from no
    ''' rows.
    ''' </summary>
    Public Function GetCrossMatchedBagsCountWithRequestCode(ByVal RequestCode As String, MHCODE As String) As Integer
        Dim objAppSettings As New AppSettings
        Dim myConnection As System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        myConnection = New System.Data.OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Count As Integer = 0
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection
            strQuery = "select count(*) from BloodBankCrossMatch C where C.BBCM_REQUESTCODE=? and MH_CODE=? "
            Command.Parameters.AddWithValue("?", RequestCode.Trim)
            Command.Parameters.AddWithValue("?", If(MHCODE, ""))
            Command.CommandText = strQuery
            ' COUNT(*) arrives as a numeric object, and CInt converts it to Integer.
            Count = CInt(Command.ExecuteScalar)
            Return Count
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each outlet that has at least one bill counter with BCC_STATUS = 'Y', sorted by
    ''' description. DISTINCT collapses outlets that have several such counters.
    ''' </summary>
    Public Function GetBillCounterOutLets(ByVal HO_CODE As String, MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myConnection As System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        myConnection = New System.Data.OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Count As Integer = 0
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection
            strQuery = "select distinct outlet.ou_code,OUC_DESC from outlet , billcounter where BILLCOUNTER.OU_CODE=OUTLET.OU_CODE and BCC_STATUS='Y' AND MH_CODE=?  order by OUC_DESC"
            ' When MHCODE is Nothing or empty, the trimmed HO_CODE is used instead. For example,
            ' MHCODE "" and HO_CODE " H1 " bind "H1". A Nothing HO_CODE in that case throws, and
            ' the method returns Nothing.
            Command.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(MHCODE), HO_CODE.Trim, MHCODE))
            Command.CommandText = strQuery
            Using objReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(objReader)
            End Using
            ' The table is returned after the Using block, so the reader is already closed and the
            ' DataTable holds all rows in memory.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the BLOODBANKPARAMETER columns into a DTO by ordinal position. The query has no WHERE
    ''' clause. With several rows, the loop overwrites the DTO each time, so the last row read wins.
    ''' With no rows, a DTO with default property values is returned. Adding or reordering select
    ''' columns requires renumbering every reader index below.
    ''' </summary>
    Public Function GetBloodBankParaMeterSettings(ByVal MHCODE As String) As BloodBankParamSetingDTO
        Dim objAppSettings As New AppSettings
        Dim myConnection As New System.Data.OleDb.OleDbConnection
        Dim Command As New System.Data.OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim BloodBankParamSetingDTO As New BloodBankParamSetingDTO
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            Command.Connection = myConnection
            strQuery = " select BLC_POSDAYS              ,"
            strQuery &= "    BLC_NEGDAYS              ,"
            strQuery &= "    BSN_SBPU                 ,"
            strQuery &= "    BSN_DBPU                 ,"
            strQuery &= "    BSN_SBPL                 ,"
            strQuery &= "    BSN_DBPL                 ,"
            strQuery &= "    BSN_HAEMO                ,"
            strQuery &= "    BSN_HAEMO_UPPER          ,"
            strQuery &= "    BSN_TEMP                 ,"
            strQuery &= "    MW45TO55BV               ,"
            strQuery &= "    MWABOVE55BV              ,"
            strQuery &= "    FWABOVE45BV              ,"
            strQuery &= "    BLC_DEFAULTBLEEDINGTYPE, BLC_COMPONENTISSUEASSERVICE, BLC_ENABLEDETAILEDTRANFUSE, BSN_MINAGE, BSN_MAXAGE, BSN_WEIGHT, "
            ' When MHC_DEFBBOUCODE is null, the first outlet that has any bill counter is used.
            ' Because there is no ordering, which outlet that is depends on the database.
            strQuery &= " nvl(MHC_DEFBBOUCODE, (select outlet.ou_code  from outlet, billcounter where BILLCOUNTER.OU_CODE=OUTLET.OU_CODE and rownum=1)) MHC_DEFBBOUCODE, BSC_BAGGENTYPE,BLC_ALLOWMULTIVITALS,BLC_MARKEDLABTECH,BSC_DISEASEFROMMASTER, "
            strQuery &= "Bsc_Opcncode,Bsc_Ptcode,Bsc_Otpindonorreg,BLC_DONORIDYEARLY,BLC_DONORIDPREFIX"
            strQuery &= " from BLOODBANKPARAMETER"
            Command.CommandText = strQuery
            Using reader As OleDbDataReader = Command.ExecuteReader()
                While (reader.Read())
                    ' Null numeric columns become 0. IIf evaluates both branches, which works here
                    ' because GetValue does not throw on DBNull.
                    BloodBankParamSetingDTO.PositveExpiryDays = CType(IIf(reader.IsDBNull(0), 0, reader.GetValue(0)), Decimal)
                    BloodBankParamSetingDTO.NegativeExpiryDays = CType(IIf(reader.IsDBNull(1), 0, reader.GetValue(1)), Decimal)
                    BloodBankParamSetingDTO.SBPUpperLimit = CType(IIf(reader.IsDBNull(2), 0, reader.GetValue(2)), Decimal)
                    ' These columns pass through CInt before Decimal. CInt uses banker's rounding,
                    ' so 80.5 becomes 80 and 81.5 becomes 82.
                    BloodBankParamSetingDTO.DBPUpperLimit = CType(If(reader.IsDBNull(3), 0, CInt(reader.GetValue(3))), Decimal)
                    BloodBankParamSetingDTO.SBPLowerLimit = CType(IIf(reader.IsDBNull(4), 0, reader.GetValue(4)), Decimal)
                    BloodBankParamSetingDTO.DBPLowerLimit = CType(If(reader.IsDBNull(5), 0, CInt(reader.GetValue(5))), Decimal)
                    BloodBankParamSetingDTO.HaemoLower = CType(If(reader.IsDBNull(6), 0, CInt(reader.GetValue(6))), Decimal)
                    BloodBankParamSetingDTO.HaemoUpper = CType(IIf(reader.IsDBNull(7), 0, reader.GetValue(7)), Decimal)
                    BloodBankParamSetingDTO.Temprature = CType(IIf(reader.IsDBNull(8), 0, reader.GetValue(8)), Decimal)
                    BloodBankParamSetingDTO.MaleWeigthBetwee45and55 = CType(IIf(reader.IsDBNull(9), 0, reader.GetValue(9)), Decimal)
                    BloodBankParamSetingDTO.MaleWeigthAbove55 = CType(IIf(reader.IsDBNull(10), 0, reader.GetValue(10)), Decimal)
                    BloodBankParamSetingDTO.FemaleWeigthAbove45 = CType(IIf(reader.IsDBNull(11), 0, reader.GetValue(11)), Decimal)
                    ' Null text columns become an empty string.
                    BloodBankParamSetingDTO.DefaultBledType = CStr(IIf(reader.IsDBNull(12), "", reader.GetValue(12)))
                    BloodBankParamSetingDTO.ComponentIssueAsService = CStr(IIf(reader.IsDBNull(13), "", reader.GetValue(13)))
                    BloodBankParamSetingDTO.DetailedTranfuseEnable = CStr(IIf(reader.IsDBNull(14), "", reader.GetValue(14)))

                    ' A null gives Nothing, CStr turns that into "", and CDec("") throws. A null
                    ' in any of these three columns therefore ends in the Catch, and the method
                    ' returns Nothing instead of a DTO.
                    BloodBankParamSetingDTO.MinAge = CDec(CStr(IIf(reader.IsDBNull(15), Nothing, reader.GetValue(15))))
                    BloodBankParamSetingDTO.MaxAge = CDec(CStr(IIf(reader.IsDBNull(16), Nothing, reader.GetValue(16))))
                    BloodBankParamSetingDTO.MinWeight = CDec(CStr(IIf(reader.IsDBNull(17), Nothing, reader.GetValue(17))))

                    BloodBankParamSetingDTO.DefaultBBCounter = CStr(IIf(reader.IsDBNull(18), "", reader.GetValue(18)))
                    BloodBankParamSetingDTO.BagGenerationType = CStr(IIf(reader.IsDBNull(19), "", reader.GetValue(19)))
                    BloodBankParamSetingDTO.MultiTransEnable = CStr(IIf(reader.IsDBNull(20), "", reader.GetValue(20)))
                    BloodBankParamSetingDTO.ShowOnluMarkedTechi = CStr(IIf(reader.IsDBNull(21), "", reader.GetValue(21)))
                    BloodBankParamSetingDTO.Infectionstypes = CStr(IIf(reader.IsDBNull(22), "", reader.GetValue(22)))
                    BloodBankParamSetingDTO.Opcncode = CStr(IIf(reader.IsDBNull(23), "", reader.GetValue(23)))
                    BloodBankParamSetingDTO.Ptcode = CStr(IIf(reader.IsDBNull(24), "", reader.GetValue(24)))
                    BloodBankParamSetingDTO.Otpindonorreg = CStr(IIf(reader.IsDBNull(25), "", reader.GetValue(25)))
                    BloodBankParamSetingDTO.DonorIdYearly = CStr(IIf(reader.IsDBNull(26), "", reader.GetValue(26)))
                    BloodBankParamSetingDTO.DonorIdPrefix = CStr(IIf(reader.IsDBNull(27), "", reader.GetValue(27)))
                End While
            End Using
            Return BloodBankParamSetingDTO
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing means the read or a conversion failed. Callers must check for it before
            ' reading settings.
            Return Nothing
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function
End Class
