' Reads urinary catheter care records through OleDb using Oracle SQL (decode, nvl, (+) joins) and
' returns them as DataTables. LoadHistory_UrinaryCathetral lists a patient's activities within a
' date range, and GetUrinaryCathetral returns the full detail columns for one form row or a whole
' care record. Each function opens its own connection, binds positional parameters, loads the
' reader into a DataTable and disposes the command and connection in Finally. On any exception
' they log the message through AppSettings.SaveTextToFile and return Nothing, so callers must
' check for Nothing rather than an empty table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LinesAndTubesCareDAL

#Region "Urinary Cathetral"

    ''' <summary>
    ''' Filters by patient, IP number and do_code bound as parameters, and by an inclusive whole-day
    ''' range, because the activity date is truncated: FromDate and ToDate both set to the same day
    ''' match any time on that day.
    ''' </summary>
    Public Function LoadHistory_UrinaryCathetral(ByVal PtNo As String, ByVal IPNo As String,
                                                 ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable

        Dim sSql As String = ""
        Dim objAppSettings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim oDb As New OleDbCommand
        Dim dt As New DataTable


        Try
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            oDb.Connection = cn

            ' slno restarts at 1 for each LUN_SLNOINSERTION value, in LUN_SLNO order, and rows
            ' with a null value are numbered together. For example, rows linked to insertion 5 at
            ' LUN_SLNO 6 and 9 get slno 1 and 2.
            sSql = " select * from (SELECT case when LUN_SLNOINSERTION is null then ROW_NUMBER() OVER ( PARTITION BY LUN_SLNOINSERTION ORDER BY LUN_SLNO) "
            sSql += " else ROW_NUMBER() OVER (PARTITION BY LUN_SLNOINSERTION ORDER BY LUN_SLNO ) end slno, LCN_SLNO, LUN_SLNO FormSlno, Activity, '' Site, "
            sSql += " rtrim(Type, ', ') Type, LUD_ACTIVITYDATE ActivityDate, usc_name from( "
            sSql += " select LinesandTubesCare.LCN_SLNO, LUN_SLNO, decode(LUC_ACTIVITY, 'I', 'Insertion', 'M', 'Monitoring', 'D', 'Discontinued', "
            ' Each type flag treated as 'Y' (null counts as 'N') adds its label followed by ", ".
            ' The outer rtrim then strips trailing commas and spaces, so Foley plus Silicon yields
            ' "Foley’s catheter, Silicon".
            sSql += " 'A', 'Assisted for Insertion', 'R', 'Removal') Activity, (case when nvl(LUC_CATHETERTYPEFOLEY, 'N')='Y' then 'Foley’s catheter, ' end ||''|| "
            sSql += " case when nvl(LUC_CATHETERTYPESILICON, 'N')='Y' then 'Silicon, ' end||''|| case when nvl(LUC_CATHETERTYPESILICONCOATED, 'N')='Y' "
            sSql += " then 'Silicon coated, ' end||''|| case when nvl(LUC_CATHETERTYPEPLAINRUBBER, 'N')='Y' then 'Plain rubber catheter' end)Type, "
            sSql += " to_char(LUD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LUD_ACTIVITYDATE, USC_REALNAME usc_name, LUN_SLNOINSERTION "
            sSql += " from LinesandTubesCare, LinesandTubesCareUrinaryCath, users where users.us_code=LinesandTubesCareUrinaryCath.us_code and "
            sSql += " LinesandTubesCare.LCN_SLNO = LinesandTubesCareUrinaryCath.LCN_SLNO and pt_no= ? and ip_no = ? "
            sSql += " and LinesandTubesCare.do_code= ? and trunc(LUD_ACTIVITYDATE) between "
            ' InvariantCulture keeps the literal in the dd/MM/yyyy form that the TO_DATE mask
            ' expects, whatever the thread culture is.
            sSql += " TO_DATE('" + FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') and  "
            sSql += " TO_DATE('" + ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') order by LCN_SLNO, LUN_SLNO) "
            sSql += " ) order by lcn_slno, FORMSLNO "

            oDb.CommandText = sSql
            ' OleDb binds ? markers by position, so these three must stay in the same order as
            ' pt_no, ip_no and do_code in the SQL. Null inputs are sent as empty strings.
            oDb.Parameters.AddWithValue("pt_no", If(PtNo, ""))
            oDb.Parameters.AddWithValue("ip_no", If(IPNo, ""))
            oDb.Parameters.AddWithValue("do_code", If(DoCode, ""))

            Using dR = oDb.ExecuteReader
                dt.Load(dR)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("LoadHistory_UrinaryCathetral :" & ex.Message, Nothing, "", "")
            ' Returning Nothing instead of an empty table lets callers tell a failure apart from a
            ' range with no activities.
            Return Nothing
        Finally
            oDb.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' When Preview is "Y", the SerialNo is matched against the care record LCN_SLNO and every form
    ''' row is returned in LUN_SLNO order. Any other value matches a single form row by LUN_SLNO.
    ''' </summary>
    Public Function GetUrinaryCathetral(ByVal SerialNo As String, Optional Preview As String = "") As DataTable

        Dim sSql As String = ""
        Dim objAppSettings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim oDb As New OleDbCommand
        Dim dt As New DataTable
        Try

            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            oDb.Connection = cn

            sSql = " select LinesandTubesCare.Lcn_Slno, LUN_SLNO, LUC_ACTIVITY, LUC_PERFORMDOCODE, LUC_SIZE5F, LUC_SIZE6F, LUC_SIZE8F, LUC_SIZE10F, LUC_SIZE12F, "
            sSql += " LUC_SIZE14F, LUC_SIZE16F, LUC_SIZE18F, LUC_SIZE20F, LUC_SIZE22F, LUC_SIZE24F, LUC_CATHETERTYPEFOLEY, LUC_CATHETERTYPESILICON, "
            sSql += " LUC_CATHETERTYPESILICONCOATED, LUC_CATHETERTYPEPLAINRUBBER, LUC_LUMENSINGLE, LUC_LUMENDOUBLE, LUC_LUMENTRIPLE, LUC_CARESTRICTASEPTICTECHNIQUE, "
            sSql += " LUC_CAREIMMEDIATEDRAIN, LUC_CARESECURED, LUC_CARECONTINUOUSDRAINBAG, LUC_CAREHANGEDBLADDER, LUC_CARECATHETER, LUC_CAREPERINEAL, "
            sSql += " LUC_CARECATHREMOVED, LUC_CAREBLADDERIRRIGATION, LUC_CARECLAMPED, LUC_CAREURINEDRAIN, LUC_REMOVALREASONDRORDER, LUC_REMOVALREASONPTREFUSED, "
            sSql += " LUC_REMOVALREASONTUBEOCCLUSION, LUC_REMOVALREASONSTRICTIOMONTR, LUC_REMOVALREASONDUECHANGE, LUC_REMOVALREASONACCIDTLREMVL, "
            sSql += " LUC_REMOVALREASONREMVDBFPOSTOP, LUC_OTHERREMARKS, doc_name, "
            sSql += " to_char(LUD_ENTDATE, 'dd/MM/yyyy hh:mi:ss am') LUD_ENTDATE, decode(LUC_ACTIVITY, 'A', 'Assisted for Insertion', 'M', 'Monitoring', "
            sSql += " 'R', 'Removal', 'D', 'Discontinued', 'I', 'Insertion') Activity, to_char(LUD_ACTIVITYDATE, 'dd/MM/yyyy hh:mi:ss am') LUD_ACTIVITYDATE, "
            ' A null performer type is reported as 'D'.
            sSql += " LUC_PERFORMUSCODE, NVL(LUC_PERFORMEDBY, 'D') LUC_PERFORMEDBY, NR_NAME "
            ' The (+) outer joins keep the row when no matching doctor or nurse exists, leaving
            ' doc_name or NR_NAME null. The nurse is matched on NR_SLNO against LUC_PERFORMUSCODE.
            sSql += " from LinesandTubesCareUrinaryCath, LinesandTubesCare, doctor, Nurse where doctor.do_code(+) = LUC_PERFORMDOCODE "
            ' The SQL ends in AND here, so one of the branches below must always append the serial
            ' condition.
            sSql += " and LinesandTubesCare.Lcn_Slno = LinesandTubesCareUrinaryCath.Lcn_Slno and NR_SLNO(+)= LUC_PERFORMUSCODE AND "

            If Preview = "Y" Then
                sSql += " LinesandTubesCare.Lcn_Slno = ? "
                sSql += " order by lun_slno "
            Else
                sSql += " LUN_SLNO = ? "
            End If

            oDb.CommandText = sSql
            ' Both branches use exactly one ? marker, so this single parameter serves either
            ' query.
            oDb.Parameters.AddWithValue("slno", If(SerialNo, ""))

            Using dR = oDb.ExecuteReader
                dt.Load(dR)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            ' Like the history query, a failure is only logged, and Nothing is returned to the
            ' caller.
            objAppSettings.SaveTextToFile("GetUrinaryCathetral :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oDb.Dispose()
            cn.Dispose()
        End Try

    End Function

#End Region

End Class
