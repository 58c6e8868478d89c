' Reads and saves two kinds of settings through OLE DB: the doctor codes linked to a given code
' for the diabetic passport, and the SOFA score bands for passport items whose group type is 'S'.
' Each method opens its own connection from AppSettings.GetConnectionString and disposes its
' command and connection in Finally. Read methods return a DataTable, and save methods return True
' or False; no exception reaches the caller. Both save methods run all their statements in one
' transaction on a single reused command, so the parameters are cleared before each new statement.
' The SQL uses Oracle syntax (nvl, sysdate, the (+) outer join).
Imports System.Collections.Generic
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class SettingsDAL

#Region "Doctor Diabetic Passport Settings"

    ''' <summary>
    ''' Returns the DPC_DOCODE/DO_CODE pairs stored for Docode, which is the set that
    ''' SaveDiabeticPassportDoctor last wrote for that code.
    ''' </summary>
    Public Function GetDiabeticPassportDoctorSettings(ByVal Docode As String) As System.Data.DataTable
        Dim objAppSettings As New AppSettings()
        Dim ReferLetterDataTable As DataTable
        Dim dbConnection As New OleDbConnection
        Dim readerCommand As New OleDbCommand
        Dim sSQL As String = ""
        ' The table is created before Try so the Catch block can still return it, empty or partly
        ' loaded, when the query fails.
        ReferLetterDataTable = New DataTable()
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            ' Sets the class-level sClinicalUser field as a side effect; the query below does not
            ' read it.
            sClinicalUser = objAppSettings.GetClinicalUser()
            readerCommand.Connection = dbConnection
            sSQL = "Select DPC_DOCODE,DO_CODE from DIABETICPASSPORTDOCTORS where DPC_DOCODE=? "
            readerCommand.CommandText = sSQL
            ' OLE DB binds "?" placeholders by position, not by name, so this single parameter
            ' fills the only placeholder.
            readerCommand.Parameters.AddWithValue("?", Docode)
            Using LeadReader As OleDbDataReader = readerCommand.ExecuteReader()
                ReferLetterDataTable.Load(LeadReader)
            End Using
            ' Close comes before the Return, and Dispose in Finally runs on every path, so the
            ' connection is released whether or not the query succeeds.
            dbConnection.Close()
            Return ReferLetterDataTable
        Catch ex As Exception
            ' Logs the class and method name, the message and the request's raw URL through
            ' SaveTextToFile. The method then returns normally, so callers cannot tell a failed
            ' read from an empty result.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ReferLetterDataTable
        Finally
            readerCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole doctor list for DoCode. It deletes every existing row for that code and
    ''' then inserts one row per list item in the same transaction, so a failure partway leaves the
    ''' old list in place. An empty list commits with no rows left for DoCode. Each item is inserted
    ''' as given, with no check for duplicate DO_CODE values.
    ''' </summary>
    Public Function SaveDiabeticPassportDoctor(ByVal _templateDtolist As List(Of DisbeticPassportDetails), ByVal DoCode As String) As Boolean
        Dim OleDbTransact As OleDbTransaction
        Dim readerCommand As New OleDbCommand
        Dim dbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings()
        Dim i As Integer = 0
        Try

            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            readerCommand.Connection = dbConnection
            ' The transaction must be attached to the command before the first ExecuteNonQuery,
            ' because the delete and all the inserts have to commit or roll back together.
            OleDbTransact = dbConnection.BeginTransaction
            readerCommand.Transaction = OleDbTransact
            Dim sSQL As String = "delete from DIABETICPASSPORTDOCTORS where DPC_DOCODE=?"
            readerCommand.CommandText = sSQL
            readerCommand.Parameters.AddWithValue("?", DoCode)
            readerCommand.ExecuteNonQuery()
            ' For example, with DoCode "D1" and items whose DO_CODE values are "A" and "B", the
            ' table ends up holding exactly (D1,A) and (D1,B).
            For Each item In _templateDtolist

                sSQL = " insert into DIABETICPASSPORTDOCTORS (DPC_DOCODE,DO_CODE,DPD_ENTDATE,US_CODE) values(?,?,sysdate,?)   "
                readerCommand.CommandText = sSQL
                ' Clear removes the delete's parameter, and then the previous item's parameters,
                ' so that exactly three values match the three placeholders in order.
                readerCommand.Parameters.Clear()
                readerCommand.Parameters.AddWithValue("?", DoCode)
                readerCommand.Parameters.AddWithValue("?", item.DO_CODE)
                ' Appending "" turns a missing session value into an empty string, so US_CODE gets
                ' "" instead of a null.
                readerCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode") & ""))
                readerCommand.ExecuteNonQuery()
            Next
            ' Nothing becomes visible to other sessions until this Commit runs, after the last
            ' insert.
            OleDbTransact.Commit()
            dbConnection.Close()
            Return True
        Catch ex As Exception
            ' Rolls back the delete and any inserts already run before the error is logged, and
            ' returns False.
            If OleDbTransact IsNot Nothing Then OleDbTransact.Rollback()
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            readerCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "Patient Diabetic Passport View"

    ''' <summary>
    ''' Lists every active passport item in an 'S'-type group with its SOFA bands. It is ordered
    ''' first by group order and then by item order, and it also returns PD_CODE and DPC_VITALFIELD,
    ''' which GetSOFAScore does not.
    ''' </summary>
    Public Function GetSOFAScoreSettings() As System.Data.DataTable
        Dim objAppSettings As New AppSettings()
        Dim ReferLetterDataTable As DataTable
        Dim dbConnection As New OleDbConnection
        Dim readerCommand As New OleDbCommand
        Dim sSQL As String = ""
        ReferLetterDataTable = New DataTable()
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            readerCommand.Connection = dbConnection
            sSQL = " select SFN_Slno,DIABETICPASSPORTMST.DPN_SLNO,DPC_DESC,SFN_0MIN,SFN_0MAX,SFN_1MIN,SFN_1MAX,SFN_2MIN,SFN_2MAX, "
            sSQL = sSQL & " SFN_3MIN,SFN_3MAX,SFN_4MIN,SFN_4MAX,SFD_ENTDATE,SOFASCORE_SETTINGS.US_CODE,DIABETICPASSPORTMST.PD_CODE, DPC_VITALFIELD  "
            sSQL = sSQL & " from SOFASCORE_SETTINGS,DIABETICPASSPORTMST,DIABETICPASSPORTGRP "
            ' With the (+) outer join, items that have no SOFASCORE_SETTINGS row still appear,
            ' with null SFN_Slno and band columns. Callers can read that null key as "not yet
            ' configured".
            sSQL = sSQL & " where SOFASCORE_SETTINGS.DPN_SLNO(+)=DIABETICPASSPORTMST.DPN_SLNO "
            sSQL = sSQL & " AND DIABETICPASSPORTMST.DGN_SLNO=DIABETICPASSPORTGRP.dgn_slno  "
            ' nvl makes a null DPC_STATUS count as 'N' and a null DGC_TYPE count as 'D', so rows
            ' with either value missing are left out.
            sSQL = sSQL & " and nvl(DPC_STATUS,'N')='Y' and nvl(DIABETICPASSPORTGRP.DGC_TYPE,'D')='S'"
            sSQL = sSQL & " order by DGN_ORDER,DPN_ORDER "
            readerCommand.CommandText = sSQL
            Using LeadReader As OleDbDataReader = readerCommand.ExecuteReader()
                ReferLetterDataTable.Load(LeadReader)
            End Using
            dbConnection.Close()
            Return ReferLetterDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ReferLetterDataTable
        Finally
            readerCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upserts one SOFASCORE_SETTINGS row per list item, keyed on the SFN_SLNO and DPN_SLNO pair,
    ''' with all items committed together at the end. Each row holds a MIN and MAX value for each
    ''' score level from 0 to 4. An empty list commits no changes and returns True.
    ''' </summary>
    Public Function SaveSOFAScoreSettings(ByVal _templateDtolist As List(Of SOFAScoreSettings)) As Boolean
        Dim OleDbTransact As OleDbTransaction
        Dim readerCommand As New OleDbCommand
        Dim dbConnection As New OleDbConnection
        Dim objAppSettings As New AppSettings()
        Dim i As Integer
        Dim sSQL As String = ""
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            readerCommand.Connection = dbConnection
            OleDbTransact = dbConnection.BeginTransaction
            readerCommand.Transaction = OleDbTransact
            For Each item In _templateDtolist
                readerCommand.Parameters.Clear()
                ' Counts the existing rows with this key pair; a count of zero sends the item to
                ' the insert branch.
                sSQL = " select count(SFN_SLNO) from SOFASCORE_SETTINGS WHERE  "
                sSQL = sSQL & "SFN_SLNO = ? "
                sSQL = sSQL & " AND DPN_SLNO = ?"
                readerCommand.CommandText = sSQL
                readerCommand.Parameters.AddWithValue("?", item.SFN_SLNO)
                readerCommand.Parameters.AddWithValue("?", item.DPN_SLNO)
                i = readerCommand.ExecuteScalar
                readerCommand.Parameters.Clear()

                ' An item whose SFN_SLNO is not in the table, such as the null key that
                ' GetSOFAScoreSettings returns for an unconfigured item, gives a count of 0 and is
                ' inserted.
                If (i = 0 Or i = 0) Then
                    ' The next key is the table's highest SFN_Slno plus one, read inside the same
                    ' transaction. If the maximum is 7, the new key is 8; if the table is empty,
                    ' nvl turns the null maximum into 0 and the key is 1.
                    sSQL = " select nvl(max(SFN_Slno),0)+1  from SOFASCORE_SETTINGS "
                    readerCommand.CommandText = sSQL
                    ' Replaces the item's SFN_SLNO with the generated key before it is bound as
                    ' the first insert parameter.
                    item.SFN_SLNO = readerCommand.ExecuteScalar
                    sSQL = "INSERT INTO SOFASCORE_SETTINGS (SFN_SLNO, "
                    sSQL = sSQL & "                                           DPN_SLNO, "
                    sSQL = sSQL & "                                           SFN_0MIN, "
                    sSQL = sSQL & "                                           SFN_0MAX, "
                    sSQL = sSQL & "                                           SFN_1MIN, "
                    sSQL = sSQL & "                                           SFN_1MAX, "
                    sSQL = sSQL & "                                           SFN_2MIN, "
                    sSQL = sSQL & "                                           SFN_2MAX, "
                    sSQL = sSQL & "                                           SFN_3MIN,  "
                    sSQL = sSQL & "                                           SFN_3MAX,  "
                    sSQL = sSQL & "                                           SFN_4MIN, "
                    sSQL = sSQL & "                                           SFN_4MAX,  "
                    sSQL = sSQL & "                                         SFD_ENTDATE, "
                    sSQL = sSQL & "                                          US_CODE )  "
                    sSQL = sSQL & "     VALUES (?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    sSQL = sSQL & "             ?, "
                    ' SFD_ENTDATE comes from the database clock, so it takes no parameter. That
                    ' leaves 13 placeholders for the 13 values added below.
                    sSQL = sSQL & "             sysdate, "
                    sSQL = sSQL & "             ? "
                    sSQL = sSQL & "             ) "
                    readerCommand.CommandText = sSQL
                    readerCommand.Parameters.Clear()
                    ' The order must match the column list: the key, DPN_SLNO, the ten band values
                    ' from 0MIN to 4MAX, and then the user code.
                    readerCommand.Parameters.AddWithValue("?", item.SFN_SLNO)
                    readerCommand.Parameters.AddWithValue("?", item.DPN_SLNO)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_0MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_0MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_1MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_1MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_2MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_2MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_3MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_3MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_4MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_4MAX)
                    readerCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode") & ""))
                    readerCommand.ExecuteNonQuery()
                Else
                    ' The update overwrites all ten band values, stamps the current date and the
                    ' user, and leaves the key columns unchanged.
                    sSQL = "    UPDATE SOFASCORE_SETTINGS "
                    sSQL = sSQL & "   SET SFN_0MIN = ?, "
                    sSQL = sSQL & "       SFN_0MAX = ?, "
                    sSQL = sSQL & "       SFN_1MIN = ?, "
                    sSQL = sSQL & "       SFN_1MAX = ?, "
                    sSQL = sSQL & "       SFN_2MIN = ?, "
                    sSQL = sSQL & "       SFN_2MAX = ?, "
                    sSQL = sSQL & "       SFN_3MIN = ?, "
                    sSQL = sSQL & "       SFN_3MAX = ?,"
                    sSQL = sSQL & "       SFN_4MIN = ?,"
                    sSQL = sSQL & "       SFN_4MAX = ?,"
                    sSQL = sSQL & "    SFD_ENTDATE = sysdate,"
                    sSQL = sSQL & "        US_CODE = ?"
                    sSQL = sSQL & "       WHERE SFN_SLNO = ?"
                    sSQL = sSQL & "       AND DPN_SLNO = ? "

                    readerCommand.CommandText = sSQL
                    readerCommand.Parameters.Clear()
                    ' Positional binding means the SET values come first in column order, then
                    ' US_CODE, and last the two WHERE keys. Reordering either list would write
                    ' values into the wrong columns.
                    readerCommand.Parameters.AddWithValue("?", item.SFN_0MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_0MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_1MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_1MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_2MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_2MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_3MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_3MAX)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_4MIN)
                    readerCommand.Parameters.AddWithValue("?", item.SFN_4MAX)
                    readerCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode") & ""))
                    readerCommand.Parameters.AddWithValue("?", item.SFN_SLNO)
                    readerCommand.Parameters.AddWithValue("?", item.DPN_SLNO)
                    readerCommand.ExecuteNonQuery()
                End If
            Next
            ' A single commit covers every insert and update from the loop. If an error is thrown
            ' first, the Catch returns False without committing.
            OleDbTransact.Commit()
            dbConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The transaction is disposed before the command and the connection it belongs to.
            If OleDbTransact IsNot Nothing Then OleDbTransact.Dispose()
            readerCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same join and filters as GetSOFAScoreSettings, without PD_CODE and DPC_VITALFIELD. A dpnSlno
    ''' of 0 returns all matching items; any other value narrows the result to that item.
    ''' </summary>
    Public Function GetSOFAScore(ByVal dpnSlno As Integer) As System.Data.DataTable
        Dim objAppSettings As New AppSettings()
        Dim ReferLetterDataTable As DataTable
        Dim dbConnection As New OleDbConnection
        Dim readerCommand As New OleDbCommand
        Dim sSQL As String = ""
        ReferLetterDataTable = New DataTable()
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            readerCommand.Connection = dbConnection
            sSQL = " select SFN_Slno,DIABETICPASSPORTMST.DPN_SLNO,DPC_DESC,SFN_0MIN,SFN_0MAX,SFN_1MIN,SFN_1MAX,SFN_2MIN,SFN_2MAX, "
            sSQL = sSQL & " SFN_3MIN,SFN_3MAX,SFN_4MIN,SFN_4MAX,SFD_ENTDATE,SOFASCORE_SETTINGS.US_CODE  "
            sSQL = sSQL & " from SOFASCORE_SETTINGS,DIABETICPASSPORTMST,DIABETICPASSPORTGRP "
            sSQL = sSQL & " where SOFASCORE_SETTINGS.DPN_SLNO(+)=DIABETICPASSPORTMST.DPN_SLNO "
            sSQL = sSQL & " AND DIABETICPASSPORTMST.DGN_SLNO=DIABETICPASSPORTGRP.dgn_slno  "
            sSQL = sSQL & " and nvl(DPC_STATUS,'N')='Y' and nvl(DIABETICPASSPORTGRP.DGC_TYPE,'D')='S'"
            ' Only rows whose SOFASCORE_SETTINGS.DPN_SLNO equals dpnSlno pass this test. An item
            ' with no settings row has a null there, so it drops out even though the outer join
            ' produced it.
            If dpnSlno <> 0 Then
                ' The integer is placed straight into the SQL text, with no placeholder. For
                ' example, 12 yields "...='S'and  SOFASCORE_SETTINGS.DPN_SLNO=12"; the missing
                ' space is accepted because the preceding literal ends in a quote.
                sSQL = sSQL & "and  SOFASCORE_SETTINGS.DPN_SLNO=" & dpnSlno & ""
            End If
            sSQL = sSQL & " order by DGN_ORDER,DPN_ORDER "
            readerCommand.CommandText = sSQL
            Using LeadReader As OleDbDataReader = readerCommand.ExecuteReader()
                ReferLetterDataTable.Load(LeadReader)
            End Using
            dbConnection.Close()
            Return ReferLetterDataTable
        Catch ex As Exception
            ' As in the other reads, the error is logged and the table is returned in whatever
            ' state it was in when the error occurred.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ReferLetterDataTable
        Finally
            readerCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
