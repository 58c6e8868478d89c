' Reads and writes clinic visit data for claims: earlier visits of a patient, blood pressure
' readings, and the doctor and patient behind a bill identifier. Each public method opens its own
' OleDb connection from AppSettings and builds SQL with positional "?" parameters. Where a
' hospital flag is "Y" (the session CentralHospital value, the GetMultihosp result or the hosmulti
' argument), it adds a filter on the session HoCode. On any exception it logs through
' SaveTextToFile and returns a fallback value instead of throwing. The methods share no fields;
' they share only the session values and the clinical-user prefix from AppSettings.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls



Partial Public Class EClaimDAL
    Inherits Page
    ''' <summary>
    ''' Returns every visit of patient ptno except vscslno, newest serial first, with each serial
    ''' passed through Nvl so a null serial reads as 0. Returns Nothing when opening the connection
    ''' or running the query throws, so callers must check for Nothing before reading rows.
    ''' </summary>
    Public Function PreviousVisit(ByVal ptno As String, ByVal vscslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim olcmd As New OleDbCommand
        Dim olcon As New OleDbConnection
        Dim dt As New Datatable
        Dim qry_str As String
        Dim qry_centralho, Mulltihosp As String
        Dim centerho As String = ""
        qry_centralho = ""
        qry_str = ""
        Mulltihosp = GetMultihosp()
        Try
            olcon.ConnectionString = objAppSettings.GetConnectionString()
            olcon.Open()
            olcmd.Connection = olcon
            ' The session value is compared to "Y" below; any other value, or a missing one,
            ' leaves the visits of all hospitals in the result.
            qry_centralho = HttpContext.Current.Session("CentralHospital")

            qry_str = "Select Nvl(visitdetl.vsc_slno,0) vscslno,do_code From visitdetl Where visitdetl.vsc_slno <>  ? and visitdetl.pt_no=?  "
            ' OleDb binds "?" markers by position, not by name, so the values must be added in the
            ' same order as the markers appear: vsc_slno first, then pt_no, then mh_code if
            ' present. A Nothing argument is sent as an empty string rather than as a null
            ' parameter.
            olcmd.Parameters.AddWithValue("?", If(vscslno, ""))
            olcmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' The mh_code marker is appended after the two fixed markers, which keeps it last in
            ' both the text and the parameter list.
            If qry_centralho = "Y" Then
                qry_str = qry_str & " and visitdetl.mh_code=? "
                olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            ' The ORDER BY goes on only after every optional filter, because a WHERE condition
            ' cannot follow it.
            qry_str = qry_str & " order by vscslno desc "
            olcmd.CommandText = qry_str
            Using reader As OleDbDataReader = olcmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs on success, on error and after the Return inside Try, so the
            ' connection is released on every path.
            olcmd.Dispose()
            olcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes systolic (bps) and diastolic (bpd) pressure for a visit into the first table that
    ''' already holds a row for vscslno and ptno: nurse_assessment first, then oppatientconsult. It
    ''' never inserts a row. It returns False when neither table has a matching row or when any step
    ''' throws, and True once the update has run, whatever number of rows it changed.
    ''' </summary>
    Public Function SaveVitals(ByVal ptno As String, ByVal vscslno As String, ByVal bps As String, ByVal bpd As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim olcmd As New OleDbCommand
        Dim olcon As New OleDbConnection
        Dim dt As New Datatable
        Dim qry_str As String
        Dim qry_centralho, Mulltihosp, clin_user As String
        Dim centerho As String = ""
        qry_str = ""
        qry_centralho = ""
        Mulltihosp = GetMultihosp()
        clin_user = ""
        Try
            olcon.ConnectionString = objAppSettings.GetConnectionString()
            olcon.Open()
            olcmd.Connection = olcon
            qry_centralho = HttpContext.Current.Session("CentralHospital")
            ' The clinical-user prefix from AppSettings is pasted in front of each table name, so
            ' it takes part in the SQL text itself rather than being passed as a parameter.
            clin_user = objAppSettings.GetClinicalUser()

            qry_str = "Select OPn_SBp,OPn_DBp from " & clin_user & " nurse_assessment where vsc_slno=?  and pt_no=? "
            olcmd.Parameters.AddWithValue("?", If(vscslno, ""))
            olcmd.Parameters.AddWithValue("?", If(ptno, ""))
            If qry_centralho = "Y" Then
                qry_str = qry_str & " AND NAC_MHCODE=?"
                olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If


            olcmd.CommandText = qry_str
            Using reader As OleDbDataReader = olcmd.ExecuteReader
                dt.Load(reader)
            End Using
            ' Any matching nurse-assessment row sends the update there, and the consult table is
            ' then neither read nor written.
            If dt.Rows.Count > 0 Then
                ' The parameters of the SELECT are cleared so the UPDATE starts from its own list:
                ' the two pressures, then the visit and patient keys, then the optional hospital
                ' code, in marker order.
                olcmd.Parameters.Clear()
                qry_str = "update " & clin_user & " nurse_assessment  set OPn_SBp=?,OPn_DBp=?   where vsc_slno=?  and pt_no=?   "
                olcmd.Parameters.AddWithValue("?", If(bps, ""))
                olcmd.Parameters.AddWithValue("?", If(bpd, ""))
                olcmd.Parameters.AddWithValue("?", If(vscslno, ""))
                olcmd.Parameters.AddWithValue("?", If(ptno, ""))
                If qry_centralho = "Y" Then
                    qry_str = qry_str & " AND NAC_MHCODE=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            Else
                ' The reader for the nurse-assessment SELECT has been closed by its Using block,
                ' so the same command and connection can run the consult lookup.
                olcmd.Parameters.Clear()
                qry_str = "select opn_sbp, opn_dbp From " & clin_user & "oppatientconsult where  VSC_SLNO=? and pt_no=? "
                olcmd.Parameters.AddWithValue("?", If(vscslno, ""))
                olcmd.Parameters.AddWithValue("?", If(ptno, ""))
                If qry_centralho = "Y" Then
                    qry_str = qry_str & " AND OPC_MHCODE=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
                olcmd.CommandText = qry_str
                ' dt is reused here; it had no rows, so the row count checked next comes from the
                ' consult query alone.
                Using reader As OleDbDataReader = olcmd.ExecuteReader
                    dt.Load(reader)
                End Using
                If dt.Rows.Count > 0 Then
                    olcmd.Parameters.Clear()
                    qry_str = "update " & clin_user & " oppatientconsult  set OPn_SBp=?,OPn_DBp=?   where vsc_slno=?  and pt_no=?   "
                    olcmd.Parameters.AddWithValue("?", If(bps, ""))
                    olcmd.Parameters.AddWithValue("?", If(bpd, ""))
                    olcmd.Parameters.AddWithValue("?", If(vscslno, ""))
                    olcmd.Parameters.AddWithValue("?", If(ptno, ""))
                    If qry_centralho = "Y" Then
                        qry_str = qry_str & " AND OPC_MHCODE=?"
                        olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                    End If
                Else
                    ' Returning here skips the shared ExecuteNonQuery below, so no write happens
                    ' for a visit found in neither table.
                    Return False
                End If
            End If
          

            ' Both branches leave only the UPDATE text and its parameters prepared, so this single
            ' execution point serves either table.
            olcmd.CommandText = qry_str
           
            olcmd.ExecuteNonQuery()
            
           
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            olcmd.Dispose()
            olcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the doctor name, in initcap form, for the bill that billId identifies. Returns an
    ''' empty string when no row matches, when the prefix is unknown, when billId has fewer than
    ''' four parts or when the query throws.
    ''' </summary>
    Public Function GetDoctorname(ByVal billId As String) As String
        Dim objAppSettings As New AppSettings
        Dim olcmd As New OleDbCommand
        Dim olcon As New OleDbConnection
        Dim dt As New Datatable
        Dim qry_str As String = ""
        Dim qry_centralho, Mulltihosp, str(), gettext As String
        Dim centerho As String
        centerho = ""
        Mulltihosp = GetMultihosp()
        gettext = billId
        ' The split happens before Try, so a Nothing billId raises an exception to the caller
        ' instead of being logged. Parts 0, 2 and 3 are used; part 1 is ignored.
        str = gettext.Split("-")
        Try

            olcon.ConnectionString = objAppSettings.GetConnectionString()
            olcon.Open()
            olcmd.Connection = olcon
            ' Part 0 selects the bill table: OPC opbillmast, OPR receiptmast, BIL billmast, PBL
            ' pbillmast, IPC disbillmast. Any other prefix leaves the command text empty, so
            ' executing it fails and the Catch returns "".
            If str(0) = "OPC" Then
                ' For example, "BIL-x-ABCD-123" would bind bm_no to "123" and compare "ABCD" with
                ' the first four characters of bmc_slno; part 3 is always bound first because its
                ' marker comes first.
                qry_str = "Select initcap(Doc_Name) docname from opbillmast,doctor where op_no=? and substr(opbillmast.opc_slno,1,4)=? and opbillmast.do_code=doctor.do_code "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                ' Unlike PreviousVisit, the hospital filter here depends on the GetMultihosp
                ' result, not on the session CentralHospital flag.
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and opbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "OPR" Then
                qry_str = "Select initcap(Doc_Name) docname from receiptmast,doctor where rp_no=? and substr(receiptmast.rpc_slno,1,4)=? and receiptmast.do_code=doctor.do_code "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and receiptmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "BIL" Then
                qry_str = "Select initcap(Doc_Name) docname from billmast,doctor where bm_no=? and substr(billmast.bmc_slno,1,4)=? and billmast.do_code=doctor.do_code "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and billmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "PBL" Then
                qry_str = "Select initcap(Doc_Name) docname from pbillmast,doctor where bm_no=? and substr(pbillmast.bmc_slno,1,4)=? and pbillmast.do_code=doctor.do_code "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and pbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "IPC" Then
                qry_str = "Select initcap(Doc_Name) docname from disbillmast,doctor where dm_no=? and substr(disbillmast.dmc_slno,1,4)=? and disbillmast.do_code=doctor.do_code "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and disbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            End If


            olcmd.CommandText = qry_str
            Using reader As OleDbDataReader = olcmd.ExecuteReader
                dt.Load(reader)
            End Using
            ' Only the first column of the first row is read, so if several rows match, the name
            ' returned depends on the order in which the database returns them.
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)(0).ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            olcmd.Dispose()
            olcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the patient behind a bill identifier with the same prefix dispatch and part layout
    ''' as GetDoctorname. It returns a table with the initcap patient name (ptcname) and pt_no. The
    ''' table is empty when no bill matches.
    ''' </summary>
    Public Function GetPatientDetails(ByVal billId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim olcmd As New OleDbCommand
        Dim olcon As New OleDbConnection
        Dim dt As New Datatable
        Dim qry_str As String = ""
        Dim qry_centralho, Mulltihosp, str(), gettext As String
        Dim centerho As String
        centerho = ""
        Mulltihosp = GetMultihosp()
        gettext = billId
        str = gettext.Split("-")
        Try

            olcon.ConnectionString = objAppSettings.GetConnectionString()
            olcon.Open()
            olcmd.Connection = olcon
            ' Apart from the joined patient table and the selected columns, each branch repeats
            ' GetDoctorname's filters and parameter order, so a change to the bill format must be
            ' made in both methods.
            If str(0) = "OPC" Then
                qry_str = "Select initcap(PTC_PTNAME) ptcname,patient.pt_no from opbillmast,patient where op_no=? and substr(opbillmast.opc_slno,1,4)=? and opbillmast.pt_no=patient.pt_no "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and opbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "OPR" Then
                qry_str = "Select initcap(PTC_PTNAME) ptcname,patient.pt_no from receiptmast,patient where rp_no=? and substr(receiptmast.rpc_slno,1,4)=? and receiptmast.pt_no=patient.pt_no "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and receiptmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "BIL" Then
                qry_str = "Select initcap(PTC_PTNAME) ptcname,patient.pt_no from billmast,patient where bm_no=? and substr(billmast.bmc_slno,1,4)=? and billmast.pt_no=patient.pt_no "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and billmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "PBL" Then
                qry_str = "Select initcap(PTC_PTNAME) ptcname,patient.pt_no from pbillmast,patient where bm_no=? and substr(pbillmast.bmc_slno,1,4)=? and pbillmast.pt_no=patient.pt_no "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and pbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            ElseIf str(0) = "IPC" Then
                qry_str = "Select initcap(PTC_PTNAME) ptcname,patient.pt_no from disbillmast,patient where dm_no=? and substr(disbillmast.dmc_slno,1,4)=? and disbillmast.pt_no=patient.pt_no "
                olcmd.Parameters.AddWithValue("?", str(3))
                olcmd.Parameters.AddWithValue("?", str(2))
                If Mulltihosp = "Y" Then
                    qry_str = qry_str & " and disbillmast.mh_code=?"
                    olcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                End If
            End If

            olcmd.CommandText = qry_str
            Using reader As OleDbDataReader = olcmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            ' This Catch has no Return, so after logging, the function reaches its end and returns
            ' Nothing; callers must handle both Nothing and an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            olcmd.Dispose()
            olcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when usable blood pressure readings exist for the visit. It also returns True
    ''' when none exist, provided none of the visit's diagnoses by doCode appears in
    ''' Eclaim_ICDgrpdetl. It returns False when readings are missing and such a diagnosis exists,
    ''' or when any step throws.
    ''' </summary>
    Public Function GetVitals(ByVal vscSlno As String, ByVal doCode As String, Optional ByVal hosmulti As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim olCmd As New OleDbCommand
        Dim olCon As New OleDbConnection
        Dim dt, dt1 As New DataTable
        Dim str As String = ""
        Dim icdcode As String = ""
        Dim clinuser As String = ""

        Try
            clinuser = objAppSettings.GetClinicalUser()
            olCon.ConnectionString = objAppSettings.GetConnectionString()
            olCon.Open()
            olCmd.Connection = olCon
            ' A single query against dual returns one value, vitals. It reads the highest na_code
            ' among the visit's nurse assessments where both pressures are nonzero. If no such row
            ' exists, the MAX is null and DECODE matches it against the '' literal, since Oracle
            ' treats an empty string as null. The result is then the count of consult rows with
            ' both pressures nonzero; otherwise the result is the constant 1.
            str += "SELECT DECODE( "
            str += "  (SELECT MAX(na_code) nacode FROM " & clinuser & " nurse_assessment WHERE VSC_SLNO= ? "
            olCmd.Parameters.AddWithValue("?", If(vscSlno, ""))
            str += "  AND OPn_DBp                                                                       <>0 "
            str += "  AND OPn_SBp                                                                       <>0 "
            ' hosmulti is an optional argument that defaults to "", so callers that omit it get no
            ' hospital filter on either subquery.
            If hosmulti = "Y" Then
                str = str + " AND NAC_MHCODE=? "
                olCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            str += "  ),'', "
            str += "  (SELECT COUNT(*) "
            str += "  FROM " & clinuser & "oppatientconsult "
            str += "  WHERE VSC_SLNO=? "
            ' The visit serial is bound a second time for the marker in the consult subquery;
            ' parameters follow marker order, so the order is serial, hospital code, serial,
            ' hospital code.
            olCmd.Parameters.AddWithValue("?", If(vscSlno, ""))
            str += "  AND OPn_DBp  <>0 "
            str += "  AND OPn_SBp  <>0 "
            If hosmulti = "Y" Then
                str = str + " AND OPC_MHCODE=?"
                olCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            str += "  ),1)vitals "
            str += "FROM dual"
            olCmd.CommandText = str

            Using reader As OleDbDataReader = olCmd.ExecuteReader
                dt.Load(reader)
            End Using
            ' A query on dual yields one row, so this branch is the normal path; if it were
            ' skipped, the function would reach its end and return False, the Boolean default.
            If dt.Rows.Count > 0 Then
                ' Val turns the DECODE result into a number. A value of 0 means there is no
                ' nurse-assessment reading and no consult row with both pressures nonzero.
                If Val(dt.Rows(0)(0).ToString) = 0 Then
                    olCmd.Parameters.Clear()
                    ' Counts the entries in Eclaim_ICDgrpdetl whose IC_CODE is among the ICD codes
                    ' this doctor recorded for the visit; the prefixed Opdiagnosis table is
                    ' filtered on both vsc_slno and do_code.
                    str = "SELECT COUNT(*) COUNT "
                    str += "FROM Eclaim_ICDgrpdetl "
                    str += "WHERE Eclaim_ICDgrpdetl.IC_CODE IN "
                    str += "  (SELECT Icd_Code "
                    str += "  FROM " & clinuser & "Opdiagnosis Opd "
                    str += "  WHERE Opd.Vsc_Slno =  ? "
                    olCmd.Parameters.AddWithValue("?", If(vscSlno, ""))
                    str += "  AND Opd.Do_Code    = ? "
                    olCmd.Parameters.AddWithValue("?", If(doCode, ""))
                    str += "  )"
                    olCmd.CommandText = str
                    Using reader As OleDbDataReader = olCmd.ExecuteReader
                        dt1.Load(reader)
                    End Using
                    ' Worked case: no readings in either table gives a vitals value of 0; if one
                    ' of the visit's ICD codes appears in Eclaim_ICDgrpdetl, the count is 1 and
                    ' the result is False, and with no such code the count is 0 and the result is
                    ' True.
                    If Val(dt1.Rows(0)(0).ToString) > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    ' Any nonzero vitals value means either the nurse assessment or at least one
                    ' consult row carries both pressures, so the diagnosis check is skipped.
                    Return True
                End If
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            olCmd.Dispose()
            olCon.Dispose()
        End Try
    End Function

End Class
