' Portal data-access methods on PortalUserDAL. Each call opens its own OleDb connection from the
' AppSettings connection string and builds its SQL by concatenating caller values, with single
' quotes doubled so each value stays inside its quoted literal. The SQL uses Oracle functions such
' as NVL, TO_CHAR and TO_DATE. Results come back as a DataTable, a status string or a Boolean.
' PatientNoConvert rewrites a typed patient number into stored form using the opparam and hospital
' settings, and Checksignup runs its mobile, email and record-number checks in a fixed order. On
' any exception a method logs the error and returns Nothing or False, so callers must test for
' those values.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Exceptions

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns the pt_no rows linked to a portal user's pun_slno, matched against the trimmed id; a
    ''' user with no linked patients gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetpatientSID(ByVal nUserId As String) As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            ' Trim and Replace are called on the argument directly, so a Nothing id raises here
            ' and the catch returns Nothing.
            sqlstring = sqlstring + " select pt_no from portalpatients where pun_slno = '" + nUserId.Trim().Replace("'", "''") + "'"
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            MyConnection.Close()

            Return Mydatatable
        Catch ex As Exception
            ' The log text includes the raw URL of the current HTTP request, so these methods
            ' expect to run inside a web request when they fail.
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose in Finally runs on every path, so the connection is also released when an
            ' exception skipped the Close call above.
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the radiology attachment rows (scan number and file name) for one patient, procedure
    ''' code and BMC serial, restricted to module 'RD'.
    ''' </summary>
    Public Function RD_GetAttachedFiles(ByVal Ptno As String, ByVal BmcSlno As String, ByVal Pdcode As String, Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            ' A per-hospital connection string is used only when multidbclinic is exactly "Y" and
            ' a code is given; "y" or an empty code falls back to the default database.
            If multidbclinic = "Y" AndAlso mhcode <> "" Then
                MyConnection.ConnectionString = appSettings.GetDefaultConnectionString(mhcode)
            Else
                MyConnection.ConnectionString = appSettings.GetConnectionString()
            End If
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            sqlstring = "SELECT pt_no, "
            sqlstring += "  SCAN_NO, "
            sqlstring += "  RAC_FILENAME, "
            sqlstring += "  BMC_SLNO "
            sqlstring += " from radiologyattachments "
            sqlstring = sqlstring + " where PT_NO = '" + Replace(Ptno, "'", "''") + "'"
            sqlstring += " AND cmodule    = 'RD'"
            sqlstring = sqlstring + " AND pd_code    = '" + Replace(Pdcode, "'", "''") + "'"
            sqlstring = sqlstring + " AND bmc_slno    = '" + Replace(BmcSlno, "'", "''") + "'"
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            MyConnection.Close()

            Return Mydatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the PSC_RESULTAFTERDRVIEW portal setting for one hospital code; the caller gets a
    ''' table and must handle it having no rows.
    ''' </summary>
    Public Function Getdoctorview(ByVal hocode As String) As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            sqlstring = sqlstring + " select PSC_RESULTAFTERDRVIEW  from portalsettings where mh_code = '" + hocode.Trim().Replace("'", "''") + "'"
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            MyConnection.Close()

            Return Mydatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every ho_code in the hospital table, with no filter.
    ''' </summary>
    Public Function Gethocode() As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            sqlstring += " select ho_code from hospital "
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            MyConnection.Close()

            Return Mydatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds active portal users (pun_active = '1') by mobile number. The number is not trimmed
    ''' here, so surrounding spaces cause a miss, and several active users on one mobile give
    ''' several rows.
    ''' </summary>
    Public Function GetUserId(ByVal mobilenumber As String) As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            sqlstring = sqlstring + " select pun_slno from portaluser where puc_mobile = '" + Replace(mobilenumber, "'", "''") + "'"
            sqlstring += " and portaluser.pun_active = '1' "
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            MyConnection.Close()

            Return Mydatatable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Normalises a typed patient number into stored form. It first reads the hospital, the opparam
    ''' prefix settings and the hospital-group flag, then applies prefix and zero-padding rules. Any
    ''' unparsable digits, an empty input or a missing settings row end in the catch, which returns
    ''' Nothing.
    ''' </summary>
    Public Function PatientNoConvert(ByVal patientno As String) As String
        Dim appsettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Dim optnopath As String
        Dim optnochar As String
        Dim ptnostart As String
        Dim optnoGenerationMode As String = ""
        Dim optfirstchar As String
        Dim mhcode As String
        Dim hospitalgroup As String

        Dim CriteriaOBJ As New Criteria
        Dim dtHospDTO As New HospitalDto
        Dim hospitaldal As New HospitalDAL

        Try
            MyConnection.ConnectionString = appsettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            ' The hospital DTO is taken from element 0 of the GetHospital result, and its code is
            ' the fallback hospital when the number carries no active hospital prefix.
            dtHospDTO = hospitaldal.GetHospital(CriteriaOBJ)(0)
            ' The first two characters, uppercased, are tried as an active multihospital code; for
            ' "ab1234" the lookup is for "AB".
            sqlstring = " Select mh_code from multihospital where MHC_STATUS='Y' and mh_code='" + VB.Left(patientno, 2).ToUpper.Replace("'", "''") + "' "
            MyCommand.CommandText = sqlstring
            ' Concatenating with "" turns a missing scalar into an empty string, so the
            ' IsNullOrEmpty test catches both no row and a null value.
            mhcode = MyCommand.ExecuteScalar() & ""
            If String.IsNullOrEmpty(mhcode) Then
                mhcode = dtHospDTO.HospitalCode
            End If

            ' A non-central hospital reads opparam alone. A central one joins opparam_multi on the
            ' resolved hospital code so that opc_First comes from that hospital's own row.
            If dtHospDTO.CentralHospital = False Then
                sqlstring = "select nvl(opc_char,'N') opc_char,opc_First,OPC_PTNOSTARTCHAR,nvl(OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE from opparam"
            Else
                sqlstring = "select nvl(opparam.opc_char,'N') opc_char,opparam_multi.opc_First,opparam.OPC_PTNOSTARTCHAR,nvl(opparam.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE "
                sqlstring += "from opparam,opparam_multi where mh_code='" + mhcode + "'"
            End If
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                ' Only the first row is read. If there is none, GetString throws and the method
                ' returns Nothing.
                MyDataReader.Read()
                optnopath = MyDataReader.GetString(0).ToUpper
                ' When opc_char is 'N' (NVL also maps null to 'N'), the prefix and start character
                ' are forced to blank, whatever the table holds.
                If optnopath.Trim <> "N" Then
                    If MyDataReader.IsDBNull(1) Then
                        optfirstchar = ""
                    Else
                        optfirstchar = MyDataReader.GetString(1).ToUpper
                    End If
                    If MyDataReader.IsDBNull(2) Then
                        ptnostart = ""
                    Else
                        ptnostart = MyDataReader.GetString(2).ToUpper
                    End If
                Else
                    optfirstchar = ""
                    ptnostart = ""
                End If
                ' The generation mode defaults to 'D' through NVL; only 'A' changes the prefix
                ' handling below.
                optnoGenerationMode = MyDataReader.GetString(3).ToUpper
            End Using

            sqlstring = "select NVL(hospitalGroup,'N') hospitalGroup from hospital"
            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                MyDataReader.Read()
                hospitalgroup = MyDataReader.GetString(0).ToUpper
            End Using

            ' Uppercasing before the letter test lets the 65–90 range (A–Z) also accept lowercase
            ' input.
            patientno = patientno.ToUpper()
            optnochar = optfirstchar
            ' In mode 'A' a leading letter becomes the prefix and is cut off: "b45" becomes "B45",
            ' giving prefix "B" and number "45". Input without a leading letter gets prefix "A".
            ' An empty input makes Asc throw.
            If optnoGenerationMode = "A" Then
                If Asc(VB.Left(patientno, 1)) >= 65 And Asc(VB.Left(patientno, 1)) <= 90 Then
                    optnochar = VB.Left(patientno, 1)
                    patientno = Mid(patientno, 2)
                Else
                    optnochar = "A"
                End If
            End If

            ' Padding rules apply only when opc_char is 'Y'; any other value falls to the plain
            ' padding in the Else branch.
            If optnopath = "Y" Then

                If IsDBNull(optnochar) Then
                    Dim LenSpace As Integer = InStr(patientno, "-")
                    patientno = VB.Left(patientno, LenSpace) + VB.Right(Format(CLng(VB.Right(patientno, Len(patientno) - LenSpace)), "000000000"), 10 - LenSpace)
                Else
                    ' Two-character prefixes pad the numeric part to 8 digits, so prefix plus
                    ' digits comes to 10 characters.
                    If VB.Len(optnochar) = 2 Then
                        If IsNumeric(VB.Left(patientno, 2)) Then
                            ' With a hyphen, everything up to and including it is kept and the
                            ' tail is padded to fit 10 characters. For "12-345", the hyphen is at
                            ' 3, the tail 345 formats as "000000345", and the rightmost 7
                            ' characters give "12-0000345".
                            Dim LenSpace As Integer = InStr(patientno, "-")
                            If LenSpace > 0 Then
                                patientno = VB.Left(patientno, LenSpace) + VB.Right(Format(CLng(VB.Right(patientno, Len(patientno) - LenSpace)), "000000000"), 10 - LenSpace)
                            Else
                                ' Only for hospital groups does a non-blank OPC_PTNOSTARTCHAR
                                ' replace the configured prefix. For example, with prefix "AB",
                                ' input "123" becomes "AB00000123".
                                If hospitalgroup = "Y" Then
                                    If IsDBNull(ptnostart) Or Len(Trim(ptnostart)) = 0 Then
                                        patientno = optnochar + Format(CLng(patientno), "00000000")
                                    Else
                                        patientno = ptnostart + Format(CLng(patientno), "00000000")
                                    End If
                                Else
                                    patientno = optnochar + Format(CLng(patientno), "00000000")
                                End If

                            End If

                        Else
                            ' A typed number whose first two characters are not numeric keeps them
                            ' as its own prefix, so "XY77" becomes "XY00000077" whatever the
                            ' configured prefix is.
                            optnochar = Left(patientno, 2)
                            patientno = optnochar + Format(CLng(Mid(patientno, 3, Len(patientno))), "00000000")
                        End If
                    Else
                        ' Any prefix length other than two, including empty, pads to 9 digits.
                        ' With prefix "A", "123" becomes "A000000123", and a typed leading
                        ' character replaces the prefix, so "K12" becomes "K000000012".
                        If IsNumeric(VB.Left(patientno, 1)) Then
                            patientno = optnochar + Format(CLng(patientno), "000000000")
                        Else
                            optnochar = Left(patientno, 1)
                            patientno = optnochar + Format(CLng(Mid(patientno, 2, Len(patientno))), "000000000")
                        End If
                    End If
                End If
            Else
                ' Only inputs shorter than 10 characters are padded. Longer ones are returned as
                ' they stand after uppercasing and the mode 'A' prefix step.
                If Len(patientno) < 10 Then
                    If optnoGenerationMode = "A" Then
                        ' Val reads leading digits and stops at the first non-digit, so "12X3"
                        ' pads as 12. In mode 'A', "45" becomes "A000000045"; otherwise it becomes
                        ' "0000000045".
                        patientno = optnochar + Val(patientno).ToString().PadLeft(9, "0"c)
                    Else
                        patientno = Val(patientno).ToString().PadLeft(10, "0"c)
                    End If
                End If

            End If
            Return patientno
        Catch ex As Exception
            ' This log call passes no exception object, so only the message text is recorded.
            appsettings.SaveTextToFile("Failed to Get PatientNumberConvert:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no PFBMASTER row exists for the patient and consultation, that is, when
    ''' feedback can still be given. False means either that feedback exists or that the query
    ''' failed.
    ''' </summary>
    Public Function Getfeedbackcount(ByVal PatId As String, ByVal consultationId As String) As Boolean
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            sqlstring = sqlstring + " select count(*) from PFBMASTER where pt_no='" + PatId.Trim().Replace("'", "''") + "' and VSC_SLNO= '" + consultationId.Trim().Replace("'", "''") + "'"
            MyCommand.CommandText = sqlstring
            Dim count As Object = MyCommand.ExecuteScalar()
            MyConnection.Close()
            ' The count comes back as an Object and is compared numerically with 0 through late
            ' binding.
            If count = 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets ADC_MARKARRIVAL to 'Y' for one booking at one location inside a transaction. True means
    ''' the statement ran and committed, even if no row matched.
    ''' </summary>
    Public Function UpdateAppointmentMarkArrival(ByVal BookingId As String, ByVal hospitalcode As String) As Boolean
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim Mydatatable As New DataTable
        Dim sqlstring As String = ""
        Dim trans As OleDbTransaction
        Try

            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            trans = MyConnection.BeginTransaction
            MyCommand.Transaction = trans
            ' A blank BookingId leaves the command text empty, so executing it throws and the
            ' catch rolls back and returns False.
            If BookingId <> "" Then
                sqlstring = "update ADVBOOKBLCK set ADC_MARKARRIVAL   = 'Y'  where BK_SLNO='" + BookingId.Trim().Replace("'", "''") + "' and LH_CODE ='" + hospitalcode.Trim.Replace("'", "''") + "'"
            End If

            MyCommand.CommandText = sqlstring
            Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                Mydatatable.Load(MyDataReader)
            End Using
            trans.Commit()
            MyConnection.Close()
            Return True

        Catch ex As Exception
            ' Rollback runs only when the transaction was started, so a failure while opening the
            ' connection goes straight to logging.
            If trans IsNot Nothing Then trans.Rollback()
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Checks whether a sign-up may proceed and returns a status code. "Mob" means an active user
    ''' already has this mobile and "email" means the same for the email; both are checked in that
    ''' order and the first hit returns. With a record number, "Existing" means it matches a patient
    ''' and "NoMobAndMrd" means it does not. A blank record number returns "Existing", and an error
    ''' returns Nothing.
    ''' </summary>
    Public Function Checksignup(ByVal mobNo As String, ByVal email As String, Optional ByVal mrdno As String = "null") As String
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim sqlstring As String = ""
        Dim Mydatatable As New DataTable
        Dim mydatatable1 As New DataTable
        Dim Mydatatable2 As New DataTable
        Dim Mydatatable3 As New DataTable
        Dim trans As OleDbTransaction
        Dim DisplayMsg As String
        Dim mydatatable4 As New DataTable
        Dim classdbfunctions As New ClassDbFunctions
        Dim txtpunslno, txtmobno As String
        Dim text As String = ""
        Dim MobRet As DataTable
        Dim Mydatatable5 As New DataTable
        Dim mydatatable6 As New DataTable
        Dim PwdRet As DataTable
        Dim Ptoldinp As New DataTable
        Dim Ptnoreg As New DataTable
        ' The literal "null" is the default marker for an omitted record number and is treated as
        ' blank.
        If mrdno = "null" Then mrdno = ""
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection

            'PATIENT CHECKING CONDITION


            If Trim(mobNo) <> "" Then
                sqlstring = "SELECT PU.PUC_MOBILE from portaluser PU"

                If mobNo.Trim.Length <> 0 Then
                    sqlstring = sqlstring + " where PU.PUC_MOBILE = '" + mobNo.Trim.Replace("'", "''") + "' and pun_active='1'"
                End If

                MyCommand.CommandText = sqlstring


                Using MyDataReader As OleDbDataReader = MyCommand.ExecuteReader()
                    Mydatatable5.Load(MyDataReader)
                End Using

                If Mydatatable5.Rows.Count > 0 Then

                    text = "Mob"

                    Return text

                End If
            End If

            ' The email is compared untrimmed against "" but trimmed in the query, so a
            ' whitespace-only email still runs a lookup for an empty address.
            If email <> "" Then

                sqlstring = "SELECT puc_email from portaluser where  puc_email='" + email.Trim.Replace("'", "''") + "' and pun_active='1'"
                MyCommand.CommandText = sqlstring
                Using MyDataReader3 As OleDbDataReader = MyCommand.ExecuteReader()
                    mydatatable3.Load(MyDataReader3)
                End Using
                If mydatatable3.Rows.Count > 0 Then

                    text = "email"

                    Return text

                End If
            End If

            If Trim(mrdno) <> "" Then

                sqlstring = "SELECT P.PT_NO from patient P"

                If mrdno.Trim.Length <> 0 Then
                    sqlstring = sqlstring + " where P.PT_NO = '" + mrdno.Trim.Replace("'", "''") + "'"
                End If


                ' When a mobile is supplied, the record number must also match that patient's
                ' PTC_MOBILE. A patient whose stored mobile differs therefore gives "NoMobAndMrd".
                If mobNo.Trim.Length <> 0 Then
                    sqlstring = sqlstring + " and P.PTC_MOBILE = '" + mobNo.Trim.Replace("'", "''") + "'"
                End If

                MyCommand.CommandText = sqlstring

                Using MyDataReader123 As OleDbDataReader = MyCommand.ExecuteReader()

                    mydatatable2.Load(MyDataReader123)

                End Using

                If mydatatable2.Rows.Count > 0 Then

                    text = "Existing"
                ElseIf mydatatable2.Rows.Count = 0 Then
                    text = "NoMobAndMrd"

                    Return text

                End If
            Else
                text = "Existing"
            End If
            Return text
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns patients matching both a date of birth given as dd/mm/yyyy and a mobile number,
    ''' newest ptd_eddate first, with the date of birth reformatted as YYYY-MM-DD. The inner join to
    ''' salutation drops patients without a matching sa_code.
    ''' </summary>
    Public Function CheckpatientAvailable(ByVal dateOfBirth As String, ByVal mobNo As String) As DataTable
        Dim appSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim sqlstring As String = ""
        Dim MyDatatable As New DataTable
        Dim MyDatatable1 As New DataTable
        Dim trans As OleDbTransaction
        Try
            MyConnection.ConnectionString = appSettings.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            ' Both inputs must be non-blank. Otherwise the connection is closed and the function
            ' ends without a Return, giving Nothing, the same value as an error.
            If mobNo.Trim.Length <> 0 And dateOfBirth.Trim.Length <> 0 Then
                sqlstring = "SELECT P.PT_NO,to_char(P.ptd_dob,'YYYY-MM-DD') ptd_dob,p.ptc_mobile,p.ptc_ptname,p.ptc_sex,p.sa_code,s.sac_desc,s.sac_alias from patient P,salutation s  "
                sqlstring += "where p.sa_code = s.sa_code "

                If dateOfBirth.Trim.Length <> 0 Then
                    ' A date not in dd/mm/yyyy form makes TO_DATE fail in the database, which
                    ' reaches the catch and returns Nothing.
                    sqlstring = sqlstring + " AND P.ptd_dob = TO_DATE ('" + dateOfBirth.Replace("'", "''") + "','dd/mm/yyyy') "
                End If

                If mobNo.Trim.Length <> 0 Then
                    sqlstring = sqlstring + " AND  P.ptc_mobile = '" + mobNo.Trim.Replace("'", "''") + "'"
                End If
                sqlstring += " order by ptd_eddate desc"
                MyCommand.CommandText = sqlstring

                Using MyDataReader12 As OleDbDataReader = MyCommand.ExecuteReader()
                    MyDatatable1.Load(MyDataReader12)
                End Using
                Return MyDatatable1
            Else
                MyConnection.Close()
            End If


        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            appSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()

        End Try
    End Function


End Class
