' Saves and reads a paediatric consultation history (development, immunisation, contacts,
' informant, chicken pox, TB and pertussis) in the PEDIATRICCONSULT table.
' SavePediatricConsultation inserts or updates one row inside a transaction and rethrows failures.
' GetPediatricConsultation returns the latest visit for a patient, or Nothing on failure. Both
' build the table name from sClinicalUser and scope rows by the session's "hoCode" value, so a row
' saved under one session code is read back only under that code. Free text is written upper-cased
' and read back through INITCAP.
Imports System.Data.OleDb
Imports System.web


Public Class PaediatricConsultDAL
    ''' <summary>
    ''' Filled from AppSettings.GetClinicalUser at the start of each call and concatenated directly
    ''' before the table name with no separator added, so any separator must already be in that
    ''' value. As an instance field, it is overwritten by every call on the same object.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' A mode of "N" inserts a new row; any other value updates the row whose OPN_KEY matches. An
    ''' update leaves PT_NO, DO_CODE, VSD_DATE, ENT_DATE and PEC_MHCODE as first saved. The method
    ''' returns True on success and otherwise throws, so it never returns False.
    ''' </summary>
    Public Function SavePediatricConsultation(ByVal _PediacConDTO As Core.PaediatricConsultDto, Optional ByVal _SEMode As String = "N") As Boolean

        ' Stays Nothing until BeginTransaction runs, so the rollback in the handler is skipped
        ' when opening the connection fails.
        Dim Trans As OleDbTransaction
        Dim _pt As New AppSettings
        Dim cmd As OleDbCommand
        Dim con = New OleDbConnection
        cmd = New OleDbCommand
        Dim sSQL As String = ""

        Try
            con.ConnectionString = _pt.GetConnectionString
            con.Open()
            sClinicalUser = _pt.GetClinicalUser()
            cmd.Connection = con
            Trans = con.BeginTransaction
            cmd.Transaction = Trans
            With _PediacConDTO
                sSQL = ""
                If _SEMode = "N" Then
                    sSQL = " Insert into " & sClinicalUser & "PEDIATRICCONSULT "
                    sSQL += "   (OPN_KEY, VSC_SLNO, PT_NO, DO_CODE, VSD_DATE,"
                    sSQL += " DH_NORMALDEVELOPMENT, DH_DEVELOPHISTORY, DH_IMMUNIZATIONUPTODATE, DH_IMMUNIZATIONHISTORY, "
                    sSQL += " DH_CONTACTNONE, DH_CONTACT,"
                    sSQL += "  DH_INFORMANT, DH_FATHER, CHIKEN_POX_YESNO,CHIKEN_POX,"
                    sSQL += "   TB_YESNO, TB, PERTUSSIS_YESNO,PERTUSSIS,"
                    sSQL += "   US_CODE, ENT_DATE, ED_DATE,PEC_MHCODE) "
                    sSQL += " Values ("
                    sSQL += "  ? , ?, ?, ?, TO_DATE(?, 'dd/MM/yyyy'),  "
                    ' Each AddWithValue follows the fragment holding its markers because OleDb
                    ' binds '?' by position. The insert carries 22 parameters for 23 columns, with
                    ' ED_DATE taking sysdate. Moving a fragment without its parameters shifts
                    ' every later value into the wrong column.
                    cmd.Parameters.AddWithValue("?", .OpenKey)
                    cmd.Parameters.AddWithValue("?", .VscSlno.Trim)
                    cmd.Parameters.AddWithValue("?", .PtNo.Trim)
                    cmd.Parameters.AddWithValue("?", .DocCode.Trim)
                    ' Dates are sent as 'dd/MM/yyyy' text with InvariantCulture so the separator
                    ' stays '/' and matches the TO_DATE mask.
                    cmd.Parameters.AddWithValue("?", .VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += "    ?, ?, ?, ?, "
                    cmd.Parameters.AddWithValue("?", CStr(.DevpNormalYN))
                    ' Free text is trimmed and upper-cased here and returned through INITCAP by
                    ' GetPediatricConsultation. For example, an informant typed as " mother " is
                    ' stored as "MOTHER" and read back as "Mother".
                    cmd.Parameters.AddWithValue("?", .DevpHistory.Trim.ToUpper)
                    cmd.Parameters.AddWithValue("?", CStr(.ImunUptDtYN))
                    cmd.Parameters.AddWithValue("?", .ImunHistry.Trim.ToUpper)
                    sSQL += "   ?,   ?,"
                    cmd.Parameters.AddWithValue("?", If(.ContNoneYN, ""))
                    cmd.Parameters.AddWithValue("?", .ContactInfo.Trim.ToUpper)
                    sSQL += "     ?, ?, ?, TO_DATE(?, 'dd/MM/yyyy'),  "
                    cmd.Parameters.AddWithValue("?", .Informant.Trim.ToUpper)
                    cmd.Parameters.AddWithValue("?", .FatherName.Trim.ToUpper)
                    cmd.Parameters.AddWithValue("?", CStr(.ChkPoxYN))
                    cmd.Parameters.AddWithValue("?", .ChkPoxDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += "    ?, TO_DATE(?, 'dd/MM/yyyy'), ?, TO_DATE(?, 'dd/MM/yyyy'),   "
                    cmd.Parameters.AddWithValue("?", CStr(.TBYN))
                    cmd.Parameters.AddWithValue("?", .TBDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("?", CStr(.PertussisYN))
                    cmd.Parameters.AddWithValue("?", .PertussisDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += " ?,   TO_DATE(?, 'dd/MM/yyyy'), sysdate,?) "
                    cmd.Parameters.AddWithValue("?", .UserCode.Trim.ToUpper)
                    cmd.Parameters.AddWithValue("?", .EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    ' The outlet code comes from the web session, and a missing key becomes an
                    ' empty string. GetPediatricConsultation filters on the same session value.
                    cmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("hoCode")), ""))
                Else
                    sSQL = "update " & sClinicalUser & "PEDIATRICCONSULT set "
                    sSQL += " DH_NORMALDEVELOPMENT= ?,"
                    cmd.Parameters.AddWithValue("?", CStr(.DevpNormalYN))
                    sSQL += "   DH_DEVELOPHISTORY=?, "
                    cmd.Parameters.AddWithValue("?", .DevpHistory.Trim.ToUpper)
                    sSQL += "    DH_IMMUNIZATIONUPTODATE=?,"
                    cmd.Parameters.AddWithValue("?", CStr(.ImunUptDtYN))
                    sSQL += "   DH_IMMUNIZATIONHISTORY= ?,"
                    cmd.Parameters.AddWithValue("?", .ImunHistry.Trim.ToUpper)
                    sSQL += " DH_CONTACTNONE = ?,"
                    cmd.Parameters.AddWithValue("?", If(.ContNoneYN, ""))
                    sSQL += "     DH_CONTACT=   ?,"
                    cmd.Parameters.AddWithValue("?", .ContactInfo.Trim.ToUpper)
                    sSQL += "  DH_INFORMANT=  ?,"
                    cmd.Parameters.AddWithValue("?", .Informant.Trim.ToUpper)
                    sSQL += " DH_FATHER=  ?, "
                    cmd.Parameters.AddWithValue("?", .FatherName.Trim.ToUpper)
                    sSQL += "  CHIKEN_POX_YESNO=  ?, "
                    cmd.Parameters.AddWithValue("?", CStr(.ChkPoxYN))
                    sSQL += "   CHIKEN_POX=TO_DATE(?, 'dd/MM/yyyy'),  "
                    cmd.Parameters.AddWithValue("?", .ChkPoxDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += "   TB_YESNO= ?,"
                    cmd.Parameters.AddWithValue("?", CStr(.TBYN))
                    sSQL += "   TB=  TO_DATE(?, 'dd/MM/yyyy'), "
                    cmd.Parameters.AddWithValue("?", .TBDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += "    PERTUSSIS_YESNO=?, "
                    cmd.Parameters.AddWithValue("?", CStr(.PertussisYN))
                    sSQL += " PERTUSSIS=TO_DATE(?, 'dd/MM/yyyy'), "
                    cmd.Parameters.AddWithValue("?", .PertussisDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    sSQL += "   US_CODE= ?,"
                    cmd.Parameters.AddWithValue("?", .UserCode.Trim.ToUpper)
                    ' Only ED_DATE is refreshed on update; ENT_DATE keeps its inserted value.
                    sSQL += "  ED_DATE=sysdate "
                    sSQL += " where  OPN_KEY=?"
                    cmd.Parameters.AddWithValue("?", .OpenKey)
                End If
            End With

            cmd.CommandText = sSQL
            ' The affected-row count is not checked, so an update whose OPN_KEY matches no row
            ' still commits and returns True.
            cmd.ExecuteNonQuery()
            Trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' Undoes the uncommitted statement and logs the error. It then throws a new exception
            ' that carries the original as InnerException.
            If Trans IsNot Nothing Then Trans.Rollback()
            _pt.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to SavePediatricConsultation", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's rows for the latest VSD_DATE, optionally narrowed to one doctor, and
    ''' more than one row comes back if several share that date. Any failure is logged and yields
    ''' Nothing rather than an exception, and a blank or Nothing PTNo counts as a failure.
    ''' </summary>
    Public Function GetPediatricConsultation(ByVal PTNo As String, Optional DoCode As String = "") As DataTable
        Dim _pt As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim con = New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable()
        Dim sSQL As String = ""
        Try
            sClinicalUser = _pt.GetClinicalUser()
            con.ConnectionString = _pt.GetConnectionString
            con.Open()
            cmd.Connection = con
            sSQL = "select OPN_KEY as openKey, VSC_SLNO as vslno, PT_NO as PtNo, DO_CODE as DocCode, VSD_DATE as VsdDate,"
            sSQL += " DH_NORMALDEVELOPMENT as DvpNormalYN, initcap(DH_DEVELOPHISTORY) as DvpHistory, DH_IMMUNIZATIONUPTODATE as ImunUpTODateYN, initcap(DH_IMMUNIZATIONHISTORY) as ImmunHistory, "
            sSQL += " DH_CONTACTNONE as ContactNoneYN, initcap(DH_CONTACT) as Contact,"
            sSQL += "  initcap(DH_INFORMANT) as Informant, initcap(DH_FATHER) as Father, CHIKEN_POX_YESNO as chkYN,CHIKEN_POX as chkDate,"
            sSQL += "   TB_YESNO as TBYN, TB as TBDate, PERTUSSIS_YESNO as PertussisYN ,PERTUSSIS as Pertussis,"
            sSQL += "   US_CODE as UserCode, ENT_DATE as EntDate, ED_DATE as EDDate "
            sSQL += "  from " & sClinicalUser & "PEDIATRICCONSULT "
            sSQL += " where "
            If PTNo.ToString.Trim.Length > 0 Then
                sSQL += "  PT_NO =?"
                cmd.Parameters.AddWithValue("?", PTNo.ToString.Trim)
            Else
                ' Thrown inside the Try, so the handler below catches it and the caller receives
                ' Nothing.
                Throw New Exception("PtNo Not Found")
            End If
            If DoCode <> "" Then
                sSQL += " and DO_CODE=? "
                cmd.Parameters.AddWithValue("?", DoCode)
            End If
            ' The maximum date is taken over all of the patient's rows regardless of doctor or
            ' session code. So if the latest visit belongs to another doctor or code, the result
            ' is empty even when older matching rows exist. Binding order is PTNo, the optional
            ' DoCode, PTNo again, then the session code.
            sSQL += " and VSD_DATE= (select max(VSD_DATE) from " & sClinicalUser & "PEDIATRICCONSULT where PT_NO=?) AND PEC_MHCODE=?"
            cmd.Parameters.AddWithValue("?", PTNo.ToString.Trim)
            cmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("hoCode")), ""))

            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt

        Catch ex As Exception
            _pt.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function
End Class
