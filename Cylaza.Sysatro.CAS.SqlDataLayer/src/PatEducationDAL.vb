' Stores and reads patient education documents, kept as one master row per document in
' PATEDUCATIONMAST and numbered file or link rows in PATEDUCATIONDET, and also reads the active
' health condition categories and conditions. Each public method opens its own OleDbConnection
' from AppSettings and disposes it in Finally. On an exception it logs through
' AppSettings.SaveTextToFile and returns Nothing, False or 0. For a new document, Save must run
' before SaveFile, because SaveFile needs the master serial that Save writes back into the DTO.
' Share level and file type are stored as text by GetSharedType and GetFileType, which
' LoadDocuments compares against.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.PatEducationDto
Public Class PatEducationDAL
    ''' <summary>
    ''' Text placed directly in front of the PATEDUCATION table names in SQL. Each method that
    ''' builds those names reloads it from AppSettings.GetClinicalUser before use, so a value left
    ''' over from an earlier call is never used.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Fills DepartmentCode and SpecialityCode from the doctor's speciality, then inserts a new
    ''' master row when SerialNo &lt;= 0 or updates the row with that serial. Returns the same DTO,
    ''' with SerialNo assigned on insert, or Nothing on failure, so callers must check for Nothing
    ''' before reading the serial.
    ''' </summary>
    Public Function Save(ByVal _patEduDto As PatEducationDto) As PatEducationDto
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim dtSpec As DataTable : Dim cmd As OleDbCommand : Dim cn As New OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : dtSpec = New DataTable : Dim sQuery As String = ""
        Try
            sClinicalUser = _appsetting.GetClinicalUser()
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open() : cmd.Connection = cn
            ' If DoCode matches no doctor row, nothing is loaded and the DTO keeps whatever
            ' department and speciality codes the caller set.
            sQuery = "SELECT speciality.DP_CODE,speciality.sp_code FROM doctor,speciality WHERE doctor.sp_code=speciality.sp_code and  DO_CODE=?"
            cmd.CommandText = sQuery
            ' OleDb binds ? markers by position, not by name, so the order of AddWithValue calls
            ' is what matters. A null DoCode is sent as an empty string.
            cmd.Parameters.AddWithValue("@DoCode", If(_patEduDto.DoCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtSpec.Load(dr)
            End Using
            ' Clears the lookup parameter so that the six markers of the insert or update are
            ' bound from a fresh list.
            cmd.Parameters.Clear()
            If (dtSpec.Rows.Count > 0) Then
                ' Only the first row of the join is used when a doctor yields several.
                _patEduDto.DepartmentCode = dtSpec.Rows(0)("DP_CODE")
                _patEduDto.SpecialityCode = dtSpec.Rows(0)("sp_code")
            End If
            ' A transaction is begun only for inserts. The update path runs without one, which is
            ' why the final commit first checks the transaction for Nothing.
            If _patEduDto.SerialNo <= 0 Then
                cmd.Transaction = cn.BeginTransaction()
                ' The exclusive lock lasts until the commit, so a concurrent insert cannot read
                ' the same maximum. Example: if the highest PEN_SLNO is 41, the new serial is 42;
                ' on an empty table nvl gives 0 + 1 = 1.
                cmd.CommandText = "LOCK TABLE " & sClinicalUser & "PATEDUCATIONMAST IN EXCLUSIVE MODE"
                cmd.ExecuteNonQuery()
                sQuery = "select nvl(max(PEN_SLNO),0)+1 MaxSlNo from " & sClinicalUser & "PATEDUCATIONMAST"
                cmd.CommandText = sQuery
                _patEduDto.SerialNo = cmd.ExecuteScalar

                With _patEduDto
                    sQuery = "Insert into " & sClinicalUser & "PATEDUCATIONMAST ("
                    sQuery &= " PEN_SLNO, PEC_SUBJECT, PEC_DESCRIPTION, PEC_SHARED, PEC_ACTIVE,"
                    sQuery &= " DO_CODE, DP_CODE, SP_CODE, US_CODE, ENT_DATE) "
                    sQuery &= " VALUES("
                    ' The serial, share text and active flag are written into the SQL text. The ?
                    ' markers that follow are subject, description, DO_CODE, DP_CODE, SP_CODE and
                    ' US_CODE, in that order. ENT_DATE takes the database server's sysdate.
                    sQuery &= " " & .SerialNo & ","
                    sQuery &= " ?,"
                    sQuery &= " ?,"
                    sQuery &= " '" & GetSharedType(.ShareType) & "',"
                    ' Active is stored as 'Y' or 'N'.
                    sQuery &= " '" & IIf(.Active = True, "Y", "N") & "',"
                    sQuery &= " ?,"
                    sQuery &= " ?,"
                    sQuery &= " ?,"
                    sQuery &= " ?,"
                    sQuery &= " sysdate)"
                End With
            Else
                ' Uses the same six markers in the same order as the insert, so one parameter
                ' sequence serves both. ENT_DATE is left untouched. If no row has this serial,
                ' zero rows change and the DTO is still returned, because the affected count is
                ' not checked.
                With _patEduDto
                    sQuery = " UPDATE " & sClinicalUser & "PATEDUCATIONMAST "
                    sQuery &= "SET     "
                    sQuery &= "       PEC_SUBJECT     = ?, "
                    sQuery &= "       PEC_DESCRIPTION = ?, "
                    sQuery &= "       PEC_SHARED      = '" & GetSharedType(.ShareType) & "', "
                    sQuery &= "       PEC_ACTIVE      = '" & IIf(.Active = True, "Y", "N") & "', "
                    sQuery &= "       DO_CODE         = ?, "
                    sQuery &= "       DP_CODE         = ?, "
                    sQuery &= "       SP_CODE         = ?, "
                    sQuery &= "       US_CODE         = ? "
                    sQuery &= "WHERE  PEN_SLNO        = " & .SerialNo & " "
                End With

            End If


            ' These six adds must stay in this order to match the markers of both statements.
            cmd.CommandText = sQuery
            cmd.Parameters.AddWithValue("@Subject", _patEduDto.Subject)
            cmd.Parameters.AddWithValue("@Description", _patEduDto.Description)
            cmd.Parameters.AddWithValue("@DoCode", If(_patEduDto.DoCode, ""))
            cmd.Parameters.AddWithValue("@DepartmentCode", If(_patEduDto.DepartmentCode, ""))
            cmd.Parameters.AddWithValue("@SpecialityCode", If(_patEduDto.SpecialityCode, ""))
            cmd.Parameters.AddWithValue("@UserCode", If(_patEduDto.UserCode, ""))
            cmd.ExecuteNonQuery()
            ' Committing ends the insert transaction and releases the table lock. If an exception
            ' occurs earlier, the transaction is never committed.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Commit()
            cn.Close()
            Return _patEduDto
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose() : cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the one detail row identified by document serial and file order. Returns True even
    ''' when no row matched, since the affected count is ignored; False means an exception. The
    ''' remaining files keep their order numbers, so gaps can appear.
    ''' </summary>
    Public Function DeleteFile(ByVal _PatEduSerial As Long, ByVal FileSlno As Integer) As Boolean
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim cmd As OleDbCommand : Dim cn As New Data.OleDb.OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : Dim sQuery As String = ""
        Try

            sClinicalUser = _appsetting.GetClinicalUser()
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open() : cmd.Connection = cn
            sQuery = "delete from " & sClinicalUser & "PATEDUCATIONDET where PEN_SLNO=" & _PatEduSerial & " and PEN_ORDER=" & FileSlno
            cmd.CommandText = sQuery
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True

        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose() : cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Appends one file or link row under a document serial and returns its new order number, or 0
    ''' on failure. Because numbering starts at 1, 0 never names a real file.
    ''' </summary>
    Public Function SaveFile(ByVal _FileDto As FilesDto, ByVal _PatEduSerial As Long) As Integer
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim cmd As OleDbCommand : Dim cn As New OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : Dim sQuery As String = "" : Dim FileSno As Integer
        Try

            sClinicalUser = _appsetting.GetClinicalUser()
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open() : cmd.Connection = cn

            cmd.Transaction = cn.BeginTransaction()
            cmd.CommandText = "LOCK TABLE " & sClinicalUser & "PATEDUCATIONDET IN EXCLUSIVE MODE"
            cmd.ExecuteNonQuery()
            ' Numbering is per document and continues past gaps. Example: if document 42 has
            ' orders 1 and 3, the new file gets 4; with no rows it gets 1.
            sQuery = "select nvl(max(PEN_ORDER),0)+1 MaxSlNo from " & sClinicalUser & "PATEDUCATIONDET where PEN_SLNO=" & _PatEduSerial
            cmd.CommandText = sQuery
            FileSno = cmd.ExecuteScalar
            With _FileDto

                sQuery = " INSERT INTO " & sClinicalUser & "PATEDUCATIONDET ( "
                sQuery &= "   PEN_SLNO, PEN_ORDER, PEC_TYPE,  "
                sQuery &= "   PEC_FILENAME, PEC_FILEDETAILS, PEC_LINK)  "
                sQuery &= "VALUES (" & _PatEduSerial & ", "
                sQuery &= " " & FileSno & ", "
                ' The file type is stored as text; an unrecognised value is stored as "Image".
                sQuery &= " '" & GetFileType(.FileType) & "', "
                sQuery &= " ?, "
                sQuery &= " ?, "
                sQuery &= " ? ) "
            End With

            cmd.CommandText = sQuery
            ' The three markers are file name, then Description (stored in PEC_FILEDETAILS), then
            ' link.
            cmd.Parameters.AddWithValue("@FileName", _FileDto.FileName)
            cmd.Parameters.AddWithValue("@FileDetails", _FileDto.Description)
            cmd.Parameters.AddWithValue("@Link", _FileDto.Link)
            cmd.ExecuteNonQuery()
            ' A transaction was always begun in this method, so Commit needs no Nothing check
            ' here.
            cmd.Transaction.Commit()
            cn.Close()
            Return FileSno
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose() : cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per document and file pair, ordered by serial then file order. Documents
    ''' without files appear once with null file columns. The doctor's own documents are always
    ''' visible, and ShareType widens what else is shown.
    ''' </summary>
    Public Function LoadDocuments(ByVal DoCode As String, Optional ByVal ShareType As ShareTypes = ShareTypes.Private, Optional ByVal Filter As String = "", Optional ByVal DocumentType As FilesDto.FileTypes = Nothing, Optional ByVal DocumentSerial As Long = 0, Optional ByVal PatientNo As String = "", Optional ByVal OpnKey As Long = 0) As DataTable
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim cmd As OleDbCommand : Dim cn As New OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : Dim sQuery As String = "" : Dim conStr As String = ""
        Try
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open() : sClinicalUser = _appsetting.GetClinicalUser()
            cmd.Connection = cn

            ' The decode turns stored share text back into 1 to 4, and unrecognised text gives 1.
            ' DocType is 'Embed' whenever PEC_FILENAME is null, and that includes documents with
            ' no detail row at all.
            sQuery = " Select A.PEN_SLNO DocSlNo,A.PEC_SUBJECT Subject,A.PEC_DESCRIPTION Description,decode(A.PEC_SHARED,'Private',1,'MyDept',2,'CurClinic',3,'Public',4,1) ShareType,B.PEN_ORDER FileSlNo, "
            sQuery &= "B.PEC_FILENAME FileName,B.PEC_FILEDETAILS FileDescription,B.PEC_TYPE FileType,B.PEC_LINK EmbedLink, "
            sQuery &= "C.DOC_NAME DoctorName,D.USC_NAME UserName,A.ENT_DATE CreatedDate,decode(B.PEC_FILENAME,null,'Embed','File') DocType,A.DO_CODE DoCode from  "
            sQuery &= "" & sClinicalUser & "PATEDUCATIONMAST A," & sClinicalUser & "PATEDUCATIONDET B,Doctor C,Users D where  "
            ' The (+) outer joins keep master rows even when they have no detail, doctor or user
            ' match.
            sQuery &= "A.PEN_SLNO=B.PEN_SLNO(+) and "
            sQuery &= "A.DO_CODE=C.do_code(+) "
            sQuery &= "and A.US_CODE=D.US_CODE(+) "
            ' The parenthesis opened here is closed by every branch below, so any added branch
            ' must close it as well.
            sQuery &= " And (A.DO_CODE=?"
            cmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))

            ' MyDept adds any non-Private document in the doctor's department, through a second ?
            ' bound below. CurClinic adds CurClinic and Public documents, and Public adds Public
            ' only. Private and any other value show only the doctor's own documents.
            Select Case ShareType
                Case ShareTypes.Private
                    sQuery &= ") "
                Case ShareTypes.MyDept
                    sQuery &= " or (A.PEC_SHARED not in ('Private') and A.DP_CODE in (SELECT speciality.DP_CODE FROM doctor,speciality WHERE doctor.sp_code=speciality.sp_code and  DO_CODE=?)))"
                    cmd.Parameters.AddWithValue("@DeptDoCode", If(DoCode, ""))
                Case ShareTypes.CurClinic
                    sQuery &= " or (A.PEC_SHARED in ('CurClinic','Public') and  1=1))"
                Case ShareTypes.Public
                    sQuery &= " or (A.PEC_SHARED in ('Public') and  1=1))"
                Case Else
                    sQuery &= ") "
            End Select
            ' A positive serial narrows the result to a single document.
            If DocumentSerial > 0 Then
                sQuery &= " AND A.PEN_SLNO=" & DocumentSerial
            End If
            ' Splits the filter on single spaces, and every term must match. Example: "knee pain"
            ' adds two conditions, %KNEE% and %PAIN%. Matching is done per joined row, so file
            ' rows whose combined text fails are dropped, while a term found in the subject keeps
            ' all of that document's rows. An empty term from a double space becomes %%, which
            ' narrows nothing.
            If Filter.Length > 0 Then
                Dim nTerm As Integer = 0
                For Each sTerm As String In Filter.ToUpper.Split(" "c)
                    sQuery &= " and upper(A.PEC_SUBJECT || ' ' || ' ' || A.PEC_DESCRIPTION || ' ' || B.PEC_FILEDETAILS) like ? "
                    cmd.Parameters.AddWithValue("@Filter" & nTerm, "%" & sTerm & "%")
                    nTerm += 1
                Next
            End If
            ' An omitted DocumentType is the enum's zero value and is skipped. Otherwise the
            ' filter keeps every row of any document that has at least one file of that type,
            ' including its files of other types.
            If Not IsNothing(DocumentType) AndAlso DocumentType > 0 Then
                sQuery &= " AND A.PEN_SLNO in (Select PEN_SLNO from " & sClinicalUser & "PATEDUCATIONDET where PEC_TYPE='" & GetFileType(DocumentType) & "' ) "
            End If
            sQuery &= " order by A.PEN_SLNO,B.PEN_ORDER "

            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose() : cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a share level into the stored text, with unknown values mapped to "Private". These
    ''' strings must match the literals that LoadDocuments compares and decodes.
    ''' </summary>
    Private Function GetSharedType(ByVal ShareType As ShareTypes) As String
        Select Case ShareType
            Case ShareTypes.Private
                Return "Private"
            Case ShareTypes.MyDept
                Return "MyDept"
            Case ShareTypes.CurClinic
                Return "CurClinic"
            Case ShareTypes.Public
                Return "Public"
            Case Else
                Return "Private"
        End Select
    End Function
    ''' <summary>
    ''' Turns a file type into the stored text, with unknown values mapped to "Image". LoadDocuments
    ''' filters on the same strings.
    ''' </summary>
    Private Function GetFileType(ByVal FileType As FilesDto.FileTypes) As String
        Select Case FileType
            Case FilesDto.FileTypes.Image
                Return "Image"
            Case FilesDto.FileTypes.Video
                Return "Video"
            Case FilesDto.FileTypes.Audio
                Return "Audio"
            Case FilesDto.FileTypes.PDF
                Return "PDF"
            Case FilesDto.FileTypes.Documents
                Return "Documents"
            Case FilesDto.FileTypes.Presentations
                Return "Presentations"
            Case FilesDto.FileTypes.Flash
                Return "Flash"
            Case Else
                Return "Image"
        End Select
    End Function


    ''' <summary>
    ''' Returns only categories whose status is 'Y', treating a null status as 'N', sorted by
    ''' category name. The table name is used without the sClinicalUser prefix.
    ''' </summary>
    Public Function LoadPatientConditionCategory() As DataTable
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim cmd As OleDbCommand : Dim cn As New OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : Dim sQuery As String = "" : Dim conStr As String = ""
        Try
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open()
            cmd.Connection = cn
            sQuery = "SELECT PCN_CATCODE, PCC_CATEGORY FROM PATHEALTHCONDITIONCATEGORY "
            sQuery &= " WHERE NVL(PCC_STATUS,'N')='Y' ORDER BY PCC_CATEGORY "
            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose() : cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A category code of 0 or less returns active conditions from all categories. Only the
    ''' condition's own status is checked, not the category's. The category name is title-cased by
    ''' INITCAP, and rows are sorted by category, then condition.
    ''' </summary>
    Public Function LoadPatientCondition(ByVal nCatCode As Integer) As DataTable
        Dim _appsetting As New AppSettings : Dim dt As DataTable : Dim cmd As OleDbCommand : Dim cn As New OleDbConnection
        cmd = New OleDbCommand : dt = New DataTable : Dim sQuery As String = "" : Dim conStr As String = ""
        Try
            cn.ConnectionString = _appsetting.GetConnectionString() : cn.Open()
            cmd.Connection = cn
            sQuery = "SELECT PHN_CODE, PATHEALTHCONDITIONMAST.PCN_CATCODE, PHC_CONDITION,INITCAP(PCC_CATEGORY) PCC_CATEGORY FROM "
            sQuery &= " PATHEALTHCONDITIONMAST,PATHEALTHCONDITIONCATEGORY "
            sQuery &= " WHERE PATHEALTHCONDITIONMAST.PCN_CATCODE=PATHEALTHCONDITIONCATEGORY.PCN_CATCODE AND NVL(PHC_STATUS,'N')='Y' "
            If nCatCode > 0 Then
                sQuery &= " AND PATHEALTHCONDITIONCATEGORY.PCN_CATCODE=" & nCatCode
            End If
            sQuery &= " ORDER BY PATHEALTHCONDITIONCATEGORY.PCC_CATEGORY,PHC_CONDITION "
            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose() : cn.Dispose()
        End Try
    End Function
End Class
