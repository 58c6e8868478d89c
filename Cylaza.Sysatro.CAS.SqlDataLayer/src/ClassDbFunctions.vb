' Wraps database access and input helpers for a data layer. Query methods run SQL or stored
' procedures through one shared OleDbCommand and adapter, take the connection from a
' ClassDbConnection helper, and report failures through a ByRef status string instead of throwing.
' The number generators build SELECT text and run it through SingleValue or the shared command, so
' they inherit its error handling. Because the command is a field, its text, type, connection and
' parameters persist between calls on one instance, so each method sets what it needs before
' executing, and calls on one instance must not overlap. The remaining functions check and
' reformat date and time strings and turn text into shifted or hex-encoded forms and back.
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO

Imports System.Globalization

Public Class ClassDbFunctions

    ''' <summary>
    ''' Each method that uses the helper attaches DbObject to DbCmd, then calls DbConnection, and
    ''' calls DbConnectionclose in Finally so it runs on success and on error.
    ''' </summary>
    Private ObjConnection As New ClassDbConnection
    ''' <summary>
    ''' Shared by every query method, so whatever one call leaves in CommandType or Parameters would
    ''' affect the next one; DatasetRead restores both for this reason.
    ''' </summary>
    Private DbCmd As New OleDbCommand
    Private DbAdpt As New OleDbDataAdapter

    ''' <summary>
    ''' Scratch fields used only by the error-message cleanup in the Catch blocks.
    ''' </summary>
    Private ChrStr As String
    Private ChrPos As Integer
  

    ''' <summary>
    ''' Fills a table named Tbname in a new DataSet from a SELECT. A blank or whitespace-only query
    ''' skips the database and returns an empty DataSet with Retstat set to "".
    ''' </summary>
    Public Function DatasetFill(ByVal Tbname As String, ByVal QryString As String, ByRef Retstat As String) As DataSet
        Dim DSData As New DataSet
        Dim ErrStat As String = ""
        Retstat = ""
        DSData.Clear()

        If Trim(QryString) <> "" Then
            DbCmd.CommandText = QryString
            Try
                DbCmd.Connection = ObjConnection.DbObject
                ObjConnection.DbConnection()
                DbAdpt.SelectCommand = DbCmd
                DbAdpt.Fill(DSData, Tbname)
            Catch ex As Exception
                ' The message is cut at its first carriage return by dropping that character and
                ' the one after it, normally a line feed. For example, "ORA-1" CR LF "detail"
                ' becomes "ORA-1detail". Only the first break is removed, and the caller still
                ' gets whatever rows were loaded, often none.
                ErrStat = ex.Message

                ChrStr = Chr(13)
                ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

                If ChrPos > 0 Then
                    ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
                End If

                Retstat = ErrStat
            Finally
                ObjConnection.DbConnectionclose()
            End Try
        End If
        Return DSData
    End Function

    ''' <summary>
    ''' Runs QryString as a stored procedure whose result is a cursor returned through the l_cursor
    ''' return-value parameter, then loads the reader into table Tbname with OverwriteChanges.
    ''' </summary>
    Public Function DatasetRead(ByVal Tbname As String, ByVal QryString As String, ByRef Retstat As String) As DataSet
        Dim DSData As New DataSet
        Dim ErrStat As String = ""
        Retstat = ""
        DSData.Clear()

        If Trim(QryString) <> "" Then
            DbCmd.CommandText = QryString
            Try
                DbCmd.Connection = ObjConnection.DbObject
                ObjConnection.DbConnection()
                DbAdpt.SelectCommand = DbCmd
                DbCmd.CommandType = CommandType.StoredProcedure
                DbCmd.Parameters.Add("l_cursor", OleDbType.IUnknown).Direction = ParameterDirection.ReturnValue
                Dim drData As OleDbDataReader = DbCmd.ExecuteReader()
                DSData.Load(drData, LoadOption.OverwriteChanges, Tbname)
                drData.Close()
            Catch ex As Exception
                ErrStat = ex.Message

                ChrStr = Chr(13)
                ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

                If ChrPos > 0 Then
                    ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
                End If

                Retstat = ErrStat
            Finally
                ' This reset is required because DbCmd is shared. Without it, the next SingleValue
                ' or ExecuteQuery would run as a stored procedure and still carry the l_cursor
                ' parameter.
                DbCmd.Parameters.Clear()
                DbCmd.CommandType = CommandType.Text
                ObjConnection.DbConnectionclose()
            End Try
        End If
        Return DSData
    End Function
    ''' <summary>
    ''' Uses its own OracleClient connection from GetConnectionStringForFunc rather than the shared
    ''' command. It calls the named function and loads the cursor returned through OutCur into a new
    ''' DataTable.
    ''' </summary>
    Public Function FillDatatableFromFunction(ByVal ProcName As String) As DataTable
        Dim cmd As New System.Data.OracleClient.OracleCommand()
        Dim connection As New System.Data.OracleClient.OracleConnection()
        Dim appsetting As New AppSettings()
        Dim dataAdapter As New System.Data.OracleClient.OracleDataAdapter()
        Dim confDatatable As New DataTable()
        Try

            cmd.CommandText = ProcName
            cmd.CommandType = CommandType.StoredProcedure
            connection.ConnectionString = appsetting.GetConnectionStringForFunc()
            connection.Open()
            cmd.Connection = connection

            Dim p As New System.Data.OracleClient.OracleParameter("OutCur", System.Data.OracleClient.OracleType.Cursor)
            p.Direction = ParameterDirection.ReturnValue
            cmd.Parameters.Add(p)
            Dim drData As System.Data.OracleClient.OracleDataReader = cmd.ExecuteReader()
            confDatatable.Load(drData)
            drData.Close()
            Return confDatatable
        Catch ex As Exception
            ' Failures are written to the text log with the class, method, message and request
            ' URL. They are then replaced by a generic exception, so callers see only "Error While
            ' Executing Procedure".
            appsetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Error While Executing Procedure")
        Finally
            ' Also runs after the Return inside Try, so the connection is closed on both paths.
            connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first column of the first row as a string. On failure vLocal is never assigned,
    ''' so the result is Nothing and Retstat holds the cleaned message.
    ''' </summary>
    Public Function SingleValue(ByVal cQuery As String, ByRef Retstat As String) As String
        Dim vLocal As String
        Dim ErrStat As String = ""

        Retstat = ""

        DbCmd.CommandText = cQuery
        Try
            DbCmd.Connection = ObjConnection.DbObject
            ObjConnection.DbConnection()
            vLocal = DbCmd.ExecuteScalar
        Catch ex As Exception
            ErrStat = ex.Message

            ChrStr = Chr(13)
            ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

            If ChrPos > 0 Then
                ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
            End If

            Retstat = ErrStat
        Finally
            ObjConnection.DbConnectionclose()
        End Try
        Return vLocal
    End Function

    ''' <summary>
    ''' Returns the number of rows affected, or 0 when the statement fails, with the cleaned message
    ''' in Retstat.
    ''' </summary>
    Public Function ExecuteQuery(ByVal cQuery As String, ByRef Retstat As String) As Int64
        Dim retval As Int64 = 0
        Dim ErrStat As String = ""
        Retstat = ""
        Try
            DbCmd.CommandText = cQuery
            DbCmd.Connection = ObjConnection.DbObject
            ObjConnection.DbConnection()
            retval = DbCmd.ExecuteNonQuery
        Catch ex As Exception
            ErrStat = ex.Message

            ChrStr = Chr(13)
            ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

            If ChrPos > 0 Then
                ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
            End If

            Retstat = ErrStat
        Finally
            ObjConnection.DbConnectionclose()
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Runs on a connection and transaction supplied by the caller and neither opens nor closes
    ''' anything, so commit, rollback and closing stay with the caller. Both arrive as Object and
    ''' are bound late to the command's properties.
    ''' </summary>
    Public Function ExecuteQuery(ByVal cQuery As String, ByRef Retstat As String, ByVal dbcon As Object, ByVal dbTransaction As Object) As Int64
        Dim retval As Int64 = 0
        Dim ErrStat As String = ""
        Retstat = ""
        Try
            DbCmd.CommandText = cQuery
            DbCmd.Connection = dbcon
            DbCmd.Transaction = dbTransaction
            retval = DbCmd.ExecuteNonQuery
        Catch ex As Exception
            ErrStat = ex.Message

            ChrStr = Chr(13)
            ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

            If ChrPos > 0 Then
                ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
            End If

            Retstat = ErrStat
        Finally
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' When ConvertToDate accepts Dtstr, rewrites it in place as dd/MM/yyyy and returns "".
    ''' Otherwise returns "Invalid Date" and leaves Dtstr unchanged. Statstr is not touched.
    ''' Example: "5-3-2024" becomes "05/03/2024".
    ''' </summary>
    Public Function Datevalid(ByRef Dtstr As String, ByRef Statstr As String) As String
        Dim dtDate As Date
        If ConvertToDate(Dtstr, dtDate) Then
            Dtstr = dtDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Else
            Return "Invalid Date"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Changes "-" separators to "/", pads day and month to two digits and keeps the year as given,
    ''' then parses exactly with sDateFormat in the invariant culture. Input with fewer than three
    ''' parts throws on the array index and returns False, and parts after the third are dropped.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As Date, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        Try
            sDate = sDate.Replace("-", "/")
            Dim Arr As String() = sDate.Split("/")
            If Arr(0).Length = 1 Then sDate = "0" + Arr(0) + "/" Else sDate = Arr(0) + "/"
            If Arr(1).Length = 1 Then
                sDate += "0" + Arr(1) + "/"
            Else
                sDate += Arr(1) + "/"
            End If
            sDate += Arr(2)
            If Date.TryParseExact(sDate, sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts hh:mm in the first five characters: hours below 24, minutes below 60 and a colon in
    ''' third place. An empty string counts as valid, and characters after the fifth are not
    ''' checked. Example: "9:30" fails because its third character is "3".
    ''' </summary>
    Public Function TimeValidation(ByVal sTime As String) As Boolean
        Try
            TimeValidation = True
            If sTime = String.Empty Then Return TimeValidation
            Dim Hours_CHR As String = Mid$(sTime, 1, 2)
            Dim Divider_CHR As String = Mid$(sTime, 3, 1)
            Dim Min_CHR As String = Mid$(sTime, 4, 2)
            If Not Len(Hours_CHR) = 2 Or Val(Hours_CHR) >= 24 Then TimeValidation = False
            If Not Len(Min_CHR) = 2 Or Val(Min_CHR) >= 60 Then TimeValidation = False
            If Not Divider_CHR = ":" Then TimeValidation = False
        Catch ex As Exception
            TimeValidation = False
        End Try
    End Function

    ''' <summary>
    ''' Raises each character code by 10, so "abc" becomes "klm". DecriptPass lowers each code by 10
    ''' to reverse it.
    ''' </summary>
    Public Function EncriptPass(ByVal StrPass As String) As String
        Dim Len_STR As Integer
        Dim Index_INT As Integer
        Dim Temp_STR As String
        Len_STR = Len(Trim(StrPass))
        For Index_INT = 1 To Len_STR
            Temp_STR = Temp_STR + Chr(Asc(Mid$(StrPass, Index_INT, 1)) + 10)
        Next
        EncriptPass = Temp_STR
        StrPass = "" : Temp_STR = ""
    End Function

    Public Function DecriptPass(ByVal StrPass As String) As String
        Dim Len_STR As Integer
        Dim Index_INT As Integer
        Dim Temp_STR As String
        Len_STR = Len(Trim(StrPass))
        For Index_INT = 1 To Len_STR
            Temp_STR = Temp_STR + Chr(Asc(Mid$(StrPass, Index_INT, 1)) - 10)
        Next
        DecriptPass = Temp_STR
    End Function

    ''' <summary>
    ''' Reverses GetEncriptData. It derives the same single key value from "H" and sKey, then reads
    ''' the text two hex digits at a time and XORs each pair with that value and a counter that
    ''' mirrors the encoder's 1-based position. Invalid hex makes the conversion throw, and the
    ''' result is then "".
    ''' </summary>
    Public Function GetDecriptData(ByVal sText As String, ByVal sKey As String) As String
        Try
            Dim Index_INT As Integer, NumAsc As Integer, LenConv As Integer
            Dim OutText As String = ""
            Dim TmpAsc As String
            TmpAsc = "H"
            For Index_INT = 1 To sKey.Length
                TmpAsc = Chr(Asc(TmpAsc) Xor Asc(Mid$(sKey, Index_INT, 1)))
            Next
            For Index_INT = 1 To sText.Length Step 2
                LenConv += 1
                ' Example with sKey "A": the key value is &H48 Xor &H41 = &H09, so the pair "49"
                ' at counter 1 gives &H49 Xor &H09 Xor 1 = &H41, which is "A".
                NumAsc = Int("&H" & Mid$(sText, Index_INT, 2)) Xor Asc(TmpAsc) Xor LenConv
                OutText = OutText & Chr(NumAsc)
            Next
            Return OutText
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' XORs each character code with a key value and its 1-based position and writes the result as
    ''' hex. The key value starts as the code of "H" and is XORed with every character of sKey, so
    ''' the whole key collapses to one value.
    ''' </summary>
    Public Function GetEncriptData(ByVal sText As String, ByVal sKey As String) As String
        Try
            Dim Index_INT As Integer
            Dim NumAsc As Integer
            Dim OutText As String = ""
            Dim TmpAsc As String
            TmpAsc = "H"
            For Index_INT = 1 To sKey.Length
                TmpAsc = Chr(Asc(TmpAsc) Xor Asc(Mid$(sKey, Index_INT, 1)))
            Next
            For Index_INT = 1 To sText.Length
                NumAsc = Asc(Mid$(sText, Index_INT, 1)) Xor Asc(TmpAsc) Xor Index_INT
                ' Values up to &HF get a leading zero, so each character yields two hex digits
                ' while results stay below &H100, matching the decoder's fixed two-digit stride.
                ' Example: key "A" gives &H09, and "A" at position 1 gives &H41 Xor &H09 Xor 1 =
                ' &H49, written "49".
                If NumAsc <= &HF Then
                    OutText = OutText & "0" & Hex(NumAsc)
                Else
                    OutText = OutText & Hex(NumAsc)
                End If
            Next
            Return OutText
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Turns pairs of hex digits into one character per pair, so "4142" becomes "AB". The byte
    ''' array only sets the loop bound at Len/2 - 1, and CInt rounds half to even. For "41424" that
    ''' is 1.5, rounded to 2, so the last pass reads the lone digit "4". Empty input runs no pass
    ''' and returns Nothing.
    ''' </summary>
    Public Function URLDecodeDataForFile(ByRef Data As String) As String

        Dim bytes(CInt(Len(Data) / 2 - 1)) As Byte
        Dim HexStr As String
        Dim i As Integer

        For i = 0 To UBound(bytes)
            HexStr = HexStr & Chr(CLng("&H" & Mid(Data, (i * 2) + 1, 2)))
        Next

        URLDecodeDataForFile = HexStr

    End Function
    Public Function FormatDecimal(ByVal sNumber As String) As String
        Return "0.00"
    End Function

    ''' <summary>
    ''' Next free number for a numeric key column: the column maximum plus 1, where nvl makes an
    ''' empty table give 1.
    ''' </summary>
    Public Function GetMasterNumericNo(ByVal tblName As String, ByVal colName As String) As Long
        Dim ErrStat As String = ""
        Try
            Dim lngNo As Long
            Dim cQuery As String
            cQuery = "Select nvl(max(" & colName & "),0)+1 from " & tblName
            lngNo = SingleValue(cQuery, ErrStat)
            Return lngNo
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest BK_SLNO for the trimmed, upper-cased LH_CODE, with single quotes doubled
    ''' inside the literal; it does not add 1. Any exception in the method returns 1.
    ''' </summary>
    Public Function GetMaxAdvBook(ByVal gsLH_CODE As String) As Long
        Dim ErrStat As String = ""
        Try
            Dim lngNo As Long
            Dim cQuery As String
            cQuery = "select max(BK_SLNO) MaxSlNo from advbookblck WHERE LH_CODE= '" & gsLH_CODE.Trim.ToUpper.Replace("'", "''") & "'"
            lngNo = SingleValue(cQuery, ErrStat)
            Return lngNo
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Produces the next letter-prefixed code such as "C013": one letter followed by length - 1
    ''' zero-padded digits. Key is cut to its first character at once, so lenKey is at most 1 below,
    ''' and a first character outside "@" to "Z" becomes "A".
    ''' </summary>
    Public Function GetMasterMaxNo(ByVal Key As String, ByVal tblName As String, ByVal colName As String, Optional ByVal length As Integer = 4, Optional ByRef retStat As String = "") As String
        Dim cnString As New AppSettings
        Dim DbCon As New OleDbConnection
        Dim intVal As Integer = 1
        Dim lngNum As Long
        Dim str As String = "0"
        Dim strNewVal As String = ""
        Dim cQuery As String = ""
        Dim ErrStat As String = ""
        Key = Left(Key, 1)
        retStat = ""
        ' For length 4, intVal becomes "1000", which is 1000, the first value that no longer fits
        ' in three digits. str becomes "000", the default used when no code with this letter
        ' exists.
        intVal = Val(intVal.ToString.PadRight(length, "0"))
        str = str.PadLeft(length - 1, "0")

        Dim lenKey As Integer = Key.Length
        If lenKey > 1 Then
            lngNum = Val(Key.Substring(1, length - 1))
            lngNum = lngNum + 1
            Key = Key.Substring(0, 1).ToUpper
            If Not (Asc(Key) >= 64 And Asc(Key) <= 90) Then
                Key = "A"
            End If
            If lngNum >= intVal Then
                If Asc(Key) > 64 And Asc(Key) < 90 Then
                    Key = Chr(Asc(Key) + 1)
                ElseIf Asc(Key) = 90 Then
                    Key = Chr(Asc(Key) - 25)
                End If
            Else
                Return Key & lngNum.ToString.PadLeft(length - 1, "0")
            End If
        Else
            If Not (Asc(Key) >= 64 And Asc(Key) <= 90) Then
                Key = "A"
            End If
        End If

        ' Each pass asks for the largest numeric part among codes starting with Key, plus 1.
        ' Example with length 4: Key "B" with maximum "B999" gives 1000, which is at least 1000,
        ' so Key moves to "C". If C's maximum is "C012", the result is "C013". Letters B to Y
        ' advance by one, and "Z" wraps to "A" (90 - 25 = 65).
        Do
            cQuery = "Select To_Number(Substr(Nvl(Max(" & colName & "),'" & str & "'),2," & (length - 1) & "))+1 From " & tblName & " Where Substr(" & colName & " ,1,1) Like '" & Key & "'"
            DbCmd.CommandText = cQuery
            Try
                DbCon.ConnectionString = cnString.GetConnectionString()
                DbCon.Open()
                DbCmd.Connection = DbCon
                lngNum = DbCmd.ExecuteScalar()
                If lngNum >= intVal Then
                    If Asc(Key) > 64 And Asc(Key) < 90 Then
                        Key = Chr(Asc(Key) + 1)
                        ' Continue Do still runs Finally, so DbCon is closed before the next pass
                        ' reopens it.
                        Continue Do
                    ElseIf Asc(Key) = 90 Then
                        Key = Chr(Asc(Key) - 25)
                        Continue Do
                    End If
                End If
                strNewVal = Key & lngNum.ToString.PadLeft(length - 1, "0")
                Exit Do
            Catch ex As Exception
                ErrStat = ex.Message

                ChrStr = Chr(13)
                ChrPos = InStr(1, ErrStat, ChrStr, CompareMethod.Text)

                If ChrPos > 0 Then
                    ErrStat = Left(ErrStat, ChrPos - 1) + Mid(ErrStat, ChrPos + 2)
                End If

                ' On error the cleaned message goes to retStat and the function returns "".
                retStat = ErrStat
                Exit Do
            Finally
                DbCon.Close()
                ObjConnection.DbConnectionclose()
            End Try
        Loop

        Return strNewVal
    End Function

    ''' <summary>
    ''' Maps a database name, matched case-sensitively, to its appSettings key. Any other name
    ''' returns Nothing.
    ''' </summary>
    Public Function GetConnectionString(Optional ByVal Database As String = "SYSATRO") As String
        Select Case Database
            Case "SYSATRO"
                Return System.Configuration.ConfigurationManager.AppSettings("cString")
            Case "CLINICAL"
                Return System.Configuration.ConfigurationManager.AppSettings("cStringClinical")
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function GetIpAddress() As String
        Return ""
    End Function

    ''' <summary>
    ''' True only when every character is a letter or digit; comparing the upper-cased character
    ''' lets a-z count as A-Z. An empty string returns True. Example: "Ab3" passes, and "A-1" stops
    ''' at "-".
    ''' </summary>
    Public Function ValidateAlpha(ByVal sString As String) As Boolean

        ValidateAlpha = True
        Dim sAlphabates() As Char = sString.ToCharArray()
        For index As Integer = 0 To sAlphabates.Length - 1
            If Asc(sAlphabates(index).ToString.ToUpper) >= 65 And Asc(sAlphabates(index).ToString.ToUpper) <= 90 Then
                ValidateAlpha = True
            ElseIf Asc(sAlphabates(index).ToString.ToUpper) >= 48 And Asc(sAlphabates(index).ToString.ToUpper) <= 57 Then
                ValidateAlpha = True
            Else
                ValidateAlpha = False
                Exit For
            End If
        Next

    End Function

    Public Function GetCurrentDate(ByVal erstring As String) As DateTime
        Return DateTime.Now
    End Function

    Public Function GetHelpUrl() As String
        Try
            Return System.Configuration.ConfigurationManager.AppSettings("HelpUrl")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A Date with zero ticks, the default unset value, formats as "" instead of 01/01/0001.
    ''' </summary>
    Public Function GetDateString(ByVal dDate As Date, Optional ByVal sFormat As String = "dd/MM/yyyy") As String
        If dDate.Ticks > 0 Then
            Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Checks "dd/mm/yyyy", optionally followed by "hh:mi:ss AM". An error text is both stored in
    ''' Statstr and returned, while on success Statstr is returned as passed in. The accepted value
    ''' is written back with the month first.
    ''' </summary>
    Public Function DateTimevalid(ByRef Dtstr As String, ByRef Statstr As String) As String
        Dim iLen As Integer
        Dim dtime As String
        Dim dmin As String
        Dim dsec As String
        Dim amorpm As String
        Dim dyear As String
        Dim dmonth As String
        Dim dday As String
        Dim index As Integer
        Dim sDate As String
        Dim sTime As String

        ' 22 is the length of the full "dd/mm/yyyy hh:mi:ss AM" form.
        If Dtstr.Length > 22 Then
            Statstr = "Enter in dd/mm/yyyy hh:mi:ss AM Format"
            Return Statstr
        End If

        iLen = Dtstr.Length
        index = Dtstr.IndexOf("/")
        If index = -1 Then
            Statstr = "Invalid Date Format.Enter in dd/mm/yyyy format"
            Return Statstr
        End If
        ' Trace of "05/03/2024 09:15:30 PM": dday is "05" and sDate becomes "03/2024 09:15:30 PM".
        ' Then dmonth is "03", sDate becomes "2024 09:15:30 PM", and dyear is "2024".
        dday = Dtstr.Substring(0, index)
        iLen = iLen - dday.Length
        sDate = Mid(Dtstr, index + 2, iLen - 1)
        index = sDate.IndexOf("/")
        If index = -1 Then
            Statstr = "Invalid Date Format.Enter in dd/mm/yyyy format"
            Return Statstr
        End If
        dmonth = sDate.Substring(0, index)
        iLen = iLen - dmonth.Length
        sDate = Mid(sDate, index + 2, iLen)
        ' This check runs only after day and month are split, so unpadded input such as "5/3/2024"
        ' (8 characters) is refused here.
        If Dtstr.Length < 10 Then
            Statstr = "Invalid Date Format"
            Return Statstr
        End If
        dyear = sDate.Substring(0, 4)

        If Val(dmonth) > 12 Then
            Statstr = "Invalid Month "
            Return Statstr
        End If
        If Val(dmonth) < 1 Then
            Statstr = "Invalid Month "
            Return Statstr
        End If
        If Not dyear.Length = 4 Then
            Statstr = "Invalid Date Year"
            Return Statstr
        End If

        ' Day and month are swapped before IsDate, which parses by the current culture. Whether a
        ' day such as 31 passes therefore depends on that culture reading this string month first.
        sDate = dmonth + "/" + dday + "/" + dyear
        sDate = Trim(sDate)
        If Not IsDate(sDate) Then
            Statstr = "Invalid Day "
            Return Statstr
        End If
        If (Dtstr.Length > 10) Then
            ' Takes everything after the first ten characters, assuming the date part was exactly
            ' ten; in the trace this gives "09:15:30 PM".
            sTime = Dtstr.Substring(10, Dtstr.Length - sDate.Length)
            sTime = Trim(sTime)
        Else
            sTime = ""
        End If

        ' Date-only input returns here with Dtstr already month first, for example "03/05/2024".
        If sTime = String.Empty Then
            Dtstr = sDate
            Return Statstr
        End If

        ' amorpm is whatever follows the eighth character of the trimmed time, "PM" in the trace.
        If (sTime.Length > 8) Then
            amorpm = sTime.Substring(8, sTime.Length - 8)
            amorpm = Trim(amorpm)
        Else
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        End If

        index = sTime.IndexOf(":")
        If index = -1 Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        End If
        dtime = sTime.Substring(0, index)
        ' For "09:15:30 PM": dtime is "09" and dsec is "15:30 PM". Then dmin is "15", and "30 PM"
        ' loses its last two characters and is trimmed to "30".
        dsec = Mid(sTime, index + 2, sTime.Length - 2)
        index = dsec.IndexOf(":")
        If index = -1 Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        End If
        dmin = dsec.Substring(0, index)
        dsec = Mid(dsec, index + 2, dsec.Length - 2)
        dsec = dsec.Substring(0, dsec.Length - 2)
        dsec = Trim(dsec)
        sTime = dtime + ":" + dmin + ":" + dsec
        sTime = Trim(sTime)

        ' Hours may be 00 to 12, in two digits; minutes and seconds must be 00 to 59.
        If Not Len(dtime) = 2 Or Val(dtime) > 12 Then
            Statstr = "Invalid hh"
            Return Statstr
        End If
        If Not Len(dmin) = 2 Or Val(dmin) >= 60 Then
            Statstr = "Invalid mi"
            Return Statstr
        End If
        If Not Len(dsec) = 2 Or Val(dsec) >= 60 Then
            Statstr = "Invalid ss"
            Return Statstr
        End If
        If Not amorpm = "AM" AndAlso Not amorpm = "PM" Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        End If

        ' Trace result: "03/05/2024 09:15:30 PM".
        Dtstr = sDate + " " + sTime + " " + amorpm
        Return Statstr
    End Function


    ''' <summary>
    ''' Pads day and month to two digits, checks for a month of 1 to 12 and a four-digit year, then
    ''' parses exactly as dd/MM/yyyy. Every other failure, including fewer than three parts, reports
    ''' "Invalid Day ". Returns Statstr, which is "" on success.
    ''' </summary>
    Public Function Datevalidnew(ByRef Dtstr As String, ByRef Statstr As String) As String
        Statstr = ""
        Dim sFormat As String = "dd/MM/yyyy"
        Dim dtDate As Date
        Try
            Dtstr = Dtstr.Replace("-", "/")
            Dim Arr As String() = Dtstr.Split("/")
            If Arr(0).Length = 1 Then Dtstr = "0" + Arr(0) + "/" Else Dtstr = Arr(0) + "/"
            If Arr(1).Length = 1 Then
                Dtstr += "0" + Arr(1) + "/"
            Else
                Dtstr += Arr(1) + "/"
            End If
            Dtstr += Arr(2)

            If Val(Arr(1)) > 12 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If


            If Val(Arr(1)) < 1 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If


            Dim iLen = Arr(2).Length
            If Not iLen = 4 Then
                Statstr = "Invalid Date Year"
                Return Statstr
            End If

            If (Date.TryParseExact(Dtstr, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dtDate)) Then
                ' Assigning the Date back to the String uses Visual Basic's culture-dependent
                ' conversion. On success Dtstr therefore holds the current culture's date text
                ' rather than the padded dd/MM/yyyy form.
                Dtstr = dtDate
                If (IsDate(Dtstr)) Then
                Else
                    Statstr = "Invalid Day "
                End If
            Else
                Statstr = "Invalid Day "
            End If
        Catch ex As Exception
            Statstr = "Invalid Day "
        End Try

        Return Statstr

    End Function
End Class
