' Business layer over InfusionTransfusionDAL: every method creates its own DAL instance and
' forwards the DTO, with some extra work before or after the call. Insert stamps the current time
' on the header and items and numbers the items before saving. Insert and update turn any
' exception into False, and only update logs it. The report method reads the summary table, then,
' for each summary row, writes that row's ITN_SLNO into the caller's DTO and fetches its detail
' rows. It joins the details into display strings, some of which carry HTML markup.
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class InfusionTransfusionBLL
    ''' <summary>
    ''' Each DateTime.Now is read separately, so the header and item timestamps can differ by a few
    ''' ticks; any exception, including one from the DAL, returns False with nothing logged.
    ''' </summary>
    Public Function Insert_InTrans_Fusion(_InfustionTransfustionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As Boolean
        Dim _InfusionTransfusionDAL As New SqlDataLayer.InfusionTransfusionDAL()
        ' Item numbering starts at 1 and follows the collection's enumeration order.
        Dim Count As Integer = 1
        Try
            _InfustionTransfustionDto.EDT_DATE = DateTime.Now
            _InfustionTransfustionDto.ITD_DATE = DateTime.Now

            For Each row As Cylaza.Sysatro.CAS.Core.InfusionTransfusionItem In _InfustionTransfustionDto.InTransItem
                row.EDT_DATE = DateTime.Now
                ' ITN_ORDER is a string, so three items get "1", "2" and "3".
                row.ITN_ORDER = CStr(Count)
                Count = Count + 1
            Next
            Return _InfusionTransfusionDAL.Insert_InTrans_Fusion(_InfustionTransfustionDto)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On failure the method name is found by reflection and logged with the message and source,
    ''' then False is returned instead of rethrowing.
    ''' </summary>
    Public Function Update_InTrans_Fusion(_InfustionTransfustionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As Boolean
        Dim _InfusionTransfusionDAL As New SqlDataLayer.InfusionTransfusionDAL()
        Try
            Return _InfusionTransfusionDAL.Update_InTrans_Fusion(_InfustionTransfustionDto)
        Catch ex As Exception
            Dim _AppSettings As New SqlDataLayer.AppSettings
            _AppSettings.SaveTextToFile("InfusionTransfusionBLL ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' These lookups have no exception handling, so DAL errors reach the caller.
    ''' </summary>
    Public Function GetInfusionTransfusionHistory(_InfustionTransfustionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As DataTable
        Dim _InfusionTransfusionDAL As New SqlDataLayer.InfusionTransfusionDAL()
        Return _InfusionTransfusionDAL.GetInfusionTransfusionHistory(_InfustionTransfustionDto)
    End Function
    Public Function GetInfusionTransfusionDetails(_InfustionTransfustionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As DataTable
        Dim _InfusionTransfusionDAL As New SqlDataLayer.InfusionTransfusionDAL()
        Return _InfusionTransfusionDAL.GetInfusionTransfusionDetails(_InfustionTransfustionDto)
    End Function
    Public Function Cancel_InTrans_Fusion(_InfustionTransfustionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As Boolean
        Dim _InfusionTransfusionDAL As New SqlDataLayer.InfusionTransfusionDAL()
        Return _InfusionTransfusionDAL.Cancel_InTrans_Fusion(_InfustionTransfustionDto)
    End Function

    Public Function GetInfusionTransfusionSummary(_InfustionTransfusionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As DataTable
        Dim InfusionTransfusionDAL As New Sysatro.CAS.SqlDataLayer.InfusionTransfusionDAL
        Return InfusionTransfusionDAL.GetInfusionTransfusionSummary(_InfustionTransfusionDto)
    End Function

    ''' <summary>
    ''' Builds a table of untyped (string) columns with one row per summary record, and folds each
    ''' record's detail items into the ItemList, ItemName and Remarks texts.
    ''' </summary>
    Public Function GetInfusionTransfusionReport(_InfustionTransfusionDto As Cylaza.Sysatro.CAS.Core.InfusionTransfusionDto) As DataTable
        Dim _dt As New DataTable
        Dim _inDt As New DataTable
        Dim itemList As String = ""
        Dim _AppSettings As New SqlDataLayer.AppSettings
        Dim remarks As String = ""
        Try

            _dt.Columns.Add("RowNo")
            _dt.Columns.Add("Date")
            _dt.Columns.Add("ItemList")
            _dt.Columns.Add("DocName")
            _dt.Columns.Add("UserName")
            _dt.Columns.Add("DbSlno")
            _dt.Columns.Add("Verified")
            _dt.Columns.Add("ItemName")
            _dt.Columns.Add("Remarks")
            _dt.Columns.Add("startdate")
            _dt.Columns.Add("enddate")

            Dim _DR As DataTableReader
            ' The summary is fetched once, and the DataTableReader walks its rows in order.
            _DR = GetInfusionTransfusionSummary(_InfustionTransfusionDto).CreateDataReader()
            Dim ROWN0 As Integer = 1

            While _DR.Read
                Dim VerifiedBy = ""
                Dim _row As DataRow = _dt.NewRow
                _row("RowNo") = ROWN0.ToString
                _row("Date") = _DR.Item("itd_date").ToString
                ' This overwrites ITN_SLNO on the caller's DTO so the detail query selects this
                ' record's items; afterwards the DTO keeps the last record's value.
                _InfustionTransfusionDto.ITN_SLNO = _DR.Item("itn_slno").ToString
                _inDt = GetInfusionTransfusionDetails(_InfustionTransfusionDto)
                For i As Integer = 0 To _inDt.Rows.Count - 1



                    ' Rows before the last add a trailing comma and the last does not, so
                    ' unverified items "A" 100 and "B" 50 give " A 100 ml, B 50 ml".
                    If i < _inDt.Rows.Count - 1 Then
                        ' Verified is compared as text, and verified items get a red HTML span
                        ' that names USC_NAME.
                        If _inDt(i).Item("Verified").ToString = "True" And Not _inDt(i).Item("USC_NAME").ToString Is Nothing Then
                            itemList = itemList + " " + _inDt(i).Item("ITEM").ToString() + " " + _inDt(i).Item("ITN_QTY").ToString + " ml " + " <span style='color:red;font-size: 10px;'>(Verified by " + _inDt(i).Item("USC_NAME").ToString + " )</span>" + ","
                        Else
                            itemList = itemList + " " + _inDt(i).Item("ITEM").ToString() + " " + _inDt(i).Item("ITN_QTY").ToString + " ml" + ","
                        End If

                        ' ItemName joins item names with bare commas, for example "A,B".
                        If i = 0 Then
                            _row("ItemName") = _inDt(i).Item("ITEM").ToString
                        Else
                            _row("ItemName") = _row("ItemName").ToString + "," + _inDt(i).Item("ITEM").ToString
                        End If
                        ' A comma goes in before every entry after the first, even when that
                        ' entry's remark is empty: remarks "x" then "" give " x, ".
                        If remarks <> "" Then

                            remarks = remarks + ","
                        End If
                        remarks = remarks + " " & IIf(IsDBNull(_inDt(i).Item("ITC_REMARKS").ToString), "", _inDt(i).Item("ITC_REMARKS").ToString)

                    Else
                        ' This branch handles the last detail row and repeats the logic above
                        ' without the trailing comma.
                        If _inDt(i).Item("Verified").ToString = "True" And Not _inDt(i).Item("USC_NAME").ToString Is Nothing Then
                            itemList = itemList + " " + _inDt(i).Item("ITEM").ToString() + " " + _inDt(i).Item("ITN_QTY").ToString + " ml " + " <span style='color:red;font-size: 10px;'>(Verified by " + _inDt(i).Item("USC_NAME").ToString + ")</span>"
                        Else
                            itemList = itemList + " " + _inDt(i).Item("ITEM").ToString() + " " + _inDt(i).Item("ITN_QTY").ToString + " ml"
                        End If

                        If i = 0 Then
                            _row("ItemName") = _inDt(i).Item("ITEM").ToString
                        Else
                            _row("ItemName") = _row("ItemName").ToString + "," + _inDt(i).Item("ITEM").ToString
                        End If
                        If remarks <> "" Then

                            remarks = remarks + ","
                        End If
                        remarks = remarks + " " & IIf(IsDBNull(_inDt(i).Item("ITC_REMARKS").ToString), "", _inDt(i).Item("ITC_REMARKS").ToString)

                    End If

                Next

                ' itemList and remarks are declared outside the loop, so they must be cleared here
                ' or the next record would inherit this record's text.
                _row("ItemList") = itemList
                _row("Remarks") = remarks
                itemList = ""
                remarks = ""
                _row("DocName") = _DR.Item("DOC_NAME")
                _row("UserName") = _DR.Item("USC_NAME")
                _row("DbSlno") = _DR.Item("itn_slno")
                _row("startdate") = _DR.Item("start_date")
                _row("enddate") = _DR.Item("end_date")
                _dt.Rows.Add(_row)
                ' RowNo counts from 1 in reader order and is independent of DbSlno.
                ROWN0 = ROWN0 + 1
            End While
            Return _dt
        Catch ex As Exception
            ' On any failure the partly built table is discarded and Nothing is returned, so
            ' callers must handle a null result.
            _AppSettings.SaveTextToFile("InfusionTransfusionDAL ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function
End Class
