' Marks records as flagged ('Y') in the SISMEDDETL detail table and, when asked, in the SISMEDMAST
' master table, all within one OleDb transaction. Each DTO is applied in list order on one shared
' command. Either every update commits or the transaction is rolled back, the error is logged, and
' the method returns False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web

Public Class SRMarkingDAL

#Region "Public Methods"
#Region "Save SRMarking Data "
    Public Function SaveSRMarkingData(ByVal ListSRMarkingDto As List(Of SRMarkingDto), Optional ByVal CountOfItems As String = "") As Boolean
        Dim ObjConnection As New OleDbConnection, ObjCommand As New OleDbCommand, _
            ObjTransaction As OleDbTransaction
        Dim ObjAppSetting As New AppSettings, StrSQL As String = ""
        Try
            ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString()
            ObjConnection.Open()
            ObjCommand.Connection = ObjConnection
            ObjTransaction = ObjConnection.BeginTransaction()
            ObjCommand.Transaction = ObjTransaction
            For Each SRMarkingDto As SRMarkingDto In ListSRMarkingDto
                Dim ObjSRMarkingDto As SRMarkingDto = SRMarkingDto
                '1.SISMEDDETL
                StrSQL = "UPDATE SISMEDDETL  "
                StrSQL += "SET SIC_MARK='Y' "
                StrSQL += "WHERE SIC_SLNO=? AND IT_CODE=? AND "
                StrSQL += "ITC_DOCTYPE=? AND ITC_DOCNO=? AND "
                StrSQL += "ITC_SLNO =?"
                ObjCommand.CommandText = StrSQL
                ' The command is reused on every pass, so old parameters must be cleared; OleDb
                ' binds "?" markers by position, so the values must be added in the same order as
                ' the markers.
                ObjCommand.Parameters.Clear()
                ' A Nothing key is sent as an empty string rather than left unbound.
                ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.SicSlno, ""))
                ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.IT_Code, ""))
                ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.ITC_Doc_Type, ""))
                ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.ITC_Doc_No, ""))
                ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.ITC_SlNo, ""))
                ObjCommand.ExecuteNonQuery()

                ' Only an exact, case-sensitive "Y" also marks the master row; the default ""
                ' skips it. DTOs that share a SicSlno update the same master row again with the
                ' same value.
                If CountOfItems = "Y" Then
                    '2.SISMEDMAST
                    StrSQL = "UPDATE SISMEDMAST  "
                    StrSQL += "SET SIC_MARK = 'Y' "
                    StrSQL += "WHERE SIC_SLNO = ?"
                    ObjCommand.CommandText = StrSQL
                    ObjCommand.Parameters.Clear()
                    ObjCommand.Parameters.AddWithValue("?", If(ObjSRMarkingDto.SicSlno, ""))
                    ObjCommand.ExecuteNonQuery()
                End If
            Next
            ' Nothing is committed until every DTO has been applied, so one failed update discards
            ' the whole batch.
            ObjTransaction.Commit()
            ObjConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection or starting the
            ' transaction failed.
            If ObjTransaction IsNot Nothing Then
                If ObjTransaction IsNot Nothing Then ObjTransaction.Rollback()
            End If
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + _
                                         System.Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + _
                                         HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on both success and failure, so the connection is released either way.
            ObjCommand.Dispose()
            ObjConnection.Dispose()
        End Try
    End Function
#End Region
#End Region
End Class
