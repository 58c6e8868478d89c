' Data-access methods on the partial OpConsultDAL class read and change outpatient consultation
' records through OLE DB: insurance claim documents attached to a visit, appointment notes, visit
' requests, earlier "other advice" entries, the reconsult flag, the being-seen time, the MLC flag
' and a patient's first and last visit dates. Each method opens its own connection from the
' AppSettings connection string, builds SQL with positional "?" parameters, and either loads the
' reader into a DataTable or runs a non-query. Several queries limit rows to the hospital code
' held in the web session under "HoCode", so those methods need a live HttpContext. On an
' exception each method logs through SaveTextToFile and returns a failure value (Nothing, False,
' "Failed" or "F") rather than rethrowing, and each disposes its command and connection in
' Finally.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.EntityObjects

Imports System.Web
Imports System.IO
Imports System.Web.HttpContext

Partial Public Class OpConsultDAL

#Region "Functions for temporary save / update/delete/Load operations for insurance claim forms..."

    ''' <summary>
    ''' Returns the file name (aliased FILENAME) and PDD_DATE of the insurance documents for one
    ''' patient visit. Two queries run in turn on one command and one DataTable: the first finds the
    ''' session hospital's claim ID code, and the second uses that code to filter PATDOCUMENTDETL.
    ''' </summary>
    Public Function GetInsClaimFormList(ByVal ptNo As String, ByVal vscSlno As String) As System.Data.DataTable

        Dim objAppSettings As New AppSettings
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim isInsuranceExists As String
        Dim sSql As String = ""
        Dim sResult As String = ""
        Dim dtData As New DataTable

        Try
            oleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' Only the first row's INC_CLAIMIDCODE is used, even if the hospital has several
            ' INSURANCEPARAM rows.
            sSql = "SELECT INC_CLAIMIDCODE from INSURANCEPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oleDbCommand.CommandText = sSql
            Using oleDbReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtData.Load(oleDbReader)
            End Using

            ' When the hospital has no INSURANCEPARAM row, the code stays an empty string and the
            ' second query still runs with it.
            isInsuranceExists = ""
            If dtData.Rows.Count > 0 Then
                isInsuranceExists = dtData.Rows(0)("INC_CLAIMIDCODE").ToString()
            End If
            ' Reset drops both rows and columns. Without it, the second Load would merge its
            ' FILENAME and PDD_DATE rows into the table that still holds the INC_CLAIMIDCODE
            ' column.
            dtData.Reset()

            sSql = "SELECT PTC_FILENAME FILENAME,PDD_DATE FROM PATDOCUMENTDETL WHERE "


            ' OLE DB binds "?" by position, not by name, so the AddWithValue calls below must
            ' follow placeholder order: vsc_slno first, then pt_no. That is the reverse of the
            ' method's argument order.
            sSql = sSql & " vsc_slno = ?"
            sSql = sSql & " AND pt_no = ?"
            sSql = sSql & " AND ID_CODE = '" & isInsuranceExists & "' AND MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oleDbCommand.CommandText = sSql
            ' The command keeps no parameters from the first query, so these two are the only
            ' values bound. If(x, "") sends an empty string in place of Nothing.
            oleDbCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(ptNo, ""))
            Using oleDbReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtData.Load(oleDbReader)
            End Using

            oleDbConnection.Close()


            ' When no document matches, the result is a table with columns but no rows. Nothing is
            ' returned only from the Catch.
            Return dtData

        Catch ex As Exception
            ' The log line includes HttpContext.Current.Request.RawUrl, so the error path also
            ' depends on running inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                          HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one insurance document row, matched by visit, patient and trimmed file name. The
    ''' insurance ID code here comes from idproofs by the description 'INSURANCE', not from the
    ''' INSURANCEPARAM lookup that GetInsClaimFormList uses.
    ''' </summary>
    Public Function DeleteInsClaimForm(ByVal ptNo As String, ByVal vscSlno As String, ByVal fileName As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim sResult As String = ""
        Dim dtData As New DataTable

        Try
            oleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            sSql = "DELETE FROM PATDOCUMENTDETL WHERE "

            sSql = sSql & " vsc_slno = ?"
            sSql = sSql & " AND pt_no = ?"
            sSql = sSql & " AND ptc_filename = ?"
            ' This is a scalar subquery, so idproofs must hold a single 'INSURANCE' row; if it
            ' holds more, the statement fails and the method returns False.
            sSql = sSql & " AND ID_CODE = (select ID_CODE from idproofs where idc_desc='INSURANCE')"
            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(vscSlno, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(ptNo, ""))
            ' Trim is called on fileName directly, so a Nothing file name throws, goes to the
            ' Catch and yields False. Padded names match their trimmed stored form.
            oleDbCommand.Parameters.AddWithValue("?", fileName.Trim)
            oleDbCommand.ExecuteNonQuery()

            ' True means only that the statement ran. The affected-row count from ExecuteNonQuery
            ' is discarded, so deleting zero rows also returns True.
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                          HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "Show Patient Appointment Notes"
    ''' <param name="PtNo">Patient No</param>
    Public Function GetPatientAppointmentNotes(ByVal PtNo As String, Optional ByVal vsddate As Date = #12:00:00 AM#, Optional bkslno As Double = 0) As System.Data.DataTable
        ' Returns PT_NO and PTC_REMARKS from ADVBOOKBLCK for a patient and booking serial,
        ' optionally narrowed to one calendar day of PTD_DATE.
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dsData As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection
            sSql = " SELECT PT_NO, PTC_REMARKS FROM ADVBOOKBLCK WHERE PT_NO = ? and bk_slno=? "
            oleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            ' bkslno defaults to 0, so a caller that omits it is matching rows whose bk_slno is 0.
            oleDbCommand.Parameters.AddWithValue("?", bkslno)

            ' The default #12:00:00 AM# is Date's default value and compares equal to Nothing, so
            ' the day filter is added only when the caller passes a real date.
            If vsddate <> Nothing Then
                ' The date is formatted with the invariant culture so the day and month order
                ' always fits the 'dd/MM/yyyy' mask. trunc drops the time part of PTD_DATE, so any
                ' time on that day matches. The date is written into the SQL text, not bound as a
                ' parameter.
                sSql += " and trunc(PTD_DATE)=to_date('" + vsddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
            End If

            ' CommandText is set after the optional clause, and the two parameters added above
            ' still match the two placeholders because the date adds none.
            oleDbCommand.CommandText = sSql
            Using sDataReader As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dsData.Load(sDataReader)
            End Using
            oOleDbConnection.Close()

            Return dsData

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                   HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                   ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

#Region "GetReferenceDetails"
    ''' <summary>
    ''' Lists visit requests for a patient: requesting doctor, visit date, the doctor's speciality,
    ''' hospital description and request date. It joins visitreqmast to VISITMAST, doctor,
    ''' speciality and multihospital through WHERE conditions and keeps only visits whose vsc_ent is
    ''' 'C'.
    ''' </summary>
    Public Function GetReferenceDetails(ByVal PtNo As String, Optional ByVal VisitNo As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dsData As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection
            sSql = "SELECT doctor.Doc_name Doctor, "
            sSql += "  visitreqmast.VRD_VISITDATE CDate, "
            sSql += "  speciality.spc_desc SpecialityName,mhc_desc,visitreqmast.VRD_DATE RequestedDate "
            sSql += "FROM VISITMAST, "
            sSql += "  doctor, "
            sSql += "  speciality,multihospital,visitreqmast "
            sSql += "WHERE visitreqmast.VRC_REQBY = doctor.do_code "
            sSql += "AND doctor.sp_code            = speciality.sp_code "
            sSql += "AND visitreqmast.VSC_SLNO            = VISITMAST.vsc_slno "
            sSql += "AND visitreqmast.VRC_MHCODE            = multihospital.mh_code "
            sSql += "AND visitreqmast.pt_no           = ?  "
            ' Each parameter is added right after its placeholder is appended, so the order stays
            ' correct when the optional visit filter adds a second one.
            oleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            sSql += "AND VISITMAST.vsc_ent         = 'C'"
            ' An empty VisitNo returns every matching request for the patient; a non-empty value
            ' narrows the result to one visit and binds a second positional parameter.
            If VisitNo <> "" Then
                sSql += "and VISITMAST.vsc_slno=?"
                oleDbCommand.Parameters.AddWithValue("?", VisitNo)
            End If
            oleDbCommand.CommandText = sSql
            Using sDataReader As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dsData.Load(sDataReader)
            End Using
            oOleDbConnection.Close()
            Return dsData
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                   HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                   ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns non-null OTHERADV entries with the advice date as dd/MM/yyyy text and the doctor's
    ''' name, newest OPN_KEY first. No return type is declared, so the result is typed Object and
    ''' holds either the DataTable or Nothing.
    ''' </summary>
    Public Function GetPrevOPOtherAdvices(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal sDocode As String = "")
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dsData As New DataTable
        Dim sSql As String = ""
        Dim dtData As New DataTable
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection
            ' sClinicalUser, set just above from AppSettings, is placed directly before
            ' OPPATIENTCONSULT, so whatever it holds, including any separator, becomes part of the
            ' table reference.
            sSql = " SELECT A.OTHERADV,TO_CHAR(A.VSD_DATE,'dd/MM/yyyy') ADVICEDATE,B.DOC_NAME FROM " & sClinicalUser & "OPPATIENTCONSULT A,DOCTOR B "
            sSql += " WHERE PT_NO= ? "
            oleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            sSql += " AND A.DO_CODE = B.DO_CODE "
            sSql += " AND OTHERADV IS NOT NULL    "

            ' There are two modes. With a visit number, the query returns advice from visits whose
            ' VSC_SLNO is lower, by the same doctor only. Without one, it returns advice from any
            ' doctor on any day except today's database date, and sDocode is ignored.
            If VisitNo <> "" Then
                sSql += " AND A.VSC_SLNO<? and A.DO_CODE=?"
                oleDbCommand.Parameters.AddWithValue("?", VisitNo)
                oleDbCommand.Parameters.AddWithValue("?", If(sDocode, ""))
            Else
                sSql += " AND TRUNC(VSD_DATE)<>trunc(sysdate)"
            End If

            sSql += " ORDER BY OPN_KEY DESC"
            oleDbCommand.CommandText = sSql
            Using sDataReader As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dtData.Load(sDataReader)
            End Using
            oOleDbConnection.Close()
            Return (dtData)
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                   HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                   ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function
#Region "ChangeReconsultStatus"

    ''' <summary>
    ''' Flips the reconsult flag on one visit-doctor row whose status is 'C' in the session
    ''' hospital. The inner select reads the current value, with null read as 'N', and decode maps
    ''' 'N' to 'Y' and anything else to 'N'. For example, 'Y' becomes 'N' and a null becomes 'Y'.
    ''' </summary>
    Public Function ChangeReconsultStatus(ByVal VisitSlNo As String, ByVal DoCode As String) As Boolean

        Dim oleDbTransaction As OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim dtData As New DataTable
        Dim sSql1 As String = ""
        Dim sSQL As String = ""
        Try
            oleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommand.Connection = oleDbConnection

            ' The single update runs inside a transaction, so if the update or the commit throws,
            ' the Catch rolls it back before logging.
            oleDbTransaction = oleDbConnection.BeginTransaction

            oleDbCommand.Transaction = oleDbTransaction

            ' Both the subselect and the outer WHERE need the visit and the doctor, so the same
            ' two values are bound twice in placeholder order: inner vsc_slno, inner do_code,
            ' outer vsc_slno, outer do_code. The subselect has no status or hospital filter; if it
            ' finds more than one row for the pair, the update fails and returns False.
            sSql1 = "update visitdetl set vsc_reconsult=decode((select nvl(vsc_reconsult,'N') from visitdetl where vsc_slno=? and do_code=?),'N','Y','N') "
            ' If no row has VSC_STATUS 'C' for this hospital, nothing changes and the method still
            ' returns True.
            sSql1 = sSql1 & " where vsc_slno=? and do_code=? and VSC_STATUS='C' and MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
            oleDbCommand.CommandText = sSql1
            oleDbCommand.Parameters.AddWithValue("?", If(VisitSlNo, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(VisitSlNo, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            oleDbCommand.ExecuteNonQuery()

            oleDbTransaction.Commit()
            oleDbConnection.Close()
            Return True

        Catch ex As Exception
            If oleDbTransaction IsNot Nothing Then
                If oleDbTransaction IsNot Nothing Then oleDbTransaction.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                          HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "GetReconsultStatus"

    ''' <summary>
    ''' Reads the reconsult flag (null reported as 'N') and VSC_STATUS for one visit and doctor in
    ''' the session hospital. ChangeReconsultStatus toggles the flag only when that status is 'C'.
    ''' </summary>
    Public Function GetReconsultStatus(ByVal VisitNo As String, ByVal DoCode As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dsData As New DataTable
        Dim sSql As String = ""
        Dim dtData As New DataTable
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection

            sSql = "SELECT NVL(VSC_RECONSULT,'N') RECONSULT,VSC_STATUS FROM VISITDETL WHERE VSC_SLNO=? and DO_CODE=?"
            sSql = sSql & " AND MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "

            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(VisitNo, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            Using sDataReader As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dtData.Load(sDataReader)
            End Using
            oOleDbConnection.Close()

            Return dtData
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                   HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                   ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "BeingSeenVisitUpdate"
    ''' <summary>
    ''' Stamps VSD_DRBEINGSEENTIME on the visit-doctor row with the web server's current local time,
    ''' not the database clock, and returns "Success" or "Failed".
    ''' </summary>
    Public Function BeingSeenVisitUpdate(ByVal PTNo As String, ByVal DocCode As String, ByVal Visitno As String) As String
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dsData As New DataTable
        Dim sSql As String = ""
        Dim sResult As String
        Try
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection

            ' The time is sent as text in 12-hour form with an AM or PM marker; for example,
            ' 2:05:09 in the afternoon is written as 02:05:09 PM. The invariant culture keeps the
            ' marker as AM or PM, and the hh12:mi:ss AM mask reads a PM marker as well.
            sSql = " UPDATE VISITDETL SET VSD_DRBEINGSEENTIME =  TO_DATE('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM') "
            sSql += " WHERE PT_NO = ? AND DO_CODE = ? AND VSC_SLNO = ? "

            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(PTNo, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(DocCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(Visitno, ""))
            oleDbCommand.ExecuteNonQuery()
            oOleDbConnection.Close()
            ' "Success" only means no exception was thrown; an update that matches no rows also
            ' reports "Success".
            sResult = "Success"
            Return sResult
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                           HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                           ex, "", "")
            sResult = "Failed"
            Return sResult
        Finally
            oleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

#Region "EMR_UpdateMLC"

    ''' <summary>
    ''' Sets vsc_mlc on the visitmast row for the patient and visit to the given flag and returns
    ''' "S", or "F" after logging an exception. There is no explicit Close; disposing the connection
    ''' in Finally closes it.
    ''' </summary>
    Public Function EMR_UpdateMLC(PTNO As String, VSCSLNO As String, MLCFLAG As String) As String
        Dim objAppsettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim sResult As String
        Dim sSql As String
        Try
            oOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oOleDbConnection.Open()
            oleDbCommand.Connection = oOleDbConnection

            sSql = "update visitmast set vsc_mlc=? where pt_no=? and VSC_SLNO=?"


            oleDbCommand.CommandText = sSql
            ' The values bind in placeholder order, with the new flag first and then pt_no and
            ' VSC_SLNO, which differs from the argument order.
            oleDbCommand.Parameters.AddWithValue("?", If(MLCFLAG, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(VSCSLNO, ""))
            oleDbCommand.ExecuteNonQuery()
            sResult = "S"
            Return sResult
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                           HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _
                                           ex, "", "")
            sResult = "F"
            Return sResult
        Finally
            oOleDbConnection.Dispose()
            oleDbCommand.Dispose()
        End Try
    End Function
#End Region

#Region "GetTotVisitPeriod"
    ''' <summary>
    ''' Returns the earliest and latest vsd_date for a patient as MinVisitDate and MaxVisitDate.
    ''' </summary>
    Public Function GetTotVisitPeriod(PTNO As String) As DataTable
        Dim dtData As DataTable
        Dim oleDbCommand As OleDbCommand
        Dim oleDbConnection As OleDbConnection
        Dim objAppsettings As New AppSettings

        oleDbConnection = New OleDbConnection
        oleDbCommand = New OleDbCommand
        dtData = New DataTable
        Try

            oleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' An aggregate with no GROUP BY always yields exactly one row. For a patient with no
            ' visits, both columns hold DBNull rather than the table being empty.
            Dim sSql = "SELECT min(vsd_date) MinVisitDate,max(vsd_date) MaxVisitDate  FROM VISITMAST where pt_no=? "
            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            Using dr As OleDbDataReader = oleDbCommand.ExecuteReader

                dtData.Load(dr)

            End Using

            oleDbConnection.Close()

            Return dtData

        Catch ex As Exception

            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                          HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned only on an exception, so callers can tell a failed query apart
            ' from a patient without visits.
            Return Nothing
        Finally
            oleDbConnection.Dispose()
            oleDbCommand.Dispose()
        End Try
    End Function
#End Region

End Class
