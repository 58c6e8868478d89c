' Saves, updates and reads pedigree chart rows in the PEDIGREE table. SaveChart and UpdateChart
' each open their own OleDb connection from AppSettings.GetConnectionString and write inside a
' transaction. They return True after a commit, or False after logging the exception through
' AppSettings.SaveTextToFile and rolling back. GetPedigreeChart uses the OracleClient provider
' with the connection string from GetConnectionStringForFunc, and returns a DataTable or Nothing.
' The DTO links the calls: SaveChart writes the serial it generates back into PgnSlNo, and
' UpdateChart locates a row by that PgnSlNo together with PtNo.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Reflection
Public Class PedigreeDAL
    ''' <summary>
    ''' Turns Nothing into DBNull.Value so that an unset DTO field is sent as SQL NULL. Any other
    ''' value, including an empty string, passes through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal Value As Object) As Object
        If Value Is Nothing Then Return DBNull.Value
        Return Value
    End Function
    ''' <summary>
    ''' Inserts a new chart row and assigns its serial number itself. PgnSlNo on the caller's DTO is
    ''' overwritten as soon as the serial is read, so it stays changed even if the insert then fails
    ''' and is rolled back.
    ''' </summary>
    Public Function SaveChart(ByVal _PedigreeDto As PedigreeDto) As Boolean
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MyTrans As OleDbTransaction = Nothing
        Dim _appset As New AppSettings
        Dim Query As String = ""
        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyTrans = MyConnection.BeginTransaction
            MyCommand.Transaction = MyTrans
            ' The exclusive lock lasts until commit or rollback. It makes concurrent saves wait,
            ' so two callers cannot read the same MAX and insert the same serial.
            MyCommand.CommandText = "LOCK TABLE PEDIGREE IN EXCLUSIVE MODE"
            MyCommand.ExecuteNonQuery()
            ' When the table is empty MAX is NULL and nvl yields 1; otherwise a current maximum of
            ' 41 gives 42.
            Query = "select nvl( max(PGN_SLNO)+1 ,'1')  from PEDIGREE"
            MyCommand.CommandText = Query
            ' The numeric scalar is converted to text, so 42 becomes "42", which is what the DTO
            ' field holds.
            _PedigreeDto.PgnSlNo = CType(MyCommand.ExecuteScalar, String)
            Query = " INSERT INTO PEDIGREE (PGN_SLNO, "
            Query += "                      PGD_ENTDATE, "
            Query += "                      PT_NO, "
            Query += "                      VSC_SLNO, "
            Query += "                      IP_NO, "
            Query += "                      DO_CODE, "
            Query += "                      PGC_DET, "
            Query += "                      PGC_USCODE, "
            Query += "                      PGD_EDTDATE, "
            Query += "                      PGC_MHCODE) "
            ' OleDb binds ? placeholders by position, not by name. The Add calls below must keep
            ' this order: serial, PT_NO, VSC_SLNO, IP_NO, DO_CODE, PGC_DET, user code, hospital
            ' code. Both dates come from the database server's sysdate, not from the application
            ' clock.
            Query += "     VALUES (?, "
            Query += "             sysdate, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             ?, "
            Query += "             sysdate, "
            Query += "             ?) "

            MyCommand.CommandText = Query
            MyCommand.Parameters.Clear()
            MyCommand.Parameters.AddWithValue("PGN_SLNO", DbValue(_PedigreeDto.PgnSlNo))
            MyCommand.Parameters.AddWithValue("PT_NO", DbValue(_PedigreeDto.PtNo))
            MyCommand.Parameters.AddWithValue("VSC_SLNO", DbValue(_PedigreeDto.VscSlNo))
            MyCommand.Parameters.AddWithValue("IP_NO", DbValue(_PedigreeDto.IpNo))
            MyCommand.Parameters.AddWithValue("DO_CODE", DbValue(_PedigreeDto.DoCode))

            ' PGC_DET is bound as LongVarChar with the largest possible size, so long chart text
            ' is not cut off at a default parameter length.
            Dim Param1 As OleDbParameter = MyCommand.Parameters.Add("PGC_DET", OleDbType.LongVarChar, Integer.MaxValue, "DSC_DESCRIPTION")
            Param1.Value = DbValue(_PedigreeDto.PgcDet)
            MyCommand.Parameters.AddWithValue("PGC_USCODE", DbValue(_PedigreeDto.UserCode))
            MyCommand.Parameters.AddWithValue("PGC_MHCODE", DbValue(_PedigreeDto.MultiHospitalCode))
            MyCommand.ExecuteNonQuery()
            ' Committing also releases the table lock taken at the start.
            MyTrans.Commit()
            Return True
        Catch ex As Exception
            ' The log entry records the class, the method, the exception message and the raw URL
            ' of the current web request.
            Dim _AppSettings As AppSettings = _appset : _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' MyTrans is still Nothing if the failure came before BeginTransaction, for example
            ' when Open fails, so there is nothing to roll back in that case.
            If MyTrans IsNot Nothing Then MyTrans.Rollback()
            Return False

        Finally
            ' The Finally block runs on success and on failure; disposing the connection also
            ' closes it.
            MyCommand.Dispose()
            MyConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable columns of the row matched by PgnSlNo and PtNo, and stamps the edit
    ''' date. PGD_ENTDATE is left unchanged. The affected-row count is not checked, so the method
    ''' returns True even when no row matches.
    ''' </summary>
    Public Function UpdateChart(ByVal _PedigreeDto As PedigreeDto) As Boolean
        Dim MyCommand As New OleDbCommand
        Dim MyConnection As New OleDbConnection
        Dim MyTrans As OleDbTransaction = Nothing
        Dim _appset As New AppSettings
        Dim Query As String = ""
        Try
            MyConnection.ConnectionString = _appset.GetConnectionString()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyTrans = MyConnection.BeginTransaction
            MyCommand.Transaction = MyTrans
            Query = "UPDATE PEDIGREE "
            Query += "   SET VSC_SLNO = ?, "
            Query += "       IP_NO = ?, "
            Query += "       DO_CODE = ?, "
            Query += "       PGC_DET = ?, "
            Query += "       PGC_USCODE = ?, "
            Query += "       PGD_EDTDATE = sysdate, "
            Query += "       PGC_MHCODE = ? "
            Query += "       WHERE PGN_SLNO = ? "
            Query += "       AND PT_NO = ? "
            MyCommand.CommandText = Query
            ' The parameters follow the ? order: the six SET values first, then the two WHERE
            ' keys, PGN_SLNO and PT_NO.
            MyCommand.Parameters.AddWithValue("VSC_SLNO", DbValue(_PedigreeDto.VscSlNo))
            MyCommand.Parameters.AddWithValue("IP_NO", DbValue(_PedigreeDto.IpNo))
            MyCommand.Parameters.AddWithValue("DO_CODE", DbValue(_PedigreeDto.DoCode))
            Dim Param1 As OleDbParameter = MyCommand.Parameters.Add("PGC_DET", OleDbType.LongVarChar, Integer.MaxValue, "PGC_DET")
            Param1.Value = DbValue(_PedigreeDto.PgcDet)
            MyCommand.Parameters.AddWithValue("PGC_USCODE", DbValue(_PedigreeDto.UserCode))
            MyCommand.Parameters.AddWithValue("PGC_MHCODE", DbValue(_PedigreeDto.MultiHospitalCode))
            MyCommand.Parameters.AddWithValue("PGN_SLNO", DbValue(_PedigreeDto.PgnSlNo))
            MyCommand.Parameters.AddWithValue("PT_NO", DbValue(_PedigreeDto.PtNo))
            MyCommand.ExecuteNonQuery()
            MyTrans.Commit()
            Return True
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset : _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If MyTrans IsNot Nothing Then MyTrans.Rollback()
            Return False

        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Each non-empty value among PtNo, PgnSlNo and IpNo adds one AND filter; when all three are
    ''' empty, every pedigree row is returned. The inner join on DOCTOR drops any row whose DO_CODE
    ''' has no doctor. The column aliases are the names callers read from the DataTable.
    ''' </summary>
    Public Function GetPedigreeChart(ByVal _PedigreeDto As PedigreeDto) As DataTable
        Dim _appset As New AppSettings()
        Dim _DT As DataTable = New DataTable()
        Dim MyCommand As New OracleCommand
        Dim MyConnection As New OracleConnection
        Dim MySql As String = ""
        Try
            MyConnection.ConnectionString = _appset.GetConnectionStringForFunc()
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MySql = " SELECT PEDIGREE.PGN_SLNO as PgnSlno, "
            MySql += "       PEDIGREE.PGD_ENTDATE as EntrDate, "
            MySql += "       PEDIGREE.PT_NO as PtNo, "
            MySql += "       PEDIGREE.VSC_SLNO as VscSlno, "
            MySql += "       PEDIGREE.IP_NO as IpNo, "
            MySql += "       PEDIGREE.DO_CODE as DoCode, "
            MySql += "       PEDIGREE.PGC_DET as PgcDetl, "
            MySql += "       PEDIGREE.PGC_USCODE as UserCode, "
            MySql += "       PEDIGREE.PGD_EDTDATE as EdtDate, "
            MySql += "       PEDIGREE.PGC_MHCODE as MhCode "
            MySql += "  FROM PEDIGREE,DOCTOR "
            MySql += "  WHERE PEDIGREE.DO_CODE=DOCTOR.DO_CODE "
            ' OracleClient binds :name placeholders by name, so each parameter name must match its
            ' placeholder, but the order in which they are added does not matter.
            If Not String.IsNullOrEmpty(_PedigreeDto.PtNo) Then
                MySql += "  AND PEDIGREE.PT_NO=:PtNo "
                MyCommand.Parameters.AddWithValue("PtNo", _PedigreeDto.PtNo)
            End If
            If Not String.IsNullOrEmpty(_PedigreeDto.PgnSlNo) Then
                MySql += "  AND PEDIGREE.PGN_SLNO=:PgnSlNo "
                MyCommand.Parameters.AddWithValue("PgnSlNo", _PedigreeDto.PgnSlNo)
            End If
            If Not String.IsNullOrEmpty(_PedigreeDto.IpNo) Then
                MySql += "  AND PEDIGREE.IP_NO=:IpNo "
                MyCommand.Parameters.AddWithValue("IpNo", _PedigreeDto.IpNo)
            End If

            MyCommand.CommandText = MySql
            ' Load reads every row into the table before the Using block closes the reader.
            Using _DataReader As OracleDataReader = MyCommand.ExecuteReader
                _DT.Load(_DataReader)
            End Using
            Return _DT
        Catch ex As Exception
            Dim _AppSettings As AppSettings = _appset
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing, while a query with no matches returns an empty table, so
            ' callers can tell the two cases apart.
            Return Nothing
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function

End Class
