' Reads and writes inpatient verbal order records over OleDb using Oracle SQL (NVL, DECODE,
' TO_DATE, SYSDATE, (+) outer joins), and also looks up doctors and the nursing-station outlet of
' an admission. Each public method opens its own connection from AppSettings.GetConnectionString,
' builds SQL text with positional ? markers, and binds values through AddTextParameter or
' AddTextListParameters in the same order as those markers, because OleDb binds by position and
' not by name. Only SaveVerbalOrder and ApproveVerbalOrder write, each inside a transaction that
' is committed on success and rolled back in the Catch. On failure every method passes the error
' to SaveTextToFile and returns a sentinel (Nothing, 0, "" or "False") instead of throwing. All
' methods read HttpContext.Current, so they need an active web request.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class IPVerbalOrderDAL
    ''' <summary>
    ''' Shared by SaveVerbalOrder and LoadVerbalOrders to turn a Date into text with an explicit
    ''' .NET format pattern.
    ''' </summary>
    Dim _genFun As New ClassDbFunctions

    ''' <summary>
    ''' Returns the active doctors (DOC_STATUS 'Y') of the hospital held in session key "HoCode". A
    ''' doctor is included when its specialty is the same as DoCode's or its department has
    ''' DPC_DPTYPE 'C'. Rows are narrowed by sWord as a substring of the code or the name and sorted
    ''' by name. On failure it returns Nothing.
    ''' </summary>
    Public Function GetDoctorList(ByVal DoCode As String, Optional ByVal sWord As String = "") As DataTable
        Dim dsGetDoctorList As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sSql = "SELECT  DO_CODE, DOC_NAME  "
            sSql += "   FROM VW_DOCTOR DOCTOR, SPECIALITY, DEPARTMENT  "
            sSql += "   WHERE     DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            sSql += "   AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE  "
            sSql += "   AND DOC_STATUS = 'Y' AND DOCTOR.MH_CODE=?"
            ' Each parameter is added straight after the SQL fragment that holds its ? marker, so
            ' the order in which parameters are added follows the order of the markers.
            AddTextParameter(oOleDbCommand, CStr(HttpContext.Current.Session("HoCode")))

            ' When DoCode matches no doctor, the subquery gives NULL and the equality is never
            ' true, so only departments of type 'C' pass.
            sSql += "   AND (DOCTOR.SP_CODE = (SELECT SP_CODE FROM DOCTOR WHERE DO_CODE = ?)"
            AddTextParameter(oOleDbCommand, DoCode)
            sSql += "   OR NVL (DPC_DPTYPE, 'N') = 'C')"
            ' Oracle's || treats an empty or NULL operand as empty, so when sWord is "" the
            ' pattern becomes '%%' and the filter passes every non-null code or name.
            sSql += "   AND(DO_CODE LIKE '%' || ? || '%' OR DOC_NAME LIKE '%' || ? || '%')"
            ' sWord is bound twice because each ? takes exactly one parameter.
            AddTextParameter(oOleDbCommand, sWord)
            AddTextParameter(oOleDbCommand, sWord)

            sSql += "  ORDER BY DOC_NAME "

            oOleDbCommand.CommandText = sSql
            Using DocReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                dsGetDoctorList.Load(DocReader)
            End Using
            Return dsGetDoctorList
        Catch Ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new verbal order when EditMode is not "E" and updates the existing row otherwise.
    ''' It returns the order's VON_SLNO as text, or the string "False" after a rollback.
    ''' </summary>
    Public Function SaveVerbalOrder(ByVal IpverbalDto As IPVerbalOrderDto) As String
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim vmslno As String
        Dim oledbTran As OleDbTransaction = Nothing
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            oledbTran = oOleDbConnection.BeginTransaction()
            oOleDbCommand.Transaction = oledbTran


            ' Any EditMode other than "E", including empty, goes down the insert path.
            If Not IpverbalDto.EditMode = "E" Then
                ' The exclusive lock lasts until Commit or Rollback. Because of it, reading MAX+1
                ' and then inserting cannot interleave with another save that would compute the
                ' same number. Example: if the highest VON_SLNO is 41, vmslno becomes "42". On an
                ' empty table NVL gives 1.
                oOleDbCommand.CommandText = "LOCK TABLE IPVERBALORDER IN EXCLUSIVE MODE"
                oOleDbCommand.ExecuteNonQuery()
                sSql = "SELECT NVL(MAX(VON_SLNO)+1,1) FROM IPVERBALORDER"
                oOleDbCommand.CommandText = sSql
                vmslno = oOleDbCommand.ExecuteScalar().ToString()

                With IpverbalDto
                    sSql = ""
                    sSql = "INSERT INTO IPVERBALORDER("
                    sSql += " VON_SLNO,IP_NO,VOC_ADMDOCODE,VOD_CALLDATE,VOC_CALLDOCODE, "
                    sSql += " VOC_CALLUSCODE,VOC_VERIFYINSTR,VOC_INSTRCTIONS,VOC_PRESCEXIST,"
                    sSql += " VOC_INVGSTEXIST,VOD_EDITDATE,VOC_USCODE,VOC_VERIFIEDUSCODE,VOC_VERIFIED,VOC_MHCODE)"
                    sSql += " VALUES( "
                    sSql += "'" & vmslno & "',"
                    sSql += "?,?,"
                    ' The call date is written into the SQL as text and converted by TO_DATE
                    ' instead of being bound. The .NET pattern and the Oracle mask must stay in
                    ' step: hh with HH12, mm with MI, tt with AM.
                    sSql += "TO_DATE('" & _genFun.GetDateString(.VOD_CALLDATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yy HH12:MI:SS AM'),"
                    sSql += "?,?,?,"
                    sSql += "?,"
                    sSql += "?,?,SYSDATE,?,"
                    ' When either check is set, a ? marker for VOC_VERIFIEDUSCODE is added and
                    ' VOC_VERIFIED is set to 'Y'. If both are set, dblVerifChk wins. If neither is
                    ' set, both columns get '' and no marker, so the If that adds parameters
                    ' further down must follow exactly the same branches.
                    If .dblVerifChk Then
                        sSql = sSql & " ?,"
                        sSql += " 'Y'"
                    ElseIf .EyeWitnessChk Then
                        sSql = sSql & " ?,"
                        sSql += " 'Y'"
                    Else
                        sSql += "'',''"
                    End If
                    ' Closing marker for VOC_MHCODE. It is always the last parameter.
                    sSql = sSql & ", ?)"

                    ' Binding order, matching the markers: IP_NO, VOC_ADMDOCODE, VOC_CALLDOCODE,
                    ' VOC_CALLUSCODE, VOC_VERIFYINSTR, VOC_INSTRCTIONS, VOC_PRESCEXIST,
                    ' VOC_INVGSTEXIST, UserCode, the optional verifier, then MultiHospitalCode.
                    ' Reordering either side shifts every later value into the wrong column.
                    oOleDbCommand.CommandText = sSql
                    AddTextParameter(oOleDbCommand, .IP_NO)
                    AddTextParameter(oOleDbCommand, .VOC_ADMDOCODE)
                    AddTextParameter(oOleDbCommand, .VOC_CALLDOCODE)
                    AddTextParameter(oOleDbCommand, .VOC_CALLUSCODE)
                    AddTextParameter(oOleDbCommand, .VOC_VERIFYINSTR)
                    ' The instructions are bound as LongVarChar for long text. They are added
                    ' directly rather than through AddTextParameter, so Nothing is not replaced
                    ' with "".
                    Dim paramXDoc As New OleDbParameter("", OleDbType.LongVarChar)
                    paramXDoc.Value = .VOC_INSTRCTIONS
                    oOleDbCommand.Parameters.Add(paramXDoc)
                    AddTextParameter(oOleDbCommand, .VOC_PRESCEXIST)
                    AddTextParameter(oOleDbCommand, .VOC_INVGSTEXIST)
                    AddTextParameter(oOleDbCommand, .UserCode)
                    If .dblVerifChk Then
                        AddTextParameter(oOleDbCommand, .dblVerifUser.Trim)
                    ElseIf .EyeWitnessChk Then
                        AddTextParameter(oOleDbCommand, .EyeWitnessUser.Trim)
                    End If
                    AddTextParameter(oOleDbCommand, .MultiHospitalCode)
                    oOleDbCommand.ExecuteNonQuery()

                End With
                ' The new number is stored back on the DTO so the shared Return below yields it.
                ' In edit mode the VON_SLNO supplied by the caller is returned unchanged.
                IpverbalDto.VON_SLNO = vmslno
            Else
                ' The update is keyed on both VON_SLNO and IP_NO and never changes IP_NO. If no
                ' row matches, nothing is updated, but the method still commits and returns the
                ' number.
                With IpverbalDto
                    sSql = ""
                    ' In the SET list VOC_CALLDOCODE comes after VOC_USCODE, so its parameter is
                    ' bound after UserCode. The bindings below follow the SET order and end with
                    ' the WHERE keys VON_SLNO and IP_NO.
                    sSql = "UPDATE IPVERBALORDER SET VOC_ADMDOCODE=?,"
                    sSql += "VOD_CALLDATE=TO_DATE('" & _genFun.GetDateString(.VOD_CALLDATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yy HH12:MI:SS AM'),"
                    sSql += " VOC_CALLUSCODE=?,VOC_VERIFYINSTR=?,"
                    sSql += "VOC_INSTRCTIONS=?,VOC_PRESCEXIST=?,"
                    sSql += " VOC_INVGSTEXIST=?,VOD_EDITDATE=SYSDATE,VOC_USCODE=? , VOC_CALLDOCODE= ?, "
                    If .dblVerifChk Then
                        sSql = sSql & "VOC_VERIFIEDUSCODE=?, VOC_VERIFIED='Y' "
                    ElseIf .EyeWitnessChk Then
                        sSql = sSql & "VOC_VERIFIEDUSCODE=?, VOC_VERIFIED='Y' "
                    Else
                        ' When neither verification check is set, the update clears any earlier
                        ' verifier and flag, and no parameter is bound for them.
                        sSql = sSql & "VOC_VERIFIEDUSCODE='', VOC_VERIFIED='' "
                    End If
                    sSql = sSql & ", VOC_MHCODE = ? "
                    sSql += " WHERE VON_SLNO=? AND IP_NO=?"
                    oOleDbCommand.CommandText = sSql
                    AddTextParameter(oOleDbCommand, .VOC_ADMDOCODE)
                    AddTextParameter(oOleDbCommand, .VOC_CALLUSCODE)
                    AddTextParameter(oOleDbCommand, .VOC_VERIFYINSTR)
                    Dim paramX As New OleDbParameter("", OleDbType.LongVarChar)
                    paramX.Value = .VOC_INSTRCTIONS
                    oOleDbCommand.Parameters.Add(paramX)
                    AddTextParameter(oOleDbCommand, .VOC_PRESCEXIST)
                    AddTextParameter(oOleDbCommand, .VOC_INVGSTEXIST)
                    AddTextParameter(oOleDbCommand, .UserCode)
                    AddTextParameter(oOleDbCommand, .VOC_CALLDOCODE)
                    If .dblVerifChk Then
                        AddTextParameter(oOleDbCommand, .dblVerifUser)
                    ElseIf .EyeWitnessChk Then
                        AddTextParameter(oOleDbCommand, .EyeWitnessUser)
                    End If
                    AddTextParameter(oOleDbCommand, .MultiHospitalCode)
                    ' VON_SLNO is bound as text, the same as the other keys.
                    AddTextParameter(oOleDbCommand, CStr(.VON_SLNO))
                    AddTextParameter(oOleDbCommand, .IP_NO)
                    oOleDbCommand.ExecuteNonQuery()
                End With
            End If

            ' Committing also releases the exclusive table lock taken on the insert path.
            oledbTran.Commit()
            oOleDbConnection.Close()
            Return IpverbalDto.VON_SLNO.ToString
        Catch Ex As Exception
            ' Rollback undoes the partial write and releases the lock. Callers must test for the
            ' literal "False" to detect failure.
            If oledbTran IsNot Nothing Then oledbTran.Rollback()
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return "False"
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds its filters from the optional arguments. DoCode is a comma-separated list of doctor
    ''' codes: it is matched against the calling doctor when Calltype is empty, and against the
    ''' admitting doctor otherwise. VonSlno 0 means no filter on number. If Ipno is given, results
    ''' are limited to that admission. If Ipno is empty, only unapproved orders are returned. IpDate
    ''' left as Nothing skips the date filter. If AllData is "Y" the date filter keeps calls on or
    ''' after that day; otherwise it keeps that day only.
    ''' </summary>
    Public Function Load_VerbalOrder(ByVal DoCode As String, Optional ByVal VonSlno As Long = 0, Optional ByVal Ipno As String = "", Optional ByVal IpDate As Date = Nothing, Optional ByVal Calltype As String = "", Optional ByVal AllData As String = "N") As DataTable
        Dim dsPopulateVerbalOrder As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Try

            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sSql = "SELECT  VOD_CALLDATE,IPVERBALORDER.IP_NO,VOC_CALLDOCODE,VOC_CALLUSCODE, VOC_INSTRCTIONS, VOC_PRESCEXIST, VOC_INVGSTEXIST,nvl(VOC_APPROVED,'N') VOC_APPROVED ,VOC_APPRREMARKS, "
            ' The DECODE maps sex codes M, F, T and O to words, and any other value falls back to
            ' 'Other'.
            sSql = sSql & "DOCTOR.DOC_NAME CALLEDDOCTOR,USERS.USC_NAME CALLEDNURSE,IPADMISS.PT_NO,decode(IPADMISS.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,IPADMISS.PTC_PTNAME,VON_SLNO,VOC_ADMDOCODE,"
            ' Each non-zero age part is added with its suffix. Example: years 34, months 0 and
            ' days 5 give '34Y 5D '.
            sSql += " decode(nvl(PTN_YEARAGE,0),0,'',PTN_YEARAGE ||'Y ') || decode(nvl(PTN_MONTHAGE,0),0,'',PTN_MONTHAGE || 'M ') || decode(nvl(PTN_DAYAGE,0),0,'',PTN_DAYAGE ||'D ') as PtAge,doc.doc_name ApprDr,"
            sSql += " nvl(VOC_VERIFIED,'N') as DblVerified,"
            sSql += " VOC_VERIFIEDUSCODE as DblVerifUserCode,"
            sSql += " DblVerifUser.USC_NAME as DblVerifUserName"
            ' The joins to DOCTOR (twice), USERS and IPADMISS are inner joins, so an order is
            ' returned only when all of those rows exist. The verifier join is an outer join, so
            ' unverified orders still appear with a null DblVerifUserName.
            sSql += " FROM IPVERBALORDER,DOCTOR,DOCTOR DOC,USERS,IPADMISS,Users DblVerifUser WHERE IPVERBALORDER.IP_NO=IPADMISS.IP_NO "
            sSql += " AND IPVERBALORDER.VOC_CALLDOCODE=DOCTOR.DO_CODE   AND IPVERBALORDER.VOC_ADMDOCODE = DOC.DO_CODE AND IPVERBALORDER.VOC_CALLUSCODE=USERS.US_CODE  "
            sSql += " AND IPVERBALORDER.VOC_VERIFIEDUSCODE=DblVerifUser.US_CODE(+)"
            If DoCode <> "" Then
                If Calltype = "" Then
                    ' AddTextListParameters is called at this point so that its parameters are
                    ' added before the one for Ipno, matching the order of the markers. Example:
                    ' "D1,D2" becomes "?,?".
                    sSql = sSql & "AND VOC_CALLDOCODE in (" & AddTextListParameters(oOleDbCommand, DoCode) & ") "
                Else
                    sSql = sSql & "AND VOC_ADMDOCODE in (" & AddTextListParameters(oOleDbCommand, DoCode) & ") "
                End If
            End If
            ' VonSlno is a Long, so it is written into the SQL as a numeric literal rather than
            ' bound.
            If VonSlno <> 0 Then sSql = sSql & "AND VON_SLNO=" & VonSlno & " "
            If Ipno <> "" Then
                sSql = sSql & "AND IPVERBALORDER.IP_NO=? "
                AddTextParameter(oOleDbCommand, Ipno)
            Else
                sSql = sSql & "and nvl(VOC_APPROVED,'N')='N' "
            End If
            ' For a Date, Nothing is the default value 01/01/0001, so passing exactly that date
            ' also skips the filter. TRUNC drops the time of VOD_CALLDATE so that the comparison
            ' works on whole days.
            If IpDate <> Nothing Then
                If AllData = "Y" Then
                    sSql = sSql & " and trunc(VOD_CALLDATE)>=TO_DATE ('" & IpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')"
                Else
                    sSql = sSql & " and trunc(VOD_CALLDATE)=TO_DATE ('" & IpDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')"
                End If
            End If
            sSql += "ORDER BY VOD_CALLDATE"
            oOleDbCommand.CommandText = sSql
            Using DoctorReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                dsPopulateVerbalOrder.Load(DoctorReader)
            End Using
            Return dsPopulateVerbalOrder
        Catch Ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the unapproved orders whose calling doctor is in the comma-separated DoCode list. The
    ''' query has no joins, unlike Load_VerbalOrder, so the two results can differ when a referenced
    ''' row is missing. A return of 0 means either no orders or a failure.
    ''' </summary>
    Public Function Get_VerbalOrderCount(ByVal DoCode As String) As Long
        Dim dsVerbalCount As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim cnt As Long
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sSql = "SELECT  Count(*) cnt  FROM "
            sSql += "IPVERBALORDER where "
            sSql = sSql & "VOC_CALLDOCODE in (" & AddTextListParameters(oOleDbCommand, DoCode) & ") and nvl(VOC_APPROVED,'N')='N' "
            oOleDbCommand.CommandText = sSql
            ' COUNT(*) always gives one row, and its value is converted to Long on assignment.
            cnt = oOleDbCommand.ExecuteScalar()
            Return cnt
        Catch Ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return 0
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every order of one admission, newest call first. The rows are copied into a new
    ''' table whose columns have no declared type and so hold text. Each row gets a 1-based SlNo, so
    ''' SlNo 1 is the most recent order.
    ''' </summary>
    Public Function LoadVerbalOrders(ByVal IP_No As String) As DataTable
        Dim dsIPVerbalOrdersList As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSql = "SELECT  VON_SLNO, IP_NO, "
            sSql += "   VOD_CALLDATE ,   VOC_VERIFYINSTR, "
            sSql += "   VOC_INSTRCTIONS,VOC_PRESCEXIST,  "
            sSql += "    VOC_INVGSTEXIST,VOC_CALLDOCODE,  "
            sSql += "   (SELECT DOC_NAME FROM DOCTOR WHERE DOCTOR.DO_CODE=IPVERBALORDER.VOC_CALLDOCODE) AS DOCNAME, "
            sSql += "    VOC_CALLUSCODE,  "
            sSql += "   (SELECT USC_NAME FROM USERS WHERE USERS.US_CODE=IPVERBALORDER.VOC_CALLUSCODE) AS USNAME,VOD_EDITDATE,  "
            sSql += " nvl(IPVERBALORDER.VOC_VERIFIED,'N') as dblVerified, "
            sSql += " DblVerifUser.usc_name as DblVerifUserName,NVL(VOC_CONVERTIPPRESC,'N')VOC_CONVERTIPPRESC "
            sSql += "   FROM IPVERBALORDER,USERS DblVerifUser  "
            sSql += "   WHERE    IP_NO = ? "
            AddTextParameter(oOleDbCommand, IP_No)
            ' This is an outer join so that orders without a verifier are still returned.
            sSql += " AND DblVerifUser.US_CODE(+)=IPVERBALORDER.VOC_VERIFIEDUSCODE"
            sSql += "  ORDER BY VOD_CALLDATE DESC "
            oOleDbCommand.CommandText = sSql

            Using CatReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                dsIPVerbalOrdersList.Load(CatReader)
            End Using
            Dim dsNew As DataTable
            dsNew = New DataTable
            dsNew.Columns.Add("SlNo")
            dsNew.Columns.Add("VON_SLNO")
            dsNew.Columns.Add("VOD_CALLDATE")
            dsNew.Columns.Add("VOC_VERIFYINSTR")
            dsNew.Columns.Add("VOC_INSTRCTIONS")
            dsNew.Columns.Add("VOC_PRESCEXIST")
            dsNew.Columns.Add("VOC_INVGSTEXIST")
            dsNew.Columns.Add("VOC_CALLDOCODE")
            dsNew.Columns.Add("DOCNAME")
            dsNew.Columns.Add("VOC_CALLUSCODE")
            dsNew.Columns.Add("USNAME")
            dsNew.Columns.Add("VOD_EDITDATE")
            dsNew.Columns.Add("dblVerified")
            dsNew.Columns.Add("DblVerifUserName")
            dsNew.Columns.Add("VOC_CONVERTIPPRESC")

            Dim rowno As Integer = 1
            For Each dsRows As DataRow In dsIPVerbalOrdersList.Rows
                Dim NewRow As DataRow
                NewRow = dsNew.NewRow()
                NewRow("SlNo") = rowno
                NewRow("VON_SLNO") = dsRows("VON_SLNO")
                ' The call date is reformatted with the same pattern SaveVerbalOrder uses for
                ' writing, so the text matches what the edit path sends back.
                NewRow("VOD_CALLDATE") = _genFun.GetDateString(CDate(dsRows("VOD_CALLDATE")), "dd/MM/yyyy hh:mm:ss tt")
                NewRow("VOC_VERIFYINSTR") = dsRows("VOC_VERIFYINSTR")
                NewRow("VOC_INSTRCTIONS") = dsRows("VOC_INSTRCTIONS")
                NewRow("VOC_PRESCEXIST") = dsRows("VOC_PRESCEXIST")
                NewRow("VOC_INVGSTEXIST") = dsRows("VOC_INVGSTEXIST")
                NewRow("VOC_CALLDOCODE") = dsRows("VOC_CALLDOCODE")
                NewRow("DOCNAME") = dsRows("DOCNAME")
                NewRow("VOC_CALLUSCODE") = dsRows("VOC_CALLUSCODE")
                NewRow("USNAME") = dsRows("USNAME")
                NewRow("VOD_EDITDATE") = dsRows("VOD_EDITDATE")
                NewRow("dblVerified") = dsRows("dblVerified")
                ' A missing verifier name becomes "" instead of DBNull, which keeps the column
                ' plain text.
                If Not IsDBNull(dsRows("DblVerifUserName")) Then
                    NewRow("DblVerifUserName") = dsRows("DblVerifUserName")
                Else
                    NewRow("DblVerifUserName") = ""
                End If
                NewRow("VOC_CONVERTIPPRESC") = dsRows("VOC_CONVERTIPPRESC")

                rowno += 1
                dsNew.Rows.Add(NewRow)
            Next
            Return dsNew
        Catch Ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' If Mode is "N", only VOC_APPRREMARKS is set. Any other Mode also sets VOC_APPROVED to 'Y'
    ''' and VOC_APPRDATE to SYSDATE, which takes the order out of Get_VerbalOrderCount and out of
    ''' Load_VerbalOrder calls made without Ipno. It returns the number of rows updated, which is 0
    ''' for no match or failure.
    ''' </summary>
    Public Function ApproveVerbalOrder(ByVal Von_Slno As Long, VerbalRemarks As String, Optional Mode As String = "Y") As Long
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim AffectedRows As Integer = 0
        Dim oledbTran As OleDbTransaction = Nothing
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            oledbTran = oOleDbConnection.BeginTransaction()
            oOleDbCommand.Transaction = oledbTran
            sSql = "Update IPverbalorder set "
            If Mode = "N" Then
                sSql = sSql & "  VOC_APPRREMARKS=?"
            Else
                sSql = sSql & " VOC_APPROVED='Y',VOC_APPRREMARKS=?,VOC_APPRDATE=sysdate "
            End If
            ' The remarks are the only ? marker in the statement, so they can be bound before the
            ' WHERE text is added. Von_Slno is written into the SQL as a numeric literal.
            AddTextParameter(oOleDbCommand, VerbalRemarks)
            sSql = sSql & " where Von_Slno = " & Von_Slno & " "
            oOleDbCommand.CommandText = sSql
            AffectedRows = oOleDbCommand.ExecuteNonQuery()
            oledbTran.Commit()
            oOleDbConnection.Close()
            Return AffectedRows
        Catch ex As Exception
            If oledbTran IsNot Nothing Then oledbTran.Rollback()
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Follows the admission to its bed and the bed to its nursing station, and returns that
    ''' station's OU_CODE. If several rows come back, the first is used. It returns "" when there is
    ''' no row or on failure.
    ''' </summary>
    Public Function GetPatientOutlet(ByVal IpNo As String) As String
        Dim oAppSettings As New AppSettings
        Dim oOleDbCommand As New Data.OleDb.OleDbCommand
        Dim oOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim dsOutlet As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSql = " SELECT nurstation.ou_code as OuCode "
            sSql += "  FROM ipadmiss, bed, nurstation "
            sSql = sSql & " WHERE     ip_no = ? "
            AddTextParameter(oOleDbCommand, IpNo)
            sSql += "       AND ipadmiss.bd_code = bed.bd_code "
            sSql += "       AND bed.ns_code = nurstation.ns_code "
            oOleDbCommand.CommandText = sSql
            Using DataBaseReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                dsOutlet.Load(DataBaseReader)
            End Using
            If dsOutlet.Rows.Count > 0 Then
                Return dsOutlet.Rows(0)("OuCode").ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one unnamed VarChar parameter at the end of the command's collection, so the calling
    ''' order must match the order of the ? markers. Nothing is bound as "".
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal oCommand As OleDbCommand, ByVal sValue As String)
        Dim oParameter As New OleDbParameter("", OleDbType.VarChar)
        oParameter.Value = If(sValue, "")
        oCommand.Parameters.Add(oParameter)
    End Sub

    ''' <summary>
    ''' Splits the input on commas and adds one parameter per piece, returning matching markers.
    ''' Example: "A,B,C" gives "?,?,?". Pieces are not trimmed, so "A, B" binds " B" with a leading
    ''' space. An empty string gives one "" parameter and a single "?".
    ''' </summary>
    Private Shared Function AddTextListParameters(ByVal oCommand As OleDbCommand, ByVal sValues As String) As String
        Dim sMarks As New StringBuilder
        For Each sValue As String In sValues.Split(","c)
            If sMarks.Length > 0 Then sMarks.Append(",")
            sMarks.Append("?")
            AddTextParameter(oCommand, sValue)
        Next
        Return sMarks.ToString
    End Function

End Class
