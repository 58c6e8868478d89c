' Reads and writes patient intubation records, and the active list of intubation devices they
' point to, against an Oracle database through OleDb. Each public method opens its own connection
' from AppSettings, builds SQL text by concatenation, and disposes the command and connection in
' Finally. Values placed inside quoted literals go through EscapeSqlValue first. The save method
' runs its insert and updates in one transaction, driven by the DTO's flags. The two readers
' return a DataTable, or Nothing after a failure is logged with the current request URL.
Option Strict Off
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Math
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Public Class IntubationDetailsDAL
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Returns active devices (IBC_STATUS='Y') sorted by description. A non-blank _FIlter is
    ''' trimmed and appended as SQL text after " and ", so it must be a complete predicate rather
    ''' than a value. For example, IB_CODE='X' produces "... where IBC_STATUS='Y' and IB_CODE='X'
    ''' order by IBC_DESC ASC".
    ''' </summary>
    Public Function GetAllIntubationDevices(Optional ByVal _FIlter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim str As String = ""

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sqlstring = " select * from INTUBATION where IBC_STATUS='Y' "
            If _FIlter.Trim.Length > 0 Then
                sqlstring = sqlstring & " and " & _FIlter.Trim
            End If
            sqlstring = sqlstring & " order by IBC_DESC ASC"
            cmd.CommandText = sqlstring
            ' DataTable.Load reads the whole reader, so the table is filled before the reader and
            ' the connection are disposed.
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using

            Return dt
        Catch ex As Exception
            ' Any error is logged with the method name and request URL, and Nothing is returned,
            ' so callers must test for Nothing rather than for an empty table.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Applies one DTO to INTUBATIONDETAILS inside a single transaction. The three flags are
    ''' checked independently and in order: insert when IsSaved is False, then a full update when
    ''' IsEdited, then a cancel when IsRemoved. A new row can be inserted and updated in the same
    ''' call, because the insert writes the generated number back into SLNO before the later WHERE
    ''' clauses use it. The method either returns True after commit or throws; when no flag calls
    ''' for work it still commits and returns True.
    ''' </summary>
    Public Function SaveIntubationDetails(ByVal _Dtdata As IntubationDetailsDto) As Boolean
        Dim objAppSettings As AppSettings
        Dim cn As OleDbConnection
        Dim tran As OleDbTransaction = Nothing
        Dim cmd As OleDbCommand
        Dim sqlstring As String = ""
        Dim str As String = ""
        objAppSettings = New AppSettings
        cn = New OleDbConnection
        cmd = New OleDbCommand

        Dim strCommandText As String = ""
        Try

            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Every statement below is bound to this transaction, so a failure in any of them
            ' undoes the earlier ones through the rollback in Catch.
            tran = cn.BeginTransaction
            cmd.Transaction = tran


            With _Dtdata
                If Not .IsSaved Then
                    ' The serial number comes from the database function, given the current year
                    ' and the hospital code from session. It is stored back on the DTO, so the
                    ' caller holds the key of the new row.
                    strCommandText = "select  FN_NSINTUBATION_SLNO (" & DateTime.Today.Year & ", '" & EscapeSqlValue(HttpContext.Current.Session("hoCode")) & "') from DUAL"

                    cmd.CommandText = strCommandText
                    _Dtdata.SLNO = cmd.ExecuteScalar().ToString

                    strCommandText = " INSERT INTO INTUBATIONDETAILS ( "
                    strCommandText = strCommandText & "  ITC_SLNO, "
                    strCommandText = strCommandText & "  IP_NO, "
                    strCommandText = strCommandText & "  PT_NO,"
                    strCommandText = strCommandText & " VSC_SLNO, "
                    strCommandText = strCommandText & "  DO_CODE, "
                    strCommandText = strCommandText & "  NS_CODE, "
                    strCommandText = strCommandText & " IB_CODE, "
                    strCommandText = strCommandText & "  ITD_INSERTEDDATE, "
                    strCommandText = strCommandText & "  ITC_INSERTEDBY, "
                    strCommandText = strCommandText & " ITC_REMARKS, "
                    strCommandText = strCommandText & " ITD_REMOVEDDATE, "
                    strCommandText = strCommandText & " ITD_EDDATE, "
                    strCommandText = strCommandText & "  US_CODE,MH_CODE) "
                    strCommandText = strCommandText & "     VALUES ('" & EscapeSqlValue(.SLNO) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.IPNO) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.PatientNo) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.VscSlno) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.DoCode) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.NsCode) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.IBCode) & "', "
                    ' Dates are rendered in the invariant culture on a 12-hour clock, so a 2:30 PM
                    ' value becomes "02:30 PM" and the AM/PM marker is read back through the hh12
                    ' and AM elements of the mask.
                    strCommandText = strCommandText & "                         TO_DATE('" & .InsertedDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'),"
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.InsertedBy) & "', "
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(.Remarks) & "', "
                    strCommandText = strCommandText & "                         TO_DATE('" & .RemovededDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'),"
                    ' The edit timestamp uses the database clock, not the web server's.
                    strCommandText = strCommandText & "                            sysdate, "
                    ' The user and hospital codes come from the ASP.NET session rather than the
                    ' DTO, so this method needs a request that has session state.
                    strCommandText = strCommandText & "                         '" & EscapeSqlValue(HttpContext.Current.Session("UserCode")) & "','" & EscapeSqlValue(HttpContext.Current.Session("HoCode")) & "') "
                    cmd.CommandText = strCommandText
                    cmd.ExecuteNonQuery()
                End If

                ' Rewrites every editable column of the row keyed by ITC_SLNO and refreshes the
                ' user code from session. IP_NO, PT_NO and VSC_SLNO are left as they were
                ' inserted.
                If .IsEdited Then
                    strCommandText = " UPDATE INTUBATIONDETAILS SET "
                    strCommandText = strCommandText & "ITD_INSERTEDDATE=TO_DATE('" & .InsertedDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM') , "
                    strCommandText = strCommandText & "ITD_REMOVEDDATE=TO_DATE('" & .RemovededDate.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM') , "
                    strCommandText = strCommandText & "ITC_INSERTEDBY='" & EscapeSqlValue(.InsertedBy) & "',   "
                    strCommandText = strCommandText & "ITC_REMARKS= '" & EscapeSqlValue(.Remarks) & "', "
                    strCommandText = strCommandText & "IB_CODE= '" & EscapeSqlValue(.IBCode) & "', "
                    strCommandText = strCommandText & "ITD_EDDATE= sysdate,   "
                    strCommandText = strCommandText & "DO_CODE='" & EscapeSqlValue(.DoCode) & "', "
                    strCommandText = strCommandText & "NS_CODE= '" & EscapeSqlValue(.NsCode) & "', "
                    strCommandText = strCommandText & "US_CODE='" & EscapeSqlValue(HttpContext.Current.Session("UserCode")) & "' "
                    strCommandText = strCommandText & "where ITC_SLNO= '" & EscapeSqlValue(.SLNO) & "' "

                    cmd.CommandText = strCommandText
                    cmd.ExecuteNonQuery()
                End If
                ' Removal is a soft cancel: the row stays, ITC_CANCEL is set to 'C', and the edit
                ' stamp and user code are updated.
                If .IsRemoved Then
                    strCommandText = " UPDATE INTUBATIONDETAILS SET "
                    strCommandText = strCommandText & "ITC_CANCEL= 'C',   "
                    strCommandText = strCommandText & "ITD_EDDATE= sysdate,   "
                    strCommandText = strCommandText & "US_CODE='" & EscapeSqlValue(HttpContext.Current.Session("UserCode")) & "' "
                    strCommandText = strCommandText & "where ITC_SLNO= '" & EscapeSqlValue(.SLNO) & "' "

                    cmd.CommandText = strCommandText
                    cmd.ExecuteNonQuery()
                End If
            End With

            tran.Commit()
            cn.Close()
            Return True

        Catch ex As Exception
            ' tran is still Nothing only if the failure came before BeginTransaction, for example
            ' while opening the connection. The error is logged and rethrown wrapped, so unlike
            ' the readers this method never reports failure through its return value.
            If tran IsNot Nothing Then tran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Intubation details ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns intubation history joined to the device description, newest first. Each non-empty
    ''' argument adds an equality filter, so with all three empty it returns every row. Cancelled
    ''' rows are included and carry ITC_CANCEL for the caller to check.
    ''' </summary>
    Public Function GetIntubationDetails(Optional ByVal IPNO As String = "", Optional ByVal PTNO As String = "", Optional ByVal VSCSLNO As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim str As String = ""

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sqlstring = " select "
            ' RowSlno is numbered by the same descending insert date as the outer ORDER BY, so row
            ' 1 is the most recent record.
            sqlstring = sqlstring & " ROW_NUMBER() OVER(ORDER BY ITD_INSERTEDDATE DESC ) as RowSlno,"
            sqlstring = sqlstring & "ITC_SLNO,"
            sqlstring = sqlstring & "nvl(IP_NO,'') as IP_NO,"
            sqlstring = sqlstring & "PT_NO,"
            sqlstring = sqlstring & "nvl(VSC_SLNO,'') as VSC_SLNO,"
            sqlstring = sqlstring & "nvl(DO_CODE,'') as DO_CODE,"
            sqlstring = sqlstring & "nvl(NS_CODE,'') as NS_CODE,"
            sqlstring = sqlstring & "INTUBATION.IB_CODE as IBCODE,"
            sqlstring = sqlstring & "INTUBATION.IBC_DESC as IBC_DESC,"
            ' Both dates come back as text on a 12-hour clock with an AM/PM marker, not as date
            ' values.
            sqlstring = sqlstring & "to_char(ITD_INSERTEDDATE,'dd/MM/yyyy hh:mi AM') as INSERTEDDATE,"
            sqlstring = sqlstring & "to_char(ITD_REMOVEDDATE,'dd/MM/yyyy hh:mi AM') as REMOVEDDATE,"
            sqlstring = sqlstring & "ITC_INSERTEDBY,"
            sqlstring = sqlstring & "ITC_REMARKS,"
            sqlstring = sqlstring & "INTUBATIONDETAILS.US_CODE,"
            sqlstring = sqlstring & "ITC_CANCEL"
            ' Because the join is written as a WHERE condition, any detail row whose IB_CODE has
            ' no matching INTUBATION entry is left out.
            sqlstring = sqlstring & " from INTUBATIONDETAILS,INTUBATION where "
            sqlstring = sqlstring & " INTUBATION.IB_CODE=INTUBATIONDETAILS.IB_CODE"
            If PTNO <> "" Then
                sqlstring = sqlstring & " AND PT_NO='" & EscapeSqlValue(PTNO) & "'"
            End If
            If IPNO <> "" Then
                sqlstring = sqlstring & " AND IP_NO='" & EscapeSqlValue(IPNO) & "'"
            End If
            If VSCSLNO <> "" Then
                sqlstring = sqlstring & " AND VSC_SLNO='" & EscapeSqlValue(VSCSLNO) & "'"
            End If
            sqlstring = sqlstring & " order by ITD_INSERTEDDATE DESC"

            cmd.CommandText = sqlstring
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Converts the value to a string, so Nothing becomes an empty string, and doubles each single
    ''' quote. For example, it's becomes it''s, which reads back as it's inside a quoted SQL
    ''' literal.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
