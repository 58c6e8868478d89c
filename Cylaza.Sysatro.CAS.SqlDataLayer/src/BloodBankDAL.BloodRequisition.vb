' Saves a blood requisition as one header row in BloodRequestHDR plus one detail row per requested
' component in BloodRequestDTL, all inside a single OleDb transaction on one connection.
' InsertBloodRequisition picks one of three paths from its arguments: a non-blank brcode updates
' that request, a blank editCode creates a new one with the next numeric code for the hospital,
' and a non-blank editCode updates that request. Both update paths rewrite the header, delete
' every detail row for the code and insert the current component list, so details are replaced
' rather than merged. Most text values are inlined as quoted SQL literals, while seven flag fields
' go through AddTextParameter as positional placeholders, so placeholder order and parameter order
' must match. A primary-key clash on the header is handled by rolling back and calling the method
' again as a fresh insert with a newly computed code.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web


Partial Public Class BloodBankDAL

#Region "Insert Methods"

    ''' <summary>
    ''' Returns the request code that was written, or "" when a caught error is not a header key
    ''' clash. brcode takes priority over editCode: when brcode is non-blank, editCode is ignored.
    ''' Hospital scoping comes from MHCODE, which is part of every WHERE clause here and of every
    ''' inserted row.
    ''' </summary>
    Public Function InsertBloodRequisition(ByVal _BloodBankBloodRequestDto As BloodBankBloodRequestDto, ByVal editCode As String, ByVal MHCODE As String, Optional ByVal brcode As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim OleDbConnectionObj As New OleDb.OleDbConnection
        Dim OleDbCommandObj As New OleDb.OleDbCommand
        Dim OleDbTransactionObj As OleDb.OleDbTransaction
        ' Opening the connection and beginning the transaction sit before Try, so a failure there
        ' reaches the caller as an exception instead of the "" return. The command is bound to the
        ' transaction because OleDb rejects commands on a connection with a pending local
        ' transaction unless they enlist in it.
        OleDbConnectionObj.ConnectionString = objAppSettings.GetConnectionString()
        OleDbConnectionObj.Open()
        OleDbCommandObj.Connection = OleDbConnectionObj
        OleDbTransactionObj = OleDbConnectionObj.BeginTransaction()
        OleDbCommandObj.Transaction = OleDbTransactionObj
        Try
            Dim strSQL As String = ""
            Dim MaxID As Integer
            If brcode.Trim.Length > 0 Then
                strSQL = ""
                ' Each free-text value is embedded as a literal with single quotes doubled, so a
                ' remark like don't check becomes 'don''t check' and cannot end the literal early.
                strSQL = "update BloodRequestHDR set BR_BloodGroup='" & Replace(_BloodBankBloodRequestDto.BloodGroup, "'", "''") & "', "
                strSQL = strSQL & "BR_IPNO='" & Replace(_BloodBankBloodRequestDto.IPNO, "'", "''") & "', "
                strSQL = strSQL & "BR_BedNo='" & Replace(_BloodBankBloodRequestDto.BedNo, "'", "''") & "', "
                strSQL = strSQL & "BR_Indication='" & Replace(_BloodBankBloodRequestDto.Indication, "'", "''") & "', "
                strSQL = strSQL & "BR_RequestedDoctor='" & Replace(_BloodBankBloodRequestDto.RequestedDoctor, "'", "''") & "', "
                ' This ? is the first of seven placeholders; their values are added after the text
                ' is built, in the order the ? marks appear: PreTransfuse, ReasonPreTransfuse,
                ' PregHO, Emergency, GroupTestLab, RequestType, SampleCollected.
                strSQL = strSQL & "BR_PreTransfuse=?, "
                strSQL = strSQL & "BR_RemarkPreTransfuse='" & Replace(_BloodBankBloodRequestDto.RemarkPreTransfuse, "'", "''") & "', "
                strSQL = strSQL & "BR_ReasonPreTransfuse=?, "
                strSQL = strSQL & "BR_RemarkReason='" & Replace(_BloodBankBloodRequestDto.RemarkReason, "'", "''") & "', "
                strSQL = strSQL & "BR_PregHO=?, "
                strSQL = strSQL & "BR_RemarksPregHO='" & Replace(_BloodBankBloodRequestDto.RemarksPregHO, "'", "''") & "', "
                ' The .NET format and the Oracle mask must describe the same layout: HH and hh24
                ' both mean 24-hour time, and InvariantCulture keeps the separators fixed, so 2:05
                ' PM is sent as 14:05:00 regardless of the server's regional settings.
                strSQL = strSQL & "BR_RequestedDT=to_date('" & _BloodBankBloodRequestDto.RequestedDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "BR_RequiredDT=to_date('" & _BloodBankBloodRequestDto.RequiredDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "BR_Emergency=?, "
                strSQL = strSQL & "BR_GroupTestLab=?, "
                strSQL = strSQL & "BR_RequestType=?, "
                strSQL = strSQL & "BR_COMMONREMARKS='" & Replace(_BloodBankBloodRequestDto.commonremark, "'", "''") & "',"
                strSQL = strSQL & "BR_SampleCollected=?, "
                strSQL = strSQL & "brc_diagnosis='" & Replace(_BloodBankBloodRequestDto.Diagnosis, "'", "''") & "', "
                strSQL = strSQL & "brc_bloodborn='" & Replace(_BloodBankBloodRequestDto.Bloodborn, "'", "''") & "', "
                strSQL = strSQL & "brc_bloodbornrem='" & Replace(_BloodBankBloodRequestDto.BloodbornRemarks, "'", "''") & "', "
                strSQL = strSQL & "brc_hb='" & Replace(_BloodBankBloodRequestDto.HB, "'", "''") & "',"
                strSQL = strSQL & "brc_required='" & Replace(_BloodBankBloodRequestDto.Required, "'", "''") & "', "
                strSQL = strSQL & "brc_hdnb='" & Replace(_BloodBankBloodRequestDto.HDNB, "'", "''") & "',"
                strSQL = strSQL & "brc_stillbirth='" & Replace(_BloodBankBloodRequestDto.StillBirth, "'", "''") & "', "
                strSQL = strSQL & "BRC_Wholeblood='" & Replace(_BloodBankBloodRequestDto.Wholeblood, "'", "''") & "', "
                strSQL = strSQL & "BRC_Packedred='" & Replace(_BloodBankBloodRequestDto.Packedred, "'", "''") & "',"
                strSQL = strSQL & "BRC_Freshfrozen='" & Replace(_BloodBankBloodRequestDto.Freshfrozen, "'", "''") & "', "
                strSQL = strSQL & "BRC_Platelet='" & Replace(_BloodBankBloodRequestDto.Platelet, "'", "''") & "',"
                strSQL = strSQL & "BRC_Cryoprecipitate='" & Replace(_BloodBankBloodRequestDto.Cryoprecipitate, "'", "''") & "', "
                strSQL = strSQL & "BRC_ReqOthers='" & Replace(_BloodBankBloodRequestDto.RequiredOther, "'", "''") & "' "
                ' The WHERE uses both the request code and MHCODE, so a code that exists only
                ' under another hospital updates zero rows without raising an error.
                strSQL = strSQL & "where BR_Code='" & Replace(brcode.ToString.Trim, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"


                OleDbCommandObj.CommandText = strSQL
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.ReasonPreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PregHO)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.Emergency)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.GroupTestLab)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.RequestType)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.SampleCollected)
                OleDbCommandObj.ExecuteNonQuery()
                ' Clearing is required because the detail statements that follow have no
                ' placeholders and reuse this command; the seven bound values would otherwise
                ' still be attached.
                OleDbCommandObj.Parameters.Clear()
                strSQL = ""
                ' Removing all existing detail rows first makes the loop below a full replacement:
                ' components dropped from the list disappear, and an empty RequestedComponents
                ' leaves the request with no detail rows.
                strSQL = "Delete BloodRequestDTL where BRD_BRcode='" & Replace(brcode.ToString.Trim, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                OleDbCommandObj.CommandText = strSQL
                OleDbCommandObj.ExecuteNonQuery()
                strSQL = ""
                For Each a As BloodBankBloodRequestDETAILSDto In _BloodBankBloodRequestDto.RequestedComponents
                    strSQL = "insert into BloodRequestDTL(BRD_BRcode,BRD_SortOrder,BRD_Component,BRD_Type,MH_CODE,BRD_Pints) values("
                    strSQL = strSQL & "'" & Replace(brcode.ToString.Trim, "'", "''") & "', "
                    ' SortOrder and Pints are appended without quotes, so they go in as numeric
                    ' literals taken from their string conversion.
                    strSQL = strSQL & a.SortOrder & ", "
                    strSQL = strSQL & "'" & Replace(a.Component, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(a.Type, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(MHCODE, "'", "''") & "', "
                    strSQL = strSQL & a.Pints & ")"
                    OleDbCommandObj.CommandText = strSQL
                    OleDbCommandObj.ExecuteNonQuery()
                Next
            ElseIf editCode.Trim.Length = 0 Then
                ' The next code is the largest numeric BR_Code for this hospital plus one, e.g.
                ' existing codes 7 and 12 give 13, and a hospital with no requests gets 1 through
                ' NVL. Two saves that read the same maximum before either commits pick the same
                ' code, and the header key clash that follows is what the catch block retries. A
                ' non-numeric BR_Code makes to_number fail, which is not a key clash and returns
                ' "".
                strSQL = "select (nvl(max(to_number(BR_Code)),0)+1) NextID from BloodRequestHDR where MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                OleDbCommandObj.CommandText = strSQL
                MaxID = OleDbCommandObj.ExecuteScalar
                strSQL = ""
                ' The new code is written back into the DTO, so the caller's object carries it
                ' after the call, and the detail rows below and the return value both use it.
                _BloodBankBloodRequestDto.BloodRequestCode = MaxID
                strSQL = "insert into BloodRequestHDR(BR_Code,BR_PatientID,BR_BloodGroup,BR_IPNO,BR_BedNo,BR_Indication,BR_RequestedDoctor,BR_PreTransfuse,"
                strSQL = strSQL & "BR_RemarkPreTransfuse,BR_ReasonPreTransfuse,BR_RemarkReason,BR_PregHO,BR_RemarksPregHO,BR_RequestedDT,BR_RequiredDT,BR_Emergency,"
                strSQL = strSQL & "BR_SampleCollected,BR_USERCODE, MH_CODE, BR_GroupTestLab, BR_RequestType,BR_COMMONREMARKS,"
                strSQL = strSQL & "BRC_DIAGNOSIS, BRC_BLOODBORN, BRC_BLOODBORNREM, BRC_HB, BRC_REQUIRED, BRC_HDNB, BRC_STILLBIRTH,"
                strSQL = strSQL & "BRC_WHOLEBLOOD, BRC_PACKEDRED, BRC_FRESHFROZEN, BRC_PLATELET, BRC_CRYOPRECIPITATE, BRC_REQOTHERS) values("
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BloodRequestCode, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Patient, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BloodGroup, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.IPNO, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BedNo, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Indication, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.RequestedDoctor, "'", "''") & "', "
                ' The insert's placeholders run in a different order from the update's:
                ' PreTransfuse, ReasonPreTransfuse, PregHO, Emergency, SampleCollected,
                ' GroupTestLab, RequestType, following the column list above.
                strSQL = strSQL & "?, "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.RemarkPreTransfuse, "'", "''") & "', "
                strSQL = strSQL & "?, "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.RemarkReason, "'", "''") & "', "
                strSQL = strSQL & "?, "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.RemarksPregHO, "'", "''") & "', "
                strSQL = strSQL & "to_date('" & _BloodBankBloodRequestDto.RequestedDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "to_date('" & _BloodBankBloodRequestDto.RequiredDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "?, "
                strSQL = strSQL & "?, "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.User, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(MHCODE, "'", "''") & "',"
                strSQL = strSQL & "?,"
                strSQL = strSQL & "?,"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.commonremark, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Diagnosis, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Bloodborn, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BloodbornRemarks, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.HB, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Required, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.HDNB, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.StillBirth, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Wholeblood, "'", "''") & "', "
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Packedred, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Freshfrozen, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Platelet, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.Cryoprecipitate, "'", "''") & "',"
                strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.RequiredOther, "'", "''") & "'"
                strSQL = strSQL & ")"
                OleDbCommandObj.CommandText = strSQL
                ' Parameters are added in the insert's own order, with SampleCollected fifth,
                ' because OleDb binds by position and ignores the "?" names.
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.ReasonPreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PregHO)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.Emergency)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.SampleCollected)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.GroupTestLab)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.RequestType)
                OleDbCommandObj.ExecuteNonQuery()
                OleDbCommandObj.Parameters.Clear()
                strSQL = ""

                For Each a As BloodBankBloodRequestDETAILSDto In _BloodBankBloodRequestDto.RequestedComponents
                    strSQL = "insert into BloodRequestDTL(BRD_BRcode,BRD_SortOrder,BRD_Component,BRD_Type,MH_CODE, BRD_Pints) values("
                    strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BloodRequestCode, "'", "''") & "', "
                    strSQL = strSQL & a.SortOrder & ", "
                    strSQL = strSQL & "'" & Replace(a.Component, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(a.Type, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(MHCODE, "'", "''") & "', "
                    strSQL = strSQL & a.Pints & ")"
                    OleDbCommandObj.CommandText = strSQL
                    OleDbCommandObj.ExecuteNonQuery()
                Next
            ElseIf editCode.Trim.Length > 0 Then
                strSQL = "update BloodRequestHDR set BR_BloodGroup='" & Replace(_BloodBankBloodRequestDto.BloodGroup, "'", "''") & "', "
                strSQL = strSQL & "BR_IPNO='" & Replace(_BloodBankBloodRequestDto.IPNO, "'", "''") & "', "
                strSQL = strSQL & "BR_BedNo='" & Replace(_BloodBankBloodRequestDto.BedNo, "'", "''") & "', "
                strSQL = strSQL & "BR_Indication='" & Replace(_BloodBankBloodRequestDto.Indication, "'", "''") & "', "
                strSQL = strSQL & "BR_RequestedDoctor='" & Replace(_BloodBankBloodRequestDto.RequestedDoctor, "'", "''") & "', "
                strSQL = strSQL & "BR_PreTransfuse=?, "
                strSQL = strSQL & "BR_RemarkPreTransfuse='" & Replace(_BloodBankBloodRequestDto.RemarkPreTransfuse, "'", "''") & "', "
                strSQL = strSQL & "BR_ReasonPreTransfuse=?, "
                strSQL = strSQL & "BR_RemarkReason='" & Replace(_BloodBankBloodRequestDto.RemarkReason, "'", "''") & "', "
                strSQL = strSQL & "BR_PregHO=?, "
                strSQL = strSQL & "BR_RemarksPregHO='" & Replace(_BloodBankBloodRequestDto.RemarksPregHO, "'", "''") & "', "
                strSQL = strSQL & "BR_RequestedDT=to_date('" & _BloodBankBloodRequestDto.RequestedDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "BR_RequiredDT=to_date('" & _BloodBankBloodRequestDto.RequiredDT.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQL = strSQL & "BR_Emergency=?, "
                strSQL = strSQL & "BR_GroupTestLab=?, "
                strSQL = strSQL & "BR_RequestType=?, "
                strSQL = strSQL & "BR_COMMONREMARKS='" & Replace(_BloodBankBloodRequestDto.commonremark, "'", "''") & "',"
                strSQL = strSQL & "BR_SampleCollected=?, "
                strSQL = strSQL & "brc_diagnosis='" & Replace(_BloodBankBloodRequestDto.Diagnosis, "'", "''") & "', "
                strSQL = strSQL & "brc_bloodborn='" & Replace(_BloodBankBloodRequestDto.Bloodborn, "'", "''") & "', "
                strSQL = strSQL & "brc_bloodbornrem='" & Replace(_BloodBankBloodRequestDto.BloodbornRemarks, "'", "''") & "', "
                strSQL = strSQL & "brc_hb='" & Replace(_BloodBankBloodRequestDto.HB, "'", "''") & "',"
                strSQL = strSQL & "brc_required='" & Replace(_BloodBankBloodRequestDto.Required, "'", "''") & "', "
                strSQL = strSQL & "brc_hdnb='" & Replace(_BloodBankBloodRequestDto.HDNB, "'", "''") & "',"
                strSQL = strSQL & "brc_stillbirth='" & Replace(_BloodBankBloodRequestDto.StillBirth, "'", "''") & "', "
                strSQL = strSQL & "BRC_Wholeblood='" & Replace(_BloodBankBloodRequestDto.Wholeblood, "'", "''") & "', "
                strSQL = strSQL & "BRC_Packedred='" & Replace(_BloodBankBloodRequestDto.Packedred, "'", "''") & "',"
                strSQL = strSQL & "BRC_Freshfrozen='" & Replace(_BloodBankBloodRequestDto.Freshfrozen, "'", "''") & "', "
                strSQL = strSQL & "BRC_Platelet='" & Replace(_BloodBankBloodRequestDto.Platelet, "'", "''") & "',"
                strSQL = strSQL & "BRC_Cryoprecipitate='" & Replace(_BloodBankBloodRequestDto.Cryoprecipitate, "'", "''") & "', "
                strSQL = strSQL & "BRC_ReqOthers='" & Replace(_BloodBankBloodRequestDto.RequiredOther, "'", "''") & "' "
                strSQL = strSQL & "where BR_Code='" & Replace(editCode.ToString.Trim, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                OleDbCommandObj.CommandText = strSQL
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.ReasonPreTransfuse)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.PregHO)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.Emergency)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.GroupTestLab)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.RequestType)
                AddTextParameter(OleDbCommandObj, _BloodBankBloodRequestDto.SampleCollected)
                OleDbCommandObj.ExecuteNonQuery()
                OleDbCommandObj.Parameters.Clear()
                strSQL = ""
                ' As in the brcode path, the detail list for editCode is replaced wholesale within
                ' the same transaction.
                strSQL = "Delete BloodRequestDTL where BRD_BRcode='" & Replace(editCode.ToString.Trim, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                OleDbCommandObj.CommandText = strSQL
                OleDbCommandObj.ExecuteNonQuery()
                strSQL = ""

                For Each a As BloodBankBloodRequestDETAILSDto In _BloodBankBloodRequestDto.RequestedComponents
                    strSQL = "insert into BloodRequestDTL(BRD_BRcode,BRD_SortOrder,BRD_Component,BRD_Type,MH_CODE,BRD_Pints) values("
                    strSQL = strSQL & "'" & Replace(_BloodBankBloodRequestDto.BloodRequestCode, "'", "''") & "', "
                    strSQL = strSQL & a.SortOrder & ", "
                    strSQL = strSQL & "'" & Replace(a.Component, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(a.Type, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(MHCODE, "'", "''") & "', "
                    strSQL = strSQL & a.Pints & ")"
                    OleDbCommandObj.CommandText = strSQL
                    OleDbCommandObj.ExecuteNonQuery()
                Next
            End If
            ' Commit happens only after the header and all detail statements succeed; an exception
            ' before this point leaves nothing committed because the catch block rolls back.
            OleDbTransactionObj.Commit()
            OleDbConnectionObj.Close()
            Dim retVal As String = ""
            ' The returned code follows the same priority as the branch choice: brcode when given,
            ' otherwise the DTO's BloodRequestCode, which the new-record path has just set.
            If brcode.Trim.Length > 0 Then
                retVal = brcode
            Else
                retVal = _BloodBankBloodRequestDto.BloodRequestCode
            End If
            Return retVal
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
          System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
          ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
          System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Rollback undoes any header or detail rows this attempt wrote before the retry opens
            ' its own connection and transaction.
            OleDbTransactionObj.Rollback()
            ' ORA-00001 is Oracle's unique-constraint error; the retry runs only when the message
            ' also names the header key, and the match ignores case because CompareMethod.Text is
            ' used.
            If InStr(UCase(ex.Message), "ORA-00001", CompareMethod.Text) > 0 Then
                If InStr(UCase(ex.Message), "BloodRequestHDR_pk", CompareMethod.Text) > 0 Then
                    objAppSettings.SaveTextToFile("Blood Bank DAL - InsertBloodRequisition Save Error : Tried to resolve with incrementing Doc#", Nothing, "", "")
                    ' The retry passes a blank editCode and no brcode, so it always takes the
                    ' new-record path, recomputes the next code and returns whatever that call
                    ' returns; the DTO's other values are reused unchanged.
                    Return InsertBloodRequisition(_BloodBankBloodRequestDto, "", MHCODE)
                End If
            End If
            ' Any other failure reaches the caller only as an empty string.
            Return ""
        Finally
            ' Disposal runs on every exit from the Try, including a return from a retry.
            OleDbCommandObj.Dispose()
            OleDbConnectionObj.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds a value as a VarChar positional parameter; Nothing and empty text become DBNull, so
    ''' the column stores NULL rather than an empty string.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal command As OleDbCommand, ByVal value As Object)
        ' CStr converts non-string values to text, e.g. an Integer 1 becomes "1"; whitespace is
        ' not trimmed, so " " is stored as a space rather than NULL.
        Dim text As String = If(value Is Nothing, "", CStr(value))
        If text.Length = 0 Then
            command.Parameters.Add("?", OleDbType.VarChar).Value = DBNull.Value
        Else
            command.Parameters.Add("?", OleDbType.VarChar).Value = text
        End If
    End Sub

#End Region

End Class
