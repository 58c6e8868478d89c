' Records blood-bank cross-match results and reads them back for a blood request, scoped to a
' hospital by MHCODE. Saving either inserts a new cross-match under a freshly numbered code and
' updates stock, reservation and request-header rows in the same transaction, or updates an
' existing cross-match in place. Two read methods return one summary string of matched components
' with counts, and a per-bag detail grid. Each method opens its own connection from AppSettings,
' builds SQL text with doubled single quotes, logs any exception through
' AppSettings.SaveTextToFile and reports failure as False or Nothing rather than rethrowing.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BloodBankDAL
    ''' <summary>
    ''' Returns True once every statement has been committed and False after a rollback. A blank
    ''' editCode means a new entry; the new code is also written back into the DTO, so the caller
    ''' can read it after a successful save.
    ''' </summary>
    Public Function InsertCrossMatchEntry(ByVal _BloodBankCrossMatchEntryDto As BloodBankCrossMatchEntryDto, ByVal editCode As String, ByVal MHCODE As String) As Boolean
        Dim _Settings As New AppSettings


        Dim cnmain As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim sqlstr As String
        Dim ActCode As Integer
        sqlstr = ""
        cnmain.ConnectionString = _Settings.GetConnectionString()
        cnmain.Open()
        cmd.Connection = cnmain
        ' All statements of either branch share this one transaction, so the cross-match row and
        ' the related stock, reservation and request updates are committed together or not at all.
        Dim dtrans As OleDbTransaction = cnmain.BeginTransaction()
        cmd.Transaction = dtrans
        Try

            ' Only whitespace counts as blank. A Nothing editCode throws here inside the Try, so
            ' it is rolled back and returns False.
            If editCode.Trim.Length = 0 Then
                'GENERATION OF CODE
                sqlstr = "select (nvl(max(to_number(BBCM_CrossMatchCode)),0)+1) NextID from BloodBankCrossMatch "

                cmd.CommandText = sqlstr
                ' The next code is the numeric maximum of the existing codes plus one. For
                ' example, if the highest stored code is "41", ActCode becomes 42; on an empty
                ' table nvl turns the missing maximum into 0, giving 1.
                ActCode = CInt(cmd.ExecuteScalar())
                sqlstr = ""
                ' Later statements in this branch read the code back from the DTO: the insert, and
                ' the BR_CROSSMATCH value on the request header.
                _BloodBankCrossMatchEntryDto.CrossMatchCode = CStr(ActCode)
                'INSERTION 
                sqlstr = "insert into BloodBankCrossMatch(BBCM_CrossMatchCode,BBCM_RequestCode,BBCM_ComponentCode,BBCM_ComponentType,BBCM_BagNo,BBCM_PintNo,"
                sqlstr = sqlstr & "BBCM_SalineMajor,BBCM_SalineMinor,BBCM_BovineMajor,BBCM_BovineMinor,BBCM_CombsMajor,BBCM_CombsMinor,BBCM_ProcessedDate,"
                sqlstr = sqlstr & "BBCM_ProcessedBy,BBCM_USERCODE, BBCM_Pathologist, MH_CODE, BBCM_CROSSMATCHREMARKS, BBCM_Doctor,BBCM_IGGANTIBODIES) values("
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.CrossMatchCode, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.RequestCode, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.ComponentCode, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.ComponentType, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.BagNo, "'", "''") & "', "
                sqlstr = sqlstr & "'" & CStr(_BloodBankCrossMatchEntryDto.PintNo) & "', "

                ' On insert, a blank or whitespace-only test result is stored as NULL rather than
                ' as quoted text. The same check is repeated for each of the six saline, bovine
                ' and Coombs readings.
                If Len(Trim(_BloodBankCrossMatchEntryDto.SalineMajor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.SalineMajor, "'", "''") & "', "
                End If

                If Len(Trim(_BloodBankCrossMatchEntryDto.SalineMinor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.SalineMinor, "'", "''") & "', "
                End If

                If Len(Trim(_BloodBankCrossMatchEntryDto.BovineMajor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.BovineMajor, "'", "''") & "', "
                End If

                If Len(Trim(_BloodBankCrossMatchEntryDto.BovineMinor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.BovineMinor, "'", "''") & "', "
                End If

                If Len(Trim(_BloodBankCrossMatchEntryDto.CombsMajor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.CombsMajor, "'", "''") & "', "
                End If

                If Len(Trim(_BloodBankCrossMatchEntryDto.CombsMinor)) = 0 Then
                    sqlstr = sqlstr & "NULL, "
                Else
                    sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.CombsMinor, "'", "''") & "', "
                End If

                ' Only the day part of ProcessedDate is kept; the time comes from the server clock
                ' at save time, and both are joined into "dd/MM/yyyy HH:mm:ss" for Oracle's
                ' to_date.
                sqlstr = sqlstr & "to_date('" & _BloodBankCrossMatchEntryDto.ProcessedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.ProcessedBy.Trim, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.User, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.Pathologist, "'", "''") & "',"
                sqlstr = sqlstr & "'" & Replace(MHCODE, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.CrossMatchRemarks, "'", "''") & "', "
                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.Doctor, "'", "''") & "',"

                sqlstr = sqlstr & "'" & Replace(_BloodBankCrossMatchEntryDto.IgGAntibodies, "'", "''") & "')"

                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                sqlstr = ""

                'Mark the bag in stock detail (so that it won't come again for cross matching in the Reserve Blood Bags list)
                sqlstr = "update BloodComponentStockDetail set BCSD_ISSUEDSTATUS='A' where BCSD_FINALBAGNO='" & Replace(_BloodBankCrossMatchEntryDto.BagNo, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                ' Sets the issued status of this bag, in this hospital's stock, to 'A', so it no
                ' longer appears in the reserve-bag list offered for cross-matching.
                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                sqlstr = ""
                'Update FLAG Y in BLOODCRSMATCHRESERVATION
                sqlstr = "update BLOODCRSMATCHRESERVATION set BRC_PROCESSED='Y' where BSC_BAGNO='" & Replace(_BloodBankCrossMatchEntryDto.BagNo, "'", "''") & "' and BR_CODE='" & Replace(_BloodBankCrossMatchEntryDto.RequestCode, "'", "''") & "'"
                ' Flags the reservation of this bag against this request as processed. The match
                ' is by bag number and request code only, not by hospital.
                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                sqlstr = ""
                ' Marks the request header's cross-match status as 'P' and stores the new
                ' cross-match code on it.
                sqlstr = "update BloodRequestHDR set BRC_CROSSMATCHCOMPLETE='P', BR_CROSSMATCH='" & Replace(_BloodBankCrossMatchEntryDto.CrossMatchCode, "'", "''") & "' where BR_CODE='" & Replace(_BloodBankCrossMatchEntryDto.RequestCode, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"
                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                sqlstr = ""
            ElseIf editCode.Trim.Length > 0 Then

                ' The edit path rewrites every result, staff and remark column from the DTO as
                ' quoted text, with no blank-to-NULL check. It leaves the request, component, bag
                ' and pint columns and the linked stock, reservation and header rows untouched.
                sqlstr = "update BloodBankCrossMatch set BBCM_SalineMajor='" & Replace(_BloodBankCrossMatchEntryDto.SalineMajor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_SalineMinor='" & Replace(_BloodBankCrossMatchEntryDto.SalineMinor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_BovineMajor='" & Replace(_BloodBankCrossMatchEntryDto.BovineMajor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_BovineMinor='" & Replace(_BloodBankCrossMatchEntryDto.BovineMinor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_CombsMajor='" & Replace(_BloodBankCrossMatchEntryDto.CombsMajor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_CombsMinor='" & Replace(_BloodBankCrossMatchEntryDto.CombsMinor, "'", "''") & "', "

                sqlstr = sqlstr & "BBCM_Pathologist='" & Replace(_BloodBankCrossMatchEntryDto.Pathologist, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_IGGANTIBODIES='" & Replace(_BloodBankCrossMatchEntryDto.IgGAntibodies, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_Doctor='" & Replace(_BloodBankCrossMatchEntryDto.Doctor, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_CROSSMATCHREMARKS='" & Replace(_BloodBankCrossMatchEntryDto.CrossMatchRemarks, "'", "''") & "', "
                sqlstr = sqlstr & "BBCM_ProcessedDate=to_date('" & _BloodBankCrossMatchEntryDto.ProcessedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                sqlstr = sqlstr & "BBCM_ProcessedBy='" & Replace(_BloodBankCrossMatchEntryDto.ProcessedBy, "'", "''") & "'"
                sqlstr = sqlstr & "where "
                ' The row is found by the passed editCode and the hospital code, not by the code
                ' held in the DTO.
                sqlstr = sqlstr & "BBCM_CrossMatchCode='" & Replace(editCode.ToString, "'", "''") & "' and MH_CODE='" & Replace(MHCODE, "'", "''") & "'"

                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()
                sqlstr = ""
            End If
            ' Commit happens only after every statement in the chosen branch has run without an
            ' exception.
            dtrans.Commit()
            cnmain.Close()
            Return True
        Catch exp As Exception
            ' The log entry records the method name, the exception message and the raw URL of the
            ' current web request.
            _Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, exp, "", "")
            ' The rollback happens before any retry, so the retry starts from a clean state on a
            ' new connection.
            dtrans.Rollback()
            ' ORA-00001 is Oracle's unique-constraint error. When its message also names BBCM_pk,
            ' the generated code is taken to have collided. The save is then retried as a new
            ' insert, which recomputes the maximum and takes the next code. There is no cap on the
            ' number of retries.
            If InStr(UCase(exp.Message), "ORA-00001", CompareMethod.Text) > 0 Then
                If InStr(UCase(exp.Message), "BBCM_pk", CompareMethod.Text) > 0 Then
                    _Settings.SaveTextToFile("Blood Bank DAL - Cross Match Entry Save Error : Tried to resolve with incrementing Doc#", Nothing, "", "")
                    Return InsertCrossMatchEntry(_BloodBankCrossMatchEntryDto, "", MHCODE)
                End If
            End If
            ' Any other failure, including a duplicate on another constraint, ends with False.
            Return False
        Finally
            cmd.Dispose()
            cnmain.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a table holding one string that lists each matched component with its count, for
    ''' example "FFP - 1,PRBC(x) - 2". A blank RequestCode or MHCODE drops that filter. Returns
    ''' Nothing on any error.
    ''' </summary>
    Public Function GetCrossMatchedComponents(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim _Settings As New AppSettings

        Dim Command As OleDbCommand
        Dim Connection As OleDbConnection
        Command = New OleDbCommand()
        Connection = New OleDbConnection()
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            Connection.ConnectionString = _Settings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' COUNT runs per group, and XMLAGG then joins all groups into one comma-terminated
            ' list. SUBSTR up to one before the last comma (INSTR with -1) strips that trailing
            ' comma. When the component name equals 'R001', the RBC type name is added in
            ' parentheses.
            sqlstr = "select SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(BC.BCC_COMPONENTNAME,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) || ' - ' || COUNT( BBCM_COMPONENTCODE)),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(decode(BC.BCC_COMPONENTNAME,'R001',BC.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',BC.BCC_COMPONENTNAME) || ' - ' || COUNT( BBCM_COMPONENTCODE)),',').EXTRACT('//text()'))) , ',', -1)-1) ComponentName "
            ' The (+) makes the RBC type join outer, so components with no matching type still
            ' appear.
            sqlstr = sqlstr & " from BloodBankCrossMatch C, bloodcomponent BC, BloodRBCTypes T where C.BBCM_COMPONENTCODE=BC.BC_CODE and C.BBCM_COMPONENTTYPE=T.BRT_TYPECODE(+)"
            If RequestCode.Trim.Length > 0 Then
                sqlstr = sqlstr & " and C.BBCM_REQUESTCODE='" & Replace(RequestCode.Trim, "'", "''") & "'"
            End If
            ' The hospital comparison upper-cases both sides, so it ignores case.
            If (Len(MHCODE) > 0) Then
                sqlstr = sqlstr & " and upper(C.MH_CODE) = '" & Replace(Trim(MHCODE.ToUpper), "'", "''") & "' "
            End If
            sqlstr = sqlstr & " GROUP BY BC.BCC_COMPONENTNAME, T.BRT_TYPENAME order by ComponentName"

            Command.CommandText = sqlstr
            Using dr As OleDbDataReader = Command.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch exp As Exception
            _Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per cross-matched bag and pint for the request in the given hospital; both
    ''' filters are always applied. Returns Nothing on any error.
    ''' </summary>
    Public Function GetListOfCrossMatchedBags(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim _Settings As New AppSettings

        Dim Command As OleDbCommand
        Dim Connection As OleDbConnection
        Command = New OleDbCommand()
        Connection = New OleDbConnection()
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try

            Connection.ConnectionString = _Settings.GetConnectionString()

            Connection.Open()
            Command.Connection = Connection
            ' For component code 'R001', the RBC type name is appended in parentheses; other
            ' components show their name alone.
            sqlstr = "select M.BBCM_BAGNO Bagno, M.BBCM_PINTNO PintNo, decode(C.BC_CODE,'R001',C.BCC_COMPONENTNAME||'('||trim(T.BRT_TYPENAME)||')',C.BCC_COMPONENTNAME) Component, "
            ' Builds a label from the group alias and the trimmed volume, for example "O+" and
            ' "350" give "O+ [Vol : 350 ML]".
            sqlstr = sqlstr & "G.BGC_ALIAS||' [Vol : '||trim(initcap(D.BCSD_BLOODVOLUME))||' ML]' BloodGroupName, M.BBCM_SALINEMAJOR SalineMajor, M.BBCM_SALINEMINOR SalineMinor,  "
            sqlstr = sqlstr & "M.BBCM_BOVINEMAJOR BovineMajor, M.BBCM_BOVINEMINOR BovineMinor, M.BBCM_COMBSMAJOR CombsMajor, M.BBCM_COMBSMINOR CombsMinor,  nvl(M.BBCM_CROSSMATCHREMARKS,'--') BBCM_CROSSMATCHREMARKS, "
            ' The 'T' and 'F' flags become the strings 'True' and 'False'; any other value,
            ' including NULL, yields NULL.
            sqlstr = sqlstr & "decode(M.BBCM_Issue,'T','True','F','False') Issue, decode(M.BBCM_Return ,'T','True','F','False') ReturnStock, "
            sqlstr = sqlstr & "decode(M.BBCM_Unuseful,'T','True','F','False') Unuseful, nvl(M.BBCM_Remarks,'') Remarks,D.BCSD_BLOODVOLUME BlVol,DECODE(D.BCSC_PARTIALYDISPENSED,'Y','True','N','False') PIssue, "
            ' The nurse name is looked up per row by NR_SLNO. It is NULL when no nurse matches.
            sqlstr = sqlstr & " (select NR_NAME from NURSE where NURSE.NR_SLNO=M.NR_SLNO)NURSE,M.NR_SLNO"
            sqlstr = sqlstr & "    from BloodBankCrossMatch M, BloodComponentStockDetail D, BloodGroup G, bloodcomponent C, BloodRBCTypes T where M.BBCM_COMPONENTCODE=C.BC_CODE and  "
            sqlstr = sqlstr & "M.BBCM_COMPONENTTYPE=T.BRT_TYPECODE(+)  "
            ' These are inner joins, so a cross-match row appears only if its bag has a
            ' stock-detail row and that row's blood group exists.
            sqlstr = sqlstr & " and D.BCSD_FINALBAGNO=M.BBCM_BAGNO and G.BG_CODE=D.BCSH_BG_CODE and "
            sqlstr = sqlstr & " M.BBCM_REQUESTCODE='" & Replace(RequestCode.Trim, "'", "''") & "' and M.MH_CODE='" & Replace(MHCODE, "'", "''") & "' "
            ' Rows are sorted by bag number, then pint number, so the pints of one bag stay
            ' together.
            sqlstr = sqlstr & " order by M.BBCM_BAGNO, M.BBCM_PINTNO"
            Command.CommandText = sqlstr
            Using dr As OleDbDataReader = Command.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch exp As Exception
            _Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

End Class
