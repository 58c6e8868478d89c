' Loads the active checklist items for a bill type from INS_CheckListMast into a DataTable. It can
' also add a per-item status and remark taken from the saved INS_CHECKBILLDETL rows. Both
' functions build one OLE DB command whose ? placeholders are bound by position, so parameters
' must be added in the same order the placeholders appear in the SQL text.
' GetCheckListResubmission first reads a flag from INS_CHECKEDBILL on that same command, then
' clears its parameters before building the main query. Each call opens and disposes its own
' connection, and returns Nothing after logging any exception.
#Region "Imports"
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
#End Region
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' With SelType "Y" the result also has status and remark columns. Any other value returns only
    ''' the item code and name.
    ''' </summary>
    Public Function GetCheckList(ByVal BillType As String, ByVal SerialNo As String, Optional ByVal sortorder As String = "", Optional ByVal SelType As String = "Y") As DataTable
        Dim Appset As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim Dr As OleDbDataReader
        Dim _StrSql As String = ""


        Try
            Conn.ConnectionString = Appset.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            _StrSql = "SELECT INSCL_ITEMCODE, "
            _StrSql += "       (INSCL_ITEMNAME) INSCL_ITEMNAME "


            ' Placeholders here come before the BillType one in the text, so the two SerialNo
            ' values must be added before BillType; the parameter names play no part in binding.
            If SelType = "Y" Then
                ' DECODE compares the detail-row count with '0'. For example, a count of 0 gives
                ' 'false', and an item with one saved row for this serial gives 'true'.
                _StrSql += "      , DECODE ( "
                _StrSql += "          (SELECT COUNT (*) "
                _StrSql += "             FROM INS_CHECKBILLDETL "
                _StrSql += "            WHERE INSCL_ITEMCODE = INS_CHECKLISTMAST.INSCL_ITEMCODE "
                _StrSql += "                  AND MODULESLNO = ? ), "
                Cmd.Parameters.AddWithValue("@SerialNo", If(SerialNo, ""))
                _StrSql += "          '0', 'false', "
                _StrSql += "          'true') "
                _StrSql += "          status, "

                ' This is a scalar subquery, so an item with no detail row gets a null remark.
                ' More than one matching row makes the query fail, which ends in the Catch and
                ' returns Nothing.
                _StrSql += "          (SELECT INS_CHECKREMARK "
                _StrSql += "             FROM INS_CHECKBILLDETL "
                _StrSql += "            WHERE INSCL_ITEMCODE = INS_CHECKLISTMAST.INSCL_ITEMCODE "
                _StrSql += "                  AND MODULESLNO = ?) remark "
                Cmd.Parameters.AddWithValue("@SerialNo2", If(SerialNo, ""))
            End If

            _StrSql += "  FROM INS_CheckListMast "
            _StrSql += " WHERE INSCL_BILLTYPE = ? AND INSCL_ITEMACTIVE='Y' "
            Cmd.Parameters.AddWithValue("@BillType", If(BillType, ""))

            ' Any non-empty sortorder turns sorting on; its actual value is never read. Ordering
            ' status descending puts 'true' rows before 'false' rows, because the strings compare
            ' that way.
            If sortorder <> "" Then
                If SelType = "Y" Then
                    _StrSql += " order by status desc,inscl_itemname asc "
                Else
                    _StrSql += " order by inscl_itemname asc "
                End If
            End If

            Cmd.CommandText = _StrSql


            Dim ttCheckList As New DataTable

            ' Load reads the reader to the end, and Using closes it before the connection is
            ' closed below.
            Dr = Cmd.ExecuteReader()
            Using Dr
                ttCheckList.Load(Dr)

            End Using

            Conn.Close()
            Return ttCheckList
        Catch ex As Exception

            ' The log text reads HttpContext.Current.Request.RawUrl, so this path expects to run
            ' inside a web request.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must handle Nothing, since failures are reported only through the log file.
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetCheckList, but detail rows are also matched on checkno (INC_SLNO). The
    ''' INS_CHECK flag of that checked bill decides which form of the query is built.
    ''' </summary>
    Public Function GetCheckListResubmission(ByVal BillType As String, ByVal SerialNo As String, ByVal checkno As String, Optional ByVal sortorder As String = "", Optional ByVal SelType As String = "Y") As DataTable
        Dim Appset As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim Dr As OleDbDataReader
        Dim _StrSql As String = ""
        Dim ttCheck As String
        Dim _StrSqlCheck As String = ""
        ttCheck = ""

        Try
            Conn.ConnectionString = Appset.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            _StrSqlCheck = "Select INS_CHECK from INS_CHECKEDBILL where INC_SLNO= ? "
            Cmd.CommandText = _StrSqlCheck
            Cmd.Parameters.AddWithValue("@checkno", If(checkno, ""))
            ' When INC_SLNO has no row, the scalar result is Nothing, which is not equal to "S",
            ' so the else branch is used.
            ttCheck = CStr(Cmd.ExecuteScalar())
            ' Without this, the checkno value would stay bound to the first ? of the main query
            ' and shift every later parameter.
            Cmd.Parameters.Clear()


            ' For flag "S" both DECODE outcomes are 'false', so every item comes back unchecked
            ' with an empty remark. Parameter order is SerialNo, checkno, then BillType.
            If ttCheck = "S" Then
                _StrSql = "SELECT INSCL_ITEMCODE, "
                _StrSql += "       (INSCL_ITEMNAME) INSCL_ITEMNAME "

                If SelType = "Y" Then
                    _StrSql += "      , DECODE ( "
                    _StrSql += "          (SELECT COUNT (*) "
                    _StrSql += "             FROM INS_CHECKBILLDETL "
                    _StrSql += "            WHERE INSCL_ITEMCODE = INS_CHECKLISTMAST.INSCL_ITEMCODE "
                    _StrSql += "                  AND MODULESLNO = ? AND INC_SLNO= ?), "
                    Cmd.Parameters.AddWithValue("@SerialNo", If(SerialNo, ""))
                    Cmd.Parameters.AddWithValue("@checkno", If(checkno, ""))
                    _StrSql += "          '0', 'false', "
                    _StrSql += "          'false') "
                    _StrSql += "          status, "

                    _StrSql += "          ('') remark "
                End If

                _StrSql += "  FROM INS_CheckListMast "
                _StrSql += " WHERE INSCL_BILLTYPE = ? AND INSCL_ITEMACTIVE='Y' "
                Cmd.Parameters.AddWithValue("@BillType", If(BillType, ""))
            Else


                ' In this branch the status and remark come from the detail rows saved for this
                ' serial and checkno. The five parameters must go in as SerialNo, checkno,
                ' SerialNo, checkno, BillType.
                _StrSql = "SELECT INSCL_ITEMCODE, "
                _StrSql += "       (INSCL_ITEMNAME) INSCL_ITEMNAME "

                If SelType = "Y" Then
                    _StrSql += "      , DECODE ( "
                    _StrSql += "          (SELECT COUNT (*) "
                    _StrSql += "             FROM INS_CHECKBILLDETL "
                    _StrSql += "            WHERE INSCL_ITEMCODE = INS_CHECKLISTMAST.INSCL_ITEMCODE "
                    _StrSql += "                  AND MODULESLNO = ? AND INC_SLNO= ?), "
                    Cmd.Parameters.AddWithValue("@SerialNo", If(SerialNo, ""))
                    Cmd.Parameters.AddWithValue("@checkno", If(checkno, ""))
                    _StrSql += "          '0', 'false', "
                    _StrSql += "          'true') "
                    _StrSql += "          status, "

                    _StrSql += "          (SELECT INS_CHECKREMARK "
                    _StrSql += "             FROM INS_CHECKBILLDETL "
                    _StrSql += "            WHERE INSCL_ITEMCODE = INS_CHECKLISTMAST.INSCL_ITEMCODE "
                    _StrSql += "                  AND MODULESLNO = ? AND INC_SLNO= ?) remark "
                    Cmd.Parameters.AddWithValue("@SerialNo2", If(SerialNo, ""))
                    Cmd.Parameters.AddWithValue("@checkno2", If(checkno, ""))
                End If

                _StrSql += "  FROM INS_CheckListMast "
                _StrSql += " WHERE INSCL_BILLTYPE = ? AND INSCL_ITEMACTIVE='Y' "
                Cmd.Parameters.AddWithValue("@BillType", If(BillType, ""))
            End If


            ' The same sorting rule as GetCheckList applies: only whether sortorder is empty
            ' matters.
            If sortorder <> "" Then
                If SelType = "Y" Then
                    _StrSql += " order by status desc,inscl_itemname asc "
                Else
                    _StrSql += " order by inscl_itemname asc "
                End If
            End If

            Cmd.CommandText = _StrSql


            Dim ttCheckList As New DataTable()

            Dr = Cmd.ExecuteReader()
            Using Dr
                ttCheckList.Load(Dr)

            End Using

            Conn.Close()
            Return ttCheckList
        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in GetCheckList, any failure, including a failed flag lookup, yields Nothing.
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

End Class
