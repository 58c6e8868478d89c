' Reads saved laboratory results for printing (cytology, stool, glucose tolerance and culture
' antibiotic sensitivity rows) into DataTables over an OLE DB connection, as part of the
' LabResultDAL class. Each public method opens its own connection from AppSettings, writes the
' clinical user into the class-level sClinicalUser member, builds SQL text with positional ?
' placeholders, loads the reader into a DataTable and disposes the command and connection in
' Finally. Comma-separated inputs go through AddListParameters, which adds one placeholder and one
' parameter per item, so the text and the parameter collection have to grow in the same
' left-to-right order. On any error the methods log through AppSettings and return Nothing instead
' of throwing.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Partial Public Class LabResultDAL
#Region " Get Result "

    ''' <summary>
    ''' Returns the cytology row for one bill, count and test code, joined to the name of the
    ''' technician who did it. BillBookNo is matched against BMC_SLNO, BillNo against bmc_cnt and
    ''' Test against PD_CODE. A row whose CYC_DONE has no LABTECHNICIAN match is not returned,
    ''' because the join is an inner join.
    ''' </summary>
    Public Function GetExistingCytologyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable

        Dim ocon As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oOleDbCon As New System.Data.OleDb.OleDbConnection
        Dim odt As New DataTable
        Dim sQueryString As String = ""
        Dim MsgText As String = ""
        Try
            ' Len returns 0 for Nothing as well as for an empty string, so a missing argument is
            ' rejected here too. The exception is caught by this method's own Catch, so the caller
            ' gets Nothing rather than an exception.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter saved information")
            End If

            ' A fresh connection is opened for each call, and Finally disposes it whether the
            ' method returns or fails.
            oOleDbCon.ConnectionString = ocon.GetConnectionString()
            oOleDbCon.Open()

            ' Overwrites the shared sClinicalUser member on every call. Any other code in the
            ' class that reads it sees the value from the most recent call.
            sClinicalUser = ocon.GetClinicalUser
            oCmd.Connection = oOleDbCon
            sQueryString = "SELECT CYTOLOGY.CYC_SLNO ,  "
            sQueryString += "CYTOLOGY.OU_CODE ,  "
            sQueryString += "CYTOLOGY.CYD_DATE  , "
            sQueryString += "CYTOLOGY.PD_CODE , "
            sQueryString += "CYTOLOGY.BMC_SLNO ,  "
            sQueryString += "CYTOLOGY.CYC_CLINICAL, "
            sQueryString += "CYTOLOGY.CYC_SPECIMEN, "
            sQueryString += "CYTOLOGY.CYC_SPC_ADEQUACY_SAT, "
            sQueryString += "CYTOLOGY.CYC_SPC_ADEQUACY_UNSAT, "
            sQueryString += "CYTOLOGY.CYC_EPITH_CELL_ABNORMAL, "
            sQueryString += "CYTOLOGY.CYC_ASC  , "
            sQueryString += "CYTOLOGY.CYC_ASC_US , "
            sQueryString += "CYTOLOGY.CYC_ASC_H  , "
            sQueryString += "CYTOLOGY.CYC_LSIL , "
            sQueryString += "CYTOLOGY.CYC_LSIL_CINI, "
            sQueryString += "CYTOLOGY.CYC_HSIL  ,  "
            sQueryString += "CYTOLOGY.CYC_HSIL_ENCOMPASS, "
            sQueryString += "CYTOLOGY.CYC_HSIL_INVASION, "
            sQueryString += "CYTOLOGY.CYC_CARCINOMA ,  "
            sQueryString += "CYTOLOGY.CYC_NOS, "
            sQueryString += "CYTOLOGY.CYC_NOS_ENDOCERVICAL  , "
            sQueryString += "CYTOLOGY.CYC_NOS_ENDOMETRIAL  , "
            sQueryString += "CYTOLOGY.CYC_NOS_GLANDULAR  , "
            sQueryString += "CYTOLOGY.CYC_NEOPLAST, "
            sQueryString += "CYTOLOGY.CYC_NEOPLAST_CERVICAL  , "
            sQueryString += "CYTOLOGY.CYC_NEOPLAST_GLANDULAR , "
            sQueryString += "CYTOLOGY.CYC_AIS,  "
            sQueryString += "CYTOLOGY.CYC_ADENO_CARCI , "
            sQueryString += "CYTOLOGY.CYC_ADENO_CARCI_CERVICAL , "
            sQueryString += "CYTOLOGY.CYC_ADENO_CARCI_METRIAL , "
            sQueryString += "CYTOLOGY.CYC_ADENO_CARCI_OTHER  , "
            sQueryString += "CYTOLOGY.CYC_NEOPLASM, "
            sQueryString += "CYTOLOGY.CYC_CAT_DIAGNOSIS, "
            sQueryString += "CYTOLOGY.CYC_RECOMMEND, "
            sQueryString += "CYTOLOGY.CYC_DONE, "
            sQueryString += "CYTOLOGY.US_CODE , "
            sQueryString += "CYTOLOGY.CYC_CAT_DIAGNOSIS_ECA, "
            sQueryString += "CYTOLOGY.CYC_CAT_DIAGNOSIS_OTHER, "
            sQueryString += "CYTOLOGY.CYC_SPC_ADEQUACY_CSMEAR, "
            sQueryString += "CYTOLOGY.CYC_SPC_ADEQUACY_LBSMEAR, "
            sQueryString += "CYTOLOGY.CYC_REACTIVE  ,  "
            sQueryString += "CYTOLOGY.CYC_INFLAMATION   , "
            sQueryString += "CYTOLOGY.CYC_RADIATION      , "
            sQueryString += "CYTOLOGY.CYC_IUCD      , "
            sQueryString += "CYTOLOGY.CYC_ATROPHY      , "
            sQueryString += "CYTOLOGY.CYC_HYSTERECTOMY , "
            sQueryString += "CYTOLOGY.CYC_ORG_TRICHOMONAS     ,  "
            sQueryString += "CYTOLOGY.CYC_ORG_CANDIDA     , "
            sQueryString += "CYTOLOGY.CYC_ORG_ACTINOMYCES     , "
            sQueryString += "CYTOLOGY.CYC_ORG_FLORA     , "
            sQueryString += "CYTOLOGY.CYC_ORG_HERPES      , "
            sQueryString += "CYTOLOGY.CYC_INTRAEPITH  , "
            sQueryString += "CYTOLOGY.bmc_cnt , "
            sQueryString += "LABTECHNICIAN.LTC_DESC  "
            ' The three ? markers are positional under OLE DB, so the AddWithValue calls below
            ' must stay in the same order as BMC_SLNO, bmc_cnt and PD_CODE appear here.
            sQueryString += "from CYTOLOGY, LABTECHNICIAN where CYTOLOGY.BMC_SLNO = ? "
            sQueryString += "AND CYTOLOGY.bmc_cnt = ? AND CYTOLOGY.PD_CODE = ? "
            sQueryString += "AND LABTECHNICIAN.LT_CODE=CYTOLOGY.CYC_DONE"
            oCmd.CommandText = sQueryString
            ' Values are trimmed before binding, so surrounding spaces from the caller do not stop
            ' a match.
            oCmd.Parameters.AddWithValue("?", BillBookNo.Trim())
            oCmd.Parameters.AddWithValue("?", BillNo.Trim())
            oCmd.Parameters.AddWithValue("?", Test.Trim())
            ' The Using block closes the reader before the connection is closed. DataTable.Load
            ' takes its columns from the SELECT list.
            Using oReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oOleDbCon.Close()
            Return odt
        Catch ex As Exception
            ' Records the declaring type, method name, exception message and current request URL
            ' through AppSettings. It then returns Nothing, so callers have to tell a failure
            ' (Nothing) apart from an empty table.
            ocon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oOleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns entered stool results joined to their TESTRESULT rows. When _From is blank, bmcslno
    ''' is one bill number. When _From has any non-blank text, bmcslno is read as a comma-separated
    ''' list. bmccnt and pdcode are always lists, parsed by AddListParameters.
    ''' </summary>
    Public Function GetStoolResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional _From As String = "") As DataTable
        Dim ocon As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oOleDbCon As New System.Data.OleDb.OleDbConnection
        Dim odt As New DataTable
        Dim sQueryString As String = ""
        Dim MsgText As String = ""
        Try
            oOleDbCon.ConnectionString = ocon.GetConnectionString()
            oOleDbCon.Open()

            sClinicalUser = ocon.GetClinicalUser()

            oCmd.Connection = oOleDbCon
            sQueryString = " SELECT TESTRESULT.TSC_PREPUSCODE, "
            sQueryString += "       TESTRESULT.TSC_CHEKUSCODE, "
            sQueryString += "       TESTRESULT.TSD_ENTDATE, "
            sQueryString += "       TESTRESULT.TSC_COMP, "
            sQueryString += "       TESTRESULT.LT_CODE, "
            sQueryString += "       STOOLR.SRC_SLNO, "
            sQueryString += "       STOOLR.OU_CODE, "
            sQueryString += "       STOOLR.SRD_DATE, "
            sQueryString += "       STOOLR.BMC_SLNO, "
            sQueryString += "       STOOLR.SRD_DONE, "
            sQueryString += "       STOOLR.US_CODE, "
            sQueryString += "       STOOLR.PD_CODE, "
            sQueryString += "       STOOLR.SRC_PUS, "
            sQueryString += "       STOOLR.SRC_RBC, "
            sQueryString += "       STOOLR.SRC_OVA, "
            sQueryString += "       STOOLR.SRC_CYST, "
            sQueryString += "       STOOLR.SRC_TRUPO, "
            sQueryString += "       STOOLR.SRC_OTHERS, "
            sQueryString += "       STOOLR.SRC_OCCULT, "
            ' NVL turns missing flags into 'N', and a missing patient type into 'NO', so the print
            ' code sees a value and not DBNull. TESTGROUPNAME is looked up per row from PROGROUP.
            sQueryString += "       NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            sQueryString += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            sQueryString += "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            sQueryString += "       NVL (TESTRESULT.TSC_PRINTED, 'N') TSC_PRINTED,(SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,TESTRESULT.SMC_SLNO "
            sQueryString += "  FROM TESTRESULT, STOOLR "
            sQueryString += " WHERE     STOOLR.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sQueryString += "       AND STOOLR.PD_CODE = TESTRESULT.TSC_PDCODESUB "
            ' Placeholders are added in text order: bill number(s) first, then counts, then test
            ' codes. Moving a clause means moving its parameter calls with it.
            If _From.Trim.Length > 0 Then
                sQueryString = sQueryString & "       AND STOOLR.BMC_SLNO IN (" & AddListParameters(oCmd, bmcslno) & ") "
            Else
                sQueryString = sQueryString & "       AND STOOLR.BMC_SLNO = ? "
                ' Unlike the list path, the single value is bound as given, without trimming.
                ' Nothing becomes an empty string.
                oCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            End If

            ' Only results flagged as entered ('Y') are returned. A NULL flag counts as 'N'.
            sQueryString += "       AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'Y' "
            ' If a list parses to no items, AddListParameters returns an empty string and the
            ' clause becomes IN (), which is not valid SQL. The query then fails and the method
            ' returns Nothing.
            sQueryString = sQueryString & "       AND TESTRESULT.BMC_CNT IN (" & AddListParameters(oCmd, bmccnt) & ") "
            sQueryString = sQueryString & "       AND TESTRESULT.TSC_PDCODESUB IN( " & AddListParameters(oCmd, pdcode) & " ) "
            oCmd.CommandText = sQueryString

            Using oReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oOleDbCon.Close()

            Return odt
        Catch ex As Exception
            ocon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the glucose tolerance rows for the given bills, counts and test codes, joined to
    ''' TESTRESULT on bill number, count and test code. Rows are sorted by GTN_ORDER. The _From
    ''' switch works as in GetStoolResultForPrint.
    ''' </summary>
    Public Function GetGttResultForPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional _From As String = "") As DataTable
        Dim ocon As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oOleDbCon As New System.Data.OleDb.OleDbConnection
        Dim odt As New DataTable
        Dim sQueryString As String = ""
        Dim MsgText As String = ""
        Try
            oOleDbCon.ConnectionString = ocon.GetConnectionString()
            oOleDbCon.Open()

            sClinicalUser = ocon.GetClinicalUser()


            oCmd.Connection = oOleDbCon
            sQueryString = " SELECT GTTREPORT.GTC_DESC, "
            sQueryString += "         GTTREPORT.GTT_TIME, "
            sQueryString += "         GTTREPORT.GTC_FAST, "
            sQueryString += "         GTTREPORT.GTC_UNIT, "
            sQueryString += "         GTTREPORT.GTC_NORMAL, "
            sQueryString += "         GTTREPORT.GTC_URINE, "
            sQueryString += "         GTTREPORT.GTC_DONE, "
            sQueryString += "         GTTREPORT.GTC_SLNO, "
            sQueryString += "         GTTREPORT.OU_CODE, "
            sQueryString += "         GTTREPORT.BMC_SLNO, "
            sQueryString += "         GTTREPORT.GTD_DATE, "
            sQueryString += "         GTTREPORT.GTC_CHECK, "
            sQueryString += "         GTTREPORT.US_CODE, "
            sQueryString += "         GTTREPORT.GTC_CANCEL, "
            sQueryString += "         GTTREPORT.BDC_PRINTED, "
            sQueryString += "         GTTREPORT.PD_CODE, "
            sQueryString += "         GTTREPORT.GTC_URUNIT, "
            sQueryString += "         TESTRESULT.TSC_PREPUSCODE, "
            sQueryString += "         TESTRESULT.TSC_CHEKUSCODE, "
            sQueryString += "         TESTRESULT.BMD_COLL, "
            sQueryString += "         NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            sQueryString += "         NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            sQueryString += "         NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            ' VerifyStat is 0 only when TSC_CHECKED is exactly 'Y'. A NULL or any other value
            ' gives 1.
            sQueryString += "         NVL (TESTRESULT.TSC_PRINTED, 'N') TSC_PRINTED,(SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,(CASE WHEN TESTRESULT.TSC_CHECKED = 'Y' THEN 0 ELSE 1 END) VerifyStat,TESTRESULT.LT_CODE,TESTRESULT.SMC_SLNO "
            sQueryString += "    FROM GTTREPORT, TESTRESULT "
            ' The bill-number filter opens the WHERE clause here, so its placeholder(s) come
            ' first. The count and test-code lists follow in that order.
            If _From.Trim.Length > 0 Then
                sQueryString = sQueryString & "   WHERE     TESTRESULT.BMC_SLNO IN (" & AddListParameters(oCmd, bmcslno) & ") "
            Else
                sQueryString = sQueryString & "   WHERE     TESTRESULT.BMC_SLNO = ? "
                oCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            End If
            ' Example: bmccnt "1, 2" gives IN(?,?) with the parameters "1" and "2". pdcode "'G1'"
            ' gives IN (?) with "G1".
            sQueryString = sQueryString & "         AND TESTRESULT.BMC_CNT IN(" & AddListParameters(oCmd, bmccnt) & ") "
            sQueryString = sQueryString & "         AND TESTRESULT.TSC_PDCODESUB IN (" & AddListParameters(oCmd, pdcode) & ") "
            sQueryString += "         AND TESTRESULT.BMC_SLNO = GTTREPORT.BMC_SLNO "
            sQueryString += "         AND TESTRESULT.BMC_CNT = GTTREPORT.BMC_CNT "
            ' Cancelled rows are left out. A NULL GTC_CANCEL is treated as 'N' and kept.
            sQueryString += "         AND TESTRESULT.TSC_PDCODESUB = GTTREPORT.PD_CODE  AND NVL(GTTREPORT.GTC_CANCEL,'N') = 'N' "
            ' GTN_ORDER is not qualified by a table name, so it must resolve to exactly one of the
            ' two joined tables.
            sQueryString += "ORDER BY GTN_ORDER "
            oCmd.CommandText = sQueryString

            Using oReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oOleDbCon.Close()

            Return odt
        Catch ex As Exception
            ocon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oOleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the antibiotic sensitivity detail rows for the culture tests of one bill. MICRODETL
    ''' is linked to TESTRESULT through MICROMAST and BILLMAST on bill number, test code and count.
    ''' </summary>
    Public Function GetAntiBioticResultInCultrureSesitivity(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
        Dim ocon As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oOleDbCon As New System.Data.OleDb.OleDbConnection
        Dim odt As New DataTable
        Dim sQueryString As String = ""
        Dim MsgText As String = ""
        Try
            oOleDbCon.ConnectionString = ocon.GetConnectionString()
            oOleDbCon.Open()

            sClinicalUser = ocon.GetClinicalUser()

            oCmd.Connection = oOleDbCon
            ' MIC, sensitivity and zone columns 1–4 default to 0 when NULL. MRC_SEN5 is not
            ' defaulted and can come back as DBNull.
            sQueryString = "   SELECT nvl(MRC_MIC1,0)MRC_MIC1, "
            sQueryString += "                nvl(MRC_MIC2,0)MRC_MIC2, "
            sQueryString += "                 nvl(MRC_MIC3,0)MRC_MIC3, "
            sQueryString += "                 nvl(MRC_MIC4,0)MRC_MIC4, "
            sQueryString += "                 nvl(MICRODETL.MRC_SEN1,0)MRC_SEN1, "
            sQueryString += "                 nvl(MICRODETL.MRC_SEN2,0)MRC_SEN2, "
            sQueryString += "                  nvl(MICRODETL.MRC_SEN3,0)MRC_SEN3, "
            sQueryString += "                  nvl(MICRODETL.MRC_SEN4,0)MRC_SEN4, "
            sQueryString += "                  nvl(MICRODETL.MRN_ZONE1,0)MRN_ZONE1, "
            sQueryString += "                  nvl(MICRODETL.MRN_ZONE2,0)MRN_ZONE2, "
            sQueryString += "                  nvl(MICRODETL.MRN_ZONE3,0)MRN_ZONE3, "
            sQueryString += "                  nvl(MICRODETL.MRN_ZONE4,0)MRN_ZONE4, "
            sQueryString += "                 MICRODETL.MRC_SEN5, "
            sQueryString += "                 ANTIBIOTICS.ANC_MINIM, "
            sQueryString += "                 ANTIBIOTICS.ANC_DESC, "
            sQueryString += "                 ANTIBIOTICS.anc_alias, "
            sQueryString += "                 MICRODETL.MRC_SLNO, "
            sQueryString += "                 MICRODETL.AN_CODE, "
            sQueryString += "                 MRC_ANTITAKEN, "
            sQueryString += "                 ANTIBIOTICS.ANC_MINIMUM "
            sQueryString += "            FROM ANTIBIOTICS, "
            sQueryString += "                 MICRODETL, "
            sQueryString += "                 MICROMAST, "
            sQueryString += "                 BILLMAST, "
            sQueryString += "                 testresult "
            sQueryString += "           WHERE     MICRODETL.AN_CODE = ANTIBIOTICS.AN_CODE "
            sQueryString += "                 AND MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO "
            sQueryString += "                 AND micromast.mrc_slno = microdetl.mrc_slno "
            sQueryString += "                 AND testresult.bmc_slno = BILLMAST.BMC_SLNO "
            sQueryString += "                 AND testresult.TSC_PDCODESUB = MICROMAST.pd_code "
            sQueryString += "                 AND testresult.bmc_cnt = MICROMAST.bmc_cnt "
            sQueryString += "                 AND (testresult.bmc_slno = ?) "
            ' bmcslno and pdcode are trimmed directly, so a Nothing argument throws here and ends
            ' in the Catch, which returns Nothing. The parameter order is bill number, then test
            ' codes, then counts, matching the order of the clauses.
            oCmd.Parameters.AddWithValue("?", bmcslno.Trim)
            sQueryString = sQueryString & "                 AND testresult.TSC_PDCODESUB in (" & AddListParameters(oCmd, pdcode.Trim) & ") "
            sQueryString += "                 AND testresult.bmc_cnt in (" & AddListParameters(oCmd, bmccnt.Trim) & ") "
            ' Keeps only rows whose MRC_ANTITAKEN is 'N'. Rows where it is NULL are excluded as
            ' well.
            sQueryString += "                 AND MRC_ANTITAKEN = 'N' "

            oCmd.CommandText = sQueryString

            Using oReader = oCmd.ExecuteReader
                odt.Load(oReader)
            End Using

            oOleDbCon.Close()

            Return odt
        Catch ex As Exception
            ocon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oOleDbCon.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Splits sList on commas, adds one positional parameter per item to oCmd, and returns the
    ''' matching "?,?,..." text for an IN clause. Single quotes mark an item whose content,
    ''' including commas and spaces, is kept exactly. Two quotes inside a quoted item stand for one
    ''' quote. Example: "A1, 'B,2' ,'O''K',," returns "?,?,?" and adds the parameters A1, B,2 and
    ''' O'K. The empty item between the last commas is dropped.
    ''' </summary>
    Private Function AddListParameters(ByVal oCmd As OleDb.OleDbCommand, ByVal sList As String) As String
        ' A Nothing list is treated as empty. It adds no parameters and returns an empty string.
        Dim sText As String = If(sList, "")
        Dim oPlaceholders As New System.Text.StringBuilder
        Dim sValue As New System.Text.StringBuilder
        Dim bQuoted As Boolean = False
        Dim bInQuote As Boolean = False
        Dim i As Integer = 0
        ' The loop runs one step past the last character so that a comma can be supplied at the
        ' end to flush the final item.
        While i <= sText.Length
            Dim bEnd As Boolean = (i = sText.Length)
            ' At the end position a comma is used instead of reading the string, which would be
            ' out of range.
            Dim c As Char = If(bEnd, ","c, sText(i))
            ' The end position skips the quoted branch. An unterminated quote therefore still ends
            ' its item at the end of the text, keeping everything read after the quote.
            If bInQuote AndAlso Not bEnd Then
                If c = "'"c Then
                    ' A doubled quote inside a quoted item adds one quote and skips the second, so
                    ' it does not close the item.
                    If i + 1 < sText.Length AndAlso sText(i + 1) = "'"c Then
                        sValue.Append("'"c)
                        i += 1
                    Else
                        ' After the closing quote, spaces are skipped, but any other characters
                        ' before the next comma are still added to the item.
                        bInQuote = False
                    End If
                Else
                    sValue.Append(c)
                End If
            ElseIf c = "'"c Then
                bInQuote = True
                bQuoted = True
            ElseIf c = ","c Then
                ' An empty quoted item ('') still adds a parameter with an empty string. An
                ' unquoted item that is empty or all spaces adds nothing.
                If bQuoted OrElse sValue.ToString().Trim().Length > 0 Then
                    ' Unquoted items are trimmed, while quoted items keep their inner spaces. For
                    ' example, "  x y " gives "x y" and "' x '" gives " x ".
                    Dim sItem As String = If(bQuoted, sValue.ToString(), sValue.ToString().Trim())
                    If oPlaceholders.Length > 0 Then oPlaceholders.Append(",")
                    oPlaceholders.Append("?")
                    ' Every parameter is named "?", so only the order of these calls ties each
                    ' value to its placeholder. It must run in step with the placeholder text
                    ' built in the same call.
                    oCmd.Parameters.AddWithValue("?", sItem)
                End If
                ' All three states are reset at each comma, so a quote in one item cannot carry
                ' over into the next.
                sValue.Length = 0
                bQuoted = False
                bInQuote = False
            ElseIf Not (Char.IsWhiteSpace(c) AndAlso (bQuoted OrElse sValue.Length = 0)) Then
                sValue.Append(c)
            End If
            i += 1
        End While
        ' Returns an empty string when no item was found. The caller puts this text inside IN ( )
        ' unchanged.
        Return oPlaceholders.ToString()
    End Function

End Class
