' Reads and maintains radiology setup and request data in an Oracle database over OleDb. It
' provides a filtered list of active procedure requests, several search lists, a transactional
' save of an exam definition with its image position and organ/procedure links, a guarded delete
' of one link, and a lookup of a stored image position. Every public method opens its own
' connection from the AppSettings connection string, builds SQL text by concatenation with single
' quotes doubled, and disposes the command and connection in Finally. Failures inside the Try
' blocks are logged through AppSettings.SaveTextToFile and reported as Nothing or False. Rows
' written by InsertRadiologyOrders are later read by GetRadiologyDetailsById and
' GetRadiologyFileName and removed by DeleteRecord.
Imports Cylaza.Sysatro.CAS.Core
Imports Microsoft.VisualBasic
Imports System.Web

Public Class RadiologyResultDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser by most query methods on every call, so it holds the
    ''' value read by the most recent such call on this instance.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal; for example O'Neil
    ''' becomes O''Neil, which the database reads back as O'Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns active requests (req_status 'A') joined to their patient rows, limited to the HoCode
    ''' held in the current web session, with the newest request date first. Each optional filter is
    ''' added only when its argument is non-empty, so a call with no arguments lists every active
    ''' request for that code. On an error the method logs and returns Nothing, so callers must tell
    ''' Nothing apart from an empty table.
    ''' </summary>
    Public Function GetResultView(Optional ByVal PtNo As String = "", Optional ByVal PtName As String = "", Optional ByVal Phone As String = "", Optional Gender As String = "", Optional Nationality As String = "", Optional DocName As String = "", Optional Status As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Dim _currentDate As String
        Try

            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = "select ORD_NO,PT_NO,REQ_DATE,PDC_DESC,ORD_STATUS from HLPROCDREQ where  req_status='A'"

            sqlStr = "select ORD_NO,initcap(PT_NAME) PT_NAME,MSG_DATE,REQ_DATE,initcap(PDC_DESC) PDC_DESC,REQ_STATUS,HLPROCDREQ.VSC_SLNO,HLPROCDREQ.PT_NO,ADM_DATE, "
            ' HttpContext.Current and its Session are read here and in the Catch block, so the
            ' method depends on running inside a web request that has a session.
            sqlStr = sqlStr & " IP_NO,PD_CODE,initcap(DOC_NAME) DOC_NAME,ORD_STATUS,PTC_HOSADD1,PTC_MOBILE" & " from HLPROCDREQ,PATIENT where  HLPROCDREQ.PT_NO=PATIENT.PT_NO AND  req_status='A' AND HLPROCDREQ.HLC_MHCODE = '" & SqlText(HttpContext.Current.Session("HoCode")) & "' "


            If Not String.IsNullOrEmpty(PtNo) Then
                sqlStr = sqlStr & " and  HLPROCDREQ.PT_NO = '" & SqlText(PtNo) & "' "
            End If

            If Not String.IsNullOrEmpty(PtName) Then
                ' Name matching is a case-insensitive substring search: an input of "  ali " is
                ' trimmed and upper-cased to ALI, giving upper(PT_NAME) like '%ALI%'.
                sqlStr = sqlStr & " and  upper(PT_NAME) like '%" & SqlText(UCase(Trim(PtName))) & "%'"
            End If

            If Not String.IsNullOrEmpty(Phone) Then
                ' The phone filter is a trimmed substring match on the mobile number without case
                ' folding, so "5512" finds any mobile number that contains those digits.
                sqlStr = sqlStr & " and  PTC_MOBILE like '%" & SqlText(Trim(Phone)) & "%'"
            End If


            If Not String.IsNullOrEmpty(Gender) Then
                ' The gender text is mapped to the stored code rather than passed through: a
                ' trimmed value equal to "Male" becomes M, and any other non-empty value becomes
                ' F.
                sqlStr = sqlStr & " and  PTC_SEX = '" & IIf(Trim(Gender) = "Male", "M", "F") & "'"
            End If

            If Not String.IsNullOrEmpty(Nationality) Then
                ' Nationality is compared case-insensitively but as a whole value, not as a
                ' substring.
                sqlStr = sqlStr & " and  upper(ptc_nationality) = '" & SqlText(UCase(Trim(Nationality))) & "' "

            End If

            If Not String.IsNullOrEmpty(DocName) Then
                ' The doctor name is upper-cased before the comparison while doc_name is compared
                ' as stored, so a match depends on the column holding the name in upper case.
                sqlStr = sqlStr & " and  doc_name = '" & SqlText(UCase(Trim(DocName))) & "'"

            End If

            If Not String.IsNullOrEmpty(Status) Then
                ' Status is matched exactly as given, with no trimming or case change.
                sqlStr = sqlStr & " and  ORD_STATUS = '" & SqlText(Status) & "' "
            End If

            sqlStr = sqlStr & "order by REQ_DATE desc "

            sqlCommand.CommandText = sqlStr
            ' Load pulls every row from the reader into the table before the reader is disposed,
            ' so the table stays usable after the connection closes.
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' request's raw URL; the same pattern ends each query method in this class.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the distinct doctor names on procedure requests whose name contains searchVal,
    ''' ignoring case. The default empty search builds like '%%', which matches every non-null name.
    ''' If searchVal is Nothing, the Trim call throws, and the exception is caught and yields
    ''' Nothing.
    ''' </summary>
    Public Function DoctorList(Optional ByVal searchVal As String = "", Optional _callFrom As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Dim _currentDate As String
        Try

            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = "select distinct doc_name from HLPROCDREQ "
            sqlStr = sqlStr & "  where " & _
                     "UPPER(doc_name) LIKE '%" & searchVal.Trim.ToUpper.Replace("'", "''") & "%' "

            sqlStr = sqlStr & " order by  doc_name"


            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active radiology types (PRC_STATUS 'Y') whose description contains sWord, ignoring
    ''' case, sorted by description. The empty default returns every active type that has a non-null
    ''' description.
    ''' </summary>
    Public Function GetRadiologyTypes(Optional ByVal sWord As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try


            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = " SELECT PRC_DESC,PRC_CODE FROM PRORADIOLOGYTYPE WHERE PRC_STATUS='Y'"
            sqlStr = sqlStr & " AND UPPER(PRC_DESC) like '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            sqlStr = sqlStr & " ORDER BY PRORADIOLOGYTYPE.PRC_DESC ASC "

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one exam definition and its organ/procedure links inside a single transaction,
    ''' returning True after commit and False after rollback. The exam master row is matched by its
    ''' exact description and updated, or it is created with a generated code. Its image position
    ''' row is then inserted or updated. Each RadiologyItem gets an organ master row and a link row
    ''' tying the exam, organ, procedure and radiology type together. The generated PECode and
    ''' POCode are written back into _radioDto, so the caller's object changes.
    ''' </summary>
    Public Function InsertRadiologyOrders(ByVal _radioDto As RadiologyOrderingDto, ByVal _rdodtolst As List(Of RadiologyItem)) As Boolean

        Dim sqlTrans As System.Data.OleDb.OleDbTransaction
        Dim sqlCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        Dim _appSettings As New AppSettings
        Dim RadiologyItem As RadiologyItem
        Dim _settDal As New SettingsDAL
        Dim _firstWrd As String
        Dim _upperCase As String
        Dim _resultDt As New DataTable
        Dim sqlStr, Code, _checkCode As String
        Dim count1 As Integer
        Dim _cnt, _chckCnt As Integer
        Dim _retval As Boolean
        Dim _chkVal As Integer
        Dim isPro As String = ""

        ' These reads run before the Try block, so an empty or Nothing Description raises straight
        ' to the caller without logging or a False result.
        _firstWrd = _radioDto.Description(0)
        _upperCase = _firstWrd.ToUpper
        Dim num As String = ""
        Try
            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sqlCommand.Connection = sqlConnect
            ' OleDb requires every command run on a connection with a pending transaction to carry
            ' that transaction, which is why the single command is enlisted immediately; all later
            ' statements reuse it and so commit or roll back together.
            sqlTrans = sqlConnect.BeginTransaction
            sqlCommand.Transaction = sqlTrans


            ' When ClearPos is "Y", every image position row for the radiology type is removed
            ' first; because this runs in the transaction, a later failure restores those rows.
            If _radioDto.ClearPos = "Y" Then
                sqlStr = " DELETE FROM PROEXAMMASTIMGPOS WHERE PRC_CODE = '" & SqlText(_radioDto.RadType) & "' "
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()
            End If


            ' The exam master is looked up by exact description; the rows are loaded only so their
            ' count can choose between the update path and the create path.
            sqlStr = " SELECT * FROM PROEXAMMAST WHERE PEC_DESC = '" & _radioDto.Description.Replace("'", "''") & "' "
            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                _resultDt.Load(Reader)
            End Using

            If _resultDt.Rows.Count > 0 Then

                ' On this path PECode is not read back from the found row, so the position queries
                ' below use the PECode the caller put in _radioDto, and the caller must supply the
                ' code of the existing exam.
                sqlStr = " UPDATE PROEXAMMAST SET PEC_ALIAS = '" & _radioDto.Shortname.Replace("'", "''") & "',PEC_STATUS='" & SqlText(_radioDto.Status) & "',"
                sqlStr = sqlStr & " US_CODE='" & SqlText(_radioDto.User) & "',PED_DATE=sysdate,PEC_TYPE='" & SqlText(_radioDto.RadTypeDesc) & "'"
                sqlStr = sqlStr & " WHERE PEC_DESC = '" & _radioDto.Description.Replace("'", "''") & "'"
                count1 = 0
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()

                ' The position row is matched by description ignoring case, plus exam code and
                ' type, so re-saving the same exam updates its coordinates and image name instead
                ' of adding a second row.
                sqlStr = "Select Count(*) from PROEXAMMASTIMGPOS "
                sqlStr = sqlStr & " WHERE upper(PEC_POSITIONMARK) = '" & _radioDto.Description.ToUpper.Replace("'", "''") & "' and PE_CODE='" & SqlText(_radioDto.PECode) & "' and prc_code='" & SqlText(_radioDto.RadType) & "'"
                sqlCommand.CommandText = sqlStr
                ' ExecuteScalar returns the count as an object, which is converted implicitly to
                ' Integer here.
                _chkVal = sqlCommand.ExecuteScalar()

                If _chkVal = 0 Then

                    sqlStr = " INSERT INTO PROEXAMMASTIMGPOS(PE_CODE,PEC_POSITIONMARK,US_CODE,PED_DATE,PEC_LEFTRIGHT,PEC_COORDINATE,PE_IMAGENAME,PRC_CODE)"
                    sqlStr = sqlStr & " VALUES('" & SqlText(_radioDto.PECode) & "','" & _radioDto.Description.Replace("'", "''") & "','" & SqlText(_radioDto.User) & "',sysdate,'O','" & SqlText(_radioDto.Coords) & "','" & SqlText(_radioDto.FileName) & "','" & SqlText(_radioDto.RadType) & "')"
                Else

                    sqlStr = " UPDATE PROEXAMMASTIMGPOS SET US_CODE = '" & SqlText(_radioDto.User) & "',"
                    sqlStr = sqlStr & " PED_DATE=sysdate,PEC_LEFTRIGHT='O',PEC_COORDINATE = '" & SqlText(_radioDto.Coords) & "',PE_IMAGENAME='" & SqlText(_radioDto.FileName) & "' "
                    sqlStr = sqlStr & " WHERE upper(PEC_POSITIONMARK) = '" & _radioDto.Description.ToUpper.Replace("'", "''") & "' and PE_CODE='" & SqlText(_radioDto.PECode) & "' and prc_code='" & SqlText(_radioDto.RadType) & "'"

                End If
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()

            Else

                ' A new exam code is the upper-cased first letter of the description followed by
                ' the next three-digit number for that letter. For example, "chest" gives C; if
                ' the highest code starting with C is C014, SUBSTR takes 014, adds 1, and LPAD
                ' pads the result to 015, so the new code is C015.
                sqlStr = " SELECT LPAD(TO_CHAR(TO_NUMBER(SUBSTR(max(PE_CODE),2,3))+1),3,'0') CODE"
                sqlStr = sqlStr & " FROM PROEXAMMAST  "
                sqlStr = sqlStr & " WHERE SUBSTR(PE_CODE,1,1)='" & SqlText(_upperCase) & "'"
                sqlCommand.CommandText = sqlStr
                isPro = sqlCommand.ExecuteScalar.ToString
                ' When no code exists yet for that letter, max is null, ExecuteScalar returns
                ' DBNull, and ToString yields an empty string, so the first code for the letter
                ' becomes, for example, C001.
                If isPro <> "" Then
                    _radioDto.PECode = _upperCase & isPro
                Else
                    _radioDto.PECode = _upperCase & "001"
                End If


                ' The master row must exist before the loop below, because each link row reads
                ' PE_CODE back from PROEXAMMAST by description.
                sqlStr = " INSERT INTO PROEXAMMAST(PE_CODE,PEC_DESC,PEC_ALIAS,PEC_STATUS,US_CODE,PED_DATE,PEC_TYPE)"
                sqlStr = sqlStr & "VALUES('" & SqlText(_radioDto.PECode) & "','" & _radioDto.Description.Replace("'", "''") & "','" & _radioDto.Shortname.Replace("'", "''") & "',"
                sqlStr = sqlStr & "'" & SqlText(_radioDto.Status) & "','" & SqlText(_radioDto.User) & "',sysdate,'" & SqlText(_radioDto.RadTypeDesc) & "')"
                count1 = 1
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()

                sqlStr = " INSERT INTO PROEXAMMASTIMGPOS(PE_CODE,PEC_POSITIONMARK,US_CODE,PED_DATE,PEC_LEFTRIGHT,PEC_COORDINATE,PE_IMAGENAME,PRC_CODE)"
                sqlStr = sqlStr & " VALUES('" & SqlText(_radioDto.PECode) & "','" & _radioDto.Description.Replace("'", "''") & "','" & SqlText(_radioDto.User) & "',sysdate,'O','" & SqlText(_radioDto.Coords) & "','" & SqlText(_radioDto.FileName) & "','" & SqlText(_radioDto.RadType) & "')"
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()

            End If

            ' Items are handled one by one; two items with the same organ description resolve to
            ' the same organ row, and the second updates it.
            For Each RadiologyItem In _rdodtolst

                ' OrganCode carries the organ description, not a code: it is matched against
                ' POC_DESC below, and its first letter seeds the organ code.
                _firstWrd = RadiologyItem.OrganCode(0)
                _upperCase = _firstWrd.ToUpper
                ' Organ codes follow the same scheme as exam codes, so "Knee" with K007 as the
                ' highest K code yields K008.
                sqlStr = " SELECT LPAD(TO_CHAR(TO_NUMBER(SUBSTR(max(PO_CODE),2,3))+1),3,'0') CODE"
                sqlStr = sqlStr & " FROM PROORGANSMAST  "
                sqlStr = sqlStr & " WHERE SUBSTR(PO_CODE,1,1)='" & SqlText(_upperCase) & "'"
                sqlCommand.CommandText = sqlStr
                num = sqlCommand.ExecuteScalar.ToString
                If num <> "" Then
                    ' The candidate code is computed on every pass but is only used when the organ
                    ' has to be inserted.
                    _radioDto.POCode = _upperCase & num
                Else
                    _radioDto.POCode = _upperCase & "001"
                End If

                ' Only active organs are matched, so an inactive organ with the same description
                ' is not reused and a new active row is created instead.
                sqlStr = " SELECT count(*) FROM PROORGANSMAST WHERE POC_STATUS='Y' AND POC_DESC='" & RadiologyItem.OrganCode.Replace("'", "''") & "'"
                sqlCommand.CommandText = sqlStr
                _chckCnt = sqlCommand.ExecuteScalar
                If _chckCnt > 0 Then
                    sqlStr = " UPDATE PROORGANSMAST SET POC_STATUS='Y',US_CODE='" & SqlText(_radioDto.User) & "',POD_DATE=sysdate,PON_TotalViews='" & RadiologyItem.TotalViews & "'"
                    sqlStr = sqlStr & " WHERE POC_DESC='" & RadiologyItem.OrganCode.Replace("'", "''") & "'"
                    _chkVal = 0
                    sqlCommand.CommandText = sqlStr
                    sqlCommand.ExecuteNonQuery()

                Else
                    sqlStr = " INSERT INTO PROORGANSMAST(PO_CODE,POC_DESC,POC_STATUS,US_CODE,POD_DATE,PON_TotalViews)"
                    sqlStr = sqlStr & " VALUES('" & SqlText(_radioDto.POCode) & "','" & RadiologyItem.OrganCode.Replace("'", "''") & "','Y','" & SqlText(_radioDto.User) & "',sysdate,'" & RadiologyItem.TotalViews & "')"
                    _chkVal = 1
                    sqlCommand.CommandText = sqlStr
                    sqlCommand.ExecuteNonQuery()

                End If

                ' The exam code is read back from the database rather than taken from _radioDto;
                ' inside the same transaction this query sees the master row inserted or updated
                ' above.
                sqlStr = " SELECT PE_CODE FROM PROEXAMMAST WHERE PEC_DESC='" & _radioDto.Description.Replace("'", "''") & "'"
                sqlCommand.CommandText = sqlStr
                Dim _peCode As String = sqlCommand.ExecuteScalar

                sqlStr = " SELECT PO_CODE FROM PROORGANSMAST WHERE POC_STATUS='Y' AND POC_DESC = '" & RadiologyItem.OrganCode.Replace("'", "''") & "'"
                sqlCommand.CommandText = sqlStr
                ' The organ code is also read back, which covers both the row just inserted and an
                ' existing row whose code differs from the candidate computed above.
                Dim _poCode As String = sqlCommand.ExecuteScalar

                ' The procedure is resolved by exact description in prodescription; no procedure
                ' row is created here if none matches.
                sqlStr = " SELECT PD_CODE FROM prodescription WHERE PDC_DESC = '" & RadiologyItem.ProcedureDesc.Replace("'", "''") & "'"
                sqlCommand.CommandText = sqlStr
                Dim _pdCode As String = sqlCommand.ExecuteScalar
                ' A link is identified by exam code, organ code and radiology type, so re-saving
                ' the same exam overwrites that link's procedure, side and duplicate flag instead
                ' of adding another link.
                sqlStr = " SELECT Count(*) FROM proexamorganprocdetl WHERE PE_CODE='" & SqlText(_peCode) & "' AND PO_CODE='" & SqlText(_poCode) & "' and prc_code='" & SqlText(_radioDto.RadType) & "'"
                sqlCommand.CommandText = sqlStr
                _cnt = sqlCommand.ExecuteScalar
                If _cnt > 0 Then
                    sqlStr = " UPDATE proexamorganprocdetl SET PRC_CODE= '" & SqlText(_radioDto.RadType) & "',PPC_LEFTRIGHT= '" & SqlText(RadiologyItem.PositionCode) & "',"
                    sqlStr = sqlStr & "PD_CODE= '" & SqlText(_pdCode) & "',PEC_Allowduplicate='" & SqlText(RadiologyItem.DuplicateAllow) & "',US_CODE='" & SqlText(_radioDto.User) & "',PED_EDTDATE=sysdate "
                    sqlStr = sqlStr & " WHERE PE_CODE = '" & SqlText(_peCode) & "' AND PO_CODE= '" & SqlText(_poCode) & "' and PRC_CODE= '" & SqlText(_radioDto.RadType) & "'"

                    sqlCommand.CommandText = sqlStr
                    sqlCommand.ExecuteNonQuery()
                Else
                    sqlStr = " INSERT INTO proexamorganprocdetl(PE_CODE,PO_CODE,PRC_CODE,PPC_LEFTRIGHT,PD_CODE,PEC_Allowduplicate,PED_EDTDATE,US_CODE) "
                    sqlStr = sqlStr & " VALUES('" & SqlText(_peCode) & "','" & SqlText(_poCode) & "','" & SqlText(_radioDto.RadType) & "','" & SqlText(RadiologyItem.PositionCode) & "','" & SqlText(_pdCode) & "',"
                    sqlStr = sqlStr & "'" & SqlText(RadiologyItem.DuplicateAllow) & "',sysdate,'" & SqlText(_radioDto.User) & "')"
                    sqlCommand.CommandText = sqlStr
                    sqlCommand.ExecuteNonQuery()

                End If
            Next

            ' The radiology type's image name is set to this exam's file name, so the type carries
            ' the image of the exam saved last.
            sqlStr = " update proradiologytype set PRC_IMAGENAME='" & SqlText(_radioDto.FileName) & "' where prc_code='" & SqlText(_radioDto.RadType) & "'"
            sqlCommand.CommandText = sqlStr
            sqlCommand.ExecuteNonQuery()

            ' Commit happens only after every statement has succeeded; any exception before it,
            ' including one inside the loop, lands in the Catch and undoes all of the work, the
            ' ClearPos delete included.
            sqlTrans.Commit()
            _retval = True
            Return _retval
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' sqlTrans is still Nothing if the failure came before BeginTransaction, for example
            ' when the connection could not open, which is why it is checked before rolling back.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            _retval = False
            Return _retval
        Finally

            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the organ/procedure links of one radiology type for a single exam. The exam is
    ''' chosen by description, ignoring case, when PecDesc is non-blank, and otherwise by the exam
    ''' code passed in RadioDesc. The inner joins drop links whose organ is inactive or whose
    ''' procedure or exam row is missing. Slno numbers the rows by organ code, Cancelled is a
    ''' constant 0 column, and nvl supplies 0 views, an 'N' duplicate flag and an 'N' status when
    ''' those values are null.
    ''' </summary>
    Public Function GetRadiologyDetailsById(ByVal RadioType As String, ByVal RadioDesc As String, Optional PecDesc As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try


            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = " SELECT ROW_NUMBER() OVER(ORDER BY A.PO_CODE ASC) as Slno,A.POC_DESC AS Organ,A.PO_CODE,A.POC_STATUS,B.PPC_LEFTRIGHT AS Position,"
            sqlStr = sqlStr & " C.PD_CODE,C.PDC_DESC AS ProDescript,0 As Cancelled,nvl(PON_TotalViews,0) PON_TotalViews,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate,D.PEC_ALIAS,D.PE_CODE,nvl(D.PEC_STATUS,'N') PEC_STATUS "
            sqlStr = sqlStr & " FROM PROORGANSMAST A,proexamorganprocdetl B,prodescription C,proexammast D "
            sqlStr = sqlStr & " WHERE A.PO_CODE = B.PO_CODE and  B.PE_CODE = D.PE_CODE AND B.PD_CODE = C.PD_CODE AND A.POC_STATUS='Y' AND B.PRC_CODE='" & SqlText(RadioType) & "' "
            If PecDesc.Trim <> "" Then
                sqlStr = sqlStr & " AND upper(D.PEC_DESC)= '" & SqlText(PecDesc.ToUpper) & "' "
            Else
                sqlStr = sqlStr & " AND B.PE_CODE= '" & SqlText(RadioDesc) & "' "
            End If

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists exam master rows of any status whose description contains sWord, ignoring case, sorted
    ''' by description, with a null status reported as N.
    ''' </summary>
    Public Function GetRadiologyDescriptions(Optional ByVal sWord As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try


            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = " SELECT PEC_DESC,PE_CODE,PEC_ALIAS,nvl(PEC_STATUS,'N') PEC_STATUS FROM PROEXAMMAST where "
            sqlStr = sqlStr & " UPPER(PEC_DESC) like '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            sqlStr = sqlStr & " ORDER BY PROEXAMMAST.PEC_DESC ASC "

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the description and code of active organs whose description contains sWord, ignoring
    ''' case.
    ''' </summary>
    Public Function GetActiveOrgans(Optional ByVal sWord As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try


            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = " SELECT * FROM (SELECT POC_DESC,PO_CODE FROM PROORGANSMAST WHERE POC_STATUS='Y'"
            sqlStr = sqlStr & " AND UPPER(POC_DESC) like '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            ' The matches are sorted in the inner query first, and ROWNUM then keeps the
            ' alphabetically first 49 of them.
            sqlStr = sqlStr & " ORDER BY PROORGANSMAST.POC_DESC ASC) WHERE rownum < 50 "

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the description and code of active procedures whose description contains sWord,
    ''' ignoring case.
    ''' </summary>
    Public Function GetActiveProcedureList(Optional ByVal sWord As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try


            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect

            sqlStr = " SELECT * FROM (SELECT PDC_DESC,PD_CODE FROM prodescription WHERE PDC_STATUS='Y'"
            sqlStr = sqlStr & " AND UPPER(PDC_DESC) like '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            ' As in the organ list, the matches are sorted first and ROWNUM keeps the first 49.
            sqlStr = sqlStr & " ORDER BY prodescription.PDC_DESC ASC) WHERE rownum < 50 "

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one exam-organ-procedure link only when no patient request detail row uses the same
    ''' exam, organ and procedure codes. It returns False when such a row exists or an error occurs,
    ''' and True otherwise, including when no matching link existed. The check and the delete run as
    ''' separate statements without a transaction. The delete is not limited to a radiology type, so
    ''' it removes matching links for every type.
    ''' </summary>
    Public Function DeleteRecord(ByVal PeCode As String, Optional ByVal PdCode As String = "", Optional ByVal PoCode As String = "") As Boolean
        Dim _appSettings As New AppSettings
        Dim sqlCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        Dim count As Long
        Dim _retval As Boolean
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Try
            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sClinicalUser = _appSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnect
            sqlStr = " SELECT count(PO_Code) cnt from patprocdreqexamdetl where  PO_CODE = '" & SqlText(PoCode) & "' and PE_CODE='" & SqlText(PeCode) & "' and PD_CODE='" & SqlText(PdCode) & "'"
            sqlCommand.CommandText = sqlStr
            ' The count comes back as an object and is converted implicitly to Long for the zero
            ' test.
            count = sqlCommand.ExecuteScalar()
            If count = 0 Then
                sqlStr = " DELETE FROM proexamorganprocdetl WHERE  PO_CODE = '" & SqlText(PoCode) & "' and PE_CODE='" & SqlText(PeCode) & "' and PD_CODE='" & SqlText(PdCode) & "'"
                sqlCommand.CommandText = sqlStr
                sqlCommand.ExecuteNonQuery()
            Else
                _retval = False
                Return _retval
            End If
            _retval = True
            Return _retval
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the image name and coordinates stored for one exam position, as written by
    ''' InsertRadiologyOrders. Unlike the save, which compares the position mark ignoring case, this
    ''' lookup needs PeDesc to match the stored mark exactly, along with the exam code and radiology
    ''' type.
    ''' </summary>
    Public Function GetRadiologyFileName(ByVal PeCode As String, ByVal PeDesc As String, ByVal PrCCode As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim sqlCommand As System.Data.OleDb.OleDbCommand
        Dim sqlConnect As New System.Data.OleDb.OleDbConnection
        sqlCommand = New System.Data.OleDb.OleDbCommand
        Dim dataTable As DataTable = New DataTable
        Dim sqlStr As String = ""
        Dim transReturnStr As String = ""
        Dim _currentDate As String
        Try

            sqlConnect.ConnectionString = _appSettings.GetConnectionString
            sqlConnect.Open()
            sqlCommand.Connection = sqlConnect


            sqlStr = " SELECT PE_IMAGENAME,PEC_COORDINATE FROM PROEXAMMASTIMGPOS  "

            sqlStr = sqlStr & " WHERE PE_CODE ='" & SqlText(PeCode) & "' and PEC_POSITIONMARK= '" & SqlText(PeDesc) & "' and PRC_code='" & SqlText(PrCCode) & "' "

            sqlCommand.CommandText = sqlStr
            Using Reader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
                dataTable.Load(Reader)
            End Using
            sqlConnect.Close()
            Return dataTable

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnect.Dispose()
        End Try
    End Function

End Class
