' Builds the next free patient number for a hospital, and checks whether a cash-close record
' covers an OP billing serial. GeneratePatientNo reads numbering settings from VW_OPPARAM, or from
' the chartroom reached through the given OP counter when chartroom-wise numbering is on. It then
' adds one to the stored last number, may move it into a chartroom allocation range, and formats
' it by mode. It then loops against PATIENT and BLOCKPATIENTNO until the candidate is neither used
' nor inside an uncancelled block. Both methods open their own connection from AppSettings and run
' every query on one reused OleDbCommand, whose positional ? parameters are cleared and re-added
' before each statement; failures are logged through AppSettings.SaveTextToFile and rethrown.
' Nothing here writes the generated number or any counter back, so calls against unchanged tables
' on the same day return the same value.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.Web.CAS.UICommon
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports System.Web

Partial Public Class RegistrationDAL


#Region "Generatec Patient No"

    ''' <summary>
    ''' Settings come from the hospital in HospCode, or from the session value "hoCode" when
    ''' HospCode is blank, which then needs a live HttpContext with a session; a Nothing HospCode
    ''' fails at Trim. _OpCntCode only matters when chartroom-wise numbering is on, and _DepCode
    ''' only in mode S with a prefix. Nothing for either compares equal to "" in VB, so both then
    ''' behave as empty.
    ''' </summary>
    Public Function GeneratePatientNo(Optional ByVal _OpCntCode As String = Nothing, Optional ByVal _DepCode As String = Nothing, Optional ByVal HospCode As String = "") As String

        Dim objAppSettings As AppSettings
        Dim oDbConnection As OleDbConnection
        Dim oDbCommand As OleDbCommand

        Dim _CategoryCode As String
        ' Holds the running numeric part; every format below pads this value, and the allocation,
        ' duplicate and block checks keep moving it forward.
        Dim _EffectiveFromNo As Long
        ' Prefix placed before the number; filled from OPC_FIRST, replaced by a computed letter in
        ' mode A and combined with _DepCode in mode S.
        Dim _AddtionalCharacter As String
        Dim _ChartRoomCode As String
        ' Read from OPC_PATNOGENMODE. The code acts on "A" (letter prefix), "Y" (year suffix) and,
        ' for category-wise numbers with a prefix, "S" (department code in the prefix). Any other
        ' value, including the default "D", gives plain zero-padded digits.
        Dim _PatNoGenMode As String
        ' Letter from opc_ptnocharlast that mode A steps past to choose the new prefix.
        Dim _FirstChar As String


        Dim _PatientNo As String
        Dim bolCh_ChrWise_PtNoGen As Boolean
        Dim bolHospitalGroup As Boolean
        Dim bolCh_PatNoCatagWise As Boolean
        Dim _sSql As String

        Try

            objAppSettings = New AppSettings
            oDbCommand = New OleDbCommand
            oDbConnection = New OleDbConnection

            _sSql = ""
            _AddtionalCharacter = ""
            _CategoryCode = ""
            _EffectiveFromNo = 0
            _PatientNo = ""
            _ChartRoomCode = ""
            _PatNoGenMode = "D"
            _FirstChar = ""

            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' Columns are read below by position, so the order of this select list must stay in
            ' step with the GetString and GetValue indexes.
            _sSql = " SELECT HOSPITALGROUP, "
            _sSql += "       opc_chartroomwise, "
            _sSql += "       opc_ptnostartchar, "
            _sSql += "       NVL (VW_OPPARAM.opc_char, 'Y') opc_char, "
            _sSql += "       NVL(VW_OPPARAM.opn_laopno,0) MultiLastPatNo,"
            _sSql += "       NVL (VW_OPPARAM.opn_laopno, 0) LastPatNo, "
            _sSql += "       VW_OPPARAM.OPC_FIRST,NVL(VW_OPPARAM.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE,VW_OPPARAM.opc_ptnocharlast "
            _sSql += "  FROM VW_OPPARAM, "
            _sSql += "       HOSPITAL "
            _sSql += " WHERE     "
            ' Both branches add the same filter and differ only in where the hospital code comes
            ' from; the session value & "" turns a missing entry into "".
            If (HospCode.Trim <> "") Then
                _sSql = _sSql & "        VW_OPPARAM.MH_code = ? "
                oDbCommand.Parameters.AddWithValue("MH_code", HospCode.Trim)
            Else
                _sSql = _sSql & "        VW_OPPARAM.MH_code = ? "
                oDbCommand.Parameters.AddWithValue("MH_code", HttpContext.Current.Session.Item("hoCode") & "")
            End If
            oDbCommand.CommandText = _sSql
            ' The Using block closes the reader before the shared command runs its next statement
            ' on the same connection. Each row read overwrites the values of its non-null columns,
            ' so with several rows the last one wins, and a null column keeps the default set
            ' above.
            Using oRecordMainData As OleDbDataReader = oDbCommand.ExecuteReader()
                If oRecordMainData.HasRows Then
                    While oRecordMainData.Read()
                        If Not oRecordMainData.IsDBNull(0) Then
                            ' Only the exact text "Y" sets a flag true; any other value leaves it
                            ' false, and a null leaves the earlier value.
                            bolHospitalGroup = IIf(oRecordMainData.GetString(0) = "Y", True, False)
                        End If
                        If Not oRecordMainData.IsDBNull(1) Then
                            bolCh_ChrWise_PtNoGen = IIf(oRecordMainData.GetString(1) = "Y", True, False)
                        End If

                        If Not oRecordMainData.IsDBNull(2) Then
                            _CategoryCode = oRecordMainData.GetString(2)
                        End If
                        If Not oRecordMainData.IsDBNull(3) Then
                            bolCh_PatNoCatagWise = IIf(oRecordMainData.GetString(3) = "Y", True, False)
                        End If
                        ' Category-wise without chartroom numbering takes column 4, otherwise
                        ' column 5. In this query both are NVL(opn_laopno, 0), so the start value
                        ' is the hospital counter either way, 0 when null.
                        If bolCh_PatNoCatagWise = True And bolCh_ChrWise_PtNoGen = False Then
                            If Not oRecordMainData.IsDBNull(4) Then
                                _EffectiveFromNo = oRecordMainData.GetValue(4)
                            End If
                        Else
                            If Not oRecordMainData.IsDBNull(5) Then
                                _EffectiveFromNo = oRecordMainData.GetValue(5)
                            End If
                        End If
                        If Not oRecordMainData.IsDBNull(6) Then
                            _AddtionalCharacter = oRecordMainData.GetString(6)
                        End If
                        If Not oRecordMainData.IsDBNull(7) Then
                            _PatNoGenMode = oRecordMainData.GetString(7)
                        End If
                        If (Not oRecordMainData.IsDBNull(8)) Then
                            _FirstChar = oRecordMainData.GetString(8)
                        End If
                    End While
                Else
                    ' With no settings row no number can be formed, so generation stops instead of
                    ' starting from zero.
                    Throw New Exception("Patient ID Generation Failed. Unable to Find Parameter Settings.")
                End If
            End Using


            ' Chartroom-wise numbering re-reads the same settings joined to the chartroom of the
            ' OP counter in _OpCntCode, which also yields the chartroom code used for the
            ' allocation checks.
            If (bolCh_ChrWise_PtNoGen) Then
                _sSql = " SELECT HOSPITALGROUP, "
                _sSql += "       opc_chartroomwise, "
                _sSql += "       opc_ptnostartchar, "
                _sSql += "       NVL (VW_OPPARAM.opc_char, 'Y') opc_char, "
                _sSql += "       chartroom.CT_CODE, "
                _sSql += "       NVL(VW_OPPARAM.opn_laopno,0) MultiLastPatNo,"
                ' When opc_chartroomwise is "Y" the last number comes from the chartroom's own
                ' CTN_LASTNO, otherwise from the hospital counter opn_laopno, both defaulting to
                ' 0.
                _sSql += "       DECODE (VW_OPPARAM.opc_chartroomwise, "
                _sSql += "               'Y', NVL (chartroom.CTN_LASTNO, 0), "
                _sSql += "               NVL (VW_OPPARAM.opn_laopno, 0)) "
                _sSql += "          LastPatNo, VW_OPPARAM.OPC_FIRST,NVL(VW_OPPARAM.OPC_PATNOGENMODE,'D') OPC_PATNOGENMODE,VW_OPPARAM.opc_ptnocharlast "
                _sSql += "  FROM VW_OPPARAM, "
                _sSql += "       HOSPITAL, "
                _sSql += "       chartroom, "
                _sSql += "       opcounter "
                _sSql += " WHERE  "
                _sSql += "       opcounter.CT_CODE = chartroom.CT_CODE "

                ' OleDb binds ? placeholders by position, so the parameters of the first query are
                ' cleared and re-added in the order the placeholders appear: hospital code first,
                ' then counter code.
                oDbCommand.Parameters.Clear()
                If (HospCode.Trim <> "") Then
                    _sSql = _sSql & "       AND VW_OPPARAM.MH_code = ? "
                    oDbCommand.Parameters.AddWithValue("MH_code", HospCode.Trim)
                Else
                    _sSql = _sSql & "       AND VW_OPPARAM.MH_code = ? "
                    oDbCommand.Parameters.AddWithValue("MH_code", HttpContext.Current.Session.Item("hoCode") & "")
                End If
                _sSql = _sSql & "       AND OPCOUNTER.CN_CODE = ? "
                oDbCommand.Parameters.AddWithValue("CN_CODE", _OpCntCode & "")

                oDbCommand.CommandText = _sSql
                Using oRecordMainData As OleDbDataReader = oDbCommand.ExecuteReader()
                    If oRecordMainData.HasRows Then
                        While oRecordMainData.Read()
                            If Not oRecordMainData.IsDBNull(0) Then
                                bolHospitalGroup = IIf(oRecordMainData.GetString(0) = "Y", True, False)
                            End If
                            If Not oRecordMainData.IsDBNull(1) Then
                                bolCh_ChrWise_PtNoGen = IIf(oRecordMainData.GetString(1) = "Y", True, False)
                            End If

                            If Not oRecordMainData.IsDBNull(2) Then
                                _CategoryCode = oRecordMainData.GetString(2)
                            End If
                            If Not oRecordMainData.IsDBNull(3) Then
                                bolCh_PatNoCatagWise = IIf(oRecordMainData.GetString(3) = "Y", True, False)
                            End If
                            If Not oRecordMainData.IsDBNull(4) Then
                                _ChartRoomCode = oRecordMainData.GetString(4)
                            End If
                            ' Same choice as in the first read, shifted by the extra CT_CODE
                            ' column: 5 is the hospital counter and 6 the chartroom-aware value.
                            ' Column 6 is taken unless this row reports chartroom-wise numbering
                            ' off while category-wise is on.
                            If bolCh_PatNoCatagWise = True And bolCh_ChrWise_PtNoGen = False Then
                                If Not oRecordMainData.IsDBNull(5) Then
                                    _EffectiveFromNo = oRecordMainData.GetValue(5)
                                End If
                            Else
                                If Not oRecordMainData.IsDBNull(6) Then
                                    _EffectiveFromNo = oRecordMainData.GetValue(6)
                                End If
                            End If
                            If Not oRecordMainData.IsDBNull(7) Then
                                _AddtionalCharacter = oRecordMainData.GetString(7)
                            End If
                            If Not oRecordMainData.IsDBNull(8) Then
                                _PatNoGenMode = oRecordMainData.GetString(8)
                            End If
                            If (Not oRecordMainData.IsDBNull(9)) Then
                                _FirstChar = oRecordMainData.GetString(9)
                            End If
                        End While
                    Else
                        ' Also thrown when the counter code matches no counter linked to a
                        ' chartroom for this hospital.
                        Throw New Exception("Patient ID generation failed. Unable to find parameter settings.")
                    End If
                End Using
            End If
            ' The stored value is treated as the last number used, so the first candidate is one
            ' past it: a stored 41 gives 42, and a null counter read as 0 gives 1.
            _EffectiveFromNo = _EffectiveFromNo + 1


            ' Mode A ignores OPC_FIRST and derives the prefix from _FirstChar: empty or "Z"
            ' restarts at "A", otherwise the next character code is used.
            If (_PatNoGenMode = "A") Then
                If (String.IsNullOrEmpty(_FirstChar) Or _FirstChar = "Z") Then
                    _AddtionalCharacter = "A"
                Else
                    ' Asc reads only the first character, so "C" and also "CX" give "D".
                    _AddtionalCharacter = Chr(Asc(_FirstChar) + 1)
                End If
            End If
            ' The candidate must lie inside one of the chartroom's ranges in chartnoallocation;
            ' the number is concatenated into the SQL text while the chartroom code stays a
            ' positional parameter.
            If (bolCh_ChrWise_PtNoGen) Then
                _sSql = " select     count(*)  from chartnoallocation  where " & _EffectiveFromNo & " between ctc_from and ctc_to  and ct_Code = ? "
                oDbCommand.CommandText = _sSql
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("ct_Code", _ChartRoomCode & "")
                ' Zero means the candidate falls in a gap between ranges or beyond every range.
                Dim inOrder As Integer = oDbCommand.ExecuteScalar()
                If (inOrder = 0) Then
                    ' Looks for a range starting at or above the candidate. ExecuteScalar returns
                    ' the first column of the first row the database returns, and the query sets
                    ' no order. Example: with ranges 1–500 and 1001–2000, candidate 501 gives
                    ' count 0 and a new start of 1001.
                    _sSql = " select ctc_from from chartnoallocation       where  ctc_from >=" & _EffectiveFromNo & "  and ct_Code = ?  "
                    oDbCommand.CommandText = _sSql
                    oDbCommand.Parameters.Clear()
                    oDbCommand.Parameters.AddWithValue("ct_Code", _ChartRoomCode & "")
                    Dim Pno As String = oDbCommand.ExecuteScalar() & ""
                    ' With no later range there is nowhere to place the number, so generation
                    ' fails rather than issuing one outside every allocation.
                    If (Pno = "") Then
                        Throw New Exception("Patient ID generation failed.Patient allocation not found")
                    End If
                    _EffectiveFromNo = Val(Pno)
                End If
            End If

            ' opc_char = "Y", its default when null, selects the category-wise formats below;
            ' otherwise the mode alone picks the format.
            If (bolCh_PatNoCatagWise) Then
                'This Code for ShiftWise
                If (_AddtionalCharacter = "") Then
                    ' Without a prefix, a hospital group with a start code in opc_ptnostartchar
                    ' puts that code first; every other case uses the two-digit year of today's
                    ' date and a dash.
                    If (bolHospitalGroup) Then
                        If (_CategoryCode = "") Then
                            Dim d As Date
                            d = Date.Today
                            ' The year is taken from Date.Today with InvariantCulture, so it
                            ' changes at the new year and does not depend on server culture; 42
                            ' gives the two-digit year, "-" and "0000042".
                            _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                        Else
                            ' Start code plus eight digits: "OP" and 42 give "OP00000042".
                            _PatientNo = _CategoryCode & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                        End If
                    Else
                        Dim d As Date
                        d = Date.Today
                        _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                    End If
                Else
                    ' FOR PATIENT NOGENMODE = '_PatNoGenMode'
                    If (_PatNoGenMode = "S") Then ' SpecialLetter Insertion Process
                        ' In mode S, a two-character prefix has its second character replaced by
                        ' _DepCode, and a one-character prefix is followed by _DepCode. The length
                        ' check that follows builds the final number from the resulting prefix.
                        If (_AddtionalCharacter.Length = 2 And _DepCode <> "") Then
                            ' Remove(1, 1) drops the second character, so prefix "AB" with
                            ' department "7" becomes "A7".
                            _AddtionalCharacter = _AddtionalCharacter.Remove(1, 1) & _DepCode
                            _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))

                        ElseIf (_AddtionalCharacter.Length = 2 And _DepCode = "") Then
                            _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                        ElseIf (_AddtionalCharacter.Length = 1 And _DepCode <> "") Then
                            _PatientNo = _AddtionalCharacter & _DepCode & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                        ElseIf (_AddtionalCharacter.Length = 1 And _DepCode = "") Then
                            _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                        End If
                    End If

                    ' Every category-wise number with a prefix is formed here from the prefix
                    ' length: two characters take eight digits, any other length nine. So "A7" and
                    ' 42 give "A700000042", and "A" gives "A000000042".
                    If Len(_AddtionalCharacter) = 2 Then
                        _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                    Else
                        _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                    End If
                End If
            Else
                ' Outside category-wise numbering, mode A puts its letter before nine digits and
                ' other modes give ten plain digits, so 42 becomes "0000000042".
                If (_PatNoGenMode = "A") Then
                    _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                Else
                    _PatientNo = _EffectiveFromNo.ToString().PadLeft(10, Convert.ToChar("0"))
                End If
                ' Mode Y replaces that with eight digits followed by the two-digit year, so 42
                ' becomes "00000042" plus the year; the round trip through Double keeps the same
                ' digits for whole numbers.
                If (_PatNoGenMode = "Y") Then
                    Dim Pno As Double
                    Pno = Val(_EffectiveFromNo)
                    Dim sPno As String = Pno.ToString.PadLeft(8, Convert.ToChar("0"))
                    Dim d As Date
                    d = Date.Today
                    _PatientNo = sPno & d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture)

                End If
            End If


            ' Each pass checks the current candidate. If a patient already has it, the number goes
            ' up by one and is rebuilt in the same format. If it is free but lies inside an
            ' uncancelled block (BMC_CANCEL null), the candidate jumps to the block's end and then
            ' to the number after it, which is checked again. A free, unblocked number ends the
            ' loop as it is.
            While (1 = 1)

                ' Reset each pass; it first receives any patient already holding the candidate,
                ' then the end of a covering block.
                Dim _LatestPatientNo As String = ""

                _sSql = " select pt_no  from patient where pt_no = ? "

                oDbCommand.CommandText = _sSql
                oDbCommand.Parameters.Clear()
                oDbCommand.Parameters.AddWithValue("pt_no", _PatientNo & "")

                ' ExecuteScalar gives Nothing when no patient matches, and & "" turns that into
                ' "", so an empty result means the candidate is unused.
                _LatestPatientNo = oDbCommand.ExecuteScalar() & ""
                If (_LatestPatientNo = "") Then
                    'For New PatientNo BlockReq
                    _sSql = " SELECT bpc_to " & _
                            " FROM BLOCKPATIENTNO " & _
                            "         WHERE  ? between bpc_from and bpc_to and BMC_CANCEL is null"
                    oDbCommand.CommandText = _sSql
                    oDbCommand.Parameters.Clear()
                    oDbCommand.Parameters.AddWithValue("pt_no", _PatientNo & "")
                    ' The block query runs twice, once to test for DBNull and once to read bpc_to;
                    ' no matching block gives Nothing, which passes the test and becomes "".
                    If Not IsDBNull(oDbCommand.ExecuteScalar()) Then
                        _LatestPatientNo = oDbCommand.ExecuteScalar() & ""
                    End If


                    If Trim(_LatestPatientNo) = "" Then
                        Exit While
                    Else
                        ' The candidate jumps to the block's last number. Its numeric tail is read
                        ' from the right by prefix length: seven characters with no prefix, eight
                        ' for a two-character prefix, nine otherwise, plus one. A block ending
                        ' "A000000120" gives 121.
                        _PatientNo = _LatestPatientNo
                        If (bolCh_PatNoCatagWise) Then
                            If (_AddtionalCharacter = "") Then
                                _EffectiveFromNo = Val(Right(_PatientNo, 7)) + 1
                            Else
                                If (Len(_AddtionalCharacter) = 2) Then
                                    _EffectiveFromNo = Val(Right(_PatientNo, 8)) + 1
                                Else
                                    _EffectiveFromNo = Val(Right(_PatientNo, 9)) + 1
                                End If
                            End If
                        Else
                            ' Non-category numbers are read whole with Val, which takes the
                            ' leading digits: "0000000120" gives 121.
                            _EffectiveFromNo = Val(_PatientNo) + 1
                        End If

                        ' The number after the block is held to the chartroom allocations the same
                        ' way as the first candidate before it is formatted.
                        If (bolCh_ChrWise_PtNoGen) Then
                            _sSql = " select     count(*)  from chartnoallocation  where " & _EffectiveFromNo & " between ctc_from and ctc_to  and ct_Code = ? "
                            oDbCommand.CommandText = _sSql
                            oDbCommand.Parameters.Clear()
                            oDbCommand.Parameters.AddWithValue("ct_Code", _ChartRoomCode & "")
                            Dim inOrder As Integer = oDbCommand.ExecuteScalar()
                            If (inOrder = 0) Then
                                _sSql = " select ctc_from from chartnoallocation       where  ctc_from >=" & _EffectiveFromNo & "  and ct_Code = ?  "
                                oDbCommand.CommandText = _sSql
                                oDbCommand.Parameters.Clear()
                                oDbCommand.Parameters.AddWithValue("ct_Code", _ChartRoomCode & "")
                                Dim Pno As String = oDbCommand.ExecuteScalar() & ""
                                If (Pno = "") Then
                                    Throw New Exception("Patient ID generation failed. Patient allocation not found")
                                End If
                                _EffectiveFromNo = Val(Pno)
                            End If
                        End If

                        ' Rebuilt with the same format rules as the first candidate, with the
                        ' prefix already carrying any department code from mode S; the next pass
                        ' checks the result against patients and blocks.
                        If (bolCh_PatNoCatagWise) Then
                            If (_AddtionalCharacter = "") Then
                                If (bolHospitalGroup) Then
                                    If (_CategoryCode = "") Then
                                        Dim d As Date
                                        d = Date.Today
                                        _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                                    Else
                                        _PatientNo = _CategoryCode & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                                    End If
                                Else
                                    Dim d As Date
                                    d = Date.Today
                                    _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                                End If
                            Else
                                If (Len(_AddtionalCharacter) = 2) Then
                                    _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                                Else
                                    _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                                End If
                            End If
                        Else
                            If (_PatNoGenMode = "A") Then
                                _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                            ElseIf (_PatNoGenMode = "Y") Then
                                Dim Pno As Double
                                Pno = Val(_EffectiveFromNo)
                                Dim sPno As String = Pno.ToString.PadLeft(8, Convert.ToChar("0"))
                                Dim d As Date
                                d = Date.Today
                                _PatientNo = sPno & d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
                            Else
                                _PatientNo = _EffectiveFromNo.ToString().PadLeft(10, Convert.ToChar("0"))
                            End If
                        End If

                    End If
                Else
                    ' A number already in use steps by one and is rebuilt in the same format; this
                    ' path goes to the next check without consulting chartroom allocations.
                    _EffectiveFromNo = _EffectiveFromNo + 1
                    If (bolCh_PatNoCatagWise = True) Then
                        If (_AddtionalCharacter = "") Then
                            If (bolHospitalGroup) Then
                                If (_CategoryCode = "") Then
                                    Dim d As Date
                                    d = Date.Today
                                    _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                                Else
                                    _PatientNo = _CategoryCode & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                                End If
                            Else
                                Dim d As Date
                                d = Date.Today
                                _PatientNo = d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "-" & _EffectiveFromNo.ToString().PadLeft(7, Convert.ToChar("0"))
                            End If
                        Else
                            If (Len(_AddtionalCharacter) = 2) Then
                                _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(8, Convert.ToChar("0"))
                            Else
                                _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                            End If
                        End If
                    Else
                        If (_PatNoGenMode = "A") Then
                            _PatientNo = _AddtionalCharacter & _EffectiveFromNo.ToString().PadLeft(9, Convert.ToChar("0"))
                        ElseIf (_PatNoGenMode = "Y") Then
                            Dim Pno As Double
                            Pno = Val(_EffectiveFromNo)
                            Dim sPno As String = Pno.ToString.PadLeft(8, Convert.ToChar("0"))
                            Dim d As Date
                            d = Date.Today
                            _PatientNo = sPno & d.ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            _PatientNo = _EffectiveFromNo.ToString().PadLeft(10, Convert.ToChar("0"))
                        End If
                    End If
                End If

            End While

            ' Reached only through Exit While, when the candidate is neither a patient number nor
            ' inside an uncancelled block.
            Return _PatientNo
        Catch ex As Exception
            ' Logging builds its own AppSettings and reads HttpContext.Current.Request.RawUrl. The
            ' exception is then rethrown with the message "Failed " and the original as
            ' InnerException.
            Dim objErrSettings As New AppSettings
            objErrSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs on success and failure; disposing the connection also closes it.
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts cash-close rows of the given user, dated on or after regdate, whose 'OP Billing'
    ''' detail range covers the serial rpcslno, and returns that count as text; "0" means no such
    ''' closing covers the serial.
    ''' </summary>
    Public Function GetOPDayCloseStatus(ByVal rpcslno As String, ByVal usercode As String, ByVal regdate As Date) As String

        Dim objAppSettings As New AppSettings
        Dim oDbConnection As New OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim iStatus As String
        Dim sc As String = ""

        Try

            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()

            oDbCommand.Connection = oDbConnection

            sc = " SELECT COUNT ( *) FROM CASHCLOSEMAST , CASHCLOSEDETL  "
            sc += "WHERE CASHCLOSEMAST.CMC_SLNO =CASHCLOSEDETL.CMC_SLNO AND CASHCLOSEMAST.US_CODE = ?  "
            ' The date goes into the SQL as dd/MM/yyyy with InvariantCulture and is parsed back by
            ' to_date with the same mask, so server date settings do not change the comparison;
            ' the time of day in regdate is dropped.
            sc += "AND CASHCLOSEMAST.CMD_DATE >=to_date('" & regdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND CASHCLOSEDETL.CDC_TRANSTYPE ='OP Billing'  "
            sc += "AND ( ? BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL )  "

            oDbCommand.CommandText = sc
            ' Placeholders are bound by position, so the user code must be added before the
            ' serial, matching their order in the SQL text.
            oDbCommand.Parameters.AddWithValue("US_CODE", usercode & "")
            oDbCommand.Parameters.AddWithValue("SLNO", rpcslno & "")
            ' ExecuteScalar returns the COUNT as a number, and the assignment converts it to a
            ' string.
            iStatus = oDbCommand.ExecuteScalar
            Return iStatus

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try


    End Function

#End Region

End Class
