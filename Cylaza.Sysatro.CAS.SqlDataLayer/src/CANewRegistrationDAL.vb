' Holds the data-access code for outpatient registration: it reads hospital OP parameters,
' doctors, sessions, consulting rooms, salutations and fees, asks database check functions about
' tokens, visits, renewals and dues, and writes patient rows. Nearly every public method opens its
' own OLE DB connection from AppSettings and runs one Oracle SQL string built by concatenation,
' with values passed through SqlText. It loads the result into a DataTable or reads a scalar, logs
' failures through SaveTextToFile, and disposes the command and connection in Finally. When no
' hospital code is passed in, the hospital comes from the web session's hoCode value.
' GeneratePatientNo works out the next free patient number, and SavePatient calls it again
' whenever an insert fails with a PR_PTNO error.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization


''' <summary>
''' The class keeps no fields, so every call stands alone and needs a live HttpContext with session
''' state, because most queries and all error logs read HttpContext.Current. Failure handling
''' differs from method to method: some return Nothing, some return "0", "N" or 0, some return a
''' partly filled table, and some wrap and rethrow the exception. Callers must check for the
''' convention of the method they use. The two private save methods are the only ones that use a
''' command supplied by the caller, and that caller owns the command's connection and any
''' transaction.
''' </summary>
Public Class CANewRegistrationDAL

    ''' <summary>
    ''' Generate Patient No
    ''' </summary>
    ''' <returns>string</returns>
    Public Function GeneratePatientNo(ByVal _OpCntCode As String) As String

        ' The three flags become True only when their column reads "Y". A NULL HOSPITALGROUP or
        ' opc_chartroomwise leaves its flag False. opc_char is wrapped in NVL(...,'Y') in the
        ' query, so a NULL there counts as True.
        Dim _HospGroup As Boolean
        Dim _opc_chartroomwise As Boolean
        ' _OpcPtNoStartChar is a literal prefix, used only for hospital-group sites that have no
        ' OPC_FIRST. _CtCode is the chart room that the allocation-range queries filter on.
        Dim _OpcPtNoStartChar As String
        Dim _opc_char As Boolean
        Dim _CtCode As String
        ' _opn_laopno starts as the last number issued and, after the increment, holds the numeric
        ' part of the candidate patient number through every later step.
        Dim _opn_laopno As Long
        ' _OPC_FIRST is the prefix placed before the digits. In generation mode "A" it is replaced
        ' by a rotating letter worked out from _OPC_PTNOCHARLAST.
        Dim _OPC_FIRST As String
        Dim _OPC_PATNOGENMODE As String
        Dim _OPC_PTNOCHARLAST As String

        ' One connection and one command serve every query in this method, in order. Both are
        ' disposed in Finally whether the method returns or throws.
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Try
            Dim u As New AppSettings
            Dim sQry As String
            Dim sOpno As String

            sQry = ""
            _OPC_FIRST = ""
            _OpcPtNoStartChar = ""
            _opn_laopno = 0
            sOpno = ""
            _CtCode = ""
            ' The default "D" matches the NVL default in the query, so any mode other than "A"
            ' takes the plain numeric formats.
            _OPC_PATNOGENMODE = "D"
            _OPC_PTNOCHARLAST = ""

            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' The query joins the OP parameter view with the hospital, the chart room and the
            ' counter for the session hospital and the given counter code. The (+) makes the
            ' HOSPITAL join outer, so a parameter row with no matching hospital still comes back,
            ' with a NULL HOSPITALGROUP.
            sQry = " SELECT HOSPITALGROUP, "
            sQry &= "       opc_chartroomwise, "
            sQry &= "       opc_ptnostartchar, "
            sQry &= "       NVL (VW_OPPARAM.opc_char, 'Y') opc_char, "
            sQry &= "       chartroom.CT_CODE, "
            ' MultiLastPatNo is always the hospital-wide counter. LastPatNo is the chart room's
            ' CTN_LASTNO when opc_chartroomwise is 'Y', and the same hospital-wide counter
            ' otherwise.
            sQry &= "       NVL(VW_OPPARAM.opn_laopno,0) MultiLastPatNo,"
            sQry &= "       DECODE (VW_OPPARAM.opc_chartroomwise, "
            sQry &= "               'Y', NVL (chartroom.CTN_LASTNO, 0), "
            sQry &= "               NVL (VW_OPPARAM.opn_laopno, 0)) "
            sQry &= "          LastPatNo, VW_OPPARAM.OPC_FIRST,NVL(VW_OPPARAM.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE,VW_OPPARAM.opc_ptnocharlast "
            sQry &= "  FROM VW_OPPARAM, "
            sQry &= "       HOSPITAL, "
            sQry &= "       chartroom, "
            sQry &= "       opcounter "
            sQry &= " WHERE     VW_OPPARAM.MH_code = HO_CODE(+) "
            sQry &= "       AND opcounter.CT_CODE = chartroom.CT_CODE "
            ' HttpContext.Current.Session("hoCode") must be set. Without a request context this
            ' line throws, and the catch below logs and rethrows.
            sQry &= "       AND VW_OPPARAM.MH_code = '" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' "
            sQry &= "       AND OPCOUNTER.CN_CODE = '" & SqlText(_OpCntCode) & "' "

            cmd.CommandText = sQry

            ' If the parameters are missing for this hospital and counter, the method stops with
            ' an exception before any number is built.
            Using objDR As OleDbDataReader = cmd.ExecuteReader

                If objDR.HasRows Then

                    ' When several rows match, each pass overwrites the variables, so the values
                    ' from the last row read are the ones used.
                    While objDR.Read

                        If Not objDR.IsDBNull(0) Then
                            _HospGroup = IIf(objDR.GetString(0) = "Y", True, False)
                        End If

                        If Not objDR.IsDBNull(1) Then
                            _opc_chartroomwise = IIf(objDR.GetString(1) = "Y", True, False)
                        End If

                        If Not objDR.IsDBNull(2) Then
                            _OpcPtNoStartChar = objDR.GetString(2)
                        End If

                        If Not objDR.IsDBNull(3) Then
                            _opc_char = IIf(objDR.GetString(3) = "Y", True, False)
                        End If

                        If Not objDR.IsDBNull(4) Then
                            _CtCode = objDR.GetString(4)
                        End If
                        ' If opc_char is on and numbering is not per chart room, the hospital
                        ' counter is taken. Every other combination takes LastPatNo. In practice
                        ' the chart-room counter is used exactly when opc_chartroomwise is 'Y',
                        ' and the hospital counter otherwise.
                        If _opc_char And Not _opc_chartroomwise Then
                            If Not objDR.IsDBNull(5) Then
                                ' GetValue returns the database number as an object, and the
                                ' assignment converts it to Long.
                                _opn_laopno = objDR.GetValue(5)
                            End If
                        Else
                            If Not objDR.IsDBNull(6) Then
                                _opn_laopno = objDR.GetValue(6)
                            End If
                        End If

                        If Not objDR.IsDBNull(7) Then
                            _OPC_FIRST = objDR.GetString(7)
                        End If

                        If Not objDR.IsDBNull(8) Then
                            _OPC_PATNOGENMODE = objDR.GetString(8)
                        End If

                        If Not objDR.IsDBNull(9) Then
                            _OPC_PTNOCHARLAST = objDR.GetString(9)
                        End If
                    End While
                Else
                    Throw New Exception("Patient No Generation Failed. Unable to Find Parameter Settings.")
                End If

            End Using
            ' The next candidate is the last number plus one, so a stored 41 gives 42. This method
            ' only reads the counters and never writes one back. Two calls with no save in between
            ' therefore start from the same candidate.
            _opn_laopno = _opn_laopno + 1

            ' Mode "A" rotates a single prefix letter past the last one used. Empty or "Z"
            ' restarts at "A", and otherwise the letter moves up one character code, so "C"
            ' becomes "D". Only the first character of _OPC_PTNOCHARLAST is looked at.
            If _OPC_PATNOGENMODE = "A" Then
                If String.IsNullOrEmpty(_OPC_PTNOCHARLAST) Or _OPC_PTNOCHARLAST = "Z" Then
                    _OPC_FIRST = "A"
                Else
                    _OPC_FIRST = Chr(Asc(_OPC_PTNOCHARLAST) + 1)
                End If
            End If

            ' With chart-room numbering, the candidate must fall inside one of the chart room's
            ' allocation ranges (ctc_from to ctc_to). Otherwise it jumps forward to the start of a
            ' later range.
            If _opc_chartroomwise Then

                sQry = " select     count(*)  from chartnoallocation  where "
                sQry &= _opn_laopno & " between ctc_from and ctc_to  and ct_Code = '" & SqlText(_CtCode) & "' "
                cmd.CommandText = sQry
                ' The count is the number of allocation ranges that contain the candidate. Zero
                ' means the candidate lies in a gap or past every range.
                Dim allocNum As Integer = cmd.ExecuteScalar
                If allocNum = 0 Then
                    ' ExecuteScalar returns the first column of the first row. The query has no
                    ' ORDER BY, so the row picked among several later ranges depends on the order
                    ' the database returns them in.
                    sQry = " select ctc_from from chartnoallocation       where  ctc_from >=" & _
                            _opn_laopno & "  and ct_Code ='" & SqlText(_CtCode) & "'  "
                    cmd.CommandText = sQry
                    ' Appending "" turns a missing row (Nothing) into an empty string. That drives
                    ' the "allocation not found" exception below.
                    Dim sAllocNo As String = cmd.ExecuteScalar & ""
                    If sAllocNo = "" Then
                        Throw New Exception("Patient ID Generation Failed.Patient Allocation Not Found")
                    Else
                        ' The candidate becomes the start of the range that was found. For
                        ' example, candidate 501 with a range that begins at 1001 continues from
                        ' 1001.
                        _opn_laopno = Val(sAllocNo)
                    End If
                End If

            End If

            ' The number is built in the first of these formats that applies. With opc_char, a
            ' prefix or two-digit year is followed by zero-padded digits. Without it, the result
            ' is either OPC_FIRST plus 9 digits in mode "A" or 10 bare digits.
            If _opc_char Then

                If _OPC_FIRST = "" Then

                    If _HospGroup Then
                        If _OpcPtNoStartChar = "" Then
                            ' The current two-digit year (invariant culture), a hyphen and 7
                            ' digits. Candidate 42 gives the year digits followed by "-0000042".
                            sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                        Else
                            ' A hospital group with its own start prefix puts it before 8 digits,
                            ' so prefix "H" and 42 give "H00000042".
                            sOpno = _OpcPtNoStartChar & _opn_laopno.ToString().PadLeft(8, "0"c)
                        End If
                    Else
                        sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                    End If
                Else
                    ' A two-character prefix takes 8 digits and any other length takes 9. "AB" and
                    ' 42 give "AB00000042", and "A" and 42 give "A000000042".
                    If Len(_OPC_FIRST) = 2 Then
                        sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(8, "0")
                    Else
                        sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                    End If
                End If

            Else

                If _OPC_PATNOGENMODE = "A" Then
                    sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                Else
                    ' With no character prefix, the number is padded to 10 digits, so 42 gives
                    ' "0000000042".
                    sOpno = _opn_laopno.ToString.PadLeft(10, "0")
                End If

            End If

            ' The loop ends only when a candidate is neither used by an existing patient nor
            ' inside a blocked range. Each pass either exits or moves to a new candidate and
            ' checks again.
            While True

                Dim sPtNo As String = ""

                ' A non-empty result means a PATIENT row already holds this number.
                sQry = " select pt_no  from patient where pt_no = '" & SqlText(sOpno) & "' "
                cmd.CommandText = sQry
                sPtNo = cmd.ExecuteScalar & ""

                If sPtNo = "" Then
                    Dim sBPNO As String = ""
                    ' BLOCKPATIENTNO holds reserved ranges. The formatted candidate is compared
                    ' with bpc_from and bpc_to as strings, so the match depends on the stored
                    ' bounds using the same format and width.
                    sQry = " SELECT bpc_to  FROM BLOCKPATIENTNO          WHERE  '" & SqlText(sOpno) & "' between bpc_from and bpc_to "
                    cmd.CommandText = sQry
                    ' With no matching row, ExecuteScalar returns Nothing, which IsDBNull does not
                    ' match. The query then runs a second time, and Nothing & "" yields an empty
                    ' string. A NULL bpc_to also leaves sBPNO empty.
                    If Not IsDBNull(cmd.ExecuteScalar) Then
                        sBPNO = cmd.ExecuteScalar & ""
                    End If

                    ' An empty result means the candidate is free and not reserved, so it is
                    ' final.
                    If Trim(sBPNO) = "" Then
                        Exit While
                    Else
                        ' Inside a blocked range, the candidate moves to the range's upper bound.
                        ' The next lines read its numeric part and step past it.
                        sOpno = sBPNO
                    End If

                    ' The digits are taken back off the right end of the bound, using the same
                    ' widths the formats use. For example, a bound whose last 7 characters are
                    ' "0000150" gives 150, and 151 becomes the next candidate.
                    If _opc_char Then
                        If _OPC_FIRST = "" Then
                            _opn_laopno = Val(Right(sOpno, 7)) + 1
                        Else
                            If Len(_OPC_FIRST) = 2 Then
                                _opn_laopno = Val(Right(sOpno, 8)) + 1
                            Else
                                _opn_laopno = Val(Right(sOpno, 9)) + 1
                            End If
                        End If
                    Else
                        ' In the no-prefix formats, the whole bound is read as a number by Val.
                        _opn_laopno = Val(sOpno) + 1
                    End If

                    ' After jumping past a blocked range, the new candidate is checked against the
                    ' chart-room allocation ranges again, as in the first pass.
                    If _opc_chartroomwise Then
                        sQry = " select     count(*)  from chartnoallocation  where "
                        sQry &= _opn_laopno & " between ctc_from and ctc_to  and ct_Code = '" & SqlText(_CtCode) & "' "
                        cmd.CommandText = sQry
                        Dim allocNum As Integer = cmd.ExecuteScalar
                        If allocNum = 0 Then
                            sQry = " select ctc_from from chartnoallocation       where  ctc_from >=" & _
                                    _opn_laopno & "  and ct_Code ='" & SqlText(_CtCode) & "'  "
                            cmd.CommandText = sQry
                            Dim sAllocNo As String = cmd.ExecuteScalar & ""
                            If sAllocNo = "" Then
                                Throw New Exception("Patient No Generation Failed.Patient Allocation Not Found")
                            Else
                                _opn_laopno = Val(sAllocNo)
                            End If
                        End If
                    End If

                    ' The candidate is re-formatted with the same rules as before, so the number
                    ' checked on the next pass has the same shape as the stored numbers.
                    If _opc_char Then
                        If _OPC_FIRST = "" Then
                            If _HospGroup Then
                                If _OpcPtNoStartChar = "" Then
                                    sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                                Else
                                    sOpno = _OpcPtNoStartChar & _opn_laopno.ToString().PadLeft(8, "0"c)
                                End If
                            Else
                                sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                            End If
                        Else
                            If Len(_OPC_FIRST) = 2 Then
                                sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(8, "0")
                            Else
                                sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                            End If
                        End If
                    Else
                        If _OPC_PATNOGENMODE = "A" Then
                            sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                        Else
                            sOpno = _opn_laopno.ToString.PadLeft(10, "0")
                        End If
                    End If

                    ' The loop restarts so the new candidate is checked for an existing patient
                    ' and a blocked range.
                    Continue While
                End If

                ' The candidate is already taken by a patient, so the method tries the next
                ' integer and formats it the same way.
                _opn_laopno = _opn_laopno + 1

                If _opc_char Then
                    If _OPC_FIRST = "" Then
                        If _HospGroup Then
                            If _OpcPtNoStartChar = "" Then
                                sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                            Else
                                sOpno = _OpcPtNoStartChar & _opn_laopno.ToString().PadLeft(8, "0"c)
                            End If
                        Else
                            sOpno = Date.Today.ToString("yy", CultureInfo.InvariantCulture) & "-" & _opn_laopno.ToString().PadLeft(7, "0"c)
                        End If
                    Else
                        If Len(_OPC_FIRST) = 2 Then
                            sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(8, "0")
                        Else
                            sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                        End If
                    End If
                Else
                    If _OPC_PATNOGENMODE = "A" Then
                        sOpno = _OPC_FIRST & _opn_laopno.ToString.PadLeft(9, "0")
                    Else
                        sOpno = _opn_laopno.ToString.PadLeft(10, "0")
                    End If
                End If

            End While

            ' Reached only through the Exit While above, so the value returned has passed both the
            ' patient check and the block check.
            Return sOpno

        Catch ex As Exception
            ' The error is logged with the request URL, then wrapped in a generic "Failed "
            ' exception. The original error stays available as the inner exception.
            Dim appSet As New AppSettings
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Doctors
    ''' </summary>
    ''' <returns>Datatable - Doctors</returns>
    Public Function GetDoctors(Optional ByVal searchVal As String = "", Optional ByVal _callFrom As String = "") As DataTable
        ' Returns the active doctors of the session hospital whose names contain searchVal.
        ' _callFrom can narrow the list further.
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            ' Each row carries the doctor's fee and renewal settings from VW_DOCTOR, together with
            ' the speciality and department codes, so callers can price a consultation without a
            ' second query.
            qry = "  SELECT DOCTOR.DO_CODE,DPC_DPTYPE, "
            qry &= "         DOCTOR.DOC_NAME, "
            qry &= "         DOCTOR.DOC_ALIAS, "
            qry &= "         VW_DOCTOR.DOC_RENTYPE, "
            qry &= "         VW_DOCTOR.DON_CONFIRST, "
            qry &= "         VW_DOCTOR.DON_CONSECOND, "
            qry &= "         VW_DOCTOR.DOC_NONCON, "
            qry &= "         SPECIALITY.SP_CODE, "
            qry &= "         DEPARTMENT.DP_CODE, "
            qry &= "         DEPARTMENT.BL_CODE, "
            qry &= "         VW_DOCTOR.DOC_PRDTYPE, "
            qry &= "         VW_DOCTOR.DON_PERIOD, "
            qry &= "         VW_DOCTOR.DON_NOVST, "
            qry &= "         VW_DOCTOR.DOC_CONTYPE, "
            qry &= "         DOCTOR.doc_qual, "
            qry &= "         SPECIALITY.SPC_ALIAS, "
            qry &= "         VW_DOCTOR.don_conthird, "
            qry &= "         speciality.spc_type, "
            qry &= "         NVL (VW_DOCTOR.don_regfee, 0) docregfee, "
            qry &= "         department.dpc_desc, "
            qry &= "         NVL (VW_DOCTOR.don_renfee, 0) don_renfee, "
            qry &= "         VW_DOCTOR.DON_CONSECONDPER "
            qry &= "    FROM DOCTOR, "
            qry &= "         DEPARTMENT, "
            qry &= "         SPECIALITY, "
            qry &= "         VW_DOCTOR "
            qry &= "   WHERE     SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE "
            qry &= "         AND SPECIALITY.SP_CODE = DOCTOR.SP_CODE "
            qry &= "         AND DOCTOR.DO_CODE = VW_DOCTOR.DO_CODE "
            ' A doctor is listed only when it is active both in the hospital-specific view and in
            ' the DOCTOR table, where a NULL status counts as 'N'.
            qry &= "         AND VW_DOCTOR.DOC_STATUS = 'Y' "
            qry &= "         AND VW_DOCTOR.MH_CODE =  '" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' "
            qry &= "         AND NVL (DOCTOR.DOC_STATUS, 'N') = 'Y' "
            ' The match ignores case and trims the search text. An empty searchVal becomes '%%',
            ' which matches every doctor with a name.
            qry &= "         AND UPPER(DOCTOR.DOC_NAME) LIKE '%" & searchVal.Trim.ToUpper().Replace("'", "''") & "%' "
            ' "CA" limits the list to departments of type 'C', and "CA_VISIT" to doctors flagged
            ' as ER managers. Any other value, including the empty default, adds no filter.
            If _callFrom = "CA" Then
                qry &= "         AND DEPARTMENT.DPC_DPTYPE='C' "
            End If
            If _callFrom = "CA_VISIT" Then
                qry &= "         AND NVL(DOCTOR.DOC_ERMANAGER,'N')='Y' "
            End If
            ' Doctors are sorted by their configured order, with names breaking ties.
            qry &= "ORDER BY DOCTOR.DOC_ORDER, DOCTOR.DOC_NAME ASC "
            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            ' Unlike most lookups here, a failure is rethrown rather than returned as Nothing.
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctors consulting.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the consultation sessions that can be chosen. Which query runs depends on the
    ''' hospital's token-or-time setting.
    ''' </summary>
    Public Function GetDoctorsession(ByVal docode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            ' CheckTokenorTime opens a separate connection of its own. If it fails and returns
            ' Nothing, the comparison below is False and the doctor-specific query runs.
            Dim tokenorTime As String = CheckTokenorTime()
            ' In mode "T", every active session whose description matches is returned, whatever
            ' docode is. Any other mode returns only the sessions linked to that doctor at the
            ' session hospital.
            If tokenorTime = "T" Then
                qry = "SELECT ""CSESSION"".""CS_CODE"" , " & _
                                 "  ""CSESSION"".""CSC_ALIAS"" , " & _
                                 "  ""CSESSION"".""CSC_DESC"" " & _
                                 "FROM ""CSESSION"" " & _
                                 "WHERE ( CSESSION.CSC_STATUS = 'Y' ) " & _
                                 "AND UPPER(CSESSION.CSC_DESC) LIKE '%" & searchVal.Trim.ToUpper().Replace("'", "''") & "%'" & _
                                 "ORDER BY ""CSESSION"".""CSC_DESC"" ASC"
            Else
                qry = " select docsession.CS_CODE,csession.CSC_DESC,csession.CSC_ALIAS " & _
                 "from csession,docsession " & _
                 "where  CSESSION.CS_CODE =DOCSESSION.CS_CODE  and " & _
                 "  DOCSESSION.DO_CODE ='" & SqlText(docode) & "' and DOCSESSION.SSC_MHCODE ='" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' " & _
                 "  and CSESSION.CSC_STATUS ='Y' " & _
                 " AND upper(CSC_DESC) LIKE '%" & searchVal.Trim.ToUpper().Replace("'", "''") & "%'"
            End If

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing on failure, so callers must check before binding.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Get Doctors ConsultingRoom
    ''' </summary>
    Public Function GetDoctorsConsultingRoom(ByVal do_date As String, ByVal opdccode As String, ByVal searchval As String, ByVal do_code As String) As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _dbFunctions As New ClassDbFunctions
        Dim dt As New DataTable
        Dim qry As String = ""


        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            ' The label joins the OPD description, the session times and the room name. An OPD
            ' called General from 9 to 1 in Room 1 gives "General(09:00AM-01:00PM)-Room 1".
            qry = " SELECT    OPDMASTER.OPDC_DESC "
            qry &= "       || '(' "
            qry &= "       || TO_CHAR (DOCAPPSCHEDULEMAST.DOD_CON_FROM, 'HH:MIAM') "
            qry &= "       || '-' "
            qry &= "       || TO_CHAR (DOCAPPSCHEDULEMAST.DOD_CON_TO, 'HH:MIAM') "
            qry &= "       || ')-' "
            qry &= "       || CONSULTINGROOMMASTER.CRC_DESC "
            qry &= "          CRC_DESC, "
            qry &= "       docappscheduledetl.crc_code, "
            qry &= "       docappschedulemast.opdc_code, "
            qry &= "       DOCAPPSCHEDULEDETL.DO_CODE ,CONSULTINGROOMMASTER.CRC_DESC consultdesc "
            qry &= "  FROM docappschedulemast, "
            qry &= "       docappscheduledetl, "
            qry &= "       CONSULTINGROOMMASTER, "
            qry &= "       OPDMASTER "
            qry &= " WHERE     docappschedulemast.doc_slno = DOCAPPSCHEDULEDETL.DOC_SLNO "
            qry &= "       AND DOCAPPSCHEDULEMAST.OPDC_CODE = OPDMASTER.OPDC_CODE "
            qry &= "       AND DOCAPPSCHEDULEDETL.CRC_CODE = CONSULTINGROOMMASTER.CRC_CODE "
            ' Cancelled schedule lines are left out, so only rooms that are still valid for that
            ' day are returned.
            qry &= "       AND DOCAPPSCHEDULEDETL.DOC_CANCEL = 'N' "
            ' do_date is parsed by CDate in the current culture and rewritten as dd/MM/yyyy for
            ' TO_DATE. A string CDate cannot read throws here and reaches the rethrowing catch.
            qry &= "       AND docappscheduledetl.dod_date = TO_DATE ('" & _dbFunctions.GetDateString(CDate(do_date), "dd/MM/yyyy") & "', 'dd/mm/yyyy') "
            qry &= "       AND DOCAPPSCHEDULEMAST.MH_CODE = '" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' "
            qry &= "       AND docappschedulemast.opdc_code = '" & SqlText(opdccode) & "'      "
            ' The room filter matches the search text without regard to case, on the room
            ' description.
            qry &= "      AND upper(CRC_DESC) LIKE '%" & searchval.Trim.ToUpper().Replace("'", "''") & "%'"
            qry &= " and DOCAPPSCHEDULEDETL.DO_CODE='" & SqlText(do_code) & "' "


            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Consulting Room.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Get Doctor Fees for Renewal
    ''' </summary>
    Public Function GetDoctorFeeForRenewal(ByVal docode As String) As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            qry = " select DO_CODE,nvl(Don_ConFirst,0) Don_ConFirst, nvl(DON_RENFEE,0) as  DON_RENFEE,DON_REGFEE as doctor_regfee,DOC_REGRENPRDTYPE , DON_REGRENPERIOD, DOC_NONCON,NVL(DON_CRCONSULT,0) DON_CRCONSULT from VW_DOCTOR where do_code='" & SqlText(docode) & "' and MH_CODE='" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' "

            cmd.CommandText = qry
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks the database function CHK_TOKEN_DUPLICATION whether the token is already taken. The
    ''' answer comes back as a one-row table with a single TokenStatus column.
    ''' </summary>
    Public Function CheckTokenDuplicate(ByVal p_date As Date, ByVal p_docode As String, ByVal p_cscode As String, ByVal p_token As Integer, ByVal p_ptno As String, ByVal p_mhcode As String) As DataTable
        Dim u As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' The date is fixed to dd/MM/yyyy in the invariant culture so it matches the TO_DATE
            ' mask. The token is passed as a quoted string even though it arrives as an Integer.
            sqlQuery = "Select CHK_TOKEN_DUPLICATION (TO_DATE('" & p_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),'" & SqlText(p_docode) & "', '" & SqlText(p_cscode) & "', '" & p_token & "', '" & SqlText(p_ptno) & "','" & SqlText(p_mhcode) & "') AS TokenStatus from dual"

            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The connection is not closed here, but disposing it in Finally releases it.
            Return dt
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the hospital's OP fee parameters together with its MULTIHOSPITAL row.
    ''' mhc_docwiseregren defaults to 'N' when unset.
    ''' </summary>
    Public Function GetOPFeeDetails(ByVal mhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " SELECT opn_regfee , opn_splfee , opc_first , opn_advfee, OPN_RENFEE,nvl(mhc_docwiseregren,'N')mhc_docwiseregren "
            sqlQuery &= " FROM VW_OPPARAM ,multihospital "
            sqlQuery &= " WHERE  MULTIHOSPITAL.MH_CODE =VW_OPPARAM.MH_CODE and  VW_OPPARAM.mh_code = '" & SqlText(mhCode) & "' "

            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the hospital's last OP number and its payment-code, renewal, nationality and
    ''' date-of-birth settings as one table. OPNO defaults to 0 and DOB_AUTOCAL to 'N'.
    ''' </summary>
    Public Function GetPatientRegistrationDetails() As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " select nvl ( opn_laopno , 0 ) as OPNO, OPC_REGCODE as REG_PD_CODE,OPC_CONCODE AS  CON_PD_CODE, OPC_RENCODE AS REN_PD_CODE, OPC_ADVCODE AS ADV_PD_CODE, OPC_MLCCODE as MLC_PD_CODE,OPC_SPLCODE as SPL_PD_CODE, OPN_RENPRD, OPC_RENTYPE,OPC_NATION,nvl(DOB_AUTOCAL,'N')DOB_AUTOCAL,DOB_REQD "
            sqlQuery &= " from VW_OPPARAM where MH_CODE='" & SqlText(CStr(HttpContext.Current.Session("HoCode"))) & "'"
            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads OPC_TOKEN_CHK for the session hospital. GetDoctorsession treats "T" as one mode and
    ''' any other value as the other.
    ''' </summary>
    Public Function CheckTokenorTime() As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim result As String = ""

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " select OPC_TOKEN_CHK  from VW_OPPARAM where MH_CODE='" & SqlText(CStr(HttpContext.Current.Session("HoCode"))) & "'"

            cmd.CommandText = sqlQuery
            ' No row gives Nothing. A NULL column cannot be converted to String, so the catch logs
            ' it and also returns Nothing.
            result = cmd.ExecuteScalar
            cn.Close()
            Return result
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a visit key for the current year and asks chk_patvisitstatus about this doctor and
    ''' patient. The result is returned as text.
    ''' </summary>
    Public Function Checkvisitstatus(ByVal docode As String, ByVal ptno As String, ByVal hocode As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sVisiSQ As String
        Dim sysdate As Date
        Dim result As String = ""
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' GEN_VSCSLNO is given the current year and the hospital code.
            sqlQuery = " Select  GEN_VSCSLNO(" & Date.Today.Year & ",'" & SqlText(hocode) & "') from dual "
            cmd.CommandText = sqlQuery
            Dim vNo As String = CStr(cmd.ExecuteScalar)
            ' The first two characters of the generated value are dropped and the hospital code is
            ' put in front. If the function returns Nothing, Substring throws and the method
            ' returns Nothing.
            sVisiSQ = hocode & vNo.Substring(2)
            ' The fallback key is the current year followed by "000001". It applies only when the
            ' combined key is empty.
            If sVisiSQ = "" Then
                sysdate = Date.Today
                sVisiSQ = sysdate.Year & "000001"
            End If
            ' The fourth argument is always 0. A NULL function result becomes an empty string
            ' through the appended "".
            sqlQuery = " select chk_patvisitstatus('" & SqlText(docode) & "','" & SqlText(ptno) & "','" & SqlText(sVisiSQ) & "',0,'" & SqlText(hocode) & "') from dual "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar & ""
            cn.Close()
            Return result
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Salutation List
    ''' </summary>
    Public Function GetSalutationForRegistration(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = "    SELECT SALUTATION.SA_CODE AS SaCode "
            qry &= "  , SALUTATION.SAC_DESC "
            qry &= "  , SALUTATION.SAC_SEX , "
            qry &= "    SALUTATION.SAC_ALIAS AS SaAlias "
            qry &= "    FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) and SAC_SEX in ('M','F','O')  "

            ' sFilterConditions is treated as a single SA_CODE value, not as a free-form
            ' condition.
            If sFilterConditions.Length > 0 Then

                qry &= " AND SALUTATION.SA_CODE= '" & SqlText(sFilterConditions) & "'"

            End If

            ' An order value of 0 sorts as 99, so unordered entries come after ordered ones.
            ' Orders 1, 2 and 0 sort as 1, 2, 99, and ties are settled by alias. This is why
            ' InsertSalutation's order of 0 puts UNKNOWN near the end.
            qry &= "  ORDER BY decode(SAN_ORDER,0,99,san_order), SALUTATION.SAC_ALIAS  ASC "

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Calls CHK_DOCSESSION for the doctor, session, date and hospital. A NULL answer becomes 'N'
    ''' in the DocSessionValue column, so the single row always has a value.
    ''' </summary>
    Public Function GetDoctorSessionDetails(ByVal p_docode As String, ByVal p_cscode As String, ByVal p_date As Date, ByVal p_mhcode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = "Select nvl(CHK_DOCSESSION ('" & SqlText(p_docode) & "', '" & SqlText(p_cscode) & "', TO_DATE('" & p_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),'" & SqlText(p_mhcode) & "'),'N') as DocSessionValue from dual"

            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts this patient's visits to the doctor and session on the given date at the hospital.
    ''' Only visits that have a serial number and are not cancelled are counted.
    ''' </summary>
    Public Function CheckVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim visitcount As Integer = 0

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " select count ( *) counts from visitdetl where pt_no ='" & SqlText(ptno) & "' and do_code ='" & SqlText(docode) & "' and  "
            ' vsd_Date must equal midnight of the given date, because TO_DATE with a date-only
            ' mask gives a time of 00:00.
            sqlQuery &= "cs_code ='" & SqlText(cscode) & "' and vsd_Date =to_date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/YYYY') and vsc_slno is not null  "
            sqlQuery &= "and mh_code ='" & SqlText(mhcode) & "' and vsc_cancel is null  "

            cmd.CommandText = sqlQuery
            visitcount = cmd.ExecuteScalar
            cn.Close()
            Return visitcount
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns 0, the same value as "no visit", and the error is logged.
            Return 0
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient-type code that belongs to the given OPD as a one-column table. A missing
    ''' OPD gives an empty table.
    ''' </summary>
    Public Function GetPatientCode(ByVal opdccode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " SELECT nvl (PTC_CODE,'') as PTC_CODE"
            sqlQuery &= " FROM OPDMASTER  "
            sqlQuery &= " WHERE OPDC_CODE   = '" & SqlText(opdccode) & "' "
            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Registration Type Flg
    ''' </summary>
    Public Function GetRegType() As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dt As New DataTable

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " select nvl ( opc_newregtype , 'C' ) as regtype"
            sqlQuery &= " FROM VW_OPPARAM where MH_CODE='" & SqlText(CStr(HttpContext.Current.Session("HoCode"))) & "'"
            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    '''  Update PatDemography
    ''' </summary>
    ''' <returns>bOperationResult</returns>
    Public Function UpdatePatDemography(ByVal _patientDto As CANewRegPatientDto) As Boolean

        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _dbFunctions As New ClassDbFunctions
        Dim sqlQuery As String = ""

        Try

            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = "UPDATE PATIENT"
            ' The stored full name is the upper-cased full name, a space and the upper-cased
            ' middle name. FIRSTNAME and MIDDLENAME are stored in upper case as well.
            sqlQuery &= " SET PTC_PTNAME = '" & SqlText(Trim(_patientDto.PtFullName).ToUpper()) & " " & SqlText(Trim(_patientDto.PtMiddleName).ToUpper()) & "',"
            sqlQuery &= " FIRSTNAME = '" & SqlText(Trim(_patientDto.PtFirstName).ToUpper()) & "',"
            sqlQuery &= " MIDDLENAME = '" & SqlText(Trim(_patientDto.PtMiddleName).ToUpper()) & "' , PTC_MOBILE = '" & SqlText(Trim(_patientDto.PtMobile)) & "', "
            sqlQuery &= " ptc_sex = '" & SqlText(Trim(_patientDto.PtGender)) & "',"
            ' The date of birth is written as dd/MM/yyyy in the invariant culture, so the time
            ' part of PtDOB is dropped.
            sqlQuery &= " PTD_DOB = TO_DATE('" & _patientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
            ' Date.Now.Date is midnight today, so the renewal date is set to the start of the
            ' current day.
            sqlQuery &= " PTD_RENW = TO_DATE('" & _dbFunctions.GetDateString(Date.Now.Date, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
            ' The ages go in as bare numbers with no quoting.
            sqlQuery &= " PTN_YEARAGE = " & CStr(_patientDto.YearAge) & ", PTN_MONTHAGE = " & CStr(_patientDto.MonthAge) & ", PTN_DAYAGE = " & CStr(_patientDto.DayAge) & ", "
            sqlQuery &= " SA_CODE='" & SqlText(_patientDto.SalutationCode) & "', ptc_loadd2 = '" & SqlText(_patientDto.PtCity) & "',"
            sqlQuery &= " PTC_FOREIGNER = '" & SqlText(Trim(_patientDto.Foreigner)) & "',"
            sqlQuery &= " rg_code = '" & SqlText(_patientDto.PtRegionCode) & "',"
            sqlQuery &= " pt_code = '" & SqlText(Trim(_patientDto.PatientType)) & "', ptc_loadd1 = '" & SqlText(Trim(_patientDto.PtAddress1)) & "', ptc_loadd3 = '" & SqlText(Trim(_patientDto.PtAddress3)) & "', ptc_loadd4 = '" & SqlText(Trim(_patientDto.PtAddress4)) & "', ptc_lopin = '" & SqlText(Trim(_patientDto.PtPinCode)) & "', PTD_EDDATE = SYSDATE, "
            sqlQuery &= " NC_CODE = '" & SqlText(_patientDto.PtNationalityCode) & "', PTC_NATIONALITY = '" & SqlText(Trim(_patientDto.PtNationality)) & "', "
            ' The IN_CODE column is cleared on every update. PTD_EDDATE is set to the database's
            ' current time.
            sqlQuery &= " IN_CODE = NULL, "
            sqlQuery &= "  PTC_TYPE='" & SqlText(_patientDto.Ptc_Type) & "',"
            sqlQuery &= " US_CODE = '" & SqlText(Trim(_patientDto.UserCode)) & "', PTC_MLC=  '" & SqlText(Trim(_patientDto.ptmlc)) & "',"
            ' LASTNAME receives the middle-name value, as typed and not upper-cased.
            sqlQuery &= " LASTNAME = '" & SqlText(Trim(_patientDto.PtMiddleName)) & "',"
            sqlQuery &= " PTC_IDENTIFICATIONMARK = '" & Trim(_patientDto.PTC_IDENTIFICATIONMARK).Replace("'", "''") & "' "

            sqlQuery &= " WHERE pt_no = '" & SqlText(Trim(_patientDto.PtNo)) & "'"

            cmd.CommandText = sqlQuery
            ' ExecuteScalar runs the UPDATE. If no row has this pt_no, nothing changes and the
            ' method still returns True.
            cmd.ExecuteScalar()

            cn.Close()
            Return True
        Catch ex As Exception
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Save Patient 
    ''' </summary>
    ''' <returns>CANewRegPatientDto</returns>
    Private Function SavePatient(ByVal _patientDto As CANewRegPatientDto, _
                                        ByVal _hosSettDto As HospitalSettingsDto, _
                                            ByVal _oleDbCommand As OleDbCommand) As CANewRegPatientDto
        Dim sqlQuery As String = ""
        Dim com As New DataSet
        Dim _dbFunctions As New ClassDbFunctions
        Dim _PtNo As String = ""
        Dim _generatenewpt As Boolean = False

        ' The loop repeats only through the Continue While in the catch. Every other path leaves
        ' by Return or Throw.
        While True

            Try

                If _generatenewpt = True Then
                    ' GeneratePatientNo opens its own connection and reads the counter code from
                    ' the session key CACounterCode. The new number is also written back to the
                    ' DTO that the caller receives.
                    _PtNo = GeneratePatientNo(HttpContext.Current.Session("CACounterCode"))

                    _patientDto.PtNo = _PtNo
                Else
                    _PtNo = _patientDto.PtNo
                End If

                Dim strFullName As String = Trim(_patientDto.PtFullName)
                ' The full name and first name are proper-cased on the DTO. The INSERT below still
                ' upper-cases them, so only the returned DTO keeps the proper-cased form.
                _patientDto.PtFullName = StrConv(strFullName, VbStrConv.ProperCase)

                Dim strFirstName As String = Trim(_patientDto.PtFirstName)
                _patientDto.PtFirstName = StrConv(strFirstName, VbStrConv.ProperCase)


                sqlQuery = "INSERT INTO PATIENT "
                sqlQuery &= " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,PTD_RENW,"
                sqlQuery &= " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
                sqlQuery &= " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
                sqlQuery &= " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"
                sqlQuery &= " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
                sqlQuery &= " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
                sqlQuery &= " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
                sqlQuery &= " bg_code,PTC_ENT, PTC_CIVILCARDNO,PTC_MHCODE,SC_CODE,PTC_LOPIN,RPC_SLNO,PTC_PATIENT,PTN_REGFEE,PTN_TOTAL,PTC_MLC,BARCODE_PRINTED,"
                sqlQuery &= " LASTNAME, IS_CODE,PTC_PTTYPE,PTC_INSURANCECOMPANY,PTC_INSURANCE,DO_CODE,PTC_IDENTIFICATIONMARK)"

                ' The value order here must match the column list above one for one. Adding a
                ' column means adding its value in the same position.
                sqlQuery &= " VALUES ('" & SqlText(Trim(_patientDto.PtNo)) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtServiceNo)) & "',"
                ' PTD_DATE is the application server's current date and time, written in 12-hour
                ' form with AM/PM to match the hh12 and AM mask.
                sqlQuery &= " to_date('" & _dbFunctions.GetDateString(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtFullName).ToUpper()) & " " & SqlText(Trim(_patientDto.PtMiddleName).ToUpper()) & "',"
                ' The date of birth is written only when ConvertToDate reports success. Otherwise
                ' an empty string is passed to TO_DATE.
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtFirstName).ToUpper()) & "', '" & SqlText(Trim(_patientDto.PtMiddleName).ToUpper()) & "', '" & SqlText(_patientDto.Ptc_Type) & "', '" & SqlText(_patientDto.PtGender) & "'," & " TO_DATE('" & IIf(_dbFunctions.ConvertToDate(CStr(_patientDto.PtDOB), _patientDto.PtDOB, "dd/MM/yyyy"), _patientDto.PtDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), "") & "', 'dd/mm/yyyy'),"
                ' PTD_RENW is today at 00:00:00, because Date.Today has no time part.
                sqlQuery &= " to_date('" & _dbFunctions.GetDateString(Date.Today, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                sqlQuery &= CStr(_patientDto.YearAge) & "," & CStr(_patientDto.MonthAge) & "," & CStr(_patientDto.DayAge) & ",'" & SqlText(_patientDto.SalutationCode) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtAddress1)) & "', '" & SqlText(Trim(_patientDto.PtAddress3)) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtAddress4)) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtCity)) & "', '" & SqlText(Trim(_patientDto.PtHomePhone)) & "', '" & SqlText(_patientDto.PrPhone) & "',"
                sqlQuery &= "'" & SqlText(_patientDto.PtNationality) & "', '" & SqlText(_patientDto.PtNationalityCode) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtEmail)) & "', '" & SqlText(Trim(_patientDto.PtMobile)) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtFax)) & "', '" & SqlText(Trim(_patientDto.PtRegionCode)) & "',"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PtReligionCode)) & "', '" & SqlText(Trim(_patientDto.PtLanguage)) & "',"
                sqlQuery &= "'" & SqlText(_patientDto.OccupationCode) & "', '" & SqlText(_patientDto.PrAdd2) & "', "
                sqlQuery &= "'" & SqlText(_patientDto.Organisation) & "', '" & SqlText(_patientDto.PatientType) & "', '" & SqlText(_patientDto.MartalStatus) & "',"
                sqlQuery &= "'" & SqlText(_patientDto.NextOfKin) & "', '" & SqlText(_patientDto.KinRelation) & "', '" & SqlText(_patientDto.PrAdd1) & "', '" & SqlText(_patientDto.PrAdd3) & "',  "
                sqlQuery &= "'" & SqlText(_patientDto.UserCode) & "','" & SqlText(_patientDto.Foreigner) & "',"
                sqlQuery &= "'" & SqlText(_patientDto.CountryCode) & "','" & SqlText(_patientDto.VisitSlno) & "',"
                ' PTC_ENT is always set to 'N' on a new patient.
                sqlQuery &= "'" & SqlText(_patientDto.BloodGorupCode) & "','N','" & SqlText(_patientDto.PtCivilCardNo) & "','" & SqlText(Trim(_patientDto.mhcode)) & "' ,"
                sqlQuery &= "'" & SqlText(_patientDto.SchemeCode) & "','" & SqlText(Trim(_patientDto.PtPinCode)) & "','" & SqlText(Trim(_patientDto.rpc_slno)) & "', "
                ' The registration fee and total are inserted as unquoted numbers. BARCODE_PRINTED
                ' starts as 'N'.
                sqlQuery &= "'" & SqlText(_patientDto.Ptc_Patient) & "'," & Trim(CStr(_patientDto.ptnRegFee)) & "," & Trim(CStr(_patientDto.ptnTotal)) & ",'" & SqlText(Trim(_patientDto.ptmlc)) & "','N',"
                sqlQuery &= "'" & SqlText(_patientDto.PtMiddleName) & "','" & SqlText(Trim(_patientDto.SourceInfoCode)) & "',"
                ' PTC_PTTYPE is always 'NO'. The identification mark has its quotes doubled
                ' directly rather than through SqlText.
                sqlQuery &= "'NO','" & SqlText(Trim(_patientDto.PtcInsuranceCompany)) & "','" & SqlText(Trim(_patientDto.PtcInsurance)) & "','" & SqlText(_patientDto.DO_CODE) & "','" & Trim(_patientDto.PTC_IDENTIFICATIONMARK).Replace("'", "''") & "')"

                _oleDbCommand.CommandText = sqlQuery
                _oleDbCommand.ExecuteScalar()

                ' Every new patient gets a CFORM row with its passport and document details,
                ' whether or not they were filled in, because the dates are always formatted from
                ' the DTO.
                sqlQuery = "INSERT INTO CFORM"
                sqlQuery &= "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                sqlQuery &= "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                sqlQuery &= " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                sqlQuery &= " VALUES ('" & SqlText(Trim(_patientDto.PtNo)) & "','" & SqlText(Trim(_patientDto.FNationality)) & "','" & SqlText(Trim(_patientDto.PassportNo)) & "','" & SqlText(Trim(_patientDto.IssuePlace))
                sqlQuery &= "',TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sqlQuery &= " TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , '" & SqlText(Trim(_patientDto.DocNo)) & "', '" & SqlText(_patientDto.IssuesDetails) & "',"
                sqlQuery &= " TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
                sqlQuery &= " TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                sqlQuery &= "'" & SqlText(Trim(_patientDto.PassRemarks)) & "',SYSDATE)"
                _oleDbCommand.CommandText = sqlQuery

                _oleDbCommand.ExecuteScalar()

                Return _patientDto

            Catch ex As Exception
                Dim u As New AppSettings
                ' The retry depends on the text PR_PTNO appearing in the database error message. A
                ' new number is drawn only on the next pass.
                If ex.Message.Contains("PR_PTNO") Then
                    _generatenewpt = True
                    Continue While
                Else
                    u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    ' Any other failure is logged and rethrown as a new exception that carries
                    ' only the original message, not the original exception.
                    Throw New Exception("SavePatient Failed : " & ex.Message)
                End If
            End Try

            Exit While

        End While


    End Function
    ''' <summary>
    ''' Get Portal Settings
    ''' </summary>
    Public Function Getportalsettings(ByVal mhcode As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim result As String = ""
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = " select PORTALSETTINGS.PSC_ALLOWREGISTRATION  from portalsettings where PORTALSETTINGS.MH_CODE ='" & SqlText(mhcode) & "' "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            cn.Close()
            Return result
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Visit No for Renewal
    ''' </summary>
    Public Function GetVisitNoForRenewal(ByVal mhcode As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim users As New List(Of UserGroupDto)
        Dim qry As String = ""
        Dim visitNo As String = ""

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            qry = " Select  GEN_VSNO('N','" & SqlText(mhcode) & "') from dual "
            cmd.CommandText = qry
            visitNo = cmd.ExecuteScalar & ""
            cn.Close()
            Return visitNo
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of VALD_PTNO for the patient number as text. The "0" start value is what
    ''' comes back when the call fails.
    ''' </summary>
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As String = "0"
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select VALD_PTNO('" & SqlText(Pt_No) & "') from dual "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            cn.Close()
            sValid = result
            Return sValid
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return result
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of death-register rows for the patient as a string, so "0" means none
    ''' were found. Unlike the similar checks, a failure is rethrown.
    ''' </summary>
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As String = "0"
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select count ( *)  from  DEATHREGMAST where pt_no ='" & SqlText(Pt_No) & "'"
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            cn.Close()
            sValid = result
            Return sValid
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Check Whether the Patient Blocked
    ''' </summary>
    Public Function CheckBlockPatient(ByVal Pt_No As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim dt As New DataTable
        Dim result As Integer = 0
        Dim sqlQuery As String = ""

        Try

            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The users join is an inner join, so a block row whose us_code has no user is not
            ' returned.
            sqlQuery = "select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name  , ptc_stop from blockpatient , users where users.us_code =blockpatient.us_code and pt_no ='" & SqlText(Pt_No) & "'"
            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are rethrown, so an empty table means the patient has no block rows.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Get Visit No
    ''' </summary>
    Public Function Getvisitkeydetails(ByVal PatientNo As String, ByVal HospitalCode As String, Optional ByVal sSepvisitconfirmation As String = "") As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _dbFunctions As New ClassDbFunctions
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            qry = " SELECT vsc_slno,NVL (VISITKEY.VSC_FROM, 'N')VSC_FROM "
            qry &= "  FROM visitkey "
            qry &= " WHERE     NVL (vsd_billgenerated, 'N') = 'N' "
            qry &= "       AND pt_no = '" & SqlText(PatientNo) & "' "
            ' When sSepvisitconfirmation is "Y", the window is today only. Otherwise it runs from
            ' midnight yesterday, so a visit from late the previous day is still found.
            If sSepvisitconfirmation = "Y" Then
                qry &= "       AND vsd_date between to_date('" & _dbFunctions.GetDateString(Date.Today, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            Else
                qry &= "       AND vsd_date between to_date('" & _dbFunctions.GetDateString(Date.Today.AddDays(-1), "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' The window always ends at 23:59:59 today. Both ends of the range are inclusive.
            qry &= "       AND to_date('" & _dbFunctions.GetDateString(Date.Today, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            qry &= "       AND vsc_mhcode = '" & SqlText(HospitalCode) & "' "

            qry &= "Order By visitkey.Vsd_Date Desc "
            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Check whether the patient has any Pharmacy due Invoice
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As String = "0"
        Dim sqlQuery As String = ""

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select F_CHK_DUE ('" & SqlText(Pt_No) & "','" & SqlText(mhcode) & "') from dual "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            sValid = result
            Return sValid
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return result
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' CheckPatientFee
    ''' </summary>
    Public Function CheckPatientFee(ByVal Pt_code As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim dt As New DataTable
        Dim result As Integer = 0
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select ptc_feetype , ptc_addregfee  from pattype"
            sqlQuery &= " WHERE pt_code  ='" & SqlText(Pt_code) & "'"
            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Check whether the patient has Advance booking
    ''' </summary>
    Public Function CheckAdvanceBookingOfPatient(ByVal patientDate As Date, ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As String = "0"
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select chk_advancebooking (TO_DATE('" & patientDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),'" & SqlText(Pt_No) & "','" & SqlText(mhcode) & "') from dual "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            sValid = result
            Return sValid
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return result
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Check whether the Renewal of the patient due
    ''' </summary>
    Public Function CheckRenewalOfPatient(ByVal p_renw As Date, ByVal p_today As Date, ByVal period As Integer, ByVal p_type As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As String = "0"
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The period is inserted as a bare Integer. The dates use the invariant dd/MM/yyyy
            ' form to match the masks.
            sqlQuery = "Select CHK_RENW (TO_DATE('" & p_renw.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),TO_DATE('" & p_today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')," & period & ",'" & SqlText(p_type) & "') from dual "
            cmd.CommandText = sqlQuery
            result = cmd.ExecuteScalar
            sValid = result
            Return sValid
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return result
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Save Re-Visit Patient 
    ''' </summary>
    ''' <returns>CANewRegPatientDto</returns>
    Private Function SaveRevisitPatient(ByVal _patientDto As CANewRegPatientDto, _
                                        ByVal _hosSettDto As HospitalSettingsDto, _
                                          ByVal _oleDbCommand As OleDbCommand) As CANewRegPatientDto


        Dim u As New AppSettings
        Dim sqlQuery As String = ""
        Dim com As New DataSet
        Dim _dbFunctions As New ClassDbFunctions


        Dim _PtNo As String = ""

        Try
            _PtNo = _patientDto.PtNo
            ' The CFORM lookup runs on the caller's command, but its result is not used by the
            ' update that follows.
            sqlQuery = "Select PT_NO FROM CFORM WHERE PT_NO='" & SqlText(_PtNo) & "'"
            _oleDbCommand.CommandText = sqlQuery
            Dim ptNo As String = CStr(_oleDbCommand.ExecuteScalar)
            If ptNo = "Nothing" Then
                ptNo = ""
            End If


            _patientDto.PtNo = _PtNo


            sqlQuery = "UPDATE PATIENT"
            sqlQuery &= " SET PTN_YEARAGE = " & CStr(_patientDto.YearAge) & ", PTN_MONTHAGE = " & CStr(_patientDto.MonthAge) & ", PTN_DAYAGE = " & CStr(_patientDto.DayAge) & ",Ptc_Type = '" & SqlText(_patientDto.Ptc_Type) & "' "
            sqlQuery &= " WHERE pt_no = '" & SqlText(Trim(_patientDto.PtNo)) & "'"
            _oleDbCommand.CommandText = sqlQuery
            _oleDbCommand.ExecuteScalar()

            Return _patientDto

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are logged and rethrown with the original message only, so the caller's
            ' transaction handling decides what happens to earlier statements.
            Throw New Exception("SavePatient Failed : " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Get Recept No since For Renewal Receipt
    ''' </summary>
    Public Function GetReceiptNoFromMastForRenewal(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String) As DataTable

        Dim u As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = " select RPC_SLNO,VSC_SLNOUNIQ,VSC_SLNO"
            qry &= " FROM VISITMAST"
            qry &= " WHERE MH_CODE='" & SqlText(mhcode) & "' AND"
            qry &= " CN_CODE='" & SqlText(countercode) & "' AND PT_NO='" & SqlText(ptno) & "'  ORDER BY  VSD_DATE DESC "

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Get Visit Details For Revisit
    ''' </summary>
    Public Function GetVisitDetailsForRevisit(ByVal vscslno As String) As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim users As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = "  SELECT  visitmast.pt_no,visitmast.VSD_DATE,visitdetl.Do_CODE "
            qry &= " , visitmast.VSC_ENT,   visitmast.CN_CODE, visitmast.PT_NO patientno,    "
            qry &= " visitmast.US_CODE uscode, visitmast.VSC_CANCEL,     "
            qry &= "  visitmast. VSC_FINYEAR,  visitmast.VSC_SLNO,  "
            qry &= "  visitmast.INS_SLNO, nvl(visitmast.SC_CODE,'') as SC_CODE,   "
            qry &= "  visitmast.MH_CODE       "
            qry &= " ,DOCTOR.DOC_NAME, "
            qry &= "  visitmast.MH_CODE,  CSESSION.CSC_DESC,CSESSION.CS_CODE, visitdetl.VSC_ROOMCODE,CONSULTINGROOMMASTER.CRC_DESC,visitdetl.VSN_TOKEN, visitmast.EMERGENCY_VISIT,   "
            ' VSD_DATE is also selected as dd/mm/yyyy text under the same alias as the raw date
            ' column.
            qry &= "  visitmast.VS_NO,to_char(visitmast.VSD_DATE,'dd/mm/yyyy')  AS VSD_DATE,visitmast.VSC_SLNO VisitmastSlNo,   visitmast.VSC_SLNOUNIQ,visitmast.VSC_TYPE,visitmast.VSC_MLC, "
            qry &= "  visitdetl.DOC_CONTYPE,visitdetl.VSC_IND,visitdetl.VSN_ORDER,visitdetl.VSC_ADVBKFEE,  visitdetl.VSC_ENTRY,visitdetl.VSC_FIRST, visitdetl.PRIORITY,visitdetl.VSD_APPTIME, "
            qry &= "  visitdetl.PTC_STANDBY, visitdetl.VSD_TOAPPTIME,  visitdetl.VSC_CONFEE_RENEWED,visitdetl.BK_SLNO,visitdetl.VSC_ROOMCODE, "
            qry &= "  visitmast.VSC_PATIENT,SCHEMEMAST.SCC_DESC SCHEMENAME  FROM DOCTOR , "
            ' Doctor, session, user and counter are inner-joined, so a visit missing any of them
            ' returns no rows. Room and scheme use (+) outer joins, so a missing room or scheme
            ' only leaves those columns NULL.
            qry &= "  opcounter,users ,CSESSION,visitmast,visitdetl,CONSULTINGROOMMASTER,SCHEMEMAST   WHERE  "
            qry &= "  DOCTOR.DO_CODE=visitdetl.DO_CODE   AND CSESSION.CS_CODE=visitdetl.CS_CODE AND users.us_code = visitmast.us_code  "
            qry &= "  AND opcounter.cn_code = visitmast.cn_code AND visitdetl.vsc_slno = visitmast.vsc_slno  "
            qry &= "  AND CONSULTINGROOMMASTER.CRC_CODE(+)=VISITDETL.VSC_ROOMCODE  "
            qry &= "  AND      SCHEMEMAST.SC_CODE(+)=visitmast.SC_CODE AND "
            qry &= "  visitmast.VSC_SLNO = '" & SqlText(vscslno) & "'"

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get compli.type list.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the patient-type code for an OPD as a string.
    ''' </summary>
    Public Function GetPtCode(ByVal _OpdcCode As String) As String
        Dim u As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sQry As String = ""
        Dim sCode As String

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn
            sQry = " select ptc_code from opdmaster where OPDC_CODE='" & SqlText(_OpdcCode) & "' "
            cmd.CommandText = sQry

            ' IIf evaluates both branches, so the scalar query runs twice. DBNull gives an empty
            ' string, while a missing OPD row gives Nothing.
            sCode = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)

            Return sCode
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Lists the patient's recent visits to active doctors at the session hospital, newest serial
    ''' first, for choosing a cross-consultation. _CrsDate receives the day window that was used.
    ''' </summary>
    Public Function GetCrsVisitRefDoc(ByVal _ptno As String, ByRef _CrsDate As Integer) As DataTable

        Dim qry As String = ""
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim nCrsDays As Integer

        nCrsDays = 1

        Try

            ' The window comes from OPN_CROSSCONSULTDAYS. Val turns Nothing or non-numeric text
            ' into 0, and the next line raises 0 to 1.
            nCrsDays = CInt(Val(GetSpField("OPN_CROSSCONSULTDAYS", "VW_OPPARAM", "MH_CODE='" & SqlText(CStr(HttpContext.Current.Session("HoCode"))) & "'", "N")))

            nCrsDays = IIf(nCrsDays = 0, 1, nCrsDays)

            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            ' Prkey joins the doctor code and the visit serial with "|", so a caller that splits
            ' on "|" gets both back.
            qry = " SELECT DOCTOR.DO_CODE ||'|'|| vsc_slno as Prkey, "
            qry &= "         DOC_NAME, "
            qry &= "         DOC_NAME ||'   ' || to_char(vsd_date,'dd/MM/yyyy') as  CrsConDtl, "
            qry &= "         DOC_ALIAS, "
            qry &= "         vsd_date, "
            qry &= "         VS_NO, "
            qry &= "         vsc_slno "
            qry &= "    FROM visitdetl, DOCTOR "
            qry &= "   WHERE     visitdetl.DO_CODE = DOCTOR.DO_CODE "
            qry &= "         AND DOC_STATUS = 'Y' "
            qry &= "         AND VSC_CANCEL IS NULL "
            ' sysdate carries the time of day, so a window of 3 covers exactly the 72 hours before
            ' now, not three whole calendar days.
            qry &= "         AND visitdetl.vsd_date BETWEEN sysdate -" & CStr(nCrsDays) & " "
            qry &= "         AND sysdate "
            qry &= "         AND visitdetl.pt_no = '" & SqlText(_ptno) & "'"
            qry &= "         AND visitdetl.MH_CODE  =  '" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "' "
            qry &= "         ORDER BY VISITDETL.VSC_SLNO DESC "

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            ' _CrsDate is set only on success. After a failure the caller's variable keeps its
            ' earlier value and the method returns Nothing.
            _CrsDate = nCrsDays

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads one value by building "select field from table where condition" out of the arguments
    ''' as given. It returns Nothing on failure, or when a NULL value cannot become a String.
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _ClncUser As String = "N") As String

        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim com As New OleDbCommand
        Dim sqlQuery As String = ""
        Dim sClncUser As String = ""
        Dim result As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            ' With _ClncUser "Y", the text from GetClinicalUser is placed directly in front of the
            ' table name with nothing in between.
            If _ClncUser = "Y" Then
                sClncUser = u.GetClinicalUser()
            End If

            com.Connection = cn
            sqlQuery = "select "
            sqlQuery &= _strField
            sqlQuery &= " from "

            If _ClncUser = "Y" Then
                sqlQuery &= sClncUser & _strTable
            Else
                sqlQuery &= _strTable
            End If


            ' _strCondition goes into the statement exactly as written, so callers must quote any
            ' values inside it themselves, as GetCrsVisitRefDoc does with SqlText.
            If Not String.IsNullOrEmpty(_strCondition) Then
                sqlQuery &= " where " & _strCondition
            End If
            com.CommandText = sqlQuery
            result = com.ExecuteScalar
            Return result

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            com.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts the active renewal-fee records for this patient, doctor and hospital that are still
    ''' valid on currentdate. A record valid up to that same day still counts.
    ''' </summary>
    Public Function Getactfeedetailscount(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal currentdate As Date) As Integer
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim sqlQuery As String = ""
        Dim result As Integer = 0

        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sqlQuery = " Select count ( *) From actrenfeedetails Where pt_no ='" & SqlText(ptno) & "' And do_code ='" & SqlText(docode) & "'" &
                    " And vsc_mhcode ='" & SqlText(mhcode) & "' And atd_validupto >= to_date('" & currentdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy')  "

            cmd.CommandText = sqlQuery

            ' The query runs once for the DBNull test and again for the value. A COUNT query
            ' always returns a number.
            If Not IsDBNull(cmd.ExecuteScalar) Then
                result = cmd.ExecuteScalar
            End If
            cn.Close()
            Return result
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Calls the same chk_renw function as CheckRenewalOfPatient, but returns "True" when the
    ''' result is above zero and "False" otherwise, because the Boolean is stored in a String.
    ''' </summary>
    Public Function GettingRenewalDate(ByVal p_renw As Date, ByVal p_today As Date, ByVal p_period As Decimal, ByVal p_type As String) As String
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sValid As String
        Dim result As Integer = 0
        Dim sqlQuery As String = ""
        Try
            cn.ConnectionString = appSet.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlQuery = "Select chk_renw (TO_DATE('" & p_renw.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'), TO_DATE('" & p_today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')," & p_period & ",'" & SqlText(p_type) & "') from dual"
            cmd.CommandText = sqlQuery

            ' The result is converted to Integer. A NULL or non-numeric answer throws and is
            ' rethrown as "Failed ".
            result = cmd.ExecuteScalar

            If result > 0 Then
                sValid = True
                Return sValid
            Else
                sValid = False
                Return sValid
            End If
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns "Y" when an active salutation with this code is recorded for the given sex, and "N"
    ''' when none is or when the lookup fails.
    ''' </summary>
    Public Function ChekSalutaionGenderMatch(ByVal SaCode As String, ByVal Sextype As String) As String
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""
        Dim result As String = "N"
        Dim Status As String
        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = " select SA_CODE from SALUTATION where SAC_STATUS = 'Y' and  SAC_SEX='" & SqlText(Sextype) & " ' and SA_CODE = '" & SqlText(SaCode) & "'"
            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then

                result = "Y"
            End If
            cn.Close()
            Status = result
            Return Status

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Token Block Status
    ''' </summary>
    Public Function CheckTokenBlock(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal tokenNo As String, ByVal ptNo As String, ByVal mhCode As String) As DataTable

        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _dbFunctions As New ClassDbFunctions
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = " Select  chk_token_block(to_date('" & _
                visitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & _
                "','dd/MM/yyyy'),'" & SqlText(doCode) & "','" & SqlText(sessionCode) & _
                "','" & SqlText(tokenNo) & "','" & SqlText(ptNo) & "','" & SqlText(mhCode) & "') AS TokenStatus from dual "
            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()

            Return dt

        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get token block.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds an UNKNOWN salutation for sex 'O' under the next free code starting with U, inside a
    ''' transaction. It returns True after the commit, or False after a rollback.
    ''' </summary>
    Public Function InsertSalutation() As Boolean
        Dim trans As OleDbTransaction = Nothing
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim providesalutation As Long
        Dim qry As String = ""
        Dim SaCode As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            ' The next number is the largest U code's digits plus one. "U007" gives 7 + 1 = 8.
            ' With no U code, NVL gives '000', its substring '00' is 0, and the new code is
            ' "U001". The maximum is found by text comparison, so it holds only while all U codes
            ' have the same width.
            qry = "Select To_Number(Substr(Nvl(Max(SA_CODE),'000'),2,3))+1 From SALUTATION Where Substr(SA_CODE ,1,1) Like 'U' "
            cmd.CommandText = qry
            providesalutation = cmd.ExecuteScalar
            ' The number is padded to 3 digits, so 8 becomes "U008", while 1000 would stay four
            ' digits and give "U1000".
            SaCode = "U" & providesalutation.ToString.PadLeft(3, "0"c)
            qry = "INSERT "
            qry &= "INTO salutation "
            qry &= "  ( "
            qry &= "    SA_CODE, "
            qry &= "    SAC_DESC, "
            qry &= "    SAC_ALIAS, "
            qry &= "    SAC_STATUS, "
            qry &= "    SAC_SEX, "
            qry &= "    US_CODE, "
            qry &= "    SAD_EDDATE, "
            qry &= "    SAN_ORDER "
            qry &= "  ) "
            qry &= "  VALUES "
            qry &= "  ( "
            qry &= "    '" & SaCode & "', "
            qry &= "    'UNKNOWN', "
            qry &= "    'UNKNOWN', "
            qry &= "    'Y', "
            qry &= "    'O', "
            qry &= "    '" & SqlText(CStr(HttpContext.Current.Session("USERCODE"))) & "', "
            qry &= "   sysdate, "
            ' An order of 0 makes GetSalutationForRegistration sort this entry as 99.
            qry &= "    0 "
            qry &= "  )"

            cmd.CommandText = qry
            cmd.ExecuteNonQuery()
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' The transaction is created only after the connection opens, so a failure before that
            ' point skips the rollback and just logs the error.
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
            If trans IsNot Nothing Then
                trans.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the open cross-consultations raised from a visit for this patient and hospital. Ones
    ''' that are cancelled or marked are left out, and there is one row per referred-doctor detail.
    ''' </summary>
    Public Function GetCrossConsultationDetails(ByVal VSCSLNO As String, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim qry As String = ""

        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()

            cmd.Connection = cn

            qry = "SELECT"
            qry &= " CROSSCONSULTATION.CC_SLNO,CROSSCONSULTDOCDETL.CCDC_DOCODE , CROSSCONSULTATION.CRC_REFVSCSLNO,"
            qry &= " CROSSCONSULTATION.VSD_DATE,"
            qry &= " CROSSCONSULTATION.VSC_SLNO,"
            qry &= " CROSSCONSULTATION.DO_CODE,"
            qry &= " CROSSCONSULTATION.CCC_DOCODE,"
            qry &= " CROSSCONSULTATION.CCD_DATE,"
            qry &= " CROSSCONSULTATION.CC_CANCEL,"
            qry &= " CROSSCONSULTATION.CCC_MARKED,"
            qry &= " CROSSCONSULTATION.US_CODE,"
            qry &= " CROSSCONSULTATION.pt_no  "
            qry &= " FROM CROSSCONSULTATION,CROSSCONSULTDOCDETL  "
            qry &= " WHERE CROSSCONSULTATION.VSC_SLNO ='" & SqlText(VSCSLNO) & "' "
            ' The detail join repeats the header columns for each CROSSCONSULTDOCDETL row, and a
            ' header with no detail row is not returned.
            qry &= " and CROSSCONSULTATION.CC_SLNO= CROSSCONSULTDOCDETL.CCDC_SLNO "
            qry &= " AND CROSSCONSULTATION.CC_CANCEL is Null "
            qry &= "  AND crossconsultation.pt_no =  '" & SqlText(ptno) & "' "
            qry &= "  AND CROSSCONSULTATION.CCc_marked is Null "
            qry &= " AND CROSSCONSULTATION.ccc_mhcode=   '" & SqlText(mhcode) & "'"

            cmd.CommandText = qry

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its SQL string literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        ' A Nothing value passes through unchanged, and string concatenation then treats it as
        ' empty text, so the SQL gets ''. A value such as it's becomes it''s.
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Replace("'", "''")
    End Function
End Class
