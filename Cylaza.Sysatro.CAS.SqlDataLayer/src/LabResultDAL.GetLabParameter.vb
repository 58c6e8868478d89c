' Loads the laboratory settings for one hospital code and one lab unit code into a single
' LABParameterSettingDTO by running three queries in turn over one OleDb connection. The first
' reads flags and day counts from the multihospital row for the hospital code, the second reads
' three flags from the hospital table, and the third reads counter settings from BILLCOUNTER for
' the trimmed unit code. Each query fills its own set of DTO properties, and all three share one
' command whose parameters are cleared after the first query. Any exception is logged and turned
' into a Nothing result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Web
Partial Public Class LabResultDAL

#Region "GetLabParameter"
    ''' <summary>
    ''' Returns the filled DTO, or Nothing if opening the connection, any query or any conversion
    ''' fails. A missing row is not an error: it only leaves that query's properties at their
    ''' initial DTO values. A Nothing LabOu_Code fails at the Trim call and so also yields Nothing.
    ''' </summary>
    Public Function GetLabParameter(ByVal HospitalCode As String, ByVal LabOu_Code As String) As LABParameterSettingDTO
        ' Supplies both the connection string and the error log used in the Catch.
        Dim appset As New AppSettings
        Dim objConn As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhereClause As String = ""
        Try
            objConn.ConnectionString = appset.GetConnectionString
            objConn.Open()
            objCommand.Connection = objConn

            ' Created once before the queries, so every query writes into the same object.
            Dim LPS As New LABParameterSettingDTO
            ' Columns are read by position, so the order of this select list must match indexes 0
            ' to 32 in the loop below. Adding or moving a column shifts every later index. NVL
            ' puts the default into the SQL for most columns, so for those the IsDBNull branch
            ' below is never taken.
            strSQL = "          SELECT NVL (mhc_marksmpdefault, 'N'),"
            strSQL += "       NVL (mhc_resentry_worklistreq, 'N'),"
            strSQL += "       NVL (mhc_deliveryin_resprint, 'N'),"
            strSQL += "       NVL (mhc_samplelistGRACEMINTS, 120),"
            strSQL += "       MHC_DOUBLEVERIFYCAPTION,"
            strSQL += "       NVL (mhc_labquerybackdays, 0),"
            strSQL += "       NVL (mhc_pendsamplelistdays, 0),"
            strSQL += "       mhc_resdeliveryremark,"
            strSQL += "       mhc_labresultfooter,MHC_LABGROUP_PAGEBRK,MHC_HISTOPATHSEPLIST, "
            strSQL += "       NVL (MHC_PANICRESULT_DRVIEWREQ, 'N') MHC_PANICRESULT_DRVIEWREQ,nvl(MHC_SMPACEEPTAUTH,'N') MHC_SMPACEEPTAUTH, NVL (MHC_LABINTERPRETATION, 'N') MHC_LABINTERPRETATION, "
            strSQL += "        MHC_LABRLTSHOWPAGENO ,"
            strSQL += "        MHC_LABRLTPAGENORESET,NVL(MHC_LASTLABRESULTVERISMS,'N') MHC_LASTLABRESULTVERISMS,NVL(MHC_CANCELREMFROMMASTER,'N') MHC_CANCELREMFROMMASTER, NVL (mhc_lbformattedformpathologist, 'N'),NVL(MHC_LBMICROMICTYPE,'N'),NVL(MHC_BARCODEFROMPROGROUP,'N') MHC_BARCODEFROMPROGROUP,NVL(MHC_TGWISEVIEW,'N') MHC_TGWISEVIEW,  "
            strSQL += "     NVL(MHC_OUTERTESTENTRY,'N') MHC_OUTERTESTENTRY,nvl(MHC_LABCALLPATIENT,'N') MHC_LABCALLPATIENT,nvl(MHC_LABCALLMODE,'NON'),"
            strSQL += "     nvl(MHC_MACHRESULTAUTOAPP,'N') MHC_MACHRESULTAUTOAPP,nvl(MHC_LABSERVNOSEARCH,'N') MHC_LABSERVNOSEARCH,NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER,"
            strSQL += "     nvl(MHC_LABMARKASPRINTEDINRV,'N') MHC_LABMARKASPRINTEDINRV,nvl(MHC_CHECKUSERMACHRESULT,'N') MHC_CHECKUSERMACHRESULT,"
            strSQL += "     nvl(MHC_HISTOPATHOLOGYHEADERDATE,'N') MHC_HISTOPATHOLOGYHEADERDATE,nvl(MHC_DIGITALBILL,'N') MHC_DIGITALBILL,nvl(MHC_DIAGNOSTICCenter,'N') MHC_DIAGNOSTICCenter FROM multihospital"
            strSQL = strSQL & " WHERE mh_code = ?"
            objCommand.CommandText = strSQL
            ' OleDb binds parameters by position, so the "?" name is not used for matching. A
            ' Nothing HospitalCode is sent as an empty string rather than as a null value.
            objCommand.Parameters.AddWithValue("?", If(HospitalCode, ""))
            Using objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                ' If several multihospital rows share the code, each pass overwrites the same
                ' properties and the last row read wins.
                While (objReader.Read)
                    LPS.ShowAllSampAsMarked = IIf(objReader.IsDBNull(0), "N", objReader.GetValue(0))
                    LPS.WorkListRequired = IIf(objReader.IsDBNull(1), "N", objReader.GetValue(1))
                    LPS.ResltDelInResltPrint = IIf(objReader.IsDBNull(2), "N", objReader.GetValue(2))
                    ' Columns 3, 5 and 6 need their NVL because IIf evaluates both arguments, so
                    ' CInt would run on DBNull and throw even when IsDBNull is True. For example,
                    ' a null mhc_samplelistGRACEMINTS arrives as 120, not 0.
                    LPS.PendingProDispDuration = IIf(objReader.IsDBNull(3), 0, CInt(objReader.GetValue(3)))
                    LPS.DblVerfiTestCaption = IIf(objReader.IsDBNull(4), "", objReader.GetValue(4))
                    LPS.TestResultDispFromCrntDate = IIf(objReader.IsDBNull(5), 0, CInt(objReader.GetValue(5)))
                    LPS.InterfaceFrmDateBeforeCrnDate = IIf(objReader.IsDBNull(6), 0, CInt(objReader.GetValue(6)))
                    LPS.DefltResultDelvRemarks = IIf(objReader.IsDBNull(7), "", objReader.GetValue(7))
                    LPS.ResultPrintFooterNote = IIf(objReader.IsDBNull(8), "", objReader.GetValue(8))
                    LPS.PrintPageBreak = IIf(objReader.IsDBNull(9), "N", objReader.GetValue(9))
                    LPS.HistoPathologySeparateList = IIf(objReader.IsDBNull(10), "N", objReader.GetValue(10))
                    LPS.PanicResultAfterDRview = IIf(objReader.IsDBNull(11), "N", objReader.GetValue(11))
                    LPS.AcceAuthRequired = IIf(objReader.IsDBNull(12), "N", objReader.GetValue(12))
                    LPS.ShowInterpretation = IIf(objReader.IsDBNull(13), "N", objReader.GetValue(13))
                    LPS.ShowPagenumber = IIf(objReader.IsDBNull(14), "N", objReader.GetValue(14))
                    LPS.ShowPagenumbertype = IIf(objReader.IsDBNull(15), "", objReader.GetValue(15))
                    LPS.SendSMSResultReady = IIf(objReader.IsDBNull(16), "N", objReader.GetValue(16))
                    LPS.ShowCancelReason = IIf(objReader.IsDBNull(17), "N", objReader.GetValue(17))
                    LPS.formattedformpathologist = IIf(objReader.IsDBNull(18), "N", objReader.GetValue(18))
                    LPS.MinintubatorConcentrationYN = IIf(objReader.IsDBNull(19), "N", objReader.GetValue(19))
                    LPS.BacodeQtyFromProgroup = IIf(objReader.IsDBNull(20), "N", objReader.GetValue(20))
                    LPS.GroupwiseView = IIf(objReader.IsDBNull(21), "N", objReader.GetValue(21))
                    LPS.OutsideResultEntry = IIf(objReader.IsDBNull(22), "N", objReader.GetValue(22))
                    ' Columns 23 and 24 are never null after NVL, and 24 defaults to 'NON', so
                    ' these 0 fallbacks are not reached while the NVLs stay in the query.
                    LPS.CallPatient = IIf(objReader.IsDBNull(23), 0, objReader.GetValue(23))
                    LPS.CallMode = IIf(objReader.IsDBNull(24), 0, objReader.GetValue(24))
                    LPS.AutoResultVerify = IIf(objReader.IsDBNull(25), "N", objReader.GetValue(25))
                    LPS.EnableSrvceNosearch = IIf(objReader.IsDBNull(26), "N", objReader.GetValue(26))
                    LPS.TestGroupWiseFilter = IIf(objReader.IsDBNull(27), "Y", objReader.GetValue(27))
                    LPS.PrintStatusRV = IIf(objReader.IsDBNull(28), "Y", objReader.GetValue(28))
                    LPS.CheckedUserForMacineResultPrint = IIf(objReader.IsDBNull(29), "Y", objReader.GetValue(29))
                    LPS.ReceiveddateInsteadofEntryDate = IIf(objReader.IsDBNull(30), "Y", objReader.GetValue(30))
                    LPS.DigitalBill = IIf(objReader.IsDBNull(31), "N", objReader.GetValue(31))
                    LPS.DiagnosticCenter = IIf(objReader.IsDBNull(32), "N", objReader.GetValue(32))
                End While
            End Using
            ' Removes the hospital-code parameter, so the hospital query runs with no parameters
            ' and the BILLCOUNTER query ends up with the unit code as its only parameter.
            objCommand.Parameters.Clear()

            ' There is no WHERE clause, so every hospital row is read and the last one sets the
            ' three flags.
            strSQL = "  SELECT NVL (HOC_ORGANGRPWISEANTIBIOENTRY, 'N'), NVL (hoc_panicalert, 'N'), NVL(HOC_BLCKSMP_PENDOPBL,'N') blcksample"
            strSQL += "  FROM hospital "
            objCommand.CommandText = strSQL
            Using objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                While (objReader.Read)
                    LPS.OrgGrpWiseAntiEntry = IIf(objReader.IsDBNull(0), "N", objReader.GetValue(0))
                    LPS.ShwPanicAlert = IIf(objReader.IsDBNull(1), "N", objReader.GetValue(1))
                    LPS.blcksampleforpendingopbill = IIf(objReader.IsDBNull(2), "N", objReader.GetValue(2))
                End While
            End Using

            ' These columns are read by position again. Indexes 0 to 14 are BILLCOUNTER settings
            ' and 27 is the trailing LBC_COUNTER. Indexes 4, 5 and 6 and the literal columns are
            ' selected but not read.
            strSQL = "  SELECT ""BILLCOUNTER"".""BCC_DEFAULTLAB"",    "
            strSQL += "         ""BILLCOUNTER"".""BC_CODE"",    "
            strSQL += "         ""BILLCOUNTER"".""BCC_AGEREQD"",    "
            strSQL += "         ""BILLCOUNTER"".""LBC_VERF_REQD"",    "
            strSQL += "         ""BILLCOUNTER"".""LBC_PEND_PRINT"",    "
            strSQL += "         ""BILLCOUNTER"".""LBC_PROGROUP_SEL"",    "
            strSQL += "         ""BILLCOUNTER"".""LBC_COUNTER"",    "
            strSQL += "         ""BILLCOUNTER"".""LBC_SMPFRMBILLING"",    "
            strSQL += "         NVL (smp_required, 'N') smp_required,    "
            strSQL += "         NVL (lab_autosample, 'N') lab_autosample,    "
            strSQL += "         ""BILLCOUNTER"".""SAMPLENO_GENERATION"",    "
            strSQL += "         NVL (bcn_backresultdays,'0') bcn_backresultdays,    "
            strSQL += "         ""BILLCOUNTER"".""LT_CODEMACHINE"",    "
            strSQL += "         nvl(lbc_machineres_for_entryuser,'N') lbc_machineres_for_entryuser,    "
            strSQL += "         NVL (lab_autohistosample, 'Y')lab_autohistosample,    "
            ' These literals only fill out the select list. Their values never reach the DTO, so
            ' the multihospital and hospital settings read earlier stand.
            strSQL += "         'N' mhc_marksmpdefault,    "
            strSQL += "         'N' HOC_ORGANGRPWISEANTIBIOENTRY,    "
            strSQL += "         'N' MHC_RESENTRY_WORKLISTREQ,    "
            strSQL += "         'N' MHC_DELIVERYIN_RESPRINT,    "
            strSQL += "         'N' HOC_PANICALERT,    "
            strSQL += "         0 samplelistGRACEMINTS,    "
            strSQL += "         '' MHC_DOUBLEVERIFYCAPTION,    "
            strSQL += "         ""BILLCOUNTER"".""LBC_FORM"", "
            strSQL += "            0 backdays  , "
            strSQL += "            0 MHC_PENDSAMPLELISTDAYS, "
            strSQL += "            '' MHC_RESDELIVERYREMARK, "
            strSQL += "            '' mhc_labresultfooter, "
            strSQL += " LBC_COUNTER "
            strSQL += "    FROM ""BILLCOUNTER""   "
            strSQL = strSQL & "   WHERE ou_code = ?  "

            objCommand.CommandText = strSQL
            ' Trim strips padding from the unit code before it is matched against ou_code.
            objCommand.Parameters.AddWithValue("?", LabOu_Code.Trim)

            Using objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                While (objReader.Read)
                    LPS.DefaultLab = IIf(objReader.IsDBNull(0), "", objReader.GetValue(0))
                    LPS.LBCode = IIf(objReader.IsDBNull(1), "", objReader.GetValue(1))
                    ' Index 27 is the LBC_COUNTER appended at the end of the select list, which is
                    ' the same column as index 6.
                    LPS.IPBillCounter = IIf(objReader.IsDBNull(27), "", objReader.GetValue(27))
                    LPS.AgeRequired = IIf(objReader.IsDBNull(2), "N", objReader.GetValue(2))
                    LPS.ResultVerification = IIf(objReader.IsDBNull(3), "N", objReader.GetValue(3))
                    ' Index 7 is LBC_SMPFRMBILLING, 8 is smp_required, 9 is lab_autosample and 10
                    ' is SAMPLENO_GENERATION.
                    LPS.SCFromBilling = IIf(objReader.IsDBNull(7), "N", objReader.GetValue(7))
                    LPS.SCRequired = IIf(objReader.IsDBNull(8), "N", objReader.GetValue(8))
                    LPS.SampNoGeneration = IIf(objReader.IsDBNull(9), "N", objReader.GetValue(9))
                    LPS.SampNoGenType = IIf(objReader.IsDBNull(10), "N", objReader.GetValue(10))
                    ' A null bcn_backresultdays is turned into '0' by the SQL, so the 0 fallback
                    ' here is not reached.
                    LPS.LastResultDetlDays = IIf(objReader.IsDBNull(11), 0, objReader.GetValue(11))
                    LPS.DefaultLabTechnician = IIf(objReader.IsDBNull(12), 0, objReader.GetValue(12))
                    LPS.AllowMechineResltForEntryUser = IIf(objReader.IsDBNull(13), "N", objReader.GetValue(13))
                    ' If no BILLCOUNTER row matches the unit code, BillCounterPresent is never set
                    ' here and keeps its initial DTO value.
                    LPS.HistoPathoSamNoGen = IIf(objReader.IsDBNull(14), "Y", objReader.GetValue(14))
                    ' Column 16 is the literal 'N' from the select list and is not read: the value
                    ' read from the hospital table is kept.

                    LPS.BillCounterPresent = True
                End While
            End Using
            ' Close runs only on success. The Finally disposes the connection on either path.
            objConn.Close()
            Return LPS
        Catch ex As Exception
            ' Logs the class and method names, the exception message and the raw URL of the
            ' current HTTP request, then returns Nothing so the caller never receives a partly
            ' filled DTO.
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both the normal return and the Catch, releasing the shared command and
            ' connection.
            objCommand.Dispose()
            objConn.Dispose()
        End Try
    End Function

#End Region
End Class
