' Reads and updates the re-screening state of blood bags in the blood component stock tables,
' through OLE DB using Oracle SQL syntax. RePendingScreeingBags picks one UNION ALL query by
' category and wraps it as an inline view. It then narrows that view with optional
' case-insensitive filters and returns the rows as a DataTable, or Nothing on error.
' InsertReScreeningInfo applies one bag's screening result inside a single transaction, copies
' status 'U' or 'H' to every bag from the same bleed, and then writes an audit row. Both methods
' open their own connection from AppSettings, bind values by position to '?' markers, log failures
' through AppSettings.SaveTextToFile and dispose the command and connection in Finally.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports System.Web

Partial Public Class BloodBankDAL
    'This Function Re-Fetch the Pending Foe ReScreening Bloods
    Public Function RePendingScreeingBags(ByVal RackID As String, ByVal Category As String, ByVal Sword As String, ByVal MHCODE As String, Optional ByVal bagno As String = "", _
                                          Optional ByVal segmentno As String = "", Optional ByVal lotno As String = "", Optional ByVal bloodgroup As String = "", _
                                          Optional ByVal component As String = "", Optional ByVal bloodVol As String = "", Optional ByVal rackName As String = "") As DataTable
        ' Builds the inner query for the requested category, appends the optional filters to the
        ' outer BagInfo view and loads the reader into a DataTable. Any exception is logged and
        ' Nothing is returned, so callers must check for Nothing rather than only for an empty
        ' table.
        Dim appSetting As New AppSettings
        Dim objDataTable As New DataTable
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSQL As String = ""

        Try
            ' The connection string is read from AppSettings on each call. The connection is
            ' opened before any SQL is built and is disposed in Finally whether the query succeeds
            ' or fails.
            objConnection.ConnectionString = appSetting.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Every branch fills the inside of this inline view, so the filters below can use the
            ' shared column aliases such as BagNo, SegmentNo, LotNo, BloodGroupName, ComponentCode
            ' and BloodVolume whichever category was chosen.
            strSQL = "select BagInfo.* from ("
            ' Category is trimmed and upper-cased, so " r " selects this branch. The branch
            ' returns three row sets for one rack, joined with UNION ALL. It adds six parameters,
            ' alternating MHCODE and RackID in the order their '?' markers appear, because OLE DB
            ' binds parameters by position and ignores their names.
            If Category.Trim.ToUpper = "R" Then
                ' First set: bags whose header category is not 'NS', that are already marked
                ' BCSH_OSOBSCREENING='Y' and still have issued status 'N'. Their blood group is
                ' taken from the stock detail row itself.
                strSQL += "select D.BCSD_FINALBAGNO BagNo, D.BCSD_SEGMENTNO SegmentNo, D.BCSH_LOTNO LotNo, D.BCSH_BG_CODE BloodGroupCode, "
                strSQL += "G.BGC_ALIAS BloodGroupName, D.BCSD_BLOODVOLUME BloodVolume, D.BCSD_COMPONENT ComponentCode, T.BRT_TYPECODE ComponetTypeCode, "
                ' DECODE appends the RBC type name in parentheses only for component code 'R001',
                ' giving a name of the form ComponentName(TypeName). Every other component keeps
                ' its plain name. The expiry date is returned as dd/MM/yyyy text, and a null
                ' issued status is shown as 'N'.
                strSQL += "decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ComponentName, to_char(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate ," & _
                            " NVL(D.BCSD_ISSUEDSTATUS,'N') ISSUESTATUS,D.BCSD_REMARKS "
                strSQL += "from BloodComponentStockDetail D, BloodComponentStockHeader H, BloodGroup G, BloodComponent C, BloodRBCTypes T "
                strSQL += "where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and G.BG_CODE=D.BCSH_BG_CODE and D.BCSD_COMPONENT=C.BC_CODE and H.MH_CODE=?  "
                ' If(MHCODE, "") binds an empty string instead of Nothing when the caller passes
                ' Nothing.
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                ' The (+) marks an Oracle outer join, so detail rows with no matching
                ' BloodRBCTypes row are kept, with a null type code and type name.
                strSQL += "and D.BCSD_TYPE=T.BRT_TYPECODE(+)  and D.BCSD_RACKID=? and H.BCSH_CATEGORY<>'NS' and D.BCSH_OSOBSCREENING='Y' and D.BCSD_ISSUEDSTATUS='N'"
                objCommand.Parameters.AddWithValue("RackID", If(RackID, ""))
                strSQL += "Union All "
                ' Second set: 'NS' category bags with issued status 'N'. Their blood group is read
                ' from DonorList, reached through the header's bleed code and
                ' BloodBankBleedingDetails, instead of from the stock detail row.
                strSQL += "select D.BCSD_FINALBAGNO BagNo, D.BCSD_SEGMENTNO SegmentNo, D.BCSH_LOTNO LotNo, L.DNC_GROUP BloodGroupCode, G.BGC_ALIAS BloodGroupName, "
                strSQL += "D.BCSD_BLOODVOLUME BloodVolume, D.BCSD_COMPONENT ComponentCode, T.BRT_TYPECODE ComponetTypeCode, "
                strSQL += "decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "to_char(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate," & _
                            " NVL(D.BCSD_ISSUEDSTATUS,'N') ISSUESTATUS,D.BCSD_REMARKS "
                strSQL += "  from BloodComponentStockDetail D, BloodComponentStockHeader H, BloodGroup G, BloodComponent C, "
                strSQL += "BloodRBCTypes T, BloodBankBleedingDetails B, DonorList L "
                strSQL += "where H.MH_CODE=? and  H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and B.BBBD_BLEEDEDCODE=H.BCSH_BLEEDCODE and B.BBBD_DONORID=L.DNC_CODE and "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "G.BG_CODE=L.DNC_GROUP and D.BCSD_COMPONENT=C.BC_CODE and D.BCSD_TYPE=T.BRT_TYPECODE(+) and D.BCSD_RACKID=? "
                objCommand.Parameters.AddWithValue("RackID", If(RackID, ""))
                strSQL += "and H.BCSH_CATEGORY='NS' and D.BCSD_ISSUEDSTATUS='N'"
                strSQL += "Union All "
                ' Third set repeats the 'NS' donor-list join but for issued status 'H', so held
                ' 'NS' bags appear next to the pending ones for this rack.
                strSQL += "select D.BCSD_FINALBAGNO BagNo, D.BCSD_SEGMENTNO SegmentNo, D.BCSH_LOTNO LotNo, L.DNC_GROUP BloodGroupCode, G.BGC_ALIAS BloodGroupName, "
                strSQL += "D.BCSD_BLOODVOLUME BloodVolume, D.BCSD_COMPONENT ComponentCode, T.BRT_TYPECODE ComponetTypeCode, "
                strSQL += "decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "to_char(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate ," & _
                            " NVL(D.BCSD_ISSUEDSTATUS,'N') ISSUESTATUS,D.BCSD_REMARKS "
                strSQL += " from BloodComponentStockDetail D, BloodComponentStockHeader H, BloodGroup G, BloodComponent C, "
                strSQL += "BloodRBCTypes T, BloodBankBleedingDetails B, DonorList L "
                strSQL += "where H.MH_CODE=? and  H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and B.BBBD_BLEEDEDCODE=H.BCSH_BLEEDCODE and B.BBBD_DONORID=L.DNC_CODE and "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "G.BG_CODE=L.DNC_GROUP and D.BCSD_COMPONENT=C.BC_CODE and D.BCSD_TYPE=T.BRT_TYPECODE(+) and D.BCSD_RACKID=? "
                objCommand.Parameters.AddWithValue("RackID", If(RackID, ""))
                strSQL += "and H.BCSH_CATEGORY='NS' and D.BCSD_ISSUEDSTATUS='H'"

            ElseIf Category.Trim.ToUpper = "P" Then
                ' Category 'P' returns a single set: non-'NS' bags on the rack that are not yet
                ' marked, with BCSH_OSOBSCREENING='N', and still have issued status 'N'. Only two
                ' parameters are bound, MHCODE and then RackID.
                strSQL += "select D.BCSD_FINALBAGNO BagNo, D.BCSD_SEGMENTNO SegmentNo, D.BCSH_LOTNO LotNo, D.BCSH_BG_CODE BloodGroupCode, "
                strSQL += "G.BGC_ALIAS BloodGroupName, D.BCSD_BLOODVOLUME BloodVolume, D.BCSD_COMPONENT ComponentCode, T.BRT_TYPECODE ComponetTypeCode, "
                strSQL += "decode(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) ComponentName, to_char(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate ," & _
                            " NVL(D.BCSD_ISSUEDSTATUS,'N') ISSUESTATUS,D.BCSD_REMARKS "
                strSQL += "from BloodComponentStockDetail D, BloodComponentStockHeader H, BloodGroup G, BloodComponent C, BloodRBCTypes T "
                strSQL += "where H.MH_CODE=? and  H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and G.BG_CODE=D.BCSH_BG_CODE and D.BCSD_COMPONENT=C.BC_CODE "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "and D.BCSD_TYPE=T.BRT_TYPECODE(+)  and D.BCSD_RACKID=? and H.BCSH_CATEGORY<>'NS' and D.BCSH_OSOBSCREENING='N' and D.BCSD_ISSUEDSTATUS='N'"
                objCommand.Parameters.AddWithValue("RackID", If(RackID, ""))
            ElseIf Category.Trim.ToUpper = "PR" Then
                ' Category 'PR' binds no RackID. Instead it inner-joins BloodBankRacks to list
                ' matching bags across all racks for the MHCODE, adding RackName, RackID and a
                ' literal ScreeningType column. Only this branch projects those three columns.
                strSQL += "  SELECT D.BCSD_FINALBAGNO BagNo, "
                strSQL += "    D.BCSD_SEGMENTNO SegmentNo, "
                strSQL += "    D.BCSH_LOTNO LotNo, "
                strSQL += "    D.BCSH_BG_CODE BloodGroupCode, "
                strSQL += "    G.BGC_ALIAS BloodGroupName, "
                strSQL += "    D.BCSD_BLOODVOLUME BloodVolume, "
                strSQL += "    D.BCSD_COMPONENT ComponentCode, "
                strSQL += "    T.BRT_TYPECODE ComponetTypeCode,  R.BBRC_RACKNAME RackName,R.BBRC_RACKID RackID, "
                strSQL += "    DECODE(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME "
                strSQL += "    ||'(' "
                strSQL += "    ||trim(T.BRT_TYPENAME) "
                strSQL += "    ||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "    TO_CHAR(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate, "
                ' ScreeningType is a fixed literal for each set: 'R' for the first, second and
                ' fourth sets and 'P' for the third, so the caller can tell the two kinds apart in
                ' one table.
                strSQL += "    'R' ScreeningType "
                strSQL += "  FROM BloodComponentStockDetail D, "
                strSQL += "    BloodComponentStockHeader H, "
                strSQL += "    BloodGroup G, "
                strSQL += "    BloodComponent C, "
                strSQL += "    BloodRBCTypes T, BloodBankRacks R "
                strSQL += "  WHERE H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE "
                strSQL += "  AND G.BG_CODE           =D.BCSH_BG_CODE "
                strSQL += "  AND D.BCSD_COMPONENT    =C.BC_CODE "
                strSQL += "  AND H.MH_CODE           =? "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "  AND D.BCSD_TYPE         =T.BRT_TYPECODE(+) "
                ' Because this is an inner join, a detail row whose BCSD_RACKID has no
                ' BloodBankRacks entry is left out of the 'PR' result.
                strSQL += "    AND R.BBRC_RACKID        = D.BCSD_RACKID "
                strSQL += "  AND H.BCSH_CATEGORY    <>'NS' "
                strSQL += "  AND D.BCSH_OSOBSCREENING='Y' "
                strSQL += "  AND D.BCSD_ISSUEDSTATUS ='N' "
                strSQL += "  UNION ALL "
                ' Second 'PR' set: 'NS' bags with issued status 'N'. As in the 'R' branch, their
                ' blood group comes from DonorList through the bleeding details.
                strSQL += "  SELECT D.BCSD_FINALBAGNO BagNo, "
                strSQL += "    D.BCSD_SEGMENTNO SegmentNo, "
                strSQL += "    D.BCSH_LOTNO LotNo, "
                strSQL += "    L.DNC_GROUP BloodGroupCode, "
                strSQL += "    G.BGC_ALIAS BloodGroupName, "
                strSQL += "    D.BCSD_BLOODVOLUME BloodVolume, "
                strSQL += "    D.BCSD_COMPONENT ComponentCode, "
                strSQL += "    T.BRT_TYPECODE ComponetTypeCode,  R.BBRC_RACKNAME RackName,R.BBRC_RACKID RackID, "
                strSQL += "    DECODE(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME "
                strSQL += "    ||'(' "
                strSQL += "    ||trim(T.BRT_TYPENAME) "
                strSQL += "    ||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "    TO_CHAR(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate, "
                strSQL += "    'R' ScreeningType "
                strSQL += "  FROM BloodComponentStockDetail D, "
                strSQL += "    BloodComponentStockHeader H, "
                strSQL += "    BloodGroup G, "
                strSQL += "    BloodComponent C, "
                strSQL += "    BloodRBCTypes T, "
                strSQL += "    BloodBankBleedingDetails B, "
                strSQL += "    DonorList L, BloodBankRacks R "
                strSQL += "  WHERE H.MH_CODE        =? "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "  AND H.BCSH_PROCESSCODE =D.BCSD_HEADERCODE "
                strSQL += "  AND B.BBBD_BLEEDEDCODE =H.BCSH_BLEEDCODE "
                strSQL += "  AND B.BBBD_DONORID     =L.DNC_CODE "
                strSQL += "  AND G.BG_CODE          =L.DNC_GROUP "
                strSQL += "  AND D.BCSD_COMPONENT   =C.BC_CODE "
                strSQL += "  AND D.BCSD_TYPE        =T.BRT_TYPECODE(+) "
                strSQL += "   AND R.BBRC_RACKID        = D.BCSD_RACKID "
                strSQL += "  AND H.BCSH_CATEGORY    ='NS' "
                strSQL += "  AND D.BCSD_ISSUEDSTATUS='N' "
                strSQL += "  UNION ALL "
                ' Third 'PR' set mirrors the 'P' branch (non-'NS', OSOBSCREENING 'N', issued 'N')
                ' and is tagged 'P'.
                strSQL += "    (SELECT D.BCSD_FINALBAGNO BagNo, "
                strSQL += "      D.BCSD_SEGMENTNO SegmentNo, "
                strSQL += "      D.BCSH_LOTNO LotNo, "
                strSQL += "      D.BCSH_BG_CODE BloodGroupCode, "
                strSQL += "      G.BGC_ALIAS BloodGroupName, "
                strSQL += "      D.BCSD_BLOODVOLUME BloodVolume, "
                strSQL += "      D.BCSD_COMPONENT ComponentCode, "
                strSQL += "      T.BRT_TYPECODE ComponetTypeCode,  R.BBRC_RACKNAME RackName,R.BBRC_RACKID RackID, "
                strSQL += "      DECODE(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME "
                strSQL += "      ||'(' "
                strSQL += "      ||trim(T.BRT_TYPENAME) "
                strSQL += "      ||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "      TO_CHAR(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate, "
                strSQL += "      'P' ScreeningType "
                strSQL += "    FROM BloodComponentStockDetail D, "
                strSQL += "      BloodComponentStockHeader H, "
                strSQL += "      BloodGroup G, "
                strSQL += "      BloodComponent C, "
                strSQL += "      BloodRBCTypes T, BloodBankRacks R "
                strSQL += "    WHERE H.MH_CODE         =? "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "    AND H.BCSH_PROCESSCODE  =D.BCSD_HEADERCODE "
                strSQL += "    AND G.BG_CODE           =D.BCSH_BG_CODE "
                strSQL += "    AND D.BCSD_COMPONENT    =C.BC_CODE "
                strSQL += "    AND D.BCSD_TYPE         =T.BRT_TYPECODE(+) "
                strSQL += "     AND R.BBRC_RACKID        = D.BCSD_RACKID "
                strSQL += "    AND H.BCSH_CATEGORY    <>'NS' "
                strSQL += "    AND D.BCSH_OSOBSCREENING='N' "
                strSQL += "    AND D.BCSD_ISSUEDSTATUS ='N' )"
                strSQL += "  UNION ALL "
                ' Fourth 'PR' set takes bags already marked OSOBSCREENING='Y' with issued status
                ' 'H'. Unlike the other sets it has no BCSH_CATEGORY condition, so held bags of
                ' any category match, and the blood group comes from the stock detail row.
                strSQL += "    (SELECT D.BCSD_FINALBAGNO BagNo, "
                strSQL += "      D.BCSD_SEGMENTNO SegmentNo, "
                strSQL += "      D.BCSH_LOTNO LotNo, "
                strSQL += "      D.BCSH_BG_CODE BloodGroupCode, "
                strSQL += "      G.BGC_ALIAS BloodGroupName, "
                strSQL += "      D.BCSD_BLOODVOLUME BloodVolume, "
                strSQL += "      D.BCSD_COMPONENT ComponentCode, "
                strSQL += "      T.BRT_TYPECODE ComponetTypeCode,  R.BBRC_RACKNAME RackName,R.BBRC_RACKID RackID, "
                strSQL += "      DECODE(C.BC_CODE ,'R001',C.BCC_COMPONENTNAME "
                strSQL += "      ||'(' "
                strSQL += "      ||trim(T.BRT_TYPENAME) "
                strSQL += "      ||')',C.BCC_COMPONENTNAME) ComponentName, "
                strSQL += "      TO_CHAR(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate, "
                strSQL += "      'R' ScreeningType "
                strSQL += "    FROM BloodComponentStockDetail D, "
                strSQL += "      BloodComponentStockHeader H, "
                strSQL += "      BloodGroup G, "
                strSQL += "      BloodComponent C, "
                strSQL += "      BloodRBCTypes T, BloodBankRacks R "
                strSQL += "    WHERE H.MH_CODE         =? "
                objCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                strSQL += "    AND H.BCSH_PROCESSCODE  =D.BCSD_HEADERCODE "
                strSQL += "    AND G.BG_CODE           =D.BCSH_BG_CODE "
                strSQL += "    AND D.BCSD_COMPONENT    =C.BC_CODE "
                strSQL += "    AND D.BCSD_TYPE         =T.BRT_TYPECODE(+) "
                strSQL += "     AND R.BBRC_RACKID        = D.BCSD_RACKID "
                strSQL += "    AND D.BCSH_OSOBSCREENING='Y' "
                strSQL += "    AND D.BCSD_ISSUEDSTATUS ='H' )"
            End If
            ' 'where 1=1' lets each optional filter below start with "And" without tracking
            ' whether it is the first condition.
            strSQL += " ) BagInfo where 1=1 "

            ' Each text filter is applied only when it is non-empty. The value is upper-cased and
            ' compared with upper() of the column, with '%' on both sides, so it is a
            ' case-insensitive contains match. For example, bagno "ab1" becomes the parameter
            ' "AB1" and matches a BagNo of "XAB12". Filter parameters are added after the branch
            ' parameters, in the same order as their markers.
            If bagno.Length > 0 Then
                strSQL += " And upper(BagInfo.BagNo) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("BagNo", bagno.ToUpper)
            End If

            If segmentno.Length > 0 Then
                strSQL += " And upper(BagInfo.SegmentNo) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("SegmentNo", segmentno.ToUpper)
            End If

            If lotno.Length > 0 Then
                strSQL += " And upper(BagInfo.LotNo) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("LotNo", lotno.ToUpper)
            End If

            If bloodgroup.Length > 0 Then
                strSQL += " And upper(BagInfo.BloodGroupName) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("BloodGroupName", bloodgroup.ToUpper)
            End If

            If component.Length > 0 Then
                strSQL += " And upper(BagInfo.ComponentCode) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("ComponentCode", component.ToUpper)
            End If

            ' Blood volume is bound as given, without added wildcards or upper-casing. It
            ' therefore matches exactly unless the caller puts '%' or '_' in the value itself.
            If bloodVol.Length > 0 Then
                strSQL += " And BagInfo.BloodVolume like ?"
                objCommand.Parameters.AddWithValue("BloodVolume", bloodVol)
            End If

            ' Compares against the RackName alias, which is projected by the 'PR' branch.
            If rackName.Length > 0 Then
                strSQL += " And upper(BagInfo.rackName) like '%' || ? || '%'"
                objCommand.Parameters.AddWithValue("RackName", rackName.ToUpper)
            End If

            objCommand.CommandText = strSQL
            ' Using closes the reader before Finally disposes the command and connection.
            ' DataTable.Load takes its column names from the aliases in the select lists.
            Using objDatareader = objCommand.ExecuteReader
                objDataTable.Load(objDatareader)
            End Using
            Return objDataTable
        Catch ex As Exception
            ' Logs the declaring type, the method name, the message and the current request's raw
            ' URL. Building this text reads HttpContext.Current.Request, so logging relies on a
            ' current web request.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    'This Function Insert the ReScreening Info. into the Database
    Public Function InsertReScreeningInfo(ByVal _BloodBankReScreeningDto As Cylaza.Sysatro.CAS.Core.BloodBankReScreeningDto, ByVal editCode As String, ByVal MHCODE As String) As Boolean
        ' Applies one bag's re-screening result under a single transaction. First comes a status
        ' update chosen by ScreenedStatus; for 'U' and 'H' a follow-up update then covers every
        ' bag from the same bleed; finally a row is inserted into BloodBankReScreening. Returns
        ' True after commit, or False after a logged rollback.
        Dim appSetting As New AppSettings
        Dim objconnection As New OleDbConnection
        Dim objcommand As New OleDbCommand
        Dim objTransaction As OleDbTransaction
        Dim strSql As String = ""
        Dim bleedcode As String = ""
        Dim bloodbagno As String = ""

        ' The connection is opened and the transaction begun before the Try block, so a failure
        ' here reaches the caller as an exception instead of being logged and turned into False.
        objconnection.ConnectionString = appSetting.GetConnectionString
        objconnection.Open()
        objcommand.Connection = objconnection
        ' Every statement below runs on this command, which is bound to the transaction, so the
        ' status updates and the audit insert commit or roll back together.
        objTransaction = objconnection.BeginTransaction
        objcommand.Transaction = objTransaction
        Try
            ' A non-empty editCode skips all updates and the audit insert and jumps straight to
            ' Commit. That commits an empty transaction and returns True.
            If editCode.Length > 0 Then
                GoTo Commit
            End If

            ' Status 'Y' marks the bag as re-screened and resets its issued status to 'N', so it
            ' again meets the OSOBSCREENING 'Y' and issued 'N' conditions used by
            ' RePendingScreeingBags. Only the screened bag changes; other bags from the same bleed
            ' are left as they are.
            If _BloodBankReScreeningDto.ScreenedStatus = "Y" Then
                strSql = "update BloodComponentStockDetail set BCSH_OSOBSCREENING='Y', BCSD_ISSUEDSTATUS='N' where BCSD_FINALBAGNO=? and MH_CODE=? "
                objcommand.CommandText = strSql
                ' Parameters are cleared before each statement because the command object is
                ' reused and its '?' markers are bound purely by position.
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
                objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                If editCode.Length <= 0 Then
                    objcommand.ExecuteNonQuery()
                End If
                strSql = ""

            ElseIf _BloodBankReScreeningDto.ScreenedStatus = "U" Then
                bleedcode = ""

                ' Status 'U' marks the bag as re-screened, sets issued status 'U', stores the
                ' remarks and records who discarded it and when.
                strSql = "update BloodComponentStockDetail set BCSH_OSOBSCREENING='Y', BCSD_ISSUEDSTATUS='U', BCSD_REMARKS=?" & _
                         ", BCSC_DISCARDUSCODE=?, BCSC_DISCARDDATE =TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss') where BCSD_FINALBAGNO=? and MH_CODE=? "
                objcommand.CommandText = strSql
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("Remarks", If(_BloodBankReScreeningDto.Remarks, ""))
                ' The discarding user comes from the web session's "UserCode", not from the DTO's
                ' User field that the audit row uses later.
                objcommand.Parameters.AddWithValue("UserCode", Trim(HttpContext.Current.Session("UserCode")))
                ' The current time is formatted with the invariant culture as dd/MM/yyyy HH:mm:ss
                ' to match the TO_DATE mask 'dd/MM/yyyy hh24:mi:ss'.
                objcommand.Parameters.AddWithValue("DiscardDate", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
                objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                If editCode.Length <= 0 Then
                    objcommand.ExecuteNonQuery()
                End If
                strSql = ""

                ' Looks up the bleed code of the header that owns this bag, so that every
                ' component made from the same bleed can be given the same status.
                strSql = "select H.BCSH_BLEEDCODE from BloodComponentStockDetail D, BloodComponentStockHeader H where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and  D.BCSD_FINALBAGNO=? and H.MH_CODE=?"
                objcommand.CommandText = strSql
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
                objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                ' ExecuteScalar returns the first column of the first row. Convert.ToString turns
                ' a missing row or a database null into an empty string, which then skips the
                ' sibling update below.
                bleedcode = Convert.ToString(objcommand.ExecuteScalar)

                If Len(bleedcode) = 0 Then
                    bleedcode = ""
                End If

                If bleedcode.Length > 0 Then

                    ' The bleed code is split on commas and each piece gets its own '?' in the IN
                    ' list. For example, "A,B" yields "in (?,?)" with two BleedCode parameters,
                    ' followed by two MHCODE values for H.MH_CODE and D.MH_CODE.
                    Dim bleedCodes As String() = bleedcode.Split(","c)

                    bloodbagno = ""
                    ' XMLAGG joins every trimmed final bag number, each followed by a comma, and
                    ' SUBSTR up to the last comma drops the trailing one. For example, "B1,B2,B3,"
                    ' has its last comma at position 9, so characters 1 to 8 give "B1,B2,B3". The
                    ' result is one comma-separated string of every bag from those bleeds.
                    strSql = "select SUBSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , 1, INSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , ',', -1)-1) Bags from BloodComponentStockHeader H, BloodComponentStockDetail D where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and H.BCSH_BLEEDCODE in (" & String.Join(",", Enumerable.Repeat("?", bleedCodes.Length)) & ") and H.MH_CODE=? and D.MH_CODE=?"
                    objcommand.CommandText = strSql
                    objcommand.Parameters.Clear()
                    For Each code As String In bleedCodes
                        objcommand.Parameters.AddWithValue("BleedCode", code)
                    Next
                    objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                    objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                    bloodbagno = objcommand.ExecuteScalar

                    If bloodbagno.Length > 0 Then

                        ' The bag list is split back into separate values, with one placeholder
                        ' bound per bag, so the IN list grows with the number of sibling bags. The
                        ' screened bag belongs to the same bleed, so it is in this list and gets
                        ' updated again.
                        Dim bagNos As String() = bloodbagno.Split(","c)

                        ' Siblings receive issued status 'U', the remarks and the discard user and
                        ' time. Their BCSH_OSOBSCREENING is left unchanged.
                        strSql = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='U', BCSD_REMARKS=?" & _
                                 ",BCSC_DISCARDUSCODE=?, BCSC_DISCARDDATE =TO_DATE (?,  'dd/MM/yyyy hh24:mi:ss')  where BCSD_FINALBAGNO in (" & String.Join(",", Enumerable.Repeat("?", bagNos.Length)) & ") and MH_CODE=?"
                        objcommand.CommandText = strSql
                        objcommand.Parameters.Clear()
                        objcommand.Parameters.AddWithValue("Remarks", If(_BloodBankReScreeningDto.Remarks, ""))
                        objcommand.Parameters.AddWithValue("UserCode", Trim(HttpContext.Current.Session("UserCode")))
                        objcommand.Parameters.AddWithValue("DiscardDate", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                        For Each bag As String In bagNos
                            objcommand.Parameters.AddWithValue("BagNo", bag)
                        Next
                        objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                        objcommand.ExecuteNonQuery()

                    End If
                End If

            ElseIf _BloodBankReScreeningDto.ScreenedStatus = "H" Then
                bleedcode = ""

                ' Status 'H' follows the same three steps as 'U': update this bag, find its bleed,
                ' then update every bag of that bleed. It sets issued status 'H' and stores only
                ' the remarks, with no discard user or date.
                strSql = "update BloodComponentStockDetail set BCSH_OSOBSCREENING='Y', BCSD_ISSUEDSTATUS='H', BCSD_REMARKS=? where BCSD_FINALBAGNO=? and MH_CODE=? "
                objcommand.CommandText = strSql
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("Remarks", If(_BloodBankReScreeningDto.Remarks, ""))
                objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
                objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                If editCode.Length <= 0 Then
                    objcommand.ExecuteNonQuery()
                End If
                strSql = ""

                strSql = "select H.BCSH_BLEEDCODE from BloodComponentStockDetail D, BloodComponentStockHeader H where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and  D.BCSD_FINALBAGNO=? and H.MH_CODE=?"
                objcommand.CommandText = strSql
                objcommand.Parameters.Clear()
                objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
                objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                bleedcode = Convert.ToString(objcommand.ExecuteScalar)

                If Len(bleedcode) = 0 Then
                    bleedcode = ""
                End If

                If bleedcode.Length > 0 Then

                    Dim bleedCodes As String() = bleedcode.Split(","c)

                    bloodbagno = ""
                    strSql = "select SUBSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , 1, INSTR(TRIM(XMLAGG(XMLELEMENT(E,TRIM(D.BCSD_FINALBAGNO),',').EXTRACT('//text()'))) , ',', -1)-1) Bags from BloodComponentStockHeader H, BloodComponentStockDetail D where H.BCSH_PROCESSCODE=D.BCSD_HEADERCODE and H.BCSH_BLEEDCODE in (" & String.Join(",", Enumerable.Repeat("?", bleedCodes.Length)) & ") and H.MH_CODE=? and D.MH_CODE=?"
                    objcommand.CommandText = strSql
                    objcommand.Parameters.Clear()
                    For Each code As String In bleedCodes
                        objcommand.Parameters.AddWithValue("BleedCode", code)
                    Next
                    objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                    objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                    bloodbagno = objcommand.ExecuteScalar

                    If bloodbagno.Length > 0 Then

                        Dim bagNos As String() = bloodbagno.Split(","c)

                        ' Held siblings get issued status 'H' and the remarks. As with 'U', their
                        ' OSOBSCREENING is not changed.
                        strSql = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='H', BCSD_REMARKS=?  where BCSD_FINALBAGNO in (" & String.Join(",", Enumerable.Repeat("?", bagNos.Length)) & ") and MH_CODE=?"
                        objcommand.CommandText = strSql
                        objcommand.Parameters.Clear()
                        objcommand.Parameters.AddWithValue("Remarks", If(_BloodBankReScreeningDto.Remarks, ""))
                        For Each bag As String In bagNos
                            objcommand.Parameters.AddWithValue("BagNo", bag)
                        Next
                        objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
                        objcommand.ExecuteNonQuery()

                    End If
                End If
            End If

            ' The audit row is written for every status. For values other than 'Y', 'U' and 'H' no
            ' stock update runs, but the insert still happens.
            strSql = "insert into BloodBankReScreening(BBRS_BagNo, BBRS_ScreenDate, BBRS_UserCode, BBRS_ScreenStatus, MH_CODE, BBRS_Remarks) values ("
            strSql += "?, "
            strSql += "to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
            strSql += "?, "
            strSql += "?, "
            strSql += "?, "
            strSql += "?)"

            objcommand.CommandText = strSql
            objcommand.Parameters.Clear()
            objcommand.Parameters.AddWithValue("BagNo", If(_BloodBankReScreeningDto.BagNo, ""))
            ' The screen date takes the day from the DTO's ScreenDate, formatted as dd/MM/yyyy,
            ' and the current clock time, such as 14:07:09, to fit the to_date mask.
            objcommand.Parameters.AddWithValue("ScreenDate", _BloodBankReScreeningDto.ScreenDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss"))
            ' Here the user comes from the DTO, whereas the discard user in the 'U' updates came
            ' from the session.
            objcommand.Parameters.AddWithValue("UserCode", If(_BloodBankReScreeningDto.User, ""))
            objcommand.Parameters.AddWithValue("ScreenStatus", If(_BloodBankReScreeningDto.ScreenedStatus, ""))
            objcommand.Parameters.AddWithValue("MHCODE", If(MHCODE, ""))
            objcommand.Parameters.AddWithValue("Remarks", If(_BloodBankReScreeningDto.Remarks, ""))
            If editCode.Length <= 0 Then
                objcommand.ExecuteNonQuery()
            End If

            strSql = ""

Commit:
            ' Reached both after a normal run and through the GoTo for a non-empty editCode.
            objTransaction.Commit()
            objconnection.Close()
            Return True
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is logged first, then rollback undoes whichever status updates or insert
            ' had already run, so a failure partway through keeps none of this call's changes. The
            ' method then returns False.
            objTransaction.Rollback()
            Return False
        Finally
            ' Disposal runs on both success and failure; on the success path the connection has
            ' already been closed.
            objcommand.Dispose()
            objconnection.Dispose()
        End Try

    End Function

End Class
