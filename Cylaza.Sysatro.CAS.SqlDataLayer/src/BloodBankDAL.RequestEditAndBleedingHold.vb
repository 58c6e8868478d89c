' Data-access methods on the partial BloodBankDAL class that read and update blood bank records
' over OLE DB, using Oracle SQL syntax (NVL, initcap, (+) outer joins, TO_DATE). Each method opens
' its own connection from AppSettings.GetConnectionString, builds its SQL text in pieces, and
' binds positional "?" parameters in the same order their placeholders appear. Reads are loaded
' into a DataTable, and the two update methods run inside a transaction. No state is shared
' between methods, and each disposes its command and connection in Finally. On failure each method
' logs through AppSettings.SaveTextToFile, including the current request's RawUrl, and then
' returns Nothing, False or a table, or rethrows, depending on the method.
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BloodBankDAL
    ''' <summary>
    ''' Loads the header of one blood request for editing, matched on both the request code and
    ''' MH_CODE, each trimmed before binding. It returns an empty table when nothing matches and
    ''' Nothing after logging any error.
    ''' </summary>
    Public Function GetBloodrequestforEdit(ByVal RequestCode As String, ByVal MHCODE As String) As Data.DataTable
        Dim objClsAppset As New AppSettings
        Dim objDt As DataTable
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""

        objDt = New DataTable

        Try
            objCon.ConnectionString = objClsAppset.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            sSQLString = "SELECT BloodRequestHDR.BR_Code, "
            sSQLString &= "  initcap(ADMNREASON.RSC_DESC) RSC_DESC, "
            ' The salutation table is outer-joined through the doctor, so when there is no doctor
            ' or no salutation row the alias falls back to 'Dr' instead of null.
            sSQLString &= "  NVL(E.SAC_ALIAS,'Dr') SalutAlias, "
            sSQLString &= "  A.DO_CODE DoCode, "
            sSQLString &= "  initcap(DOC_NAME) DocName, "
            sSQLString &= "  B.SPC_DESC DocSpeciality, "
            sSQLString &= "  A.SP_CODE SpCode, "
            sSQLString &= "  BloodRequestHDR.BR_PatientID, "
            sSQLString &= "  BloodRequestHDR.BR_BloodGroup, "
            sSQLString &= "  BloodRequestHDR.BR_IPNO, "
            sSQLString &= "  BloodRequestHDR.BR_BedNo, "
            sSQLString &= "  BloodRequestHDR.BR_Indication, "
            sSQLString &= "  BloodRequestHDR.BR_RequestedDoctor, "
            sSQLString &= "  BloodRequestHDR.BR_PreTransfuse, "
            sSQLString &= "  BloodRequestHDR.BR_RemarkPreTransfuse, "
            sSQLString &= "  BloodRequestHDR.BR_ReasonPreTransfuse, "
            sSQLString &= "  BloodRequestHDR.BR_RemarkReason, "
            sSQLString &= "  BloodRequestHDR.BR_PregHO, "
            sSQLString &= "  BloodRequestHDR.BR_RemarksPregHO, "
            sSQLString &= "  BloodRequestHDR.BR_RequestedDT  BR_RequestedDT , "
            sSQLString &= "   BloodRequestHDR.BR_RequiredDT  , "
            sSQLString &= "  BloodRequestHDR.BR_Emergency, "
            sSQLString &= "  BloodRequestHDR.BR_SampleCollected, "
            sSQLString &= "  BloodRequestHDR.BR_USERCODE, "
            sSQLString &= "  BloodRequestHDR.MH_CODE, "
            sSQLString &= "  BloodRequestHDR.BR_GroupTestLab, "
            sSQLString &= "  BloodRequestHDR.BR_RequestType, "
            sSQLString &= "  BloodRequestHDR.BR_COMMONREMARKS, "
            sSQLString &= "  BloodRequestHDR.BRC_DIAGNOSIS, BloodRequestHDR.BRC_BLOODBORN, BloodRequestHDR.BRC_BLOODBORNREM, BloodRequestHDR.BRC_HB,"
            sSQLString &= "  BloodRequestHDR.BRC_REQUIRED, BloodRequestHDR.BRC_HDNB, BloodRequestHDR.BRC_STILLBIRTH, "
            ' Each blood-component flag is forced to 'N' when null, so callers only ever see a
            ' stored value or 'N' for these five columns.
            sSQLString &= "  nvl(BRC_WHOLEBLOOD,'N') BRC_WHOLEBLOOD, nvl(BRC_PACKEDRED,'N') BRC_PACKEDRED, nvl(BRC_FRESHFROZEN,'N') BRC_FRESHFROZEN,"
            sSQLString &= "  nvl(BRC_PLATELET,'N') BRC_PLATELET, nvl(BRC_CRYOPRECIPITATE,'N') BRC_CRYOPRECIPITATE, BRC_REQOTHERS,ADMNREASON.RSC_COLOR "
            sSQLString &= " FROM BloodRequestHDR, "
            sSQLString &= "  ADMNREASON, "
            sSQLString &= "  DOCTOR A, "
            sSQLString &= "  SPECIALITY B, "
            sSQLString &= "  salutation E "
            ' OleDb ignores parameter names and binds by position, so each AddWithValue must
            ' follow its own "?" in the text. Reordering these pairs would swap the values.
            sSQLString &= " WHERE BloodRequestHDR.BR_Code         = ?"
            objCmd.Parameters.AddWithValue("BR_Code", RequestCode.Trim())
            sSQLString &= " AND BloodRequestHDR.MH_CODE           = ?"
            objCmd.Parameters.AddWithValue("MH_CODE", MHCODE.Trim())
            ' The (+) outer joins keep the request row even when the requested doctor has no
            ' DOCTOR row. In that case the doctor, speciality and salutation columns come back
            ' null, because those joins all go through A.
            sSQLString &= " AND BloodRequestHDR.BR_RequestedDoctor=A.DO_CoDE(+) "
            sSQLString &= " AND A.SP_CODE                         = B.SP_CODE(+) "
            sSQLString &= " AND A.SA_CODE                         =E.SA_CODE(+) "
            ' When the indication has no matching ADMNREASON row, RSC_DESC and RSC_COLOR are null
            ' rather than the request being dropped.
            sSQLString &= " AND BloodRequestHDR.BR_Indication     =ADMNREASON.RS_CODE(+)"

            objCmd.CommandText = sSQLString
            ' DataTable.Load reads every row. The Using block closes the reader before Finally
            ' disposes the connection.
            Using objDr As OleDbDataReader = objCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            Return objDt
        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing rather than an empty table, so callers must check for Nothing before reading
            ' Rows.
            Return Nothing
        Finally
            ' Finally also runs after the Return in Try, so the connection is released on both
            ' success and failure.
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active salutations (SAC_STATUS = 'Y'), or only one code when a filter is given. Unlike
    ''' most methods here, a failure is rethrown to the caller.
    ''' </summary>
    Public Function GetSalutationForDonorRegistration(Optional ByVal sFilterConditions As String = "") As Data.DataTable
        Dim objClsAppset As New AppSettings
        Dim objDt As DataTable
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""
        Dim objList As New List(Of UserGroupDto)

        objDt = New DataTable

        Try
            objCon.ConnectionString = objClsAppset.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            sSQLString = "    SELECT SALUTATION.SA_CODE AS SaCode "
            sSQLString += "  , SALUTATION.SAC_DESC "
            sSQLString += "  , SALUTATION.SAC_SEX , "
            sSQLString += "    SALUTATION.SAC_ALIAS AS SaAlias "
            sSQLString += "    FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) "

            ' An empty string means no filter. Any other value is bound untrimmed as an exact
            ' SA_CODE: "" returns every active row, while "3" returns at most the active row with
            ' code 3.
            If sFilterConditions.Length > 0 Then
                sSQLString += " AND SALUTATION.SA_CODE= ?"
                objCmd.Parameters.AddWithValue("SA_CODE", sFilterConditions)
            End If
            ' ORDER BY is appended after the optional condition so that it stays the last clause.
            ' Rows are sorted by SAN_ORDER, with ties broken by alias.
            sSQLString += "    ORDER BY SALUTATION.SAN_ORDER,SALUTATION.SAC_ALIAS  ASC "


            objCmd.CommandText = sSQLString
            Using objDr As OleDbDataReader = objCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            objCon.Close()
            Return objDt

        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so the cause survives the generic
            ' "Failed " message.
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads BLOODGROUP rows. Each non-empty argument adds one equality condition joined with AND,
    ''' so passing all three empty returns the whole table.
    ''' </summary>
    Public Function GetBackFrontTypesAgainstBloodGroup(Optional ByVal _GroupCode As String = "", Optional ByVal _GroupName As String = "", Optional ByVal _Polarity As String = "") As Data.DataTable
        Dim objClsAppset As New AppSettings
        Dim objDt As DataTable
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""

        objDt = New DataTable


        Try
            objCon.ConnectionString = objClsAppset.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            sSQLString = " SELECT BG_CODE, BGC_NAME, BGC_ALIAS, BGC_RHTYPE, "
            sSQLString += "       BGC_AC, "
            sSQLString += "       BGC_ANTIH, "
            sSQLString += "       BGC_BC, "
            sSQLString += "       BGC_LECTIN, "
            sSQLString += "       BGC_NEGA, "
            sSQLString += "       BGC_NEGAB, "
            sSQLString += "       BGC_NEGB, "
            sSQLString += "       BGC_NEGD, "
            sSQLString += "       BGC_OC, "
            sSQLString += "       BGC_SC "
            sSQLString += "  FROM BLOODGROUP "
            ' 1=1 gives the WHERE clause a fixed start, so each optional condition can begin with
            ' AND whatever combination is supplied.
            sSQLString += "       WHERE 1=1 "

            ' Len returns 0 for Nothing, so a Nothing argument counts as empty and adds no
            ' condition.
            If Len(_GroupCode) > 0 Then
                sSQLString &= "  AND BG_CODE = ? "
                objCmd.Parameters.AddWithValue("BG_CODE", Trim(_GroupCode))
            End If
            If Len(_GroupName) > 0 Then
                sSQLString &= "  AND BGC_NAME = ? "
                objCmd.Parameters.AddWithValue("BGC_NAME", Trim(_GroupName))
            End If
            ' For example, a group name and a polarity with no code produce "AND BGC_NAME = ? AND
            ' BGC_RHTYPE = ?", with the two trimmed values bound in that same order.
            If Len(_Polarity) > 0 Then
                sSQLString &= "  AND BGC_RHTYPE = ? "
                objCmd.Parameters.AddWithValue("BGC_RHTYPE", Trim(_Polarity))
            End If


            objCmd.CommandText = sSQLString
            Using objDr As OleDbDataReader = objCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            Return objDt

        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing after logging, like GetBloodrequestforEdit.
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' In one transaction, it optionally deactivates a bleeding-details row and then marks a
    ''' screening test as rejected with a reason and a user. It returns True after commit and False
    ''' after logging and rollback.
    ''' </summary>
    Public Function RejectBleedingInfo(ByVal _BloodBankBleedingInfoDto As BloodBankBleedingInfoDto, ByVal editCode As Integer, ByVal MHCODE As String) As Boolean
        Dim objClsAppset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""
        Dim strReturnString As String
        Dim myTran As OleDbTransaction

        strReturnString = ""

        ' The connection is opened and the transaction begun before Try, so a failure at this
        ' point reaches the caller as an exception rather than as False.
        objCon.ConnectionString = objClsAppset.GetConnectionString
        objCon.Open()
        objCmd.Connection = objCon

        myTran = objCon.BeginTransaction
        objCmd.Transaction = myTran

        Try
            ' An editCode of 0 or less skips the deactivation, and only the screening-test update
            ' runs.
            If editCode > 0 Then
                sSQLString = "update BloodBankBleedingDetails set "
                sSQLString &= "BBBD_ACTIVESTATUS='N' where BBBD_BleededCode = ? and MH_CODE= ?"
                ' The integer code is bound as text through CStr, so 15 is sent as "15".
                objCmd.Parameters.AddWithValue("BBBD_BleededCode", CStr(editCode))
                objCmd.Parameters.AddWithValue("MH_CODE", MHCODE)

                objCmd.CommandText = sSQLString
                objCmd.ExecuteNonQuery()
            End If
            ' The same command object is reused. Without clearing it, the first update's two
            ' parameters would still sit ahead of the new four, and the positional "?" binding
            ' would pick up the wrong values.
            objCmd.Parameters.Clear()
            sSQLString = ""
            ' The placeholders appear in this order: reject reason, reject user, screening code,
            ' MH_CODE. That is the order of the AddWithValue calls that follow.
            sSQLString = "update BloodScreeningTests set BSC_REJECT='Y',BSC_REJECTREASON= ?,"
            objCmd.Parameters.AddWithValue("BSC_REJECTREASON", _BloodBankBleedingInfoDto.RejectReason)
            sSQLString &= " BSC_REJECTUSCODE= ?"
            objCmd.Parameters.AddWithValue("BSC_REJECTUSCODE", _BloodBankBleedingInfoDto.RejectUser)
            sSQLString &= " where BST_Code= ? and MH_CODE= ?"
            objCmd.Parameters.AddWithValue("BST_Code", _BloodBankBleedingInfoDto.ScreeningCode)
            objCmd.Parameters.AddWithValue("MH_CODE", MHCODE)
            objCmd.CommandText = sSQLString
            objCmd.ExecuteNonQuery()
            sSQLString = ""


            ' Commit runs only after both statements execute without an exception.
            ' ExecuteNonQuery's row counts are ignored, so an update that matches no rows still
            ' commits and returns True.
            myTran.Commit()
            objCon.Close()

            Return True
        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback also undoes the deactivation of the bleeding details when the screening
            ' update fails.
            myTran.Rollback()
            Return False
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same connection, transaction and error pattern as RejectBleedingInfo: True after
    ''' commit, False after logging and rollback.
    ''' </summary>
    Public Function HoldBleedingInfo(ByVal _BloodBankBleedingInfoDto As BloodBankReScreeningDto, ByVal editCode As Integer, ByVal MHCODE As String) As Boolean
        Dim objClsAppset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""
        Dim strReturnString As String
        Dim myTran As OleDbTransaction

        strReturnString = ""

        objCon.ConnectionString = objClsAppset.GetConnectionString
        objCon.Open()
        objCmd.Connection = objCon

        myTran = objCon.BeginTransaction
        objCmd.Transaction = myTran

        Try
            objCmd.ExecuteNonQuery()
            sSQLString = ""


            myTran.Commit()
            objCon.Close()

            Return True
        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            myTran.Rollback()
            Return False
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns non-cancelled bill master rows, found either by serial number or by bill number
    ''' within a single calendar day.
    ''' </summary>
    Public Function GetBillDetails(ByVal Bmno As String, ByVal bmddate As Date, Optional bmcSlno As String = "") As DataTable
        Dim objClsAppset As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objDt As New DataTable
        Dim sSQLString As String = ""
        Dim objCln As New ClassDbFunctions


        Try
            objCon.ConnectionString = objClsAppset.GetConnectionString
            objCon.Open()
            objCmd.Connection = objCon
            sSQLString = "    SELECT BM_NO,BMC_SLNO,PT_NO,PTC_NAME,PTC_SEX, PTN_DAYAGE, PTN_MONTHAGE, PTN_YEARAGE,BMC_MOBILENO, BMC_LOADD1, BMC_LOADD2,BMD_DATE "
            sSQLString &= " from billmast "
            ' A non-empty bmcSlno takes precedence, and in that case Bmno and bmddate are not used
            ' at all.
            If bmcSlno <> "" Then
                sSQLString &= "  where  BMC_SLNO= ? "
                objCmd.Parameters.AddWithValue("BMC_SLNO", bmcSlno)
            Else
                sSQLString &= " where bm_no= ? "
                objCmd.Parameters.AddWithValue("BM_NO", Bmno)
                ' The day is written into the SQL text as two literals rather than bound, so only
                ' one "?" exists in this branch. For a day D the range runs from D 00:00:00 to D
                ' 23:59:59 inclusive, which covers any time of day stored in BMD_DATE.
                sSQLString &= "  AND BILLMAST.BMD_DATE >=  TO_DATE('" & objCln.GetDateString(bmddate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sSQLString &= "  AND BILLMAST.BMD_DATE <=  TO_DATE('" & objCln.GetDateString(bmddate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If

            ' This condition is appended in both branches. NVL counts a null cancel flag as not
            ' cancelled, so those bills are included.
            sSQLString &= "  AND nvl(BILLMAST.BMC_CANCEL,'N')='N' "

            objCmd.CommandText = sSQLString
            Using objDr As OleDbDataReader = objCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            objCon.Close()
            Return objDt
        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns the table instead of Nothing, so callers of this method get a DataTable
            ' object on the error path as well.
            Return objDt
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the consumption settings for one bag type: item code, total consume quantity and item
    ''' description. It is an inner join, so items with no Meddesc row are left out.
    ''' </summary>
    Public Function GetConspData(ByVal btCode As String) As DataTable
        Dim objClsAppset As New AppSettings
        Dim objDt As DataTable
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim sSQLString As String = ""
        Dim strReturnString As String
        Dim sFilterString As String

        objDt = New DataTable
        strReturnString = ""
        sFilterString = ""

        Try
            objCon.ConnectionString = objClsAppset.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon

            sSQLString = " Select Bagtype_Consumsettings.It_Code,Bcn_Totconsumeqty,Itc_Desc "
            sSQLString &= "From Bagtype_Consumsettings,Meddesc "
            sSQLString &= "Where Bagtype_Consumsettings.It_Code = Meddesc.It_Code "
            sSQLString &= "And Bagtype_Consumsettings.Bt_Code  = ? "
            objCmd.Parameters.AddWithValue("Bt_Code", btCode)


            objCmd.CommandText = sSQLString
            Using objDr As OleDbDataReader = objCmd.ExecuteReader
                objDt.Load(objDr)
            End Using
            ' An empty table means the bag type has no settings. Nothing, returned below, means
            ' the query failed.
            Return objDt
        Catch ex As Exception
            objClsAppset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

End Class
