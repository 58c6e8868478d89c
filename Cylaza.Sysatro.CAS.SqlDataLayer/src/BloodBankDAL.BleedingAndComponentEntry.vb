' Reads the data behind bleeding entry and component entry: bled-donor searches, expiry days, next
' bag numbers, component and RBC type lists, patient blocks and final bag number checks. Each
' method opens its own OleDb connection from the AppSettings connection string, runs one query,
' and disposes the command and connection in Finally, so no state is shared between calls.
' Failures are written through SaveTextToFile along with the request URL. The list and
' patient-block methods then return Nothing or 0, while the expiry, bag number and final bag
' number methods pass the error on to the caller.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.BloodBank.BEL

Partial Public Class BloodBankDAL

#Region "Blood Donor Bleeding"

    ''' <summary>
    ''' Returns active bleeding rows joined to screening, donor, blood group, doctor, technician,
    ''' donor type, rack, speciality, department, bleed type and bag type. Each optional filter is
    ''' skipped when its string is empty, so calling with no arguments lists every active bleeding
    ''' that has no component entry. On any failure the result is Nothing, not an empty table.
    ''' </summary>
    Public Function GetBleededDonorsDetails(Optional ByVal LoadingforEditing As Boolean = False, Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal BleedingRefernceCode As String = "", Optional ByVal WholeBloodBagNo As String = "", Optional ByVal BloodVolumeInBag As String = "", Optional ByVal BleedingApprovedDoctor As String = "", Optional ByVal LabTechnican As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            ' The (+) outer joins keep a bleeding row when its blood group, rack, speciality,
            ' department, bleed type or bag type is missing. The plain joins drop it when
            ' screening, donor, doctor, technician or donor type has no match. Both dates are also
            ' returned as dd/MM/yyyy text, and any sex code outside M, F and T reads as 'Other'.
            strSql = "select B.BBBD_LOTNO,B.BBBD_SEGMENTNO ,B.BBBD_BLEEDEDCODE BleedingRefernceCode,  TO_CHAR(B.BBBD_BLEEDEDDATE ,'dd/MM/yyyy' ) BleededDate, S.BST_CODE ScreeningReferenceCode, to_char( S.BST_SCREENINGDATE , 'dd/MM/yyyy') ScreenedDate ,D.DNC_CODE DonorID, D.DNC_NAME DonorName, DT.BDTC_NAME DonorType,decode(D.DNC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender , G.BGC_ALIAS BloodGroup, B.BBBD_BAGNO WholeBloodBagNo, S.BST_MAXBLOODDRAWN BloodVolumeInBag, 'Dr. '||Initcap(DR.DOC_NAME) BleedingApprovedDoctor, Initcap(SP.SPC_DESC) Specilization, Initcap(DP.DPC_DESC) Department, Initcap(L.LTC_DESC) LabTechnician,L.LT_CODE LabTechCode, B.BBBD_RACKID RackCode,  nvl(upper(R.BBRC_RACKNAME),'--') Rack, upper(T.BTV_TYPENAME) TypeName, B.BBBD_BLEEDTYPE TypeCode, upper(M.BTC_NAME) BagName, B.BT_CODE BagCode, B.BBBN_BLEEDINGHOUR, B.BBBN_BLEEDINGMIN, B.BBBN_BLEEDINGSEC,B.BBBC_CPDA,D.BGC_NAME,D.DNC_GROUP,D.BGC_RHTYPE,D.Dnc_Regptno,B.BBBD_BLEEDEDDATE from BloodBankBleedingDetails B, BloodScreeningTests S, DonorList D, BloodGroup G, Doctor DR, LabTechnician L, BloodDonorTypes DT, BLOODBANKRACKS R, speciality SP, Department DP, BLOODBANKBLEEDINGTYPES T, BLOODBAGTYPE M where B.BBBD_SCREENEDCODE=S.BST_CODE and D.DNC_CODE=B.BBBD_DONORID and D.DNC_GROUP=G.BG_CODE(+) and S.BST_APPROVEDDOCTOR=DR.DO_CODE and B.BBBD_BLEEDEDBY=L.LT_CODE and D.DNC_DONORTYPE=DT.BDTC_CODE and R.BBRC_RACKID(+)=B.BBBD_RACKID AND SP.SP_CODE(+)=DR.SP_CODE and DP.DP_CODE(+)=SP.DP_CODE and B.BBBD_ActiveStatus='Y' AND T.BTC_TYPECODE(+)=B.BBBD_BLEEDTYPE AND M.BT_CODE(+)=B.BT_CODE "

            ' When not editing, only bleedings with no component entry ID are listed; editing also
            ' brings back rows already linked to one.
            If LoadingforEditing = False Then
                strSql = strSql & " and B.BBBD_ComponentEntryID is NULL"
            End If


            ' OleDb binds each ? by position, not by the @ names, so every clause must be appended
            ' in the same order as its AddWithValue call. Each filter is trimmed, uppercased and
            ' wrapped in % on both sides, so it matches a substring regardless of case: a name
            ' filter of " ram " becomes RAM and matches "Sriram". The length is checked before
            ' trimming, so a value of only spaces still adds the clause and matches every non-null
            ' value.
            If Dtype.Length > 0 Then
                strSql = strSql & " and upper(DT.BDTC_NAME) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@Dtype", Dtype.Trim.ToUpper)
            End If

            If Did.Length > 0 Then
                strSql = strSql & " and upper(D.dnc_code) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@Did", Did.Trim.ToUpper)
            End If

            If Dname.Length > 0 Then
                strSql = strSql & " and upper(D.dnc_Name) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@Dname", Dname.Trim.ToUpper)
            End If

            If BloodGroup.Length > 0 Then
                strSql = strSql & " and upper(G.BGC_ALIAS) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@BloodGroup", BloodGroup.Trim.ToUpper)
            End If

            If BleedingRefernceCode.Length > 0 Then
                strSql = strSql & " and upper(B.BBBD_BLEEDEDCODE) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@BleedingRefernceCode", BleedingRefernceCode.Trim.ToUpper)
            End If

            If WholeBloodBagNo.Length > 0 Then
                strSql = strSql & " and upper(B.BBBD_BAGNO) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@WholeBloodBagNo", WholeBloodBagNo.Trim.ToUpper)
            End If

            ' Unlike the other filters, the volume is compared for equality, so 350 does not match
            ' 3500.
            If BloodVolumeInBag.Length > 0 Then
                strSql = strSql & " and upper(S.BST_MAXBLOODDRAWN)=?"
                cmd.Parameters.AddWithValue("@BloodVolumeInBag", BloodVolumeInBag.Trim.ToUpper)
            End If

            If BleedingApprovedDoctor.Length > 0 Then
                ' The match is made against the displayed 'Dr. ' form of the name, so a search
                ' typed with the "Dr." prefix still finds the doctor.
                strSql = strSql & " and upper('Dr. '||Initcap(DR.DOC_NAME)) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@BleedingApprovedDoctor", BleedingApprovedDoctor.Trim.ToUpper)
            End If

            If LabTechnican.Length > 0 Then
                strSql = strSql & " and upper(L.LTC_DESC) like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("@LabTechnican", LabTechnican.Trim.ToUpper)
            End If
            ' Len treats Nothing as zero, so a missing MHCODE skips this exact-match filter
            ' instead of failing.
            If Len(MHCODE) > 0 Then
                strSql = strSql & " and upper(B.MH_CODE) = ? "
                cmd.Parameters.AddWithValue("@MHCODE", Trim(MHCODE.ToUpper))
            End If
            ' Sorting uses the numeric value, so code 100 comes before 99, which a text sort would
            ' not do. A bleeding code that is not numeric makes the query fail, and the method
            ' then returns Nothing.
            strSql = strSql & " order by to_number(B.BBBD_BLEEDEDCODE) desc"

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Picks the shelf life in days for whole blood from the first BLOODBANKPARAMETER row,
    ''' according to the Rh sign in the group text. For example, "O+" gives BLC_POSDAYS and "AB-"
    ''' gives BLC_NEGDAYS, while "O", with neither sign, gives 0. The plus sign is checked first, so
    ''' text holding both signs gets the positive days. MHCODE is not used in the query, and a null
    ''' column reads as 0 through nvl.
    ''' </summary>
    Public Function GetWholeBloodExpiryDateDays(ByVal BloodGroupForRh As String, ByVal MHCODE As String) As Integer
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Dim ExpiryDays As Integer = 0

        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            strSql = "select nvl(BLC_POSDAYS,0) RhPositiveExpiryDt, nvl(BLC_NEGDAYS,0) RhNegativeExpiryDt from BLOODBANKPARAMETER"

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            ' An empty parameter table leaves the result at 0.
            If dt.Rows.Count > 0 Then
                If BloodGroupForRh.Trim.Contains("+") Then
                    ExpiryDays = CInt(dt.Rows(0)("RhPositiveExpiryDt"))
                ElseIf BloodGroupForRh.Trim.Contains("-") Then
                    ExpiryDays = CInt(dt.Rows(0)("RhNegativeExpiryDt"))
                End If
            End If

            Return ExpiryDays

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The failure goes on to the caller, so it is not mistaken for zero expiry days.
            Throw
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Asks the database function f_bloodbagno for the next whole blood bag number; MHCODE plays no
    ''' part in the query.
    ''' </summary>
    Public Function GetNextWholeBloodBagNo(ByVal MHCODE As String) As String
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Dim NextBagNo As String
        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            strSql = "select f_bloodbagno as NextBagNo from dual "

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            If dt.Rows.Count > 0 Then
                ' A null NextBagNo makes CStr throw, and the catch passes the error on to the
                ' caller. If no row comes back, the result is Nothing.
                NextBagNo = CStr(dt.Rows(0)("NextBagNo"))
            End If
            Return NextBagNo

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


#End Region

#Region "Component entry"

    ''' <summary>
    ''' Lists active components, returning each one's expiry type, expiry limit and default volume
    ''' so the caller can work out expiry and volume. The "1=1" lets the optional filter be appended
    ''' starting with "and". An empty filter returns all active components, and a failure returns
    ''' Nothing.
    ''' </summary>
    Public Function GetBloodComponents(ByVal sfilter As String) As DataTable
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable

        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            strSql = "select BC_CODE, upper(BCC_COMPONENTNAME) BCC_COMPONENTNAME, upper(BCC_ALIAS) BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, BCN_DefaultBloodVolume,BCC_STATUS from bloodcomponent where BCC_STATUS='Y' and 1=1 "

            If sfilter.Length > 0 Then
                ' This is a prefix match on the uppercased filter, which is not trimmed, so "PLA"
                ' finds names starting with PLA but "PLA " also needs the space.
                strSql = strSql + "and upper(BCC_COMPONENTNAME) like ? || '%' "
                cmd.Parameters.AddWithValue("@sfilter", sfilter.ToUpper)
            End If

            ' The filter clause ends with a space, so "order by" joins on correctly whether or not
            ' the filter was added.
            strSql = strSql & "order by BCC_COMPONENTNAME"

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists RBC types with their names in initcap, filtered by name prefix the same way as the
    ''' component list. componetcode is not used, and a failure returns Nothing.
    ''' </summary>
    Public Function GetRBCTypes(ByVal sfilter As String, Optional ByVal componetcode As String = "") As DataTable
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable

        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            strSql = "select BRT_TypeCode, initcap(BRT_TypeName) BRT_TypeName from BloodRBCTypes where 1=1 "

            If sfilter.Length > 0 Then
                strSql = strSql + "and upper(BRT_TypeName) like ? || '%' "
                cmd.Parameters.AddWithValue("@sfilter", sfilter.ToUpper)
            End If

            ' Sorting is on the stored name, not on the initcap form that is returned.
            strSql = strSql & "order by BRT_TypeName"

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works out the next component bag number from BloodComponentStockDetail; MHCODE is not used.
    ''' </summary>
    Public Function GetNextComponentBloodBagNo(ByVal MHCODE As String) As String
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Dim NextBagNo As String
        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            ' The new number is the highest stored BCSD_BagNo plus one, padded with zeros and cut
            ' to its last five characters. For example, 41 gives "00042" and an empty table gives
            ' "00001". Above 99999 only the last five digits remain, so 123456 gives "23456". A
            ' non-numeric BCSD_BagNo makes to_number fail, and the error goes on to the caller.
            strSql = "select substr('0000000'||to_char(nvl(max(to_number(BCSD_BagNo)),0)+1),-5) NextBagNo from BloodComponentStockDetail"

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            ' An aggregate with no GROUP BY always returns one row, so when the query succeeds
            ' this branch always runs.
            If dt.Rows.Count > 0 Then
                NextBagNo = CStr(dt.Rows(0)("NextBagNo"))
            End If
            Return NextBagNo

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataTable of block messages for the patient, each joined to the name of the user
    ''' who blocked them, together with ptc_stop. On failure it returns the integer 0 instead of a
    ''' table, so callers must check the type of the Object they get back.
    ''' </summary>
    Public Function checkBlockedPatient(ByVal patId) As Object
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable

        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            ' Newlines in the description become <br /> for HTML display. A block whose us_code
            ' has no matching user is dropped by the join.
            strSql = "select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name Msg, ptc_stop  from blockpatient, users where users.us_code = blockpatient.us_code and pt_no =?"
            ' A Nothing patId is sent as DBNull, and pt_no = NULL matches no row, so the caller
            ' gets an empty table.
            cmd.Parameters.AddWithValue("@patId", If(patId, DBNull.Value))

            cmd.CommandText = strSql
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports, as a Boolean boxed in an Object, whether any stock row already uses this final bag
    ''' number. Both sides are trimmed and uppercased before comparing, so " ab12 " counts as a
    ''' match for "AB12".
    ''' </summary>
    Public Function checkFinalbagnumberExist(ByVal finalbagno) As Object
        Dim objDb As New AppSettings
        Dim dt As DataTable
        Dim dbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        dbConn = New OleDbConnection
        Dim strSql As String = ""
        Dim res As String
        dt = New DataTable

        Try
            dbConn.ConnectionString = objDb.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            strSql = "select count(BCSD_FINALBAGNO)from bloodcomponentstockdetail where UPPER(trim(BCSD_FINALBAGNO)) = UPPER(trim(?))"
            cmd.Parameters.AddWithValue("@finalbagno", If(finalbagno, DBNull.Value))
            cmd.CommandText = strSql
            ' The count is stored as a string and converted back to a number for the comparison
            ' below: a count of 2 becomes "2", which is greater than 0, so the result is True.
            res = cmd.ExecuteScalar()

            If res > 0 Then
                'Retrun True when records exist
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objDb.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed check goes on to the caller rather than reading as "not found".
            Throw
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

#End Region


End Class
