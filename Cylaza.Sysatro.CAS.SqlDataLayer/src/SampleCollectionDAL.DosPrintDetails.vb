' Stores a set of print-detail rows under a newly generated print code and reads them back.
' SavDosPrintDtlData builds the code, clears any rows already under it, inserts one
' DOSDETLPRINTLIST row per item in one transaction, and returns the code. GetDosPrintdetlData then
' takes that code to fetch the same rows. The print code is the only link between the two calls.
Imports System.Web
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Data
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Transactions

Partial Public Class SampleCollectionDAL


#Region "Sample Collection Print DetailsData"

    Public Function SavDosPrintDtlData(ByVal ListSampleCollectionDosPrint As List(Of DOSPrintDetlDto)) As String
        Dim oAppSettings As New AppSettings
        Dim oConnection As OleDbConnection
        Dim oCommand As New OleDbCommand
        oConnection = New OleDbConnection

        Dim oTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim Sampnocharupd As String

        Dim dl_SettingsDAL As New SettingsDAL
        oConnection.ConnectionString = oAppSettings.GetConnectionString()

        oConnection.Open()
        oCommand.Connection = oConnection

        oTrans = oConnection.BeginTransaction()
        oCommand.Transaction = oTrans
        Try


            Dim rdm As New Random()
            Dim rdmintValue As Integer
            ' Next(10000) gives 0 to 9999 with no zero padding, so this part of the code can be
            ' one to five digits long.
            rdmintValue = rdm.Next(10000)
            Dim lstrPrintcode As String = ""
            Dim lstSerNo As List(Of String) = (From samplecoll In ListSampleCollectionDosPrint _
                                              Select samplecoll.TSC_PDCODESUB).Distinct.ToList

            ' The code is the first distinct sub-code, then the random number, then the 24-hour
            ' time. For example, sub-code "L12", random 482 and 14:05:09 give "L12482140509". An
            ' empty list has no element 0, so this line throws, the transaction is rolled back and
            ' Nothing is returned.
            lstrPrintcode = lstSerNo(0).ToString & rdmintValue & Date.Now.ToString("HHmmss").Trim

            ' If a generated code repeats an earlier one, this delete removes the earlier rows
            ' first, so the code then holds only this call's items.
            sSql = " DELETE FROM  DOSDETLPRINTLIST WHERE DPC_PRINTCODE = ? "

            oCommand.CommandText = sSql
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("?", lstrPrintcode & "")
            Dim intCmd As Integer = oCommand.ExecuteNonQuery()

            '************ Save the Print List *****************************************

            For Each ListDosPrintDetl As DOSPrintDetlDto In ListSampleCollectionDosPrint
                With ListDosPrintDetl
                    sSql = ""
                    sSql = " INSERT INTO DOSDETLPRINTLIST (DPC_PRINTCODE, "
                    sSql += "                                SMC_SLNO, "
                    sSql += "                                BMC_SLNO , "
                    sSql += "                                PD_CODE, "
                    sSql += "                                TSC_PDCODESUB, "
                    sSql += "                                DPD_GENDATETIME) "
                    sSql += "     VALUES (?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             SYSDATE) "
                    oCommand.CommandText = sSql
                    oCommand.Parameters.Clear()
                    ' Appending "" turns a Nothing value into an empty string. The parameters are
                    ' added in the same order as the "?" markers, because OLE DB binds them by
                    ' position.
                    oCommand.Parameters.AddWithValue("?", lstrPrintcode & "")
                    oCommand.Parameters.AddWithValue("?", .DPC_SMCSLNO & "")
                    oCommand.Parameters.AddWithValue("?", .DPN_BMCSLNO & "")
                    oCommand.Parameters.AddWithValue("?", .PD_CODE & "")
                    oCommand.Parameters.AddWithValue("?", .TSC_PDCODESUB & "")

                    Dim intCmd2 As Integer = oCommand.ExecuteNonQuery()

                End With

            Next


            ' The code is returned only after every insert and the delete have committed together.
            oTrans.Commit()

            oConnection.Close()

            Return lstrPrintcode
        Catch ex As Exception
            ' Any failure in the loop or the delete undoes the delete and every insert already
            ' made. The caller gets Nothing instead of a print code.
            oTrans.Rollback()
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally

            oCommand.Dispose()
            oConnection.Dispose()
        End Try


    End Function
    Public Function GetDosPrintdetlData(Optional ByVal DPC_PRINTCODE As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As OleDbConnection
        Dim oCommand As New OleDbCommand
        oConnection = New OleDbConnection

        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim oDtresult As New DataTable

        Try


            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            sSql = "SELECT  "
            sSql += "  DPC_PRINTCODE, "
            sSql += "   SMC_SLNO , "
            sSql += "  BMC_SLNO ,PD_CODE,TSC_PDCODESUB"
            sSql += "    FROM DOSDETLPRINTLIST "

            ' With no code, the query has no WHERE clause and returns every row in
            ' DOSDETLPRINTLIST. A given code is trimmed before it is bound.
            If DPC_PRINTCODE <> "" Then
                sSql += "   WHERE "
                sSql += "  DPC_PRINTCODE  = ? "
                oCommand.Parameters.AddWithValue("?", DPC_PRINTCODE.Trim)
            End If


            oCommand.CommandText = sSql
            Using odatareader As OleDbDataReader = oCommand.ExecuteReader
                dt.Load(odatareader)
            End Using

            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
#End Region

End Class
