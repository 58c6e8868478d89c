' Reads an inpatient's room allocations and rent lines for bill editing, and queues an SMS telling
' the patient the approximate balance. Each function opens its own OleDb connection from the
' AppSettings connection string and binds values to positional "?" placeholders in Oracle SQL.
' Each function disposes its command and connection in Finally, logs any exception through
' SaveTextToFile and then returns Nothing. The allocation query returns RM_SLNO for each
' allocation, and the rent-detail query filters on that same column. SendSMSApproximate reads the
' patient, the hospital name and an SMS template, fills the template, then inserts one row into
' smscommon.
Imports System.Data.OleDb

Imports Cylaza.Sysatro.CAS.Core


Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns one row per room allocation for the given IP number and hospital code, keeping only
    ''' allocations that have at least one RMRENTDETL row with a null RC_CODE. RDN_DISCOUNTPER, Days
    ''' and Rent are string literals, so every row starts at zero.
    ''' </summary>
    Public Function GetPatientRommRentDetailBilEdit(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As DateTime) As DataTable

        Dim oAppSettingsDAL As New AppSettings

        ' Read Database Connection String
        Dim oOleDbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        ' Create Command Object
        Dim oOleDbCommand As New OleDbCommand
        ' Declare Local Variables
        Dim strSQL As String = ""
        ' Declare DataTable
        Dim oDataTable As New DataTable
        Try


            ' The connection string is read again on every call, and no connection is kept between
            ' calls.
            oOleDbConnection.ConnectionString = oAppSettingsDAL.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            strSQL = "SELECT RM.RMC_MHCODE , "
            strSQL += "  BD.BDC_NO, "
            strSQL += "  RM.RM_SLNO, "
            strSQL += "  RT.rtc_desc, "

            strSQL += "  TO_CHAR(RM.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_OCCUPDATE , "
            ' An allocation with no release date reports the current database time, so an open
            ' stay runs up to now. Oracle format masks ignore case, so 'MM' here gives the same
            ' month as 'mm' above.
            strSQL += "  TO_CHAR(NVL(RM.RMD_RELESEDATE,sysdate),'dd/MM/yyyy hh:mi:ss AM')RMD_RELESEDATE ,'0' RDN_DISCOUNTPER,RM.RMC_OCCUPBY, "
            strSQL += "  CASE "
            strSQL += "    WHEN RM.RMC_OCCUPBY='P' "
            strSQL += "    THEN 'PATIENT' "
            strSQL += "    WHEN RM.RMC_OCCUPBY='B' "
            strSQL += "    THEN 'BYSTANDER' "
            ' Occupant codes other than 'P' or 'B' leave PATIENTTYPE null.
            strSQL += "  END AS PATIENTTYPE, '0' Days,'0.00' Rent "

            strSQL += "FROM  "
            strSQL += "  RMALL RM , "
            strSQL += "  BED BD, "
            strSQL += "  ROOMTYPE RT,RMRENTDETL "
            strSQL += " where "
            strSQL += "RM.BD_CODE    = BD.BD_CODE "
            ' The (+) outer join keeps an allocation whose room type is missing, with rtc_desc
            ' null. Joining RMRENTDETL repeats an allocation once per matching rent line.
            strSQL += "AND RM.RMC_RTCODE    =RT.RT_CODE(+) AND RMRENTDETL.RM_SLNO=RM.RM_SLNO AND RMRENTDETL.RC_CODE IS NULL  "
            strSQL += "AND RM.IP_NO      = ? "
            strSQL += "AND RM.RMC_MHCODE = ? "

            ' Grouping on every selected source column folds the repeated rent-line rows back into
            ' one row per allocation.
            strSQL += "GROUP BY RM.RMC_MHCODE , "
            strSQL += "  BD.BDC_NO, "
            strSQL += "  RM.RM_SLNO, "
            strSQL += "  RT.rtc_desc, "
            strSQL += "  RM.RMD_OCCUPDATE, "
            strSQL += "  RM.RMD_RELESEDATE, "
            strSQL += "  RM.RMC_OCCUPBY "
            strSQL += " order by RM.RMD_OCCUPDATE,RT.rtc_desc asc "

            oOleDbCommand.CommandText = strSQL
            ' OleDb binds by position, so ipno must be added before mhcode to match the order of
            ' the placeholders. Nothing becomes an empty string, which Oracle treats as NULL, so
            ' that filter matches no row.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            oOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))

            ' Read Data and Load into Data Table
            Using dr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using

            Return oDataTable
        Catch ex As Exception
            ' Log Error
            oAppSettingsDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing, which means the query failed rather than found no
            ' rows.
            Return Nothing
        Finally
            ' Clean-up
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the rent-detail lines for one IP number and allocation serial. Each line is joined
    ''' to its product category to get PCC_DESC.
    ''' </summary>
    Public Function GetPatientRentDetail(ByVal rmslno As String, ByVal ipno As String) As DataTable

        Dim oAppSettingsDAL As New AppSettings

        ' Read Database Connection String
        Dim oOleDbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        ' Create Command Object
        Dim oOleDbCommand As New OleDbCommand
        ' Declare Local Variables
        Dim strSQL As String = ""
        ' Declare DataTable
        Dim oDataTable As New DataTable
        Try


            oOleDbConnection.ConnectionString = oAppSettingsDAL.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            strSQL += "SELECT RMRENTDETL.RDN_AMOUNT , "
            strSQL += "  NVL(RDN_DISCOUNTPER,0) RDN_DISCOUNTPER, "
            ' The discount amount is 0 when the discount percent is null or 0. Otherwise it is
            ' taken from the hourly rate when that is non-zero, or else from the amount. For
            ' example, 10 percent with hour rate 0 and amount 1500 gives 150, and with hour rate
            ' 200 it gives 20.
            strSQL += "  DECODE(NVL(RDN_DISCOUNTPER,0),0,0,DECODE(NVL(RMRENTDETL.RDN_HOURRATE,0),0,DECODE(NVL(RMRENTDETL.RDN_AMOUNT,0),0,0,(RMRENTDETL.RDN_AMOUNT * (RDN_DISCOUNTPER/100))),(RMRENTDETL.RDN_HOURRATE * (RDN_DISCOUNTPER/100)))) disamt, "
            strSQL += "  0.00 days, "
            strSQL += "  RMRENTDETL.PC_CODE , "
            strSQL += "  RMRENTDETL.RM_SLNO , "
            strSQL += "  RMRENTDETL.IP_NO , "
            strSQL += "  RMRENTDETL.BD_CODE , "
            strSQL += "  RMRENTDETL.RT_CODE , "
            strSQL += "  RMRENTDETL.RMC_OCCUPBY , "
            strSQL += "  rmrentdetl.rc_code, "
            strSQL += "  RDN_HOURRATE, "
            strSQL += "  NVL(RPC_SCHEME,'N') RPC_SCHEME, "
            strSQL += "  NVL(RDN_COPER,0)RDN_COPER, "
            strSQL += "  RDN_ORDER, "
            strSQL += "  'N' cobasedon, "
            strSQL += "  NVL(rmc_minhourtaken,'N') rmc_minhourtaken, "
            strSQL += "  NVL(rmc_HOUR,'N')rmc_HOUR, "
            strSQL += "  RM_PKCODE, "
            ' Only a package code exactly four characters long gives 'Y'. A null code has a null
            ' length and falls through to 'N'.
            strSQL += "  DECODE(LENGTH(RM_PKCODE),4,'Y','N') RM_PAKAGE, "
            strSQL += "  rdn_hosamount, "
            strSQL += "  RMC_RENTSHARETYPE, "
            strSQL += "  procategory.PCC_DESC "
            strSQL += "FROM RMRENTDETL, "
            strSQL += "  procategory "
            strSQL += "WHERE ( RMRENTDETL.IP_NO = ?) "
            strSQL += "AND RMRENTDETL.RM_SLNO   =? "
            ' This is an inner join, so rent lines without a matching procategory row are not
            ' returned.
            strSQL += "AND procategory.PC_CODE  =RMRENTDETL.PC_CODE"

            oOleDbCommand.CommandText = strSQL
            ' The order must follow the placeholders: ipno first, then rmslno.
            oOleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            oOleDbCommand.Parameters.AddWithValue("?", If(rmslno, ""))
            ' Read Data and Load into Data Table
            Using dr As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using

            Return oDataTable
        Catch ex As Exception
            ' Log Error
            oAppSettingsDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ' Clean-up
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The Boolean results are converted to the declared String type, so callers receive "True" or
    ''' "False", or Nothing after an exception.
    ''' </summary>
    Public Function SendSMSApproximate(ByVal ipNo As String, ByVal sAmount As String) As String

        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim oCriteria As New Core.Criteria
        Dim oHospitalDto As New Core.HospitalDto
        Dim oHospitalDal As New HospitalDAL
        Dim decHos As Integer = 2

        Try
            Dim sHospitalName As String = oAppSettings.GetHospitalShortName
            Dim sPatientMobileNo As String
            Dim sPatientName As String
            Dim sPatientCode As String

            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Takes the first hospital record returned for an empty criteria and converts its
            ' decimal setting to an integer.
            oHospitalDto = oHospitalDal.GetHospital(oCriteria)(0)
            decHos = Convert.ToInt32(Convert.ToDecimal(oHospitalDto.HospitalDecimal))

            Dim S As String
            ' Builds the display name from the salutation alias with its dots removed, then ". "
            ' and the patient name, all in Initcap. For example, 'MR.' and 'A B' give 'Mr. A B'.
            S = "Select Ipadmiss.Pt_No,Initcap(Replace(Salutation.Sac_Alias,'.','') || '. ' || Ipadmiss.Ptc_Ptname) Patname,Ipadmiss.Ptc_Mobile "
            S = S & "From Ipadmiss,Salutation "
            S = S & " Where Ipadmiss.Sa_Code = Salutation.Sa_Code(+) And Ip_No = ? "

            oCmd.CommandText = S
            oCmd.Parameters.AddWithValue("?", If(ipNo, ""))
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Clears the bound IP number so the following commands, which have different
            ' placeholders, do not carry it.
            oCmd.Parameters.Clear()

            ' If there is no admission row or no mobile number, the function returns "False"
            ' before anything is inserted.
            If Not IsNothing(dt) And dt.Rows.Count > 0 Then
                If Not (IsDBNull(dt.Rows(0).Item("Ptc_Mobile"))) Then
                    sPatientMobileNo = dt.Rows(0).Item("Ptc_Mobile").ToString()
                    sPatientName = dt.Rows(0).Item("PatName").ToString()
                    sPatientCode = dt.Rows(0).Item("Pt_No").ToString()
                Else
                    Return False
                End If
            Else
                Return False
            End If

            ' A blank configured short name is replaced by the hospital name from the Hospital
            ' table, using the first value ExecuteScalar returns.
            If sHospitalName.Trim.Length = 0 Then
                S = "Select Initcap(Hoc_Name) Hoc_Name From Hospital"
                oCmd.CommandText = S
                sHospitalName = oCmd.ExecuteScalar
                sHospitalName = sHospitalName.Trim
            End If

            ' Clear removes the patient rows but keeps their columns, and Load then adds NCOUNT
            ' and SMSTEMPLATE to the same table.
            dt.Clear()
            ' As an aggregate with no GROUP BY, this query always returns exactly one row. The row
            ' holds the number of enabled MSS modules with this description and the largest remark
            ' among them.
            S = " Select Count(Mo_Code) Ncount, Max(Sp_Remarks) Smstemplate "
            S = S & "From Serviceparam,Modules "
            S = S & "Where Serviceparam.Moc_Code = Modules.Mo_Code And Nvl(Sp_Execute,'N') = 'Y' "
            S = S & "And Moc_Option = 'MSS' And Moc_Desc = 'SMS APPROXIMATE AMOUNT'"
            oCmd.CommandText = S
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Dim sSMStemplate As String

            If dt.Rows.Count > 0 Then
                ' A count of zero means no enabled template, so the built-in text below is used
                ' instead.
                If dt.Rows(0).Item("NCount") > 0 Then
                    sSMStemplate = dt.Rows(0).Item("Smstemplate").ToString.Trim
                Else
                    sSMStemplate = ""
                End If
            End If

            If sSMStemplate.Trim.Length = 0 Then
                ' The default text appends the hospital name directly after the final full stop.
                sSMStemplate = "The balance approximate amount <Amount> against <Patient>, UHID id <Patient#>,Kindly contact reception for payment." & sHospitalName
            End If

            ' "<Patient>" does not match "<Patient#>", so the two placeholders can be replaced in
            ' either order. For example, an amount of "2500.00" replaces every "<Amount>".
            sSMStemplate = Replace(sSMStemplate, "<Patient>", sPatientName)
            sSMStemplate = Replace(sSMStemplate, "<Patient#>", sPatientCode)
            sSMStemplate = Replace(sSMStemplate, "<Amount>", sAmount)
            ' Both cases of "</N>" become line feeds, so a stored template can hold line breaks.
            sSMStemplate = Replace(sSMStemplate, "</N>", vbLf)
            sSMStemplate = Replace(sSMStemplate, "</n>", vbLf)

            Dim JsonString As String = ""
            JsonString = "{"
            ' The patient name passes through JsonEscape, while the amount is placed between the
            ' quotes exactly as received.
            JsonString &= """PatientName"" : """ & AppointmentDAL.JsonEscape(sPatientName) & ""","
            JsonString &= """Amount"" : """ & sAmount & """"
            JsonString &= "}"

            S = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,SMC_JSONDATA ) "
            ' Inserts the message as unsent (SMSFLAG 'N'), stamped with the database time under
            ' module code 'APPRX'. Parameters are added in the order mobile number, message, JSON.
            S = S & " Values (?, ?,'N',SYSDATE,'APPRX','SMS APPROXIMATE AMOUNT',?) "
            oCmd.CommandText = S
            oCmd.Parameters.AddWithValue("?", If(sPatientMobileNo, ""))
            oCmd.Parameters.AddWithValue("?", If(sSMStemplate, ""))
            oCmd.Parameters.AddWithValue("?", If(JsonString, ""))
            oCmd.ExecuteNonQuery()
            ' Returning True only means the row was inserted into smscommon, not that an SMS was
            ' sent.
            Return True

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            ' Clean-up
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

End Class
