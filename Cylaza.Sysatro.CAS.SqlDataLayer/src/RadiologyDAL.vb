' Reads and saves radiology settings and looks up procedures and bills for the radiology screens,
' using OleDb commands with Oracle SQL (NVL, DECODE, ROWNUM and the (+) outer join). Each method
' opens its own connection from AppSettings, binds values to positional ? placeholders, and
' disposes the command and connection in Finally. Settings live in two tables: hospital flags in
' MULTIHOSPITAL keyed by MH_CODE, and verification and counter values in BILLCOUNTER keyed by
' ou_code. GetRadiologyParaMeterSettings reads both into one RadiologyParameterDTO, and
' SaveRadiologyParameter writes that DTO back in one transaction. On an exception each method logs
' through AppSettings.SaveTextToFile and returns Nothing or False instead of throwing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RadiologyDAL
    ''' <summary>
    ''' Builds one RadiologyParameterDTO from two queries on one open connection: hospital flags
    ''' from MULTIHOSPITAL by Mh_code, then verification and default counter from BILLCOUNTER by
    ''' ou_code.
    ''' </summary>
    Public Function GetRadiologyParaMeterSettings(ByVal Mh_code As String, ByVal ou_code As String) As RadiologyParameterDTO
        Dim oAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim SqlStr As String = ""
        Dim objRadparm As New RadiologyParameterDTO
        Try
            objConn.ConnectionString = oAppSettings.GetConnectionString()
            objConn.Open()
            objcmd.Connection = objConn


            ' NVL makes most flags 'N' when unset, so the DBNull checks below mainly cover
            ' MHN_RADQUERYBACKDAYS, the one column read without a default.
            SqlStr = "SELECT Nvl(MHC_RADDELIVERYIN_RESPRINT,'N')Delivery ,nvl(MHC_RADACCEPTANCEREQ,'N')RADACCEPTANCEREQ,NVL(MHC_SHOWRADCHARGES,'N') MHC_SHOWRADCHARGES,"
            SqlStr = SqlStr & " MHN_RADQUERYBACKDAYS,NVL(MHC_SHOWPROCAFTERENTRY,'N') MHC_SHOWPROCAFTERENTRY,NVL(MHC_SHOWVERI_DRONLY,'N') MHC_SHOWVERI_DRONLY,"
            SqlStr = SqlStr & " nvl(MHC_RADCALLPATIENT,'N') MHC_RADCALLPATIENT,nvl(MHC_RADCALLMODE,'NON'),nvl(mhc_RadAutosaveinterval,0) mhc_RadAutosaveinterval,nvl(MHC_HIDERADIMPRESSION,'N') MHC_HIDERADIMPRESSION"
            SqlStr = SqlStr & " FROM  MULTIHOSPITAL WHERE MH_CODE=?"
            objcmd.CommandText = SqlStr
            objcmd.Parameters.AddWithValue("MH_CODE", Mh_code.Trim)
            Using ObjReader As OleDbDataReader = objcmd.ExecuteReader
                ' If several rows match, the last one read wins. If none match, the DTO keeps its
                ' default values and is still returned.
                While ObjReader.Read
                    objRadparm.ResultDelimarkingOnResultPrint = IIf(ObjReader.IsDBNull(0), 0, ObjReader.GetValue(0))
                    objRadparm.orderAcceptenceRequResultEntry = IIf(ObjReader.IsDBNull(1), 0, ObjReader.GetValue(1))
                    objRadparm.ShowChargesEntryInAppointment = IIf(ObjReader.IsDBNull(2), "N", ObjReader.GetValue(2))
                    objRadparm.QueryBackDays = IIf(ObjReader.IsDBNull(3), 0, ObjReader.GetValue(3))
                    objRadparm.ShowProcedure = IIf(ObjReader.IsDBNull(4), 0, ObjReader.GetValue(4))
                    objRadparm.ShowDrWise = IIf(ObjReader.IsDBNull(5), 0, ObjReader.GetValue(5))
                    objRadparm.CallPatient = IIf(ObjReader.IsDBNull(6), 0, ObjReader.GetValue(6))
                    ' Column 7 has no alias and is read only by position. Its NVL default is
                    ' 'NON', the same value SaveRadiologyParameter writes when patient calling is
                    ' off.
                    objRadparm.CallMode = IIf(ObjReader.IsDBNull(7), 0, ObjReader.GetValue(7))
                    objRadparm.AutosaveResultInterval = IIf(ObjReader.IsDBNull(8), 0, ObjReader.GetValue(8))
                    objRadparm.HideRadiologyImpression = IIf(ObjReader.IsDBNull(9), "N", ObjReader.GetValue(9))
                End While
            End Using

            SqlStr = "   SELECT nvl(lbc_verf_reqd,'N') lbc_verf_reqd, LBC_COUNTER FROM  billcounter WHERE ou_code=?"
            objcmd.CommandText = SqlStr
            ' The command is reused, so the MH_CODE value must be cleared; otherwise it would stay
            ' first in the list and bind to the ou_code placeholder.
            objcmd.Parameters.Clear()
            objcmd.Parameters.AddWithValue("ou_code", Trim(ou_code))
            Dim obj As Char
            Dim ctr As Object
            Using ObjReader As OleDbDataReader = objcmd.ExecuteReader
                While ObjReader.Read

                    ' A NULL verification flag becomes "N". A NULL counter becomes an empty
                    ' string, which SaveRadiologyParameter treats as leaving LBC_COUNTER
                    ' unchanged.
                    obj = IIf(ObjReader.IsDBNull(0), "N", ObjReader.GetValue(0))
                    ctr = IIf(ObjReader.IsDBNull(1), "", ObjReader.GetValue(1))

                    objRadparm.ResultVeriRequired = obj
                    objRadparm.DefaultBillingCounter = ctr

                End While
            End Using

            Return objRadparm
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than a partly filled DTO when either query fails.
            Return Nothing
        Finally
            objcmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns RADOUTLET from the MULTIHOSPITAL row for the given hospital code, or Nothing when
    ''' the lookup fails.
    ''' </summary>
    Public Function GetRadiooutlet(ByVal Mh_Code As String) As String
        Dim oAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim sRadOutlet As String
        Dim SqlStr As String = ""
        Dim objRadparm As New RadiologyParameterDTO
        Try
            objConn.ConnectionString = oAppSettings.GetConnectionString()
            objConn.Open()
            objcmd.Connection = objConn

            SqlStr = "   SELECT RADOUTLET FROM  multihospital WHERE mh_code=?"
            objcmd.CommandText = SqlStr
            objcmd.Parameters.AddWithValue("mh_code", Mh_Code.Trim)
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. A NULL RADOUTLET fails the conversion to String and takes the logged path,
            ' which also returns Nothing.
            sRadOutlet = objcmd.ExecuteScalar()

            Return sRadOutlet
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes the DTO back to both tables inside one transaction and returns True only when both
    ''' updates change at least one row.
    ''' </summary>
    Public Function SaveRadiologyParameter(ByVal RadparamDTO As RadiologyParameterDTO) As Boolean
        Dim oAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim ObjTransaction As OleDbTransaction
        Dim SqlStr As String = ""
        objConn.ConnectionString = oAppSettings.GetConnectionString()
        objConn.Open()
        objcmd.Connection = objConn
        ' Both UPDATEs share this transaction, so a failure in the BILLCOUNTER update also undoes
        ' the MULTIHOSPITAL update.
        ObjTransaction = objConn.BeginTransaction
        objcmd.Transaction = ObjTransaction
        Try
            Dim ra As Integer
            With RadparamDTO
                SqlStr = "UPDATE multihospital "
                SqlStr += "SET MHC_RADDELIVERYIN_RESPRINT = ? "
                SqlStr += ",MHC_RADACCEPTANCEREQ=?"
                SqlStr += ",MHC_SHOWRADCHARGES=?"
                SqlStr += ",MHN_RADQUERYBACKDAYS=?"
                SqlStr += ",MHC_SHOWPROCAFTERENTRY=?, "
                SqlStr += "MHC_SHOWVERI_DRONLY=? "
                SqlStr += ",MHC_RADCALLPATIENT=?"
                ' OleDb binds ? placeholders by position, so values must be added in exactly the
                ' order their placeholders are appended to SqlStr.
                objcmd.Parameters.AddWithValue("MHC_RADDELIVERYIN_RESPRINT", CStr(.ResultDelimarkingOnResultPrint))
                objcmd.Parameters.AddWithValue("MHC_RADACCEPTANCEREQ", CStr(.orderAcceptenceRequResultEntry))
                objcmd.Parameters.AddWithValue("MHC_SHOWRADCHARGES", If(.ShowChargesEntryInAppointment, ""))
                objcmd.Parameters.AddWithValue("MHN_RADQUERYBACKDAYS", .QueryBackDays)
                objcmd.Parameters.AddWithValue("MHC_SHOWPROCAFTERENTRY", If(.ShowProcedure, ""))
                objcmd.Parameters.AddWithValue("MHC_SHOWVERI_DRONLY", If(.ShowDrWise, ""))
                objcmd.Parameters.AddWithValue("MHC_RADCALLPATIENT", If(.CallPatient, ""))
                ' The number of placeholders depends on CallPatient. For "Y", CallMode is bound;
                ' for any other value the literal 'NON' is written and no parameter is added, so
                ' the list stays aligned.
                If .CallPatient = "Y" Then
                    SqlStr += " ,MHC_RADCALLMODE=? "
                    objcmd.Parameters.AddWithValue("MHC_RADCALLMODE", If(.CallMode, ""))
                Else
                    SqlStr += " ,MHC_RADCALLMODE='NON' "
                End If
                SqlStr += " ,mhc_RadAutosaveinterval=? "
                objcmd.Parameters.AddWithValue("mhc_RadAutosaveinterval", .AutosaveResultInterval)


                SqlStr += " WHERE MH_CODE=?"
                objcmd.Parameters.AddWithValue("MH_CODE", .MH_CODE.Trim)
                objcmd.CommandText = SqlStr
                ra = objcmd.ExecuteNonQuery
                ' Zero affected rows means no MULTIHOSPITAL row has this MH_CODE. Throwing sends
                ' control to the rollback, and the method returns False.
                If ra = 0 Then
                    Throw New Exception("Failed to update parameter in multihospital")
                End If
                ra = 0
                ' The multihospital values are cleared so that the BILLCOUNTER statement starts
                ' binding from its first placeholder.
                objcmd.Parameters.Clear()
                SqlStr = "UPDATE billcounter "
                SqlStr += "SET lbc_verf_reqd = ? "
                objcmd.Parameters.AddWithValue("lbc_verf_reqd", CStr(.ResultVeriRequired))
                ' With an empty DefaultBillingCounter the SET clause has only lbc_verf_reqd, and
                ' the stored counter is left as it was.
                If Len(.DefaultBillingCounter) > 0 Then
                    SqlStr += ", LBC_COUNTER = ? "
                    objcmd.Parameters.AddWithValue("LBC_COUNTER", .DefaultBillingCounter)
                End If
                SqlStr += "WHERE ou_code=?"
                ' The BILLCOUNTER row is chosen by RadioOutlet, matched against the same ou_code
                ' column that GetRadiologyParaMeterSettings reads.
                objcmd.Parameters.AddWithValue("ou_code", .RadioOutlet.Trim)

                objcmd.CommandText = SqlStr
                ra = objcmd.ExecuteNonQuery
                If ra = 0 Then
                    Throw New Exception("Failed to update parameter in billcounter")
                End If
            End With
            ObjTransaction.Commit()
            objConn.Close()
            Return True
        Catch ex As Exception
            ' Undoes any update already made in this call before the failure is logged.
            ObjTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objcmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active procedures (code and description) for a hospital, optionally
    ''' narrowed to an outlet and to descriptions containing a filter text, sorted by description.
    ''' </summary>
    Public Function GetInvestigations(ByVal Ou_Code As String, ByVal MH_CODE As String, Optional ByVal _Filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim Objcmd As New OleDbCommand
        Dim Objdt As New DataTable

        Dim SqlStr As String = ""
        Dim SqlStr2 As String
        Try

            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            Objcmd.Connection = objConn

            ' Sorting happens in the inner query so that the outer ROWNUM limit keeps the first 50
            ' rows by description. Applying ROWNUM in the same query as ORDER BY would cap the
            ' rows before sorting.
            SqlStr = "       select * from(     SELECT prodescription.PDC_DESC,prodescription.pd_code"
            SqlStr = SqlStr & "   FROM prodescription, vw_prodescription"
            SqlStr = SqlStr & "  WHERE     prodescription.pd_code = vw_prodescription.pd_code"
            SqlStr = SqlStr & "        AND vw_prodescription.MH_CODE = ?"
            Objcmd.Parameters.AddWithValue("MH_CODE", MH_CODE.Trim)
            ' An empty or blank Ou_Code skips the outlet condition, so procedures from every
            ' outlet of the hospital are returned.
            If Ou_Code.Trim.Length > 0 Then
                SqlStr = SqlStr & "        AND vw_prodescription.OU_CODE = ?"
                Objcmd.Parameters.AddWithValue("OU_CODE", Ou_Code.Trim)
            End If
            SqlStr = SqlStr & "        AND prodescription.PDC_STATUS = 'Y'  "
            If _Filter.Trim.Length > 0 Then
                ' The match ignores case: the filter is upper-cased before binding and compared
                ' with UPPER(PDC_DESC). For example, "xray" becomes '%XRAY%' and matches "Chest
                ' X-RAY" only if that text contains XRAY.
                SqlStr = SqlStr & "  and upper(prodescription.PDC_DESC) like '%' || ? || '%' "
                Objcmd.Parameters.AddWithValue("PDC_DESC", _Filter.Trim.ToUpper)
            End If
            ' This closes the inner query opened with "select * from(", so the two strings must
            ' change together.
            SqlStr = SqlStr & " ORDER BY pdc_desc) where ROWNUM <= 50"

            Objcmd.CommandText = SqlStr
            Using ObjReader = Objcmd.ExecuteReader
                Objdt.Load(ObjReader)
            End Using
            objConn.Close()
            Return Objdt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objConn.Close()
            Objcmd.Dispose()
            objConn.Dispose()
            oAppSettings = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists bill lines for a hospital, optionally for one original outlet, with patient, bill,
    ''' procedure, status flags and amounts, newest bill date first.
    ''' </summary>
    Public Function GetBillSearchDetails(ByVal Ou_Code As String, ByVal Mh_Code As String, Optional ByVal _Filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim objConn As New OleDbConnection
        Dim Objcmd As New OleDbCommand
        Dim Objdt As New DataTable

        Dim SqlStr As String = ""
        Dim SqlStr2 As String
        Try

            objConn.ConnectionString = oAppSettings.GetConnectionString
            objConn.Open()
            Objcmd.Connection = objConn

            SqlStr = "              SELECT billmast.PT_NO,billmast.BMC_SLNO, "
            SqlStr = SqlStr & "            SALUTATION.SAC_ALIAS || ' ' || INITCAP (billmast.PTC_NAME) PTC_NAME,"
            SqlStr = SqlStr & "            billmast.bm_no,"
            SqlStr = SqlStr & "            billmast.bmd_date,"
            ' Any sex code other than 'M', including NULL, is shown as 'Female'. A bmc_cacr code
            ' outside C, I, O, R and M decodes to NULL.
            SqlStr = SqlStr & "            DECODE (billmast.PTC_SEX, 'M', 'Male', 'Female') PTC_SEX,"
            SqlStr = SqlStr & "            DECODE (billmast.bmc_cacr,"
            SqlStr = SqlStr & "                    'C', 'Cash',"
            SqlStr = SqlStr & "                   'I', 'Inpatient',"
            SqlStr = SqlStr & "                   'O', 'OP-Credit',"
            SqlStr = SqlStr & "                   'R', 'Credit',"
            SqlStr = SqlStr & "                   'M', 'Complimentary')"
            SqlStr = SqlStr & "               bmc_cacr,"
            SqlStr = SqlStr & "            prodescription.pdc_desc,"
            SqlStr = SqlStr & "            billdetl.bdc_radorderno, "
            SqlStr = SqlStr & "  NVL(billdetl.BMC_CANCEL, 'N') BMC_CANCEL, "
            SqlStr = SqlStr & "  NVL(BILLDETL.BDC_PROCESSED, 'N') BDC_PROCESSED, "
            SqlStr = SqlStr & "  NVL(BILLDETL.BDC_RESULTCOMPLETED, 'N') BDC_RESULTCOMPLETED, "
            SqlStr = SqlStr & "  NVL(BILLDETL.BDN_REFUNDAMT,0) BDN_REFUNDAMT, "
            SqlStr = SqlStr & "  NVL (billdetl.BDC_RADACCEPTED, 'N') BDC_RADACCEPTED, "
            ' Net amount minus refund, with NULLs taken as 0. For example, a 500 line with 200
            ' refunded gives REFUNDAMT 300.
            SqlStr = SqlStr & "  (NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) REFUNDAMT, "
            SqlStr = SqlStr & "  NVL(BILLDETL.BMN_NETAMT,0)BMN_NETAMT "
            SqlStr = SqlStr & "       FROM billmast,"
            SqlStr = SqlStr & "            prodescription,"
            SqlStr = SqlStr & "            billdetl,"
            SqlStr = SqlStr & "            salutation"
            ' The (+) makes salutation an outer join, so bills without a salutation still appear.
            ' Their name then starts with the space added before INITCAP.
            SqlStr = SqlStr & "      WHERE     billmast.sa_code = salutation.sa_code(+)"
            SqlStr = SqlStr & "            AND prodescription.pd_code = billdetl.pd_code"
            SqlStr = SqlStr & "            AND billdetl.bmc_slno = billmast.bmc_slno"
            If Ou_Code.Trim.Length > 0 Then
                ' The outlet condition uses original_oucode on the bill line, and an empty Ou_Code
                ' leaves it out.
                SqlStr = SqlStr & "            AND billdetl.original_oucode = ?"
                Objcmd.Parameters.AddWithValue("original_oucode", Ou_Code.Trim)
            End If
            SqlStr = SqlStr & "            AND billdetl.mh_code = ?"
            Objcmd.Parameters.AddWithValue("mh_code", Mh_Code.Trim)
            If _Filter.Trim.Length > 0 Then
                ' _Filter is appended verbatim after the mh_code condition and before ORDER BY. It
                ' must therefore begin with its own AND and carry literal values, since only the
                ' outlet and hospital codes are bound as parameters.
                SqlStr = SqlStr & _Filter.Trim
            End If
            ' Bill lines sort by their bmd_date, newest first, and lines with the same date then
            ' sort by bill number.
            SqlStr = SqlStr & "   ORDER BY billdetl.bmd_date DESC, bm_no"

            Objcmd.CommandText = SqlStr
            Using ObjReader = Objcmd.ExecuteReader
                Objdt.Load(ObjReader)
            End Using
            objConn.Close()
            Return Objdt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objConn.Close()
            Objcmd.Dispose()
            objConn.Dispose()
            oAppSettings = Nothing
        End Try
    End Function

End Class
