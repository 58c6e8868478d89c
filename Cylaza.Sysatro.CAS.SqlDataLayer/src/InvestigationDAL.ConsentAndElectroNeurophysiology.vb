' Reads and writes surgery consents with their lists of consented procedures, and
' electroneurophysiology records, in tables whose names are prefixed with the clinical user value
' from AppSettings. Each public method opens its own OleDb connection, refreshes sClinicalUser
' from the settings before building any SQL, runs its statements and closes the connection. The
' two Save methods work inside one transaction. A code that parses to 0 means an insert under a
' freshly generated code, any other code means an update of the matching row, and the code is
' returned for the Load methods to filter on. Errors are rolled back where a transaction exists,
' logged through SaveTextToFile and returned as an empty string, 0 or Nothing instead of being
' thrown.
Imports System.Data.oledb
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization


Partial Public Class InvestigationDAL

    ''' <summary>
    ''' Saves one consent and its procedure rows in a single transaction and returns the consent
    ''' code as text, or an empty string when anything fails. Surgery holds the procedure codes and
    ''' Surgeryname the matching descriptions by index, so Surgeryname needs at least as many
    ''' entries as Surgery. A shorter array raises an index error, which rolls the whole save back.
    ''' </summary>
    Public Function SaveConsent(ByVal _Consent As ConsentDto, ByVal Surgery() As String, ByVal Surgeryname() As String) As String
        Dim myTrans As OleDbTransaction = Nothing
        Dim cn As String = ""
        Dim dt As DataTable = New DataTable()
        Dim cnsentcode As Long = 0

        Dim settings As New AppSettings
        Using cnOrders As New OleDbConnection()
            Using cmd As New OleDbCommand()
                Try
                    cnOrders.ConnectionString = settings.GetConnectionString()
                    cnOrders.Open()
                    ' sClinicalUser is set here on every call and is prepended directly to each
                    ' table name, so it must carry any separator the table reference needs.
                    sClinicalUser = settings.GetClinicalUser()
                    cmd.Connection = cnOrders
                    ' The command must be enlisted in the transaction, because OleDb refuses to
                    ' run a command on a connection with a pending local transaction unless
                    ' cmd.Transaction is set.
                    myTrans = cnOrders.BeginTransaction()
                    cmd.Transaction = myTrans
                    ' Val reads the leading number of the code, so "12" gives 12 and takes the
                    ' update path, while a code with no leading digits gives 0 and takes the
                    ' insert path.
                    cnsentcode = Val(_Consent.ConsentCode)

                    If cnsentcode = 0 Then

                        ' The new consent code is one more than the highest existing code, or 1
                        ' when the table is empty. It is read on the same connection inside the
                        ' transaction, before the insert that uses it.
                        ' The table is locked until the transaction ends, so concurrent saves
                        ' read distinct codes.
                        cmd.CommandText = "LOCK TABLE " & sClinicalUser & "CONSENT IN EXCLUSIVE MODE"
                        cmd.ExecuteNonQuery()
                        cn = "select nvl(max(CONSENTCODE),0)+1 as CONSENTCODE from " & sClinicalUser & "CONSENT"
                        cmd.CommandText = cn
                        cnsentcode = Val(cmd.ExecuteScalar & "")

                        ' The new code, the surgery date and the SURGCONSENTYESNO flag are written
                        ' into the SQL text, STATUS is always 'Y' and ENT_DATE is the database
                        ' time; the other eleven columns take positional placeholders.
                        cn = "INSERT INTO " & sClinicalUser & "CONSENT (CONSENTCODE,PT_NO,VSC_SLNO,DO_CODE,DEPT_CODE,Selection_Type,PAT_TYPE,SURGERY_DATE,SURGEON_CODE,"
                        cn += "SURGCONSENTYESNO,ANAESCONSENTYESNO,US_CODE,ENT_DATE,STATUS,TREATMENT,CON_MHCODE)VALUES("
                        cn += "" & cnsentcode & ",?,?,?,?,"
                        cn += "?,?,"
                        ' The date is formatted with the invariant culture in the exact layout the
                        ' to_date mask expects, with HH giving a 24-hour hour to match hh24; a
                        ' time of 14:30 is sent as 14:30:00, not 02:30:00.
                        cn += "to_date('" & _Consent.ConsentDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                        ' SURGCONSENTYESNO is 'Y' only when SurgeryType is exactly "S"; any other
                        ' value, including Nothing, stores 'N'.
                        cn += "?,'" & IIf(_Consent.SurgeryType = "S", "Y", "N") & "',?,"
                        cn += "?,sysdate,'Y',?,?"
                        cn += ")"

                        cmd.CommandText = cn
                        ' The parameter collection is cleared before each statement because the
                        ' same command object is reused, and leftover values would shift every
                        ' positional placeholder.
                        cmd.Parameters.Clear()
                        ' OleDb binds "?" placeholders by position, not by name, so these calls
                        ' must stay in the order of the placeholders: PT_NO, VSC_SLNO, DO_CODE,
                        ' DEPT_CODE, Selection_Type, PAT_TYPE, SURGEON_CODE, ANAESCONSENTYESNO,
                        ' US_CODE, TREATMENT, CON_MHCODE.
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Ptno))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Visitno))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Docode))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.DpCode))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.SurgeryType))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.OPIP))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.SurgeonCode))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.LocalAnaesthesia))
                        ' US_CODE and CON_MHCODE come from the current web session, and a missing
                        ' session entry becomes NULL through ParamValue.
                        cmd.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("UserCode")))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Treatment))
                        cmd.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
                        cmd.ExecuteNonQuery()

                        ' Each procedure code becomes one SURGERYCONSENT row under the new consent
                        ' code, with the Surgeryname entry at the same index as its description;
                        ' an empty Surgery array saves the consent alone.
                        If Surgery.Length > 0 Then
                            For i = 0 To Surgery.Count - 1
                                cn = "insert into " & sClinicalUser & "SURGERYCONSENT(CONSENTCODE,PT_NO,VSC_SLNO,SR_CODE,DO_CODE,SR_TYPE,SCC_SURGERYDESC) values ("
                                cn += "" & cnsentcode & ","
                                cn += "?,?,?,?,?,?)"
                                cmd.CommandText = cn
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Ptno))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Visitno))
                                cmd.Parameters.AddWithValue("?", ParamValue(Surgery(i)))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Docode))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.SurgeryType))
                                cmd.Parameters.AddWithValue("?", ParamValue(Surgeryname(i)))
                                cmd.ExecuteNonQuery()
                            Next

                        End If
                    Else
                        ' On the update path only TREATMENT, SURGERY_DATE, ANAESCONSENTYESNO and
                        ' Selection_Type change. SURGCONSENTYESNO, SURGEON_CODE, DEPT_CODE and the
                        ' other insert-time columns keep their stored values.
                        cn = "UPDATE " & sClinicalUser & "CONSENT SET "
                        cn += "TREATMENT=?,"
                        cn += "SURGERY_DATE=to_date('" & _Consent.ConsentDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                        cn += " ANAESCONSENTYESNO=?,"
                        cn += "Selection_Type=?"
                        ' The row must match the patient and doctor as well as the code, so a code
                        ' passed with another patient or doctor updates nothing.
                        cn += " WHERE CONSENTCODE=" & cnsentcode & " AND PT_NO=? AND DO_CODE =?"

                        cmd.CommandText = cn
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Treatment))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.LocalAnaesthesia))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.SurgeryType))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Ptno))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Docode))
                        ' Throwing here sends control to the Catch block, which rolls back and
                        ' returns an empty string, so the procedure rows below are never touched
                        ' for a consent that was not found.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New InvalidOperationException("No consent matched the code, patient and doctor.")
                        End If

                        ' The procedure list is replaced as a whole: every row for this consent
                        ' code is deleted and the arrays are inserted again, so an empty Surgery
                        ' array leaves the consent with no procedures.
                        cn = "DELETE FROM " & sClinicalUser & "SURGERYCONSENT WHERE  CONSENTCODE=" & cnsentcode & ""
                        cmd.CommandText = cn
                        cmd.Parameters.Clear()
                        cmd.ExecuteNonQuery()
                        If Surgery.Length > 0 Then
                            For i = 0 To Surgery.Count - 1
                                cn = "insert into " & sClinicalUser & "SURGERYCONSENT(CONSENTCODE,PT_NO,VSC_SLNO,SR_CODE,DO_CODE,SR_TYPE,SCC_SURGERYDESC) values ("
                                cn += "" & cnsentcode & ","
                                cn += "?,?,?,?,?,?)"
                                cmd.CommandText = cn
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Ptno))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Visitno))
                                cmd.Parameters.AddWithValue("?", ParamValue(Surgery(i)))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.Docode))
                                cmd.Parameters.AddWithValue("?", ParamValue(_Consent.SurgeryType))
                                cmd.Parameters.AddWithValue("?", ParamValue(Surgeryname(i)))
                                cmd.ExecuteNonQuery()
                            Next

                        End If
                    End If


                    ' Commit makes the writes visible and, on the insert path, releases the table
                    ' lock taken before the code was read.
                    myTrans.Commit()

                    cnOrders.Close()

                    ' The Long code is converted to text to match the String return type, so 42
                    ' becomes "42".
                    Return cnsentcode

                Catch ex As Exception
                    ' myTrans is still Nothing when the failure came before BeginTransaction, such
                    ' as a failed Open, and then there is nothing to roll back.
                    If myTrans IsNot Nothing Then myTrans.Rollback()
                    ' The log entry records the class and method name, the exception message and
                    ' the raw URL of the current web request.
                    settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    ' Callers detect failure by the empty string, since every successful save
                    ' returns a non-zero code.
                    Return ""
                End Try
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Returns the consents of one patient, each with doc_name of its surgeon, narrowed by visit,
    ''' doctor and consent number only when those arguments are given. It returns Nothing on any
    ''' error, as opposed to an empty table when nothing matches.
    ''' </summary>
    Public Function LoadConsent(ByVal Ptno As String, ByVal VisitNo As String, ByVal docode As String, ByVal nConsentNo As Long) As DataTable
        Dim cn As String = ""
        Dim dt As DataTable = New DataTable()

        Dim settings As New AppSettings
        Using cnOrders As New OleDbConnection()
            Using cmd As New OleDbCommand()
                Try
                    cnOrders.ConnectionString = settings.GetConnectionString()
                    cnOrders.Open()
                    sClinicalUser = settings.GetClinicalUser()
                    cmd.Connection = cnOrders

                    cn = "Select CONSENTCODE,PT_NO,VSC_SLNO,CONSENT.DO_CODE,DEPT_CODE,Selection_Type,PAT_TYPE,SURGERY_DATE,SURGEON_CODE,"
                    ' The join to doctor is on SURGEON_CODE and is an inner join, so a consent
                    ' whose surgeon has no doctor row is not returned; doctor carries no
                    ' sClinicalUser prefix.
                    cn += " SURGCONSENTYESNO,ANAESCONSENTYESNO,STATUS,TREATMENT,CON_MHCODE,doc_name from " & sClinicalUser & "CONSENT,doctor "
                    cn += " where CONSENT.SURGEON_CODE=doctor.do_code AND PT_NO=? "
                    ' Each optional filter appends its placeholder and its parameter together,
                    ' which keeps positions aligned whichever filters are used.
                    cmd.Parameters.AddWithValue("?", ParamValue(Ptno))
                    ' Visual Basic compares Nothing as equal to an empty string, so a Nothing
                    ' argument also skips its filter.
                    If VisitNo <> "" Then
                        cn += " AND VSC_SLNO =? "
                        cmd.Parameters.AddWithValue("?", ParamValue(VisitNo))
                    End If
                    If docode <> "" Then
                        cn += " AND CONSENT.DO_CODE =? "
                        cmd.Parameters.AddWithValue("?", ParamValue(docode))
                    End If
                    ' A consent number of 0 or less adds no filter, so ("P1", "", "D1", 0) returns
                    ' every consent of that patient with that doctor across all visits.
                    If nConsentNo > 0 Then cn += " and CONSENTCODE=" & nConsentNo & ""

                    cmd.CommandText = cn
                    Using rdOrdReader As OleDbDataReader = cmd.ExecuteReader()
                        ' DataTable.Load builds the columns from the reader's result set, so the
                        ' table has the selected columns even when no row matches.
                        dt.Load(rdOrdReader)
                    End Using

                    cnOrders.Close()

                    Return dt

                Catch ex As Exception
                    settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    Return Nothing
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Lists the SURGERYCONSENT rows of one consent with a description column and the stored code
    ''' repeated as SURGCODE, or returns Nothing on error; no transaction is used.
    ''' </summary>
    Public Function LoadConsentProcedures(ByVal nConsentNo As Long, ByVal sType As String) As DataTable
        Dim cn As String = ""
        Dim dt As DataTable = New DataTable()

        Dim settings As New AppSettings
        Using cnOrders As New OleDbConnection()
            Using cmd As New OleDbCommand()
                Try
                    cnOrders.ConnectionString = settings.GetConnectionString()
                    cnOrders.Open()
                    sClinicalUser = settings.GetClinicalUser()
                    cmd.Connection = cnOrders
                    If sType = "S" Then
                        ' For sType "S", the (+) outer join keeps procedures with no SURMAST
                        ' entry, and nvl falls back to the description saved in SCC_SURGERYDESC.
                        cn = "select PT_NO,VSC_SLNO,SURGERYCONSENT.SR_CODE,DO_CODE,SR_TYPE,nvl(SRC_DESC,SURGERYCONSENT.SCC_SURGERYDESC) description,SURGERYCONSENT.SR_CODE SURGCODE from " & sClinicalUser & "SURGERYCONSENT,SURMAST "
                        cn += " where SURGERYCONSENT.SR_CODE=SURMAST.SR_CODE(+) AND CONSENTCODE=" & nConsentNo & ""
                    Else
                        ' Any other sType joins PRODESCRIPTION with an inner join, so a stored
                        ' code with no PD_CODE match is left out and the saved SCC_SURGERYDESC is
                        ' not read.
                        cn = "select PT_NO,VSC_SLNO,PD_CODE,DO_CODE,SR_TYPE,PDC_DESC description,SURGERYCONSENT.SR_CODE SURGCODE from " & sClinicalUser & "SURGERYCONSENT,PRODESCRIPTION "
                        cn += " where SURGERYCONSENT.SR_CODE=PRODESCRIPTION.PD_CODE AND CONSENTCODE=" & nConsentNo & ""
                    End If

                    cmd.CommandText = cn
                    Using rdOrdReader As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(rdOrdReader)
                    End Using

                    cnOrders.Close()

                    Return dt

                Catch ex As Exception
                    settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    Return Nothing
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts or updates one electroneurophysiology record in a transaction and returns its
    ''' PHY_CODE, or 0 on failure. Generated codes start at 1, so 0 never names a saved record.
    ''' </summary>
    Public Function SaveElectroNeurophysiology(ByVal _Electro As ElectroNeurophysiologyDto) As Long
        Dim myTrans As OleDbTransaction = Nothing
        Dim cn As String = ""
        Dim dt As DataTable = New DataTable()
        Dim nElectroNo As Long = 0

        Dim settings As New AppSettings
        Using cnOrders As New OleDbConnection()
            Using cmd As New OleDbCommand()
                Try
                    cnOrders.ConnectionString = settings.GetConnectionString()
                    cnOrders.Open()
                    sClinicalUser = settings.GetClinicalUser()
                    cmd.Connection = cnOrders
                    myTrans = cnOrders.BeginTransaction()
                    cmd.Transaction = myTrans
                    ' As in SaveConsent, a PHY_CODE that Val reads as 0 selects the insert path,
                    ' and any other number selects an update.
                    nElectroNo = Val(_Electro.PHY_CODE)

                    If nElectroNo = 0 Then

                        ' The new PHY_CODE is one more than the highest existing one, or 1 when
                        ' the table is empty.
                        ' The table is locked until the transaction ends, so concurrent saves
                        ' read distinct codes.
                        cmd.CommandText = "LOCK TABLE " & sClinicalUser & "ELECTRONEUROPHY IN EXCLUSIVE MODE"
                        cmd.ExecuteNonQuery()
                        cn = "select nvl(max(PHY_CODE),0)+1 as PHY_CODE from " & sClinicalUser & "ELECTRONEUROPHY"
                        cmd.CommandText = cn
                        nElectroNo = Val(cmd.ExecuteScalar & "")

                        ' PHY_CODE and PHY_DATE are written into the SQL text and PHY_EDDATE is
                        ' the database time; the remaining 21 columns take positional
                        ' placeholders.
                        cn = "INSERT INTO " & sClinicalUser & "ELECTRONEUROPHY (PHY_CODE, PT_NO, VSC_SLNO, DO_CODE, PHY_DATE, PHY_CONSULTANT, DIAGNOSIS,MEDICATION,"
                        cn += " NERVE1, NERVE2, NERVE3, NERVE4, NERVE5, NERVE6, NERVE7, EMG,POTEN1, POTEN2, POTEN3, EEG, PAT_TYPE, US_CODE,PHY_EDDATE,ELN_MHCODE )VALUES("
                        cn += "" & nElectroNo & ",?,?,?,"
                        ' Only the day is sent, so any time part of PHY_DATE is dropped and the
                        ' stored value falls at midnight of that day.
                        cn += "to_date('" & _Electro.PHY_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        cn += "?,?,?,"
                        cn += "?,?,?,?,?,"
                        cn += "?,?,?,?,?,"
                        cn += "?,?,?,"
                        cn += "?,sysdate,?"
                        cn += ")"

                        cmd.CommandText = cn
                        cmd.Parameters.Clear()
                        ' The 21 values follow the placeholder order exactly, ending with US_CODE
                        ' and ELN_MHCODE from the web session.
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PT_NO))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.VSC_SLNO))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.DO_CODE))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PHY_CONSULTANT))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.DIAGNOSIS))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.MEDICATION))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE1))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE2))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE3))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE4))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE5))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE6))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE7))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.EMG))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN1))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN2))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN3))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.EEG))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PAT_TYPE))
                        cmd.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("UserCode")))
                        cmd.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
                        cmd.ExecuteNonQuery()


                    Else
                        ' The update rewrites DIAGNOSIS through EEG, PAT_TYPE and PHY_CONSULTANT
                        ' and stamps PHY_EDDATE, while PHY_DATE, VSC_SLNO, US_CODE and ELN_MHCODE
                        ' stay as first saved.
                        cn = "UPDATE " & sClinicalUser & "ELECTRONEUROPHY SET "
                        cn += "DIAGNOSIS=?,"
                        cn += "MEDICATION=?,"
                        cn += "NERVE1=?,"
                        cn += "NERVE2=?,"
                        cn += "NERVE3=?,"
                        cn += "NERVE4=?,"
                        cn += "NERVE5=?,"
                        cn += "NERVE6=?,"
                        cn += "NERVE7=?,"
                        cn += "EMG=?,"
                        cn += "POTEN1=?,"
                        cn += "POTEN2=?,"
                        cn += "POTEN3=?,"
                        cn += "EEG=?,"
                        cn += "PAT_TYPE=?,"
                        cn += "PHY_EDDATE=sysdate,"
                        cn += "PHY_CONSULTANT=? "

                        ' After the sixteen SET values, the parameters end with PT_NO and DO_CODE
                        ' for this WHERE clause.
                        cn += " WHERE PHY_CODE=" & nElectroNo & " AND PT_NO=? AND DO_CODE =?"

                        cmd.CommandText = cn
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.DIAGNOSIS))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.MEDICATION))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE1))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE2))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE3))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE4))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE5))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE6))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.NERVE7))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.EMG))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN1))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN2))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.POTEN3))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.EEG))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PAT_TYPE))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PHY_CONSULTANT))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.PT_NO))
                        cmd.Parameters.AddWithValue("?", ParamValue(_Electro.DO_CODE))
                        ' The affected row count is not checked, so when no row matches the code,
                        ' patient and doctor, nothing changes and the method still commits and
                        ' returns the code.
                        cmd.ExecuteNonQuery()


                    End If


                    myTrans.Commit()

                    cnOrders.Close()

                    ' On the update path this is the caller's own code as read by Val, and on the
                    ' insert path it is the newly generated one.
                    Return nElectroNo

                Catch ex As Exception
                    If myTrans IsNot Nothing Then myTrans.Rollback()
                    settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    ' 0 is the failure value, distinct from any code this method returns on
                    ' success.
                    Return 0
                End Try
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Returns the records of one patient, doctor and visit, each with doc_name of its consultant.
    ''' Unlike LoadConsent, all three filters always apply, so an empty visit or doctor is bound as
    ''' given rather than skipped.
    ''' </summary>
    Public Function LoadElectroNeurophysiology(ByVal Ptno As String, ByVal VisitNo As String, ByVal docode As String, ByVal nElectroNo As Long) As DataTable
        Dim cn As String = ""
        Dim dt As DataTable = New DataTable()

        Dim settings As New AppSettings
        Using cnOrders As New OleDbConnection()
            Using cmd As New OleDbCommand()
                Try
                    cnOrders.ConnectionString = settings.GetConnectionString()
                    cnOrders.Open()
                    sClinicalUser = settings.GetClinicalUser()
                    cmd.Connection = cnOrders

                    cn = "Select PHY_CODE, PT_NO, VSC_SLNO, ELECTRONEUROPHY.DO_CODE, PHY_DATE, PHY_CONSULTANT, DIAGNOSIS,MEDICATION,"
                    cn += " NERVE1, NERVE2, NERVE3, NERVE4, NERVE5, NERVE6, NERVE7, EMG,POTEN1, POTEN2, POTEN3, EEG, PAT_TYPE,ELN_MHCODE,doc_name from " & sClinicalUser & "ELECTRONEUROPHY,doctor "
                    ' The join to doctor is on PHY_CONSULTANT and is an inner join, so records
                    ' whose consultant has no doctor row are not returned.
                    cn += " where ELECTRONEUROPHY.PHY_CONSULTANT=doctor.do_code AND PT_NO=? AND ELECTRONEUROPHY.DO_CODE =? AND VSC_SLNO =? "
                    ' Parameters are added in SQL order (PT_NO, DO_CODE, VSC_SLNO), which differs
                    ' from the method's argument order.
                    cmd.Parameters.AddWithValue("?", ParamValue(Ptno))
                    cmd.Parameters.AddWithValue("?", ParamValue(docode))
                    cmd.Parameters.AddWithValue("?", ParamValue(VisitNo))
                    ' A record number of 0 or less adds no filter and returns every record for
                    ' that patient, doctor and visit.
                    If nElectroNo > 0 Then cn += " and PHY_CODE=" & nElectroNo & ""

                    cmd.CommandText = cn
                    Using rdOrdReader As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(rdOrdReader)
                    End Using

                    cnOrders.Close()

                    Return dt

                Catch ex As Exception
                    settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    Return Nothing
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull.Value, because ADO.NET treats a parameter whose value is Nothing as
    ''' not supplied, while DBNull.Value sends SQL NULL. Every other value, empty strings included,
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        Return value
    End Function

End Class
