' Reads prescription history and item details for the clinical screens and records a doctor's sign
' authorisation on an outpatient consult. Each method opens its own connection from AppSettings,
' sets the shared sClinicalUser table prefix from GetClinicalUser before building SQL that uses
' it, loads rows into a DataTable and disposes the command and connection in Finally. OleDb
' methods bind ? placeholders by position, so parameters are added in the order the placeholders
' appear. Load failures are logged and rethrown wrapped, while the two authorisation methods log
' and return False. PasswordAuthentication relies on the private Encript to turn the stored
' signature password back into plain text before comparing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PrescriptionDAL
    ''' <summary>
    ''' Returns the medicine lines of one discharge summary. Among the patient's summaries it takes
    ''' the highest ip_no, and within that admission the highest DS_SLNO. For example, with
    ''' admissions 5 and 7 and summaries 30 and 31 under 7, only the lines of summary 31 come back.
    ''' The joins to multihospital and DOCTOR are inner, so lines whose summary has no matching
    ''' hospital or doctor are dropped.
    ''' </summary>
    Public Function CheckPreviousIPDisMedicines(ByVal PT_NO As String) As DataTable
        Dim _with1 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim _dataset_Slno As New DataTable
        Dim _dataset_Master As New DataTable
        Dim intCn As Integer = 0, IsPresCreated As Boolean = True, PreviousVsad_slno As String = ""
        Dim ds As DataTable
        Dim errDesc As String
        Dim sqlString As String = ""
        Dim sMessage As String = ""
        Try
            oleDBConn.ConnectionString = _with1.GetConnectionString()
            oleDBConn.Open()
            sClinicalUser = _with1.GetClinicalUser()
            oleDBCmd.Connection = oleDBConn
            sqlString = "   SELECT "
            sqlString += "  TRUNC(nvl(A.DMD_DATE,A.EDT_DATE)) OrderDate,"
            sqlString += "  A.BRAND_NAME MedicineName,"
            sqlString += "  A.CM_CODE GenericCode,"
            sqlString += "  A.DSC_MEDICINE GenericName,"
            sqlString += "  A.IT_CODE ItemCode,"
            sqlString += "  A.DSN_DAYS Period,"
            sqlString += "  A.DSN_NUMBER Total_Qty,"
            sqlString += "  A.DS_SLNO DISSLNO,"
            ' A null period type is reported as 'D'. The Decode below maps H, D, W, M and Y to
            ' words, and any other code, null included, is shown as Days.
            sqlString += "  nvl(A.DSC_PERIODTYPE,'D') PeriodType,"
            ' ExternalMedicine is 'Y' whenever an external medicine code is set and 'N' when it is
            ' null.
            sqlString += "  decode(A.DSN_EMNCODE,NULL,'N','Y') ExternalMedicine,"
            sqlString += " Decode(A.DSC_PERIODTYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc,"
            sqlString += "          A.DSN_EMNCODE ExternalMedicineCode,MH.MHC_DESC HOSNAME,D.DOC_NAME,MH.MHC_DESC "
            sqlString += "          FROM"
            sqlString += "  " & sClinicalUser & "dischargemedicine A,"
            sqlString += "  " & sClinicalUser & "dischargesummary G,multihospital MH,DOCTOR D"
            sqlString += "          WHERE"
            sqlString += "          A.DS_SLNO = G.DS_SLNO AND MH.MH_CODE=G.DSC_MHCODE AND G.DO_CODE=D.DO_CODE"
            sqlString += "  AND A.DS_SLNO = (select max(DS_SLNO) from " & sClinicalUser & "dischargesummary where ip_no=(select max(ip_no) from " & sClinicalUser & "dischargesummary where pt_no=?))"


            oleDBCmd.CommandText = sqlString
            ' The single ? is the innermost pt_no filter. Appending an empty string turns a
            ' Nothing patient number into an empty string.
            oleDBCmd.Parameters.AddWithValue("?", PT_NO & "")

            Using dr As System.Data.OleDb.OleDbDataReader = oleDBCmd.ExecuteReader
                _dataset_Master.Load(dr)
            End Using
            oleDBConn.Close()
            Return _dataset_Master
        Catch ex As Exception
            _with1.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, and callers see a message naming
            ' the method.
            Throw New Exception("Failed to Load CheckPreviousMedicines", ex)
        Finally
            ' Dispose in Finally also closes the connection when an exception skips the Close
            ' above.
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds drug requests of one patient for a generic, because ItemCode is compared with the
    ''' detail's CM_CODE. With Pending "Y" (the default), only requests whose BMC_SLNO is still null
    ''' are returned. Any other value returns requests dated today, whatever their BMC_SLNO. The
    ''' comparison is exact, so "y" takes the today branch.
    ''' </summary>
    Public Function GenericAlreadyPrescribed(PatientNo As String, ItemCode As String, Optional Pending As String = "Y") As DataTable
        Dim _with1 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim _dataset_Slno As New DataTable
        Dim _dataset_Master As New DataTable
        Dim intCn As Integer = 0, IsPresCreated As Boolean = True, PreviousVsad_slno As String = ""
        Dim ds As DataTable
        Dim errDesc As String
        Dim sqlString As String = ""
        Dim sMessage As String = ""
        Try
            sClinicalUser = _with1.GetClinicalUser()
            oleDBConn.ConnectionString = _with1.GetConnectionString()
            oleDBConn.Open()
            oleDBCmd.Connection = oleDBConn
            sqlString = " SELECT  C.DOC_NAME,A.BMC_SLNO,A.DRD_DATE "
            sqlString &= " FROM PATDRGREQMST A,PATDRGREQDET B,DOCTOR C  "
            sqlString &= " WHERE  B.CM_CODE=? AND A.DR_SLNO=B.DR_SLNO "
            sqlString &= " AND A.PT_NO=?  "
            sqlString &= " AND C.DO_CODE=  A.DO_CODE "
            If Pending = "Y" Then
                sqlString &= " AND A.BMC_SLNO IS NULL "
            Else
                ' The day window is built from the web server's date as dd/MM/yyyy text in the
                ' invariant culture. TO_DATE parses it back with the matching mask, spanning
                ' 00:00:00 to 23:59:59 of that day.
                sqlString &= " AND A.DRD_DATE between TO_DATE('" & Date.Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                sqlString &= " AND TO_DATE('" & Date.Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            oleDBCmd.CommandText = sqlString
            ' These are added in placeholder order: the first ? is B.CM_CODE and the second is
            ' A.PT_NO. Swapping these lines would swap the filters.
            oleDBCmd.Parameters.AddWithValue("?", ItemCode & "")
            oleDBCmd.Parameters.AddWithValue("?", PatientNo & "")

            Using dr As System.Data.OleDb.OleDbDataReader = oleDBCmd.ExecuteReader
                _dataset_Master.Load(dr)
            End Using
            oleDBConn.Close()
            Return _dataset_Master
        Catch ex As Exception
            _with1.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load MedicineAlreadyExist", ex)
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists today's inpatient medicine orders for a patient, labelled 'IP' in the MOD column,
    ''' newest consult first. When OpnKey is non-zero, only consults with a lower OPN_KEY are
    ''' included, so passing the current key leaves that consult out. A value of 0 keeps all of
    ''' today's consults.
    ''' </summary>
    Public Function CheckPreviousMedicinesForIP(ByVal PT_NO As String, Optional OpnKey As Long = 0) As DataTable
        Dim _with1 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim _dataset_Slno As New DataTable
        Dim _dataset_Master As New DataTable
        Dim intCn As Integer = 0, IsPresCreated As Boolean = True, PreviousVsad_slno As String = ""
        Dim ds As DataTable
        Dim errDesc As String
        Dim sqlString As String = ""
        Dim sMessage As String = ""
        Try
            oleDBConn.ConnectionString = _with1.GetConnectionString()
            oleDBConn.Open()
            sClinicalUser = _with1.GetClinicalUser()
            oleDBCmd.Connection = oleDBConn
            sqlString = "        SELECT "
            sqlString += "         'IP' MOD,"
            sqlString += " G.VSD_DATE OrderDate,"
            sqlString += " A.VSN_ORDER Slno,"
            sqlString += " A.VSC_MEDICINE GenericName,"
            sqlString += " A.CM_CODE GenericCode,"
            sqlString += " A.BRAND_NAME MedicineName,"
            sqlString += " A.IT_CODE ItemCode,"
            sqlString += " A.VSN_DAYS Period,"
            sqlString += " A.VSN_NUMBER Total_Qty,"
            sqlString += " A.opn_key opnKey,"
            sqlString += " nvl(A.PERIOD_TYPE,'D') PeriodType,"
            sqlString += " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc,"
            sqlString += " decode(A.EMN_CODE,NULL,'N','Y') ExternalMedicine,"
            sqlString += "         A.EMN_CODE ExternalMedicineCode,"
            sqlString += "         H.Doc_Name,MH.MHC_DESC"
            sqlString += "         FROM"
            sqlString += " " & sClinicalUser & "IPMEDICINEPRESC A,"
            sqlString += " EXTMEDICINE F,"
            sqlString += " " & sClinicalUser & "IPPATIENTCONSULT G,"
            sqlString += " doctor H, multihospital MH"
            sqlString += " where A.opn_key =G.OPN_KEY  "
            If OpnKey <> 0 Then
                ' OpnKey is written into the SQL as a quoted literal, so the statement keeps a
                ' single ? for PT_NO.
                sqlString += " AND G.OPN_KEY<'" & OpnKey & "' "
            End If
            ' Only consults whose VSD_DATE falls within the server's current day are read. Earlier
            ' days are never returned here.
            sqlString += " AND G.VSD_DATE between TO_DATE('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
            sqlString += " AND TO_DATE('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            sqlString += " AND G.PT_NO=? "
            sqlString += " AND G.do_code = H.Do_code"
            ' EXTMEDICINE is outer-joined, so medicines without an external code still appear. The
            ' hospital join uses the line's IPC_MHCODE and is inner.
            sqlString += " AND A.EMN_CODE = F.EMN_CODE(+)  AND MH.MH_CODE=A.IPC_MHCODE"
            sqlString += "         ORDER BY"
            sqlString += "         G.VSD_DATE DESC"

            oleDBCmd.CommandText = sqlString
            oleDBCmd.Parameters.AddWithValue("?", PT_NO & "")

            Using dr As System.Data.OleDb.OleDbDataReader = oleDBCmd.ExecuteReader
                _dataset_Master.Load(dr)
            End Using
            oleDBConn.Close()
            Return _dataset_Master
        Catch ex As Exception
            _with1.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load CheckPreviousMedicines", ex)
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks a doctor's signature password and, on a match, writes _Authrise into SIGN_AUTHORISED
    ''' of the outpatient consult OpnKey. The stored SIG_PASS is decoded with Encript in mode "D"
    ''' and compared with Password ignoring case. A null or blank stored password, a mismatch, or a
    ''' logged exception gives False. Only a match changes the consult.
    ''' </summary>
    Public Function PasswordAuthentication(ByVal DoCode As String, ByVal Password As String, ByVal OpnKey As String, Optional _Authrise As String = "N") As Boolean
        'Authorised Patient Consulting
        Dim _with30 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim dr As OleDb.OleDbDataReader
        Dim sqlString As String = ""
        Dim Pass As String = ""
        Try
            oleDBConn.ConnectionString = _with30.GetConnectionString()
            oleDBConn.Open()
            oleDBCmd.Connection = oleDBConn
            sClinicalUser = _with30.GetClinicalUser()
            sqlString = "Select SIG_PASS from " & sClinicalUser & "SIGNATURE where do_code=?"
            oleDBCmd.CommandText = sqlString
            oleDBCmd.Parameters.AddWithValue("?", DoCode & "")
            ' A database null becomes an empty string and a missing row gives Nothing. The check
            ' below rejects both, so a doctor without a stored password always fails.
            Pass = IIf(IsDBNull(oleDBCmd.ExecuteScalar), "", oleDBCmd.ExecuteScalar())
            If Not (Pass Is Nothing) AndAlso Pass.Trim <> "" Then
                Pass = Encript((Pass.ToString.Trim & ""), "D")
                If Pass.ToUpper = Password.ToUpper Then
                    sqlString = "UPDATE " & sClinicalUser & "oppatientconsult SET "
                    sqlString = sqlString & " SIGN_AUTHORISED=?"
                    sqlString = sqlString & " WHERE OPN_KEY=?"
                    oleDBCmd.CommandText = sqlString
                    ' The doctor-code parameter must be cleared first. Otherwise it would bind to
                    ' the first ? of the UPDATE and shift both values.
                    oleDBCmd.Parameters.Clear()
                    ' Without a _Authrise argument the column is set to "N".
                    oleDBCmd.Parameters.AddWithValue("?", _Authrise & "")
                    oleDBCmd.Parameters.AddWithValue("?", OpnKey & "")
                    oleDBCmd.ExecuteNonQuery()
                    ' In this Boolean function, 1 converts to True, and the 0 in the handler
                    ' converts to False.
                    Return 1
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            _with30.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes _Authrise into SIGN_AUTHORISED for OpnKey without reading or comparing any password,
    ''' using the same UPDATE as PasswordAuthentication. It returns True once the statement runs,
    ''' even when no consult row matches, and False after logging an exception.
    ''' </summary>
    Public Function DefaultPasswordAuthentication(ByVal OpnKey As String, Optional _Authrise As String = "N") As Boolean
        'Authorised Patient Consulting
        Dim _with30 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim dr As OleDb.OleDbDataReader
        Dim sqlString As String = ""
        Dim Pass As String = ""
        Try
            oleDBConn.ConnectionString = _with30.GetConnectionString()
            oleDBConn.Open()
            oleDBCmd.Connection = oleDBConn
            sClinicalUser = _with30.GetClinicalUser()

            sqlString = "UPDATE " & sClinicalUser & "oppatientconsult SET "
            sqlString = sqlString & " SIGN_AUTHORISED=?"
            sqlString = sqlString & " WHERE OPN_KEY=?"
            oleDBCmd.CommandText = sqlString
            oleDBCmd.Parameters.AddWithValue("?", _Authrise & "")
            oleDBCmd.Parameters.AddWithValue("?", OpnKey & "")
            oleDBCmd.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            _with30.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shifts each character code by 10: up when sMode is "E" and down for any other mode, so "D"
    ''' reverses "E". For example, "abc" becomes "klm", and "klm" decodes to "abc". An empty input
    ''' returns an empty string.
    ''' </summary>
    Private Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String

        Dim Inc, Len1 As Integer
        ' The function name serves as the accumulator. The loop starts at 1 because Mid positions
        ' are 1-based.
        Encript = ""

        For Inc = 1 To Len(sPassword)
            If sMode = "E" Then
                Encript = Encript + Chr(Asc(Mid(sPassword, Inc, 1)) + 10)
            Else
                Encript = Encript + Chr(Asc(Mid(sPassword, Inc, 1)) - 10)
            End If
        Next

        Return Encript
    End Function
#Region "ItewiseItem"
    ''' <summary>
    ''' Returns the item-wise procedure settings for one item in the session's hospital, with
    ''' descriptions and a computed MRP per linked item. The outer joins keep setting rows whose
    ''' linked item, generic or procedure has no matching description row.
    ''' </summary>
    Public Function CheckItewiseItem(ByVal ItemCode As String) As DataTable
        Dim _with1 As New AppSettings
        Dim oleDBConn As New OleDb.OleDbConnection
        Dim oleDBCmd As New OleDb.OleDbCommand
        Dim _dataset_Master As New DataTable
        Dim sqlString As String = ""
        ' This local hides the shared sClinicalUser that the other methods assign. It is set below
        ' but this query does not use it.
        Dim sClinicalUser As String = ""
        Dim objPresDAL As New IPPrescriptionDAL
        Try
            oleDBConn.ConnectionString = _with1.GetConnectionString()
            oleDBConn.Open()
            oleDBCmd.Connection = oleDBConn
            sClinicalUser = _with1.GetClinicalUser()
            sqlString = "select itemwiseprocsett.it_code,itemwiseprocsett.pd_code,ipc_itcode,itemwiseprocsett.CM_CODE,itc_desc,cmc_desc,pdc_desc, "
            ' MRP is ITN_UNITMRP when set. Otherwise type 'N' uses ITN_MRP as is, 'B' divides it
            ' by the strip count and then the pack count, and any other type, null included,
            ' divides by the strip count only. A null or zero strip counts as 1, and a null pack
            ' counts as 1. For example, MRP 120 with strip 10 and pack 2 gives 6 for 'B' and 12
            ' for other types.
            sqlString += " nvl(B.ITN_UNITMRP,Decode(B.itc_mrptype,'N',nvl(B.ITN_MRP,0),'B', nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip)/ nvl(B.itn_pack,1), nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip) ) ) MRP "
            sqlString += " from itemwiseprocsett,meddesc B,Medgencomb,prodescription where"
            sqlString += " B.it_code(+) = itemwiseprocsett.ipc_itcode And itemwiseprocsett.CM_CODE=Medgencomb.CM_CODE(+) and itemwiseprocsett.pd_code=prodescription.pd_code(+) and "
            sqlString += " itemwiseprocsett.it_code=? and ipc_mhcode=? "
            oleDBCmd.CommandText = sqlString
            oleDBCmd.Parameters.AddWithValue("?", ItemCode & "")
            ' The hospital code comes from the ASP.NET session entry HoCode. It is added second
            ' because ipc_mhcode is the second placeholder.
            oleDBCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Using dr = oleDBCmd.ExecuteReader
                _dataset_Master.Load(dr)
            End Using
            ' There is no explicit Close on this path, so the Dispose in Finally closes the
            ' connection.
            Return _dataset_Master
        Catch ex As Exception
            _with1.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load CheckItewiseItem", ex)
        Finally
            oleDBCmd.Dispose()
            oleDBConn.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Loads every ER infusion order of one consult, in VSN_ORDER order, with no given/checked
    ''' filter and no hospital filter. Saved and Removed come out as the texts '1' and '0', as in
    ''' LoadPendingERInfusion. Here times are 24-hour, and start and end carry no date.
    ''' </summary>
    Public Function LoadERInfusions(ByVal OpnKey As Long) As DataTable
        Dim _with1 As New AppSettings
        Dim oraDbConn As New OracleClient.OracleConnection
        Dim oraDbCmd As New OracleClient.OracleCommand
        Dim _dataset_Slno As New DataTable
        Dim _dataset_Master As New DataTable
        Dim intCn As Integer = 0, IsPresCreated As Boolean = True, PreviousVsad_slno As String = ""
        Dim ds As DataTable
        Dim errDesc As String
        Dim sqlString As String = ""

        Try
            ' Uses System.Data.OracleClient with the GetConnectionStringForFunc connection string
            ' instead of the OleDb one used above.
            oraDbConn.ConnectionString = _with1.GetConnectionStringForFunc()
            oraDbConn.Open()
            sClinicalUser = _with1.GetClinicalUser()
            oraDbCmd.Connection = oraDbConn
            sqlString = "    SELECT A.VSN_ORDER SLNO,  "
            sqlString &= "         A.efd_EDDATE EDITTIME, "
            sqlString &= "      A.OPN_KEY OpnKey,"
            sqlString &= "      A.VSC_SLNO,"
            sqlString &= "      A.PT_NO,"
            sqlString &= "      A.DO_CODE,"
            sqlString &= "      TO_CHAR(A.EFD_DATE,'dd/mm/yyyy') As OrderDate,"
            sqlString &= "      TO_CHAR(A.EFD_TIME,'hh24:mi') OrderTime,"
            sqlString &= "      A.FTN_CODE FluidCode,"
            sqlString &= "      initcap(F.FTC_DESC) FluidName, "
            sqlString &= "      A.EFC_INFUSIONTIME InfTime,"
            sqlString &= "      initcap(A.FTC_ADDITIVES) Additives,"
            sqlString &= "      A.EFN_QTY Qty,"
            sqlString &= "      A.EFC_ORDERBY OrderedDR,"
            sqlString &= "      initcap(G.DOC_NAME) OrderedDRName,"
            sqlString &= "      TO_CHAR(A.EFD_INFUSIONSTARTTIME,'hh24:mi') StartTime,"
            sqlString &= "      TO_CHAR(A.EFD_INFUSIONENDTIME,'hh24:mi') EndTime,"
            sqlString &= "      A.EFC_REMARKS Remarks,"
            sqlString &= "      A.US_CODE UserCode,"
            sqlString &= "      U.USC_NAME UserName, "
            sqlString &= "      A.EFC_CHECKEDBY CheckedBy, "
            sqlString &= "      A.EFC_GIVENBY GivenBy,"
            sqlString &= "      A.MH_CODE MH_CODE,"
            sqlString &= "     '1' As Saved,"
            sqlString &= "     '0' As Removed"
            sqlString &= "    FROM " & sClinicalUser & "ERFLUIDMEDICINE A,  "
            sqlString &= "         " & sClinicalUser & "FLUIDTYPEMAST F,  "
            sqlString &= "          USERS U , DOCTOR G "
            ' OpnKey is a Long, so only digits are concatenated here, and this command gets no
            ' parameters.
            sqlString &= "   WHERE      A.OPN_KEY = " & OpnKey
            ' All three joins are outer, so an order without a fluid type, user or ordering doctor
            ' still appears, with null names.
            sqlString &= "         AND A.FTN_CODE  = F.FTN_CODE (+) "
            sqlString &= "         AND A.US_CODE = U.US_CODE(+) "
            sqlString &= "         AND A.EFC_ORDERBY = G.DO_CODE(+) "
            sqlString &= "ORDER BY A.VSN_ORDER  "
            oraDbCmd.CommandText = sqlString

            Using dr As OracleClient.OracleDataReader = oraDbCmd.ExecuteReader
                _dataset_Master.Load(dr)
            End Using
            oraDbConn.Close()
            Return _dataset_Master
        Catch ex As Exception
            _with1.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadERInfusions", ex)
        Finally
            oraDbCmd.Dispose()
            oraDbConn.Dispose()
        End Try
    End Function


End Class
