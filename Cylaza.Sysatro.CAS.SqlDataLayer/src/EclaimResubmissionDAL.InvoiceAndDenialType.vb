Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' The invoice lines of one bill for resubmission: BillType (or Modules) picks the bill kind
    ''' and sBillno (or Billno) the bill, optionally narrowed by CptCode/PdCode. PBL bills are read by
    ''' GetProcedureDetailsPBL, OPR and BIL bills by GetProcedureDetails, net of returns. Returns
    ''' their first table, or Nothing when the read failed.
    ''' </summary>
    Public Function GetInvoiceDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        If Not String.IsNullOrEmpty(_dto.BillType) Then _dto.Modules = _dto.BillType
        If Not String.IsNullOrEmpty(_dto.sBillno) Then _dto.Billno = _dto.sBillno
        Dim ds As DataSet
        If _dto.Modules = "PBL" Then
            ds = GetProcedureDetailsPBL(_dto)
        Else
            ds = GetProcedureDetails(_dto)
        End If
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return Nothing
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' The denial codes (ECLAIMDENIALCODE, as the denial reads join them) of one denial category,
    ''' the first four characters of the code given in eType, or of every category when eType is
    ''' empty; ordered by code. Nothing on failure.
    ''' </summary>
    Public Function GetDenialTypeDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim appset As New AppSettings
        Dim oOleConnection As New OleDbConnection
        Dim oOleCommand As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim ds As DataSet = New DataSet
        Dim strquery As String = ""
        Try
            oOleConnection.ConnectionString = appset.GetConnectionString()
            oOleConnection.Open()
            oOleCommand.Connection = oOleConnection
            strquery = "Select Denial_Code, Initcap(Denial_Descr) Denial_Descr, Substr(Denial_Code,1,4) Category From Eclaimdenialcode "
            If Not String.IsNullOrEmpty(_dto.eType) Then
                strquery &= "Where Substr(Denial_Code,1,4) = ? "
                oOleCommand.Parameters.AddWithValue("?", _dto.eType)
            End If
            strquery &= "Order By Denial_Code"
            oOleCommand.CommandText = strquery
            Using oOleReader = oOleCommand.ExecuteReader
                dt.Load(oOleReader)
                ds.Tables.Add(dt)
            End Using
            oOleConnection.Close()
            Return ds
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleCommand.Dispose()
            oOleConnection.Dispose()
        End Try
    End Function
End Class
