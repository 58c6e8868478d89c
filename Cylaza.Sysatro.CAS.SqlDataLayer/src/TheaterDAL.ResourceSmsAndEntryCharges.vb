' Queues emergency-surgery SMS alerts for resource assignment and cancellation, and reads theater
' settings, surgery booking status and charge data for the TheaterDAL partial class through OleDb.
' Each method opens its own connection from AppSettings.GetConnectionString, runs parameterised
' SQL, and disposes the command and connection in Finally, so calls share no state and need no set
' order. Both SMS methods take the same path: find the hospital name, read an enabled template
' from serviceparam joined to modules, fill its placeholders, then insert one smscommon row with
' SMSFLAG 'N'. Exceptions are logged through SaveTextToFile and end in False or Nothing instead of
' being rethrown.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Builds the emergency surgery alert text for one doctor and inserts it into smscommon under
    ''' module code 'THESA'; gDocName, gSurgDate and SurgeryName fill the template placeholders.
    ''' </summary>
    Public Function CheckAndSendSMSOnResourceAssignment(ByVal gMobile As String, ByVal gDocName As String, ByVal gSurgDate As Date, ByVal gDoctorCode As String, ByVal SurgeryName As String) As Boolean
        Dim GetServerDate As String = ""
        Dim ObjAppSettings As New AppSettings
        Dim DtAutoSMSNotifications As DataTable
        Dim OraDt As DataTable
        Dim Oracmd As OleDb.OleDbCommand
        Dim Orcon As OleDb.OleDbConnection
        Dim strSql As String, HospName As String
        Dim SMSTemplate As String


        Orcon = New OleDb.OleDbConnection
        Oracmd = New OleDb.OleDbCommand

        ' A blank or whitespace-only number ends the call before any connection is opened or query
        ' is run.
        If gMobile.Trim.Length = 0 Then Return False


        ' The configured short name wins; the Hospital table is queried only when this comes back
        ' blank.
        HospName = ObjAppSettings.GetHospitalShortName()

        DtAutoSMSNotifications = New DataTable
        OraDt = New DataTable
        strSql = ""

        Try

            Orcon.ConnectionString = ObjAppSettings.GetConnectionString()
            Orcon.Open()
            Oracmd.Connection = Orcon

            If HospName.Trim.Length = 0 Then
                strSql = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                Oracmd.CommandText = strSql
                ' ExecuteScalar returns the first column of the first row, the INITCAP-formatted
                ' hospital name.
                HospName = Oracmd.ExecuteScalar()
                HospName = HospName.Trim()
            End If

            ' An aggregate with no GROUP BY always returns exactly one row, so NCount is 0 when no
            ' enabled parameter row matches. nvl counts a null sp_execute as 'N', and MAX picks
            ' one sp_remarks value if several rows match.
            strSql = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            strSql &= "from serviceparam,modules "
            strSql &= "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            strSql &= "and MOC_OPTION='MSS' and MOC_DESC='EMERGENCY SURGERY ALERT SMS'"

            Oracmd.CommandText = strSql
            Using ObjOraDr As System.Data.OleDb.OleDbDataReader = Oracmd.ExecuteReader()
                OraDt.Load(ObjOraDr)
            End Using

            If OraDt.Rows.Count > 0 Then
                ' A zero count means the alert is not enabled, so the method returns before
                ' building or inserting any message.
                If OraDt.Rows(0)("NCount") > 0 Then
                    SMSTemplate = OraDt.Rows(0)("SMSTemplate").ToString.Trim()
                Else
                    SMSTemplate = ""
                    Return False
                End If
            End If

            ' An enabled parameter row whose remarks are blank falls back to this built-in text,
            ' which uses only the doctor, date and surgery placeholders.
            If SMSTemplate.Trim.Length = 0 Then
                SMSTemplate = "Dear <DOCTOR>,</n>An emergency surgery booked on <DATE> for <SURGERY>.</n>"
                SMSTemplate &= "Please make your availability on time."
            End If

            ''replace the variables
            ''<doctor>
            SMSTemplate = Replace(SMSTemplate, "<DOCTOR>", gDocName)
            ' VB Replace compares case-sensitively by default, so each placeholder is replaced
            ' once in upper case and once in lower case; a mixed form such as <Doctor> stays in
            ' the text unchanged.
            SMSTemplate = Replace(SMSTemplate, "<doctor>", gDocName)

            ''<date>
            SMSTemplate = Replace(SMSTemplate, "<DATE>", gSurgDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
            ' The fixed format with InvariantCulture keeps separators and the AM/PM marker the
            ' same on any server locale; a 14:30 surgery time prints as 02:30 PM after the
            ' dd/MM/yyyy date.
            SMSTemplate = Replace(SMSTemplate, "<date>", gSurgDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))

            ''<surgery>
            SMSTemplate = Replace(SMSTemplate, "<SURGERY>", Trim(SurgeryName))
            ' The surgery name is trimmed before it is inserted, while the doctor name is inserted
            ' as passed.
            SMSTemplate = Replace(SMSTemplate, "<surgery>", Trim(SurgeryName))

            ''<Hospital>
            SMSTemplate = Replace(SMSTemplate, "<HOSPITAL>", HospName)
            ' <HOSPITAL> does not appear in the fallback text, so only a template read from
            ' serviceparam can use the hospital name.
            SMSTemplate = Replace(SMSTemplate, "<hospital>", HospName)

            ' The </N> and </n> markers become line feeds, so "Dear <DOCTOR>,</n>An emergency..."
            ' becomes two lines split after the comma.
            SMSTemplate = Replace(SMSTemplate, "</N>", Chr(10))
            SMSTemplate = Replace(SMSTemplate, "</n>", Chr(10))

            ' SMSFLAG 'N', SYSDATE, the module code and the remarks are literals in the SQL; only
            ' the mobile number and the message are bound.
            strSql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
            strSql &= " Values (?, ?,'N',SYSDATE,'THESA','EMERGENCY SURGERY ALERT SMS') "

            Oracmd.CommandText = strSql
            ' OleDb binds ? markers by position rather than by name, so the number must be added
            ' before the message.
            Oracmd.Parameters.AddWithValue("?", gMobile)
            Oracmd.Parameters.AddWithValue("?", SMSTemplate)
            Oracmd.ExecuteNonQuery()

            Return False

        Catch ex As Exception
            ' Any failure in opening the connection, either query or the insert is logged with the
            ' class name, method name and request URL, and the caller gets False.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally also runs when the Try block returns early at the disabled-alert check, so
            ' that path also releases the command and connection.
            Oracmd.Dispose()
            Orcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as CheckAndSendSMSOnResourceAssignment but reads the 'EMERGENCY
    ''' SURGERY RESOURCES CANCEL' parameter, has its own fallback text and tags the row with module
    ''' code 'THESC'.
    ''' </summary>
    Public Function CheckAndSendSMSOnResourceCancel(ByVal gMobile As String, ByVal gDocName As String, ByVal gSurgDate As Date, ByVal gDoctorCode As String, SurgeryName As String) As Boolean
        Dim GetServerDate As String = ""
        Dim ObjAppSettings As New AppSettings
        Dim DtAutoSMSNotifications As DataTable
        Dim OraDt As DataTable
        Dim Oracmd As OleDb.OleDbCommand
        Dim Orcon As OleDb.OleDbConnection
        Dim strSql As String, HospName As String
        Dim SMSTemplate As String


        Orcon = New OleDb.OleDbConnection
        Oracmd = New OleDb.OleDbCommand

        If gMobile.Trim.Length = 0 Then Return False


        HospName = ObjAppSettings.GetHospitalShortName()

        DtAutoSMSNotifications = New DataTable
        OraDt = New DataTable
        strSql = ""

        Try

            Orcon.ConnectionString = ObjAppSettings.GetConnectionString()
            Orcon.Open()
            Oracmd.Connection = Orcon

            If HospName.Trim.Length = 0 Then
                strSql = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                Oracmd.CommandText = strSql
                HospName = Oracmd.ExecuteScalar()
                HospName = HospName.Trim()
            End If

            strSql = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            strSql &= "from serviceparam,modules "
            strSql &= "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            ' This description selects the cancel template; changing it alone switches the source
            ' of the message text.
            strSql &= "and MOC_OPTION='MSS' and MOC_DESC='EMERGENCY SURGERY RESOURCES CANCEL'"

            Oracmd.CommandText = strSql
            Using ObjOraDr As System.Data.OleDb.OleDbDataReader = Oracmd.ExecuteReader()
                OraDt.Load(ObjOraDr)
            End Using

            If OraDt.Rows.Count > 0 Then
                ' As in the assignment method, a zero count means the cancel alert is turned off
                ' and nothing is inserted.
                If OraDt.Rows(0)("NCount") > 0 Then
                    SMSTemplate = OraDt.Rows(0)("SMSTemplate").ToString.Trim()
                Else
                    SMSTemplate = ""
                    Return False
                End If
            End If

            If SMSTemplate.Trim.Length = 0 Then
                ' The cancel fallback text uses the doctor, date and surgery placeholders and has
                ' no <HOSPITAL> marker.
                SMSTemplate = "Dear <DOCTOR>,</n>your schedule cancelled on <DATE> for <SURGERY></n>"
            End If

            ''replace the variables
            ''<doctor>
            SMSTemplate = Replace(SMSTemplate, "<DOCTOR>", gDocName)
            SMSTemplate = Replace(SMSTemplate, "<doctor>", gDocName)

            ''<date>
            SMSTemplate = Replace(SMSTemplate, "<DATE>", gSurgDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
            SMSTemplate = Replace(SMSTemplate, "<date>", gSurgDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))

            ''<surgery>
            SMSTemplate = Replace(SMSTemplate, "<SURGERY>", Trim(SurgeryName))
            SMSTemplate = Replace(SMSTemplate, "<surgery>", Trim(SurgeryName))

            ''<Hospital>
            SMSTemplate = Replace(SMSTemplate, "<HOSPITAL>", HospName)
            SMSTemplate = Replace(SMSTemplate, "<hospital>", HospName)

            SMSTemplate = Replace(SMSTemplate, "</N>", Chr(10))
            SMSTemplate = Replace(SMSTemplate, "</n>", Chr(10))

            strSql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
            ' The REMARKS literal matches the parameter description above, which lets cancel rows
            ' be told apart from assignment rows in smscommon.
            strSql &= " Values (?, ?,'N',SYSDATE,'THESC','EMERGENCY SURGERY RESOURCES CANCEL') "

            Oracmd.CommandText = strSql
            Oracmd.Parameters.AddWithValue("?", gMobile)
            Oracmd.Parameters.AddWithValue("?", SMSTemplate)
            Oracmd.ExecuteNonQuery()

            Return False

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Oracmd.Dispose()
            Orcon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the raw MHC_STERNALENABLE value for one hospital code as an Object: Nothing when no
    ''' row matches or an error is logged, and DBNull when the column is null.
    ''' </summary>
    Public Function GetSternalVisibleStatus(ByVal mhcode As String)
        Dim ObjAppSettings As New AppSettings

        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim ss As Object
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon

            sqlstr = "SELECT MHC_STERNALENABLE FROM MULTIHOSPITAL WHERE MH_CODE=?"
            OraCmd.CommandText = sqlstr
            ' A Nothing code is bound as an empty string instead, so the parameter always has a
            ' value.
            OraCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Dim reader = OraCmd.ExecuteScalar()

            ss = reader
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ss = Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
        End Try
        Return ss
    End Function

    ''' <summary>
    ''' Returns the raw TBC_STATUS of the THEATBOOK row for the booking serial number as an Object:
    ''' Nothing when no row matches or the lookup fails, and DBNull when the column is null.
    ''' </summary>
    Public Function GetSurgeryEntryVisibleStatus(ByVal tbslno As String)
        Dim ObjAppSettings As New AppSettings

        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim ss As Object
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon

            sqlstr = "SELECT TBC_STATUS FROM THEATBOOK WHERE TB_SLNO=?"
            OraCmd.CommandText = sqlstr
            OraCmd.Parameters.AddWithValue("?", If(tbslno, ""))
            Dim reader = OraCmd.ExecuteScalar()

            ss = reader
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ss = Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
        End Try
        Return ss
    End Function

    ''' <summary>
    ''' Returns at most one multihospital row holding three procedure-category codes, each paired
    ''' with its INITCAP description from a correlated subquery. A code with no PROCATEGORY match
    ''' gives a null description.
    ''' </summary>
    Public Function GetChargeProcedure(ByVal HoCode As String) As DataTable
        Dim ResultDataTable As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon
            sqlstr = " SELECT MHC_ACPCCODE, "
            sqlstr &= "       (SELECT initcap(PROCATEGORY.PCC_DESC) "
            sqlstr &= "          FROM PROCATEGORY "
            sqlstr &= "         WHERE pc_code = multihospital.MHC_ACPCCODE) "
            sqlstr &= "          AnesthCharge, "
            sqlstr &= "       MHC_ANPCCODE, "
            sqlstr &= "       (SELECT initcap(PROCATEGORY.PCC_DESC) "
            sqlstr &= "          FROM PROCATEGORY "
            sqlstr &= "         WHERE pc_code = multihospital.MHC_ANPCCODE) "
            sqlstr &= "          AnesthesiologistCharge, "
            sqlstr &= "       MHC_SRPCCODE, "
            sqlstr &= "       (SELECT initcap(PROCATEGORY.PCC_DESC) "
            sqlstr &= "          FROM PROCATEGORY "
            sqlstr &= "         WHERE pc_code = multihospital.MHC_SRPCCODE) "
            sqlstr &= "          SurgeonCharge "
            sqlstr &= "  FROM multihospital "
            sqlstr &= " WHERE mh_code = ? "
            OraCmd.CommandText = sqlstr
            ' HoCode is trimmed before it is bound; a Nothing HoCode fails here inside Try and is
            ' logged, giving Nothing.
            OraCmd.Parameters.AddWithValue("?", HoCode.Trim)
            Using ObjOraDr = OraCmd.ExecuteReader
                ResultDataTable.Load(ObjOraDr)
            End Using
            Return ResultDataTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the summary surgery fee flag and the sternal flag for one hospital code as a table
    ''' with at most one row; Nothing after a logged error.
    ''' </summary>
    Public Function GetSurgeryEntryParameters(ByVal HoCode As String) As DataTable
        Dim ResultDataTable As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon
            sqlstr = " SELECT MHC_ALLOWSUMMARYSURGFEE, MHC_STERNALENABLE "
            sqlstr &= "  FROM multihospital "
            sqlstr &= " WHERE mh_code = ? "
            OraCmd.CommandText = sqlstr
            OraCmd.Parameters.AddWithValue("?", HoCode.Trim)
            Using ObjOraDr = OraCmd.ExecuteReader
                ResultDataTable.Load(ObjOraDr)
            End Using
            Return ResultDataTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
            ResultDataTable.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the charge lines from patsurdetl for one surgery serial number. DAC_DESC is looked
    ''' up from discountauthority by DA_CODE and is null when no authority matches.
    ''' </summary>
    Public Function GetOperationCharges(ByVal SrSlno As String) As DataTable
        Dim ResultDataTable As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon
            sqlstr = " SELECT SR_SLNO, "
            sqlstr &= "       SRD_DATE, "
            sqlstr &= "       PC_CODE, "
            ' nvl turns null amounts, discounts and tax totals into 0, and null package or scheme
            ' flags into 'N', so those columns never come back as DBNull.
            sqlstr &= "      nvl( SRN_AMOUNT,0)  SRN_AMOUNT, "
            sqlstr &= "      nvl( SRN_DISCOUNT,0) SRN_DISCOUNT, "
            sqlstr &= "       PDC_MHCODE, "
            sqlstr &= "       RPN_COPAYMENTPER, "
            sqlstr &= "       RPN_COPAYMENT,nvl(SDC_PACKAGE,'N') SDC_PACKAGE,nvl(RPC_SCHEME,'N') RPC_SCHEME,DA_CODE,(select DISCOUNTAUTHORITY.DAC_DESC from discountauthority where DISCOUNTAUTHORITY.DA_CODE=patsurdetl.DA_CODE) DAC_DESC ,"
            sqlstr &= "  nvl(PSN_TOTTAX,0) PSN_TOTTAX  , nvl(PSN_TOTTAXCH,0) PSN_TOTTAXCH , nvl(PSN_TOTTAXCR,0) PSN_TOTTAXCR "
            sqlstr &= "  FROM patsurdetl "
            sqlstr &= " WHERE SR_SLNO = ? "
            OraCmd.CommandText = sqlstr
            ' SrSlno is trimmed before binding; a Nothing value fails here and is logged, giving
            ' Nothing.
            OraCmd.Parameters.AddWithValue("?", SrSlno.Trim)
            Using ObjOraDr = OraCmd.ExecuteReader
                ResultDataTable.Load(ObjOraDr)
            End Using
            Return ResultDataTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
            ResultDataTable.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active procedure categories (PCC_STATUS 'Y') ordered by description, optionally
    ''' narrowed by a contains-style search on PCC_DESC.
    ''' </summary>
    Public Function GetProCategories(ByVal Searchval As String) As DataTable
        Dim ResultDataTable As New DataTable
        Dim ObjAppSettings As New AppSettings

        Dim OraCmd As New OleDb.OleDbCommand
        Dim ObjOraCon As New OleDb.OleDbConnection
        Dim sqlstr As String = "", orderbyval As String = ""
        Try
            ObjOraCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOraCon.Open()
            OraCmd.Connection = ObjOraCon

            sqlstr = " SELECT PC_CODE, PCC_DESC FROM PROCATEGORY WHERE PCC_STATUS='Y'  "
            ' The search text is trimmed, upper-cased and wrapped in wildcards, so " scan "
            ' becomes "%SCAN%". A blank search adds neither the condition nor a parameter, which
            ' keeps the ? markers and the bound values equal in number.
            If Len(Trim(Searchval)) > 0 Then
                sqlstr &= " and PCC_DESC like ? "
                OraCmd.Parameters.AddWithValue("?", "%" & UCase(Trim(Searchval)) & "%")
            End If
            sqlstr &= " order by PCC_DESC "

            OraCmd.CommandText = sqlstr
            Using ObjCSDr As System.Data.OleDb.OleDbDataReader = OraCmd.ExecuteReader()
                ResultDataTable.Load(ObjCSDr)
            End Using
            ' The connection is closed before the table is returned; Finally still disposes it,
            ' including on the error path.
            ObjOraCon.Close()

            Return ResultDataTable

        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OraCmd.Dispose()
            ObjOraCon.Dispose()
        End Try
    End Function

End Class
