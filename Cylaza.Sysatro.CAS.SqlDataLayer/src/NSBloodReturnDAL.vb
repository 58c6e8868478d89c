' Reads and records the return of issued blood bags over OLE DB. Each public method opens its own
' connection from the configured connection string and disposes it in Finally. The readers bind
' their filters to positional ? placeholders, load the rows into a DataTable, and on any exception
' log the method name, message and request URL and return Nothing. The request codes that
' GetIssuedRequests returns as RequestCode are the BR_CODE keys the other readers filter on.
' SaveBloodReturn is the only writer: for each bag it makes several inserts and updates, all
' inside one transaction kept in a field.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

Public Class NSBloodReturnDAL
    ''' <summary>
    ''' Used only by SaveBloodReturn. The read methods each create their own AppSettings instance.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' Holds the transaction opened by SaveBloodReturn, so its Catch block can roll it back. It is
    ''' reassigned on every attempt, including attempts started by the retry jump.
    ''' </summary>
    Private _oleDbTrans As OleDbTransaction

    ''' <summary>
    ''' Turns Nothing into DBNull.Value, so the provider sends SQL NULL instead of treating the
    ''' parameter as having no value. Only Nothing is converted. Any other value, strings included,
    ''' is passed through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns one row per blood request of the patient whose cross-match column is filled, newest
    ''' first. Each row holds the detail lines folded into one text column. The optional mhcode is
    ''' trimmed before it is bound.
    ''' </summary>
    Public Function GetIssuedRequests(ByVal Ptno As String, Optional ByVal mhcode As String = "") As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn
            ' RequestCode is the header BR_CODE. It is the value the other readers take as BrCode.
            sqlQry = "SELECT RH.BR_CODE RequestCode, "
            sqlQry += "         RH.BR_GROUPTESTLAB, "
            sqlQry += "         RH.BR_REQUESTTYPE, "
            sqlQry += "         RH.BR_EMERGENCY, "
            sqlQry += "         RH.BR_PATIENTID PatientID, "
            sqlQry += "         INITCAP (P.PTC_PTNAME) PatientName, "
            ' Each age part is left out when it is null or zero. For example, 34 years, 0 months
            ' and 5 days gives "34Y 5D ", which keeps the trailing space.
            sqlQry += "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
            sqlQry += "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
            sqlQry += "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D ') "
            sqlQry += "            Age, "
            ' A DECODE with no default yields NULL for any unlisted value. Here a sex code other
            ' than M or F gives a NULL Gender, and the same holds for TestDone and StatCol below.
            sqlQry += "         DECODE (P.PTC_SEX,  'M', 'Male',  'F', 'Female') Gender, "
            sqlQry += "         RH.BR_IPNO IPNO, "
            sqlQry += "         B.BDC_NO BedNo, "
            sqlQry += "         R.RSC_DESC Indication, "
            ' XMLAGG joins every detail row of the request as "component-nbsp-pints," with
            ' '-nbsp-' written as literal text. Component R001 also gets its RBC type name in
            ' brackets. SUBSTR then keeps everything up to the last comma, found by INSTR
            ' searching backwards. For example, "A-nbsp-2,B-nbsp-1," becomes "A-nbsp-2,B-nbsp-1".
            sqlQry += "         SUBSTR ( "
            sqlQry += "            TRIM ( "
            sqlQry += "               XMLAGG ( "
            sqlQry += "                  XMLELEMENT ( "
            sqlQry += "                     E, "
            sqlQry += "                     TRIM ( "
            sqlQry += "                        DECODE ( "
            sqlQry += "                           C.BC_CODE, "
            sqlQry += "                           'R001',    C.BCC_COMPONENTNAME "
            sqlQry += "                                   || '(' "
            sqlQry += "                                   || TRIM (T.BRT_TYPENAME) "
            sqlQry += "                                   || ')', "
            sqlQry += "                           C.BCC_COMPONENTNAME) "
            sqlQry += "                        || '-nbsp-' "
            sqlQry += "                        || RD.BRD_PINTS), "
            sqlQry += "                     ',').EXTRACT ('//text()'))), "
            sqlQry += "            1, "
            ' This aggregate must stay character-for-character identical to the one above.
            ' Otherwise the comma position found here will not match the text being cut.
            sqlQry += "            INSTR ( "
            sqlQry += "               TRIM ( "
            sqlQry += "                  XMLAGG ( "
            sqlQry += "                     XMLELEMENT ( "
            sqlQry += "                        E, "
            sqlQry += "                        TRIM ( "
            sqlQry += "                           DECODE ( "
            sqlQry += "                              C.BC_CODE, "
            sqlQry += "                              'R001',    C.BCC_COMPONENTNAME "
            sqlQry += "                                      || '(' "
            sqlQry += "                                      || TRIM (T.BRT_TYPENAME) "
            sqlQry += "                                      || ')', "
            sqlQry += "                              C.BCC_COMPONENTNAME) "
            sqlQry += "                           || '-nbsp-' "
            sqlQry += "                           || RD.BRD_PINTS), "
            sqlQry += "                        ',').EXTRACT ('//text()'))), "
            sqlQry += "               ',', "
            sqlQry += "               -1) "
            sqlQry += "            - 1) "
            sqlQry += "            RequstedComponents, "
            sqlQry += "         G.BGC_ALIAS BloodGroup, "
            sqlQry += "         DECODE ( "
            sqlQry += "            RH.BR_PRETRANSFUSE, "
            ' "Yes" is followed by the initcapped remark. Any value other than 'Y', NULL included,
            ' reads "No".
            sqlQry += "            'Y', 'Yes' || ', ' || TRIM (INITCAP (RH.BR_REMARKPRETRANSFUSE)), "
            sqlQry += "            'No') "
            sqlQry += "            PreTransfuse, "
            sqlQry += "         DECODE (RH.BR_REASONPRETRANSFUSE, "
            sqlQry += "                 'Y', 'Yes' || ', ' || TRIM (INITCAP (RH.BR_REMARKREASON)), "
            sqlQry += "                 'No') "
            sqlQry += "            PreTransfuseReaction, "
            sqlQry += "         DECODE (RH.BR_PREGHO, "
            sqlQry += "                 'Y', 'Yes' || ', ' || TRIM (INITCAP (RH.BR_REMARKSPREGHO)), "
            sqlQry += "                 'No') "
            sqlQry += "            HOpregnancy, "
            sqlQry += "         RH.BR_REQUESTEDDT RequestedAT, "
            sqlQry += "         RH.BR_REQUIREDDT RequiredAT, "
            sqlQry += "         'Dr. ' || INITCAP (DR.DOC_NAME) Doctor, "
            sqlQry += "         RH.BR_REQUESTEDDOCTOR DoctorCode, "
            sqlQry += "         DECODE (RH.BR_GROUPTESTLAB, "
            sqlQry += "                 'I', 'In House', "
            sqlQry += "                 'O', 'Outside', "
            sqlQry += "                 'T', 'To be done') "
            sqlQry += "            TestDone, "
            sqlQry += "         RH.BR_UNDERPROCESS, "
            sqlQry += "         DECODE (RH.BR_UNDERPROCESS, "
            sqlQry += "                 'Y', 'Under Processing', "
            sqlQry += "                 'N', 'Requested') "
            sqlQry += "            StatCol, "
            sqlQry += "         RH.BR_REMARKS, "
            sqlQry += "         INITCAP (DP.DPC_DESC) DPC_DESC "
            sqlQry += "    FROM BloodRequestHDR RH, "
            sqlQry += "         BloodRequestDTL RD, "
            sqlQry += "         BloodComponent C, "
            sqlQry += "         BloodGroup G, "
            sqlQry += "         Patient P, "
            sqlQry += "         Doctor DR, "
            sqlQry += "         ADMNREASON R, "
            sqlQry += "         IPADMISS A, "
            sqlQry += "         BED B, "
            sqlQry += "         BloodRBCTypes T, "
            sqlQry += "         speciality SP, "
            sqlQry += "         department DP "
            ' The (+) marks make the RBC type, blood group, admission, bed, speciality and
            ' department optional. Component, patient, doctor and indication are plain joins, so a
            ' request missing any of those rows is not returned.
            sqlQry += "   WHERE     T.BRT_TYPECODE(+) = RD.BRD_TYPE "
            sqlQry += "         AND RH.BR_CODE = RD.BRD_BRCODE "
            sqlQry += "         AND RD.BRD_COMPONENT = C.BC_CODE "
            sqlQry += "         AND G.BG_CODE(+) = RH.BR_BLOODGROUP "
            sqlQry += "         AND P.PT_NO = RH.BR_PATIENTID "
            sqlQry += "         AND DR.DO_CODE = RH.BR_REQUESTEDDOCTOR "
            sqlQry += "         AND R.RS_CODE = RH.BR_INDICATION "
            sqlQry += "         AND A.IP_NO(+) = RH.BR_IPNO "
            sqlQry += "         AND B.BD_CODE(+) = A.BD_CODE "
            sqlQry += "         AND BR_CrossMatch IS NOT NULL "
            sqlQry += "         AND RH.BR_PATIENTID=? "
            sqlQry += "         AND DR.SP_CODE = SP.SP_CODE(+) "
            sqlQry += "         AND SP.DP_CODE = DP.DP_CODE(+) "
            sqlQry += "         AND RH.MH_CODE = ? "
            ' Every non-aggregated column of the SELECT is listed here, so that XMLAGG folds the
            ' detail rows into one row per request. A column added to the SELECT must also be
            ' added here.
            sqlQry += "GROUP BY RD.BRD_BRCODE, "
            sqlQry += "         RH.BR_CODE, "
            sqlQry += "         G.BGC_ALIAS, "
            sqlQry += "         RH.BR_PRETRANSFUSE, "
            sqlQry += "         RH.BR_REMARKPRETRANSFUSE, "
            sqlQry += "         RH.BR_REASONPRETRANSFUSE, "
            sqlQry += "         RH.BR_REMARKREASON, "
            sqlQry += "         RH.BR_PREGHO, "
            sqlQry += "         RH.BR_REMARKSPREGHO, "
            sqlQry += "         RH.BR_REQUESTEDDT, "
            sqlQry += "         RH.BR_REQUIREDDT, "
            sqlQry += "         RH.BR_PATIENTID, "
            sqlQry += "         P.PTC_PTNAME, "
            sqlQry += "         RH.BR_IPNO, "
            sqlQry += "         DR.DOC_NAME, "
            sqlQry += "         R.RSC_DESC, "
            sqlQry += "         RH.BR_REQUESTEDDOCTOR, "
            sqlQry += "         P.PTC_SEX, "
            sqlQry += "         A.PTN_YEARAGE, "
            sqlQry += "         A.PTN_MONTHAGE, "
            sqlQry += "         A.PTN_DAYAGE, "
            sqlQry += "         B.BDC_NO, "
            sqlQry += "         RH.BR_GROUPTESTLAB, "
            sqlQry += "         RH.BR_REQUESTTYPE, "
            sqlQry += "         RH.BR_EMERGENCY, "
            sqlQry += "         RH.BR_GROUPTESTLAB, "
            sqlQry += "         RH.BR_UNDERPROCESS, "
            sqlQry += "         RH.BR_REMARKS, "
            sqlQry += "         DP.DPC_DESC "
            ' Sorting through TO_NUMBER puts request 10 before 9 in descending order. A
            ' non-numeric BR_CODE makes the query fail, and the method then returns Nothing.
            sqlQry += "ORDER BY TO_NUMBER (RH.BR_CODE) DESC "
            oleCmd.CommandText = sqlQry
            ' OLE DB binds parameters by position, not by name. The patient number must therefore
            ' be added before the mhcode, matching the order of the placeholders.
            oleCmd.Parameters.AddWithValue("Ptno", DbValue(Ptno))
            oleCmd.Parameters.AddWithValue("mhcode", DbValue(Trim(mhcode)))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so it assumes the call runs inside a
            ' web request. Callers must tell Nothing (failure) apart from an empty table (no
            ' rows).
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the bags of one request that are still marked issued on the cross-match ('T').
    ''' SaveBloodReturn sets this flag to 'F', so a bag drops out of this list once its return is
    ''' saved.
    ''' </summary>
    Public Function GetReturnBags(ByVal Ptno As String, ByVal BrCode As String, ByVal HoCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn
            ' In Oracle, '' is NULL and DECODE treats two NULLs as equal. So a detail line with no
            ' RBC type gives the bare alias, while alias X with type Y gives "X (Y)".
            sqlQry = " SELECT DISTINCT      BLOODREQUESTDTL.BRD_COMPONENT,    bloodcomponent.BCC_ALIAS     || DECODE (bloodrbctypes.BRT_TYPENAME, "
            sqlQry += "                  '', '', "
            sqlQry += "                  ' (' || bloodrbctypes.BRT_TYPENAME || ')') "
            sqlQry += "          Component, "
            sqlQry += "       BLOODREQUESTDTL.BRD_PINTS, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_BAGNO,BLOODREQUESTDTL.BRD_BRCODE "
            sqlQry += "  FROM BLOODREQUESTHDR, "
            sqlQry += "       BLOODBANKCROSSMATCH, "
            sqlQry += "       BLOODREQUESTDTL, "
            sqlQry += "       bloodrbctypes, "
            sqlQry += "       bloodcomponent "
            sqlQry += " WHERE     BLOODBANKCROSSMATCH.BBCM_REQUESTCODE = BLOODREQUESTHDR.BR_CODE "
            sqlQry += "       AND BLOODCOMPONENT.BC_CODE(+) = BLOODREQUESTDTL.BRD_COMPONENT "
            ' Cross-match rows and detail lines are paired by component code. DISTINCT removes the
            ' repeats that this pairing can create.
            sqlQry += "       AND BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE= BLOODREQUESTDTL.BRD_COMPONENT "
            sqlQry += "       AND BLOODREQUESTDTL.BRD_BRCODE = BLOODREQUESTHDR.BR_CODE "
            sqlQry += "       AND BLOODRBCTYPES.BRT_TYPECODE(+) = BLOODREQUESTDTL.BRD_TYPE "
            sqlQry += "       AND BLOODREQUESTHDR.BR_PATIENTID = ? "
            sqlQry += "       AND BLOODBANKCROSSMATCH.BBCM_ISSUE = 'T' "
            sqlQry += "       AND BLOODREQUESTHDR.BR_CODE = ?  "
            sqlQry += "  AND BLOODREQUESTHDR.MH_CODE=? "

            oleCmd.CommandText = sqlQry
            ' The binding order is patient, request, then MH_CODE, the same order as the three
            ' placeholders.
            oleCmd.Parameters.AddWithValue("Ptno", DbValue(Ptno))
            oleCmd.Parameters.AddWithValue("BrCode", DbValue(BrCode))
            oleCmd.Parameters.AddWithValue("HoCode", DbValue(HoCode))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves each returned bag in the list inside a single transaction. For each bag it gets a
    ''' serial number, inserts the return master and detail rows, marks the stock bag 'R' and clears
    ''' the cross-match issue flag. It commits only after the last bag, so a failure on any bag
    ''' undoes all of them. Returns True on commit and False after logging any error other than the
    ''' two retried key violations. An empty list commits an empty transaction and returns True.
    ''' </summary>
    Public Function SaveBloodReturn(ByVal BloodReturnDtoList As List(Of BloodReturnDto)) As Boolean
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Try
' The retry jump lands here. Each attempt reopens the connection, begins a new transaction and
' restarts from the first bag.
Retry:
            oleConn.ConnectionString = _appSetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn
            _oleDbTrans = oleConn.BeginTransaction
            oleCmd.Transaction = _oleDbTrans
            Dim brmSlnoNo As String
            For Each BrmModel As BloodReturnDto In BloodReturnDtoList

                ' The current year is written into the SQL text, and MH_CODE is bound. The
                ' function's result becomes the serial number that links the master row to the
                ' detail row.
                sqlQry = " select f_BLOODBAGRETMAST_slno(" & Date.Now.Year & ",?) from dual"

                oleCmd.CommandText = sqlQry
                ' The command object is reused for every statement. Clearing the parameters first
                ' stops leftover values from shifting the positional binding.
                oleCmd.Parameters.Clear()
                oleCmd.Parameters.AddWithValue("MH_CODE", DbValue(BrmModel.MH_CODE))
                brmSlnoNo = CStr(oleCmd.ExecuteScalar)

                ' Dates are sent as "dd/MM/yyyy" strings formatted with InvariantCulture and
                ' parsed by to_date with the same mask. This keeps the result independent of the
                ' server's date settings and drops the time of day.
                sqlQry = " INSERT INTO BLOODBAGRETMAST (BRC_SLNO, "
                sqlQry += "                             BR_CODE, "
                sqlQry += "                             BRD_RETURNDATE, "
                sqlQry += "                             US_CODE, "
                sqlQry += "                             BRD_EDDATE, "
                sqlQry += "                             MH_CODE) "
                sqlQry += "     VALUES (?, "
                sqlQry += "             ?, "
                sqlQry += "             to_date(?,'dd/MM/yyyy'), "
                sqlQry += "             ?, "
                sqlQry += "             to_date(?,'dd/MM/yyyy'),"
                sqlQry += "             ?) "
                oleCmd.CommandText = sqlQry
                oleCmd.Parameters.Clear()
                oleCmd.Parameters.AddWithValue("BRC_SLNO", DbValue(brmSlnoNo))
                oleCmd.Parameters.AddWithValue("BR_CODE", DbValue(BrmModel.BR_CODE))
                oleCmd.Parameters.AddWithValue("BRD_RETURNDATE", BrmModel.BRD_RETURNDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                oleCmd.Parameters.AddWithValue("US_CODE", DbValue(BrmModel.US_CODE))
                oleCmd.Parameters.AddWithValue("BRD_EDDATE", BrmModel.BRD_EDDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                oleCmd.Parameters.AddWithValue("MH_CODE", DbValue(BrmModel.MH_CODE))
                oleCmd.ExecuteNonQuery()


                ' The detail row carries the same serial number as the master row just inserted.
                sqlQry = " INSERT INTO BLOODBAGRETDETL (BRC_SLNO, "
                sqlQry += "                             BC_CODE, "
                sqlQry += "                             BCSD_FINALBAGNO, "
                sqlQry += "                             BRC_STATUS, "
                sqlQry += "                             BRC_REMARKS, "
                sqlQry += "                             BRN_FFPTHAWINGHR, "
                sqlQry += "                            BRN_FFPTHAWINGMIN, "
                sqlQry += "                            BRN_WASTAGEQTY ) "
                sqlQry += "     VALUES (?, "
                sqlQry += "             ?, "
                sqlQry += "             ?, "
                sqlQry += "             ?, "
                sqlQry += "             ?, "
                sqlQry += "             ?, "
                sqlQry += "             ?, "
                sqlQry += "             ?) "
                oleCmd.CommandText = sqlQry
                oleCmd.Parameters.Clear()
                oleCmd.Parameters.AddWithValue("BRC_SLNO", DbValue(brmSlnoNo))
                ' BC_CODE receives the request code. GetBloodReturnData depends on this when it
                ' joins BLOODBAGRETDETL.BC_CODE to BLOODBAGRETMAST.BR_CODE.
                oleCmd.Parameters.AddWithValue("BC_CODE", DbValue(BrmModel.BR_CODE))
                oleCmd.Parameters.AddWithValue("BCSD_FINALBAGNO", DbValue(BrmModel.BCSD_FINALBAGNO))
                oleCmd.Parameters.AddWithValue("BRC_STATUS", DbValue(BrmModel.BRC_STATUS))
                oleCmd.Parameters.AddWithValue("BRC_REMARKS", DbValue(BrmModel.BRC_REMARKS))
                oleCmd.Parameters.AddWithValue("BRN_FFPTHAWINGHR", DbValue(BrmModel.BRN_FFPTHAWINGHR))
                oleCmd.Parameters.AddWithValue("BRN_FFPTHAWINGMIN", DbValue(BrmModel.BRN_FFPTHAWINGMIN))
                oleCmd.Parameters.AddWithValue("BRN_WASTAGEQTY", CStr(BrmModel.BRN_WASTAGEQTY))
                oleCmd.ExecuteNonQuery()

                ' Marks every stock row with this final bag number as 'R'.
                sqlQry = " update BLOODCOMPONENTSTOCKDETAIL set BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS='R' where  BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO=? "
                oleCmd.CommandText = sqlQry
                oleCmd.Parameters.Clear()
                oleCmd.Parameters.AddWithValue("BCSD_FINALBAGNO", DbValue(BrmModel.BCSD_FINALBAGNO))
                oleCmd.ExecuteNonQuery()

                ' Only the cross-match row for this bag on this request is set to 'F'. Other
                ' requests that used the same bag number keep their flag.
                sqlQry = " update BLOODBANKCROSSMATCH set BLOODBANKCROSSMATCH.BBCM_ISSUE='F' where BLOODBANKCROSSMATCH.BBCM_BAGNO=? and BLOODBANKCROSSMATCH.BBCM_REQUESTCODE=? "
                oleCmd.CommandText = sqlQry
                oleCmd.Parameters.Clear()
                oleCmd.Parameters.AddWithValue("BBCM_BAGNO", DbValue(BrmModel.BCSD_FINALBAGNO))
                oleCmd.Parameters.AddWithValue("BBCM_REQUESTCODE", DbValue(BrmModel.BR_CODE))
                oleCmd.ExecuteNonQuery()

            Next
            ' The commit happens only once all bags have gone through, so the save is
            ' all-or-nothing.
            _oleDbTrans.Commit()
            oleConn.Close()
            Return True

        Catch ex As Exception
            ' After a commit or rollback the transaction's Connection becomes Nothing. The check
            ' therefore avoids a second rollback, and it also covers the case where no transaction
            ' was started.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            ' Retrying is decided by finding the constraint names in the message text, so renaming
            ' either constraint stops the retry. After the rollback no rows of the attempt remain,
            ' and the jump redoes the whole list with freshly drawn serial numbers.
            If ex.Message.Contains("PK_BLOODBAGRETMAST") Then
                oleConn.Close()
                GoTo Retry
            ElseIf ex.Message.Contains("UK_BLOODBAGRETDETL") Then
                oleConn.Close()
                GoTo Retry
            Else

                ' Any other error is logged the same way as in the readers, and False tells the
                ' caller that nothing was saved.
                _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            End If
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the cross-matched bags of one request for printing. Each row holds component, bag
    ''' volume, entry and issue dates, pint number, the processing technician and the requesting
    ''' user's alias. Dates are formatted as text in SQL, using a 12-hour clock with an AM/PM
    ''' marker.
    ''' </summary>
    Public Function GetPrintData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn

            sqlQry = "SELECT bloodcomponent.BCC_ALIAS, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE,BloodComponentStockDetail.BCSD_BLOODVOLUME, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_COMPONENTTYPE,BLOODBANKCROSSMATCH.BBCM_BAGNO, "
            sqlQry += "       TO_CHAR (BLOODBANKCROSSMATCH.BBCM_ENTDATE, 'dd/MM/yyyy') BBCM_ENTDATE, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_PINTNO,LABTECHNICIAN.LTC_DESC RECBY, "
            sqlQry += "       BLOODREQUESTHDR.BR_USERCODE BreqstUsCode, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_USERCODE CrmtchUscode, "
            sqlQry += "       TO_CHAR (BLOODREQUESTHDR.BR_REQUESTEDDT, 'dd/MM/yyyy hh:mi AM') BR_REQUESTEDDT, "
            sqlQry += "       TO_CHAR (BLOODBANKCROSSMATCH.BBCM_PROCESSEDDATE, 'dd/MM/yyyy hh:mi AM') ISSUEDDATE, "
            sqlQry += "       USERS.USC_ALIAS, "
            sqlQry += "       BLOODREQUESTDTL.BRD_COMPONENT, "
            sqlQry += "       bloodcomponent.BCC_ALIAS "
            sqlQry += "       || DECODE (bloodrbctypes.BRT_TYPENAME, "
            sqlQry += "                  '', '', "
            sqlQry += "                  ' (' || bloodrbctypes.BRT_TYPENAME || ')') "
            sqlQry += "          Component "
            sqlQry += "  FROM BLOODBANKCROSSMATCH, "
            sqlQry += "       BLOODCOMPONENT, "
            sqlQry += "       BLOODREQUESTHDR, "
            sqlQry += "       bloodrbctypes, "
            sqlQry += "       BLOODREQUESTDTL,LABTECHNICIAN,BloodComponentStockDetail, "
            sqlQry += "       users "
            sqlQry += " WHERE     BLOODBANKCROSSMATCH.BBCM_REQUESTCODE = ? "
            ' Cross-match rows and request detail lines meet through the component table, since
            ' both must equal BC_CODE. Technician, stock detail and user are plain joins, so a bag
            ' missing any of them is left out.
            sqlQry += "       AND BLOODCOMPONENT.BC_CODE(+) = BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE "
            sqlQry += "       AND BLOODBANKCROSSMATCH.BBCM_REQUESTCODE = BLOODREQUESTHDR.BR_CODE "
            sqlQry += "       AND BLOODREQUESTDTL.BRD_BRCODE = BLOODREQUESTHDR.BR_CODE "
            sqlQry += "   and LABTECHNICIAN.LT_CODE= BLOODBANKCROSSMATCH.BBCM_PROCESSEDBY"
            sqlQry += "     and BloodComponentStockDetail.BCSD_FINALBAGNO =  BLOODBANKCROSSMATCH.BBCM_BAGNO"
            sqlQry += "       AND BLOODRBCTYPES.BRT_TYPECODE(+) = BLOODREQUESTDTL.BRD_TYPE "
            sqlQry += "       AND BLOODCOMPONENT.BC_CODE = BLOODREQUESTDTL.BRD_COMPONENT "
            sqlQry += "       AND USERS.US_CODE = BLOODREQUESTHDR.BR_USERCODE "
            sqlQry += "  AND BLOODREQUESTHDR.MH_CODE=? "

            oleCmd.CommandText = sqlQry
            ' The request code binds to the first placeholder and MH_CODE to the last.
            oleCmd.Parameters.AddWithValue("BrCode", DbValue(BrCode))
            oleCmd.Parameters.AddWithValue("HoCode", DbValue(HoCode))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like GetPrintData, but each bag is joined to the transfusion notes of the same request by
    ''' bag number. Each row adds the note's serial number, start and end times, and notes. TFN_SLNO
    ''' is the key that GetBloodSymptoms takes.
    ''' </summary>
    Public Function GetTransfusionPrintData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn

            sqlQry = "  select bloodcomponent.BCC_ALIAS,BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE,BLOODBANKCROSSMATCH.BBCM_COMPONENTTYPE, to_char(BLOODBANKCROSSMATCH.BBCM_ENTDATE,'dd/MM/yyyy') BBCM_ENTDATE,TRANSFUSIONNOTE.TFN_SLNO,"
            sqlQry += "BLOODBANKCROSSMATCH.BBCM_PINTNO,BLOODBANKCROSSMATCH.BBCM_USERCODE CrmtchUscode,TRANSFUSIONNOTE.TFC_FINALBAGNO,  "
            ' The start and end times use a 12-hour clock with an AM/PM marker, while the entry
            ' dates carry the day only.
            sqlQry += " to_char(TRANSFUSIONNOTE.TFD_ENTDATE,'dd/MM/yyyy') TFD_ENTDATE,to_char(TRANSFUSIONNOTE.TFD_STARTTIME,'dd/MM/yyyy hh:mi AM') TFD_STARTTIME,to_char(TRANSFUSIONNOTE.TFD_ENDTIME,'dd/MM/yyyy hh:mi AM') TFD_ENDTIME,TRANSFUSIONNOTE.TFC_NOTES,USERS.USC_ALIAS,  "
            sqlQry += "BLOODREQUESTDTL.BRD_COMPONENT,    bloodcomponent.BCC_ALIAS     || DECODE (bloodrbctypes.BRT_TYPENAME,   "
            sqlQry += "                  '', '',   "

            sqlQry += "                  ' (' || bloodrbctypes.BRT_TYPENAME || ')')   "
            sqlQry += "          Component  "
            sqlQry += "  "
            sqlQry += "from BLOODBANKCROSSMATCH,BLOODCOMPONENT,BLOODREQUESTHDR,TRANSFUSIONNOTE,bloodrbctypes,BLOODREQUESTDTL,users  "
            sqlQry += "where BLOODBANKCROSSMATCH.BBCM_REQUESTCODE=? "
            sqlQry += "   AND BLOODCOMPONENT.BC_CODE(+)=BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE  "
            sqlQry += "   AND BLOODBANKCROSSMATCH.BBCM_REQUESTCODE = BLOODREQUESTHDR.BR_CODE   "
            sqlQry += "   AND BLOODBANKCROSSMATCH.BBCM_BAGNO=TRANSFUSIONNOTE.TFC_FINALBAGNO(+)  "
            sqlQry += "          AND BLOODREQUESTDTL.BRD_BRCODE = BLOODREQUESTHDR.BR_CODE   "
            sqlQry += "       AND BLOODRBCTYPES.BRT_TYPECODE(+) = BLOODREQUESTDTL.BRD_TYPE   "
            sqlQry += "        AND BLOODCOMPONENT.BC_CODE = BLOODREQUESTDTL.BRD_COMPONENT   "
            sqlQry += "   AND USERS.US_CODE=BLOODREQUESTHDR.BR_USERCODE  "
            sqlQry += "   AND TRANSFUSIONNOTE.BR_CODE=BLOODBANKCROSSMATCH.BBCM_REQUESTCODE "
            sqlQry += "  AND BLOODREQUESTHDR.MH_CODE=? "
            oleCmd.CommandText = sqlQry
            oleCmd.Parameters.AddWithValue("BrCode", DbValue(BrCode))
            oleCmd.Parameters.AddWithValue("HoCode", DbValue(HoCode))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the saved return records of one request. It joins each master row to its detail rows
    ''' by serial number and to the cross-match by bag number, and adds the technician, requesting
    ''' user and component description. DISTINCT removes repeats caused by the request having
    ''' several detail lines.
    ''' </summary>
    Public Function GetBloodReturnData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn

            sqlQry = "SELECT distinct BLOODBAGRETDETL.BRC_REMARKS, "
            sqlQry += "       TO_CHAR (BLOODBAGRETMAST.BRD_RETURNDATE, 'dd/MM/yyyy') BRD_RETURNDATE, "
            sqlQry += "       BLOODBAGRETMAST.US_CODE ReturnUsCode, "
            sqlQry += "       BLOODBAGRETDETL.BRC_STATUS, "
            sqlQry += "       BLOODBAGRETDETL.BRN_FFPTHAWINGHR, "
            sqlQry += "       BLOODBAGRETDETL.BRN_FFPTHAWINGMIN,BLOODBAGRETDETL.BRC_RECVDREMARKS, "
            sqlQry += "       BLOODBANKCROSSMATCH.BBCM_BAGNO, "
            sqlQry += "        LABTECHNICIAN.LTC_DESC RECBY,"
            sqlQry += "       USERS.USC_ALIAS, "
            sqlQry += "       bloodcomponent.BCC_ALIAS "
            sqlQry += "       || DECODE (bloodrbctypes.BRT_TYPENAME, "
            sqlQry += "                  '', '', "
            sqlQry += "                  ' (' || bloodrbctypes.BRT_TYPENAME || ')') "
            sqlQry += "          Component "
            sqlQry += "  FROM BLOODBAGRETMAST, "
            sqlQry += "       BLOODBAGRETDETL, "
            sqlQry += "       BLOODBANKCROSSMATCH, "
            sqlQry += "       BLOODREQUESTHDR, "
            sqlQry += "       users, "
            sqlQry += "       BLOODREQUESTDTL, "
            sqlQry += "       bloodcomponent, "
            sqlQry += "       bloodrbctypes,LABTECHNICIAN  "
            sqlQry += " WHERE     BLOODBAGRETMAST.BR_CODE = ? "
            sqlQry += "       AND BLOODBAGRETMAST.brc_slno = BLOODBAGRETDETL.brc_slno "
            ' This join works because SaveBloodReturn stores the request code in the detail row's
            ' BC_CODE.
            sqlQry += "       AND BLOODBAGRETDETL.BC_CODE = BLOODBAGRETMAST.BR_CODE "
            sqlQry += "       AND BLOODBAGRETDETL.BCSD_FINALBAGNO = BLOODBANKCROSSMATCH.BBCM_BAGNO "
            sqlQry += "       AND BLOODREQUESTHDR.BR_CODE = BLOODBAGRETMAST.BR_CODE "
            ' This is a plain join, so a detail row whose LT_CODE has no technician row is not
            ' returned.
            sqlQry += "       AND LABTECHNICIAN.LT_CODE = BLOODBAGRETDETL.LT_CODE"
            sqlQry += "       AND USERS.US_CODE = BLOODREQUESTHDR.BR_USERCODE "
            sqlQry += "       AND BLOODREQUESTDTL.BRD_BRCODE = BLOODREQUESTHDR.BR_CODE "
            sqlQry += "       AND BLOODREQUESTDTL.BRD_COMPONENT = "
            sqlQry += "              BLOODBANKCROSSMATCH.BBCM_COMPONENTCODE "
            sqlQry += "       AND BLOODCOMPONENT.BC_CODE = BLOODREQUESTDTL.BRD_COMPONENT "
            sqlQry += "       AND BLOODRBCTYPES.BRT_TYPECODE(+) = BLOODREQUESTDTL.BRD_TYPE "
            sqlQry += "  AND BLOODREQUESTHDR.MH_CODE=? "
            oleCmd.CommandText = sqlQry
            oleCmd.Parameters.AddWithValue("BrCode", DbValue(BrCode))
            oleCmd.Parameters.AddWithValue("HoCode", DbValue(HoCode))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient, admission and bed for the patient on one request. Admission and bed are
    ''' plain joins on the patient number, so a patient with several admissions gives one row per
    ''' admission, and one with none gives no rows.
    ''' </summary>
    Public Function GetBloodReturnPatientData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn
            sqlQry = " select  "
            ' Unlike GetIssuedRequests, zero parts are kept here. For example, 34, 0 and 5 gives
            ' "34 Y / 0 M /  5  D ".
            sqlQry += "PATIENT.PT_NO,IPADMISS.IP_NO,PATIENT.PTC_PTNAME,PATIENT.PTN_YEARAGE || ' Y / ' || PATIENT.PTN_MONTHAGE || ' M /  ' || PATIENT.PTN_DAYAGE || '  D ' Age, "
            sqlQry += "PATIENT.PTC_SEX,IPADMISS.BD_CODE,BED.BDC_NO "
            sqlQry += "from  "
            sqlQry += "patient,ipadmiss,BLOODREQUESTHDR,bed "
            sqlQry += "where "
            sqlQry += "BLOODREQUESTHDR.BR_CODE=? "
            sqlQry += "and BLOODREQUESTHDR.BR_PATIENTID=PATIENT.PT_NO "
            sqlQry += "and PATIENT.PT_NO=IPADMISS.PT_NO "
            sqlQry += "and BED.BD_CODE=IPADMISS.BD_CODE "
            sqlQry += "  AND BLOODREQUESTHDR.MH_CODE=? "
            oleCmd.CommandText = sqlQry
            oleCmd.Parameters.AddWithValue("BrCode", DbValue(BrCode))
            oleCmd.Parameters.AddWithValue("HoCode", DbValue(HoCode))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the recorded answers for one transfusion note serial number, limited to the symptom
    ''' whose description equals Question exactly.
    ''' </summary>
    Public Function GetBloodSymptoms(ByVal TfnSlno As String, ByVal Question As String) As DataTable
        Dim appsetting As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim sqlQry As String = ""
        Dim dt As New DataTable
        Try
            oleConn.ConnectionString = appsetting.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn

            sqlQry = "SELECT TRANSFUSIONSYMPTOMS.SS_CODE, "
            sqlQry += "       TRANSFUSIONSYMPTOMS.SSC_ANSWER, "
            sqlQry += "       SYMPTOMSMASTER.SSC_DESC "
            sqlQry += "  FROM transfusionsymptoms, symptomsmaster "
            sqlQry += " WHERE     TRANSFUSIONSYMPTOMS.SS_CODE = SYMPTOMSMASTER.SS_CODE "
            sqlQry += "       AND SYMPTOMSMASTER.SSC_DESC = ?"
            sqlQry += "       AND TRANSFUSIONSYMPTOMS.TFN_SLNO = ? "

            oleCmd.CommandText = sqlQry
            ' Question is bound first because the description placeholder comes before the serial
            ' number one in the SQL, even though the method signature lists the serial number
            ' first.
            oleCmd.Parameters.AddWithValue("Question", DbValue(Question))
            oleCmd.Parameters.AddWithValue("TfnSlno", DbValue(TfnSlno))
            Using dr As OleDbDataReader = oleCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function
End Class
