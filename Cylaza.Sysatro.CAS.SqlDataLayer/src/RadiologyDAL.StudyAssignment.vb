' Three data-access routines on the radiology partial class handle assigning doctors to billed
' study lines, marking studies reported, and reading back the assigned doctors. A study line is
' identified by the triple bmc_slno, bmc_cnt and pd_code. AssignStudy rewrites the AssignStudy
' rows for each line, and UpdateStudyStatus stamps billdetl rows; each does all its writes on one
' OleDb transaction, so a failure rolls back the whole batch. GetAssignStudy reads assignments
' joined to doctor details. Each method reports failure through its return value after logging via
' AppSettings.SaveTextToFile, and all need a live HttpContext for the session user code and the
' request URL.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class RadiologyDAL

    ''' <summary>
    ''' pdcode, bmccnt and bmcslno are parallel comma-separated lists matched by position, so the
    ''' i-th entries form one study line. bmccnt and bmcslno must have at least as many entries as
    ''' pdcode; otherwise the index throws and everything is rolled back. An empty pdcode still
    ''' splits into one empty entry, so the loop runs once with empty keys.
    ''' </summary>
    Public Function AssignStudy(ByVal _AssignDtolist As List(Of AssignStudy), ByVal DoCode As String, bmcslno As String, bmccnt As String, pdcode As String) As Boolean
        Dim objOLEDBTrans As OleDb.OleDbTransaction
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim _Appset As AppSettings
        Dim cnt As Integer
        Dim objOLEDBConn As New OleDb.OleDbConnection
        _Appset = New AppSettings
        Try
            With objCommand
                objOLEDBConn.ConnectionString = _Appset.GetConnectionString()
                objOLEDBConn.Open()
                .Connection = objOLEDBConn
                objOLEDBTrans = objOLEDBConn.BeginTransaction
                .Transaction = objOLEDBTrans
                Dim strQuery As String
                Dim pdccodearr() As String = pdcode.Split(",")
                Dim bmccntarr() As String = bmccnt.Split(",")
                Dim bmcslnoarr() As String = bmcslno.Split(",")
                For i As Integer = 0 To pdccodearr.Length - 1
                    ' Existing assignments for the line are deleted first, so the call replaces
                    ' rather than appends. If _AssignDtolist is empty, the line's assignments are
                    ' simply cleared and the commit still happens.
                    strQuery = "delete from AssignStudy where  bmc_slno=? " & _
                    " and bmc_cnt=? " & _
                   " and pd_code=? "
                    objCommand.CommandText = strQuery
                    objCommand.Parameters.Clear()
                    ' OleDb binds parameters by position, not name, so the Add order must follow
                    ' the ? order in the query text.
                    objCommand.Parameters.AddWithValue("bmc_slno", bmcslnoarr(i))
                    objCommand.Parameters.AddWithValue("bmc_cnt", bmccntarr(i))
                    objCommand.Parameters.AddWithValue("pd_code", pdccodearr(i))
                    objCommand.ExecuteNonQuery()
                    For Each _AssignDto As AssignStudy In _AssignDtolist

                        ' The next serial is MAX+1 read inside the same transaction, so rows
                        ' inserted earlier in this call are counted. For example, with a current
                        ' max of 41, two doctors get 42 and then 43. NVL makes an empty table
                        ' start at 1.
                        strQuery = "SELECT NVL(MAX(ASN_SLNO), 0)+1  MaxASN_SLNO  FROM AssignStudy"
                        objCommand.CommandText = strQuery
                        objCommand.Parameters.Clear()
                        Dim ASN_SLNO = objCommand.ExecuteScalar()

                        strQuery = " insert into AssignStudy" _
                & " (ASN_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, DO_CODE, US_CODE, ASD_ENTDATE)" _
                & " values(?,?,?,?,?,?,sysdate)   "

                        objCommand.CommandText = strQuery
                        objCommand.Parameters.Clear()
                        objCommand.Parameters.AddWithValue("ASN_SLNO", If(ASN_SLNO, DBNull.Value))
                        objCommand.Parameters.AddWithValue("BMC_SLNO", bmcslnoarr(i))
                        objCommand.Parameters.AddWithValue("BMC_CNT", bmccntarr(i))
                        objCommand.Parameters.AddWithValue("PD_CODE", pdccodearr(i))
                        objCommand.Parameters.AddWithValue("DO_CODE", If(CObj(_AssignDto.DO_CODE), DBNull.Value))
                        ' The inserting user comes from the web session, not from the DTO; a
                        ' missing session value is stored as NULL.
                        objCommand.Parameters.AddWithValue("US_CODE", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
                        objCommand.ExecuteNonQuery()

                        ' This runs once per doctor but writes the same 'Y' flag to the same
                        ' billdetl line each time, so the outcome does not depend on the number of
                        ' doctors.
                        strQuery = "UPDATE billdetl "
                        strQuery += "SET bmc_ASSIGNSTUDY = '" & "Y" & "' "
                        strQuery += "WHERE bmc_slno = ? "
                        strQuery += "AND pd_code = ? AND bmc_cnt = ?"

                        objCommand.CommandText = strQuery
                        objCommand.Parameters.Clear()
                        objCommand.Parameters.AddWithValue("bmc_slno", bmcslnoarr(i))
                        objCommand.Parameters.AddWithValue("pd_code", pdccodearr(i))
                        objCommand.Parameters.AddWithValue("bmc_cnt", bmccntarr(i))
                        objCommand.ExecuteNonQuery()

                    Next

                Next
                objOLEDBTrans.Commit()
                objOLEDBConn.Close()
                Return True
            End With
        Catch ex As Exception
            ' The transaction is still Nothing if the connection failed to open before
            ' BeginTransaction, hence the check before rolling back.
            If objOLEDBTrans IsNot Nothing Then
                If objOLEDBTrans IsNot Nothing Then objOLEDBTrans.Rollback()
            End If
            _Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & _
                                            System.Reflection.MethodBase.GetCurrentMethod().Name + " , " & "Exception: " & ex.Message & " Exception Path : " + Current.Request.RawUrl & " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objOLEDBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Every order is marked with study status 'R', the database time as completion time, and the
    ''' session user. All orders commit together or none do.
    ''' </summary>
    Public Function UpdateStudyStatus(ByVal orderList As List(Of RadiologyOrderAcceptanceDTO)) As Boolean
        Dim Appset As New AppSettings
        Dim objOLEDBConn As New OleDb.OleDbConnection
        Dim objOLEDBCommand As New OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dt2 As DataTable
        dt = New DataTable
        dt2 = New DataTable
        Dim strquery = ""
        ' The connection is opened and the transaction begun outside the Try, so a failure here is
        ' thrown to the caller instead of returning False.
        objOLEDBConn.ConnectionString = Appset.GetConnectionString()
        objOLEDBConn.Open()
        Dim objOLEDBTrans As OleDbTransaction = objOLEDBConn.BeginTransaction

        objOLEDBCommand.Transaction = objOLEDBTrans
        objOLEDBCommand.Connection = objOLEDBConn
        Try
            For Each order In orderList
                strquery = "UPDATE billdetl "
                strquery += "SET BMC_STUDYSTATUS = 'R',BMD_STUDYCOMPLETED=sysdate,BMC_STUDYUSCODE=? "
                strquery += "WHERE bmc_slno = ? "
                strquery += "AND pd_code = ? AND bmc_cnt = ?"

                objOLEDBCommand.CommandText = strquery
                objOLEDBCommand.Parameters.Clear()
                objOLEDBCommand.Parameters.AddWithValue("BMC_STUDYUSCODE", If(System.Web.HttpContext.Current.Session("UserCode"), DBNull.Value))
                ' Unset order fields are bound as DBNull. A WHERE comparison with NULL matches no
                ' row, so such an order updates nothing without raising an error.
                objOLEDBCommand.Parameters.AddWithValue("bmc_slno", If(CObj(order.BmcSlno), DBNull.Value))
                objOLEDBCommand.Parameters.AddWithValue("pd_code", If(CObj(order.pdcode), DBNull.Value))
                objOLEDBCommand.Parameters.AddWithValue("bmc_cnt", If(CObj(order.BmcCnt), DBNull.Value))
                objOLEDBCommand.ExecuteNonQuery()
            Next
            objOLEDBTrans.Commit()

            objOLEDBConn.Close()
            Return True
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , " & "Exception: " & ex.Message & " Exception Path : " + Current.Request.RawUrl & " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            objOLEDBTrans.Rollback()
            Return False
        Finally
            objOLEDBConn.Close()
            objOLEDBCommand.Dispose()
            objOLEDBConn.Dispose()
            Appset = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct doctors (code, name, qualification) assigned to one study line,
    ''' optionally narrowed to a single doctor. On error it returns Nothing rather than an empty
    ''' table.
    ''' </summary>
    Public Function GetAssignStudy(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal docode As String) As DataTable
        Dim Appset As New AppSettings
        Dim objOLEDBConn As New OleDb.OleDbConnection
        Dim objOLEDBCommand As New OleDb.OleDbCommand
        Dim RadTaxdt As DataTable
        RadTaxdt = New DataTable
        Dim strquery = ""
        Dim Where = ""
        Try
            objOLEDBConn.ConnectionString = Appset.GetConnectionString()
            objOLEDBConn.Open()
            objOLEDBCommand.Connection = objOLEDBConn
            strquery += " select distinct AssignStudy.do_code,DOC_NAME,DOC_QUAL from AssignStudy,doctor "
            ' Each IN list holds a single bound parameter, so it compares against the whole
            ' argument as one value. A comma-separated string is matched literally, not expanded
            ' into several keys.
            strquery += "   where AssignStudy.do_code=doctor.do_code and bmc_slno in (?) and bmc_cnt in (?) and pd_code in(?)"
            objOLEDBCommand.Parameters.AddWithValue("bmc_slno", If(CObj(bmcslno), DBNull.Value))
            objOLEDBCommand.Parameters.AddWithValue("bmc_cnt", If(CObj(bmcCnt), DBNull.Value))
            objOLEDBCommand.Parameters.AddWithValue("pd_code", If(CObj(pdcode), DBNull.Value))

            ' In VB string comparison Nothing equals "", so both an empty and a Nothing docode
            ' skip the doctor filter. The extra ? is appended after the other three parameters,
            ' which keeps the positional order intact.
            If docode <> "" Then
                strquery += " and AssignStudy.do_code=? "
                objOLEDBCommand.Parameters.AddWithValue("do_code", docode)
            End If

            objOLEDBCommand.CommandText = strquery
            Using reader As OleDb.OleDbDataReader = objOLEDBCommand.ExecuteReader()
                RadTaxdt.Load(reader)
            End Using
            objOLEDBConn.Close()

            Return RadTaxdt
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & _
               System.Reflection.MethodBase.GetCurrentMethod().Name + " , " & "Exception: " & ex.Message & " Exception Path : " + Current.Request.RawUrl & " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOLEDBCommand.Dispose()
            objOLEDBConn.Dispose()
        End Try

    End Function

End Class
