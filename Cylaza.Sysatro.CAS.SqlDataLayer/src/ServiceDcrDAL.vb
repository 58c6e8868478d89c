Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Daily collection registers (DCR) of service billing: the billing day closes of BLDAYCLOSE, each
''' covering a serial range of bills (DAC_FROM_BL..DAC_TO_BL), refunds and petty cash of one outlet
''' and counter, as the billing day close checks read them. Failures are logged and give Nothing.
''' </summary>
Public Class ServiceDcrDAL
    ''' <summary>
    ''' The session hospital's day closes dated from oItfromDt through oItTodt (dd/MM/yyyy), newest
    ''' first, with outlet, counter and the serial ranges they close.
    ''' </summary>
    Public Function GetServiceDcrList(ByVal oItfromDt As String, ByVal oItTodt As String) As DataTable
        Dim sSql As String = "SELECT BLDAYCLOSE.DA_NO, BLDAYCLOSE.DAD_DATE, BLDAYCLOSE.OU_CODE, BILLCOUNTER.BCC_DESC, BLDAYCLOSE.CN_CODE, BLDAYCLOSE.US_CODE, " &
                             "BLDAYCLOSE.DAC_FROM_BL, BLDAYCLOSE.DAC_TO_BL, BLDAYCLOSE.DAC_FROM_REFUND, BLDAYCLOSE.DAC_TO_REFUND, BLDAYCLOSE.DAC_FROM_PETTY, BLDAYCLOSE.DAC_TO_PETTY " &
                             "FROM BLDAYCLOSE, BILLCOUNTER WHERE BLDAYCLOSE.OU_CODE = BILLCOUNTER.OU_CODE(+) AND BLDAYCLOSE.DAC_MHCODE = ? " &
                             "AND BLDAYCLOSE.DAD_DATE >= TO_DATE(?,'dd/MM/yyyy') AND BLDAYCLOSE.DAD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss') ORDER BY BLDAYCLOSE.DAD_DATE DESC, BLDAYCLOSE.DA_NO DESC"
        Return GetTable(sSql, If(HttpContext.Current.Session("HoCode"), ""), If(oItfromDt, ""), If(oItTodt, "") & " 23:59:59")
    End Function

    ''' <summary>
    ''' The documents one day close (DA_NO olDcrNo) covers: its outlet and counter's bills within
    ''' its bill range, and their refunds within its refund range with negative amounts; by serial.
    ''' </summary>
    Public Function GetServiceDcrDet(ByVal olDcrNo As String) As DataTable
        Dim sSql As String = "SELECT 'BILL' DOCTYPE, BILLMAST.BMC_SLNO SLNO, BILLMAST.BM_NO DOCNO, BILLMAST.BMD_DATE DOCDATE, BILLMAST.PT_NO, BILLMAST.PTC_NAME, BILLMAST.BMC_CACR CACR, " &
                             "NVL(BILLMAST.BMN_NETAMT,0) NETAMT, NVL(BILLMAST.BMN_CASH,0) CASH, NVL(BILLMAST.BMN_CARD,0) CARD, NVL(BILLMAST.BMN_CHEQUE,0) CHEQUE, NVL(BILLMAST.BMN_CREDIT,0) CREDIT " &
                             "FROM BILLMAST, BLDAYCLOSE WHERE BLDAYCLOSE.DA_NO = ? AND BILLMAST.OU_CODE = BLDAYCLOSE.OU_CODE AND BILLMAST.CN_CODE = BLDAYCLOSE.CN_CODE " &
                             "AND BILLMAST.BMC_SLNO BETWEEN BLDAYCLOSE.DAC_FROM_BL AND BLDAYCLOSE.DAC_TO_BL AND BILLMAST.BMC_CANCEL IS NULL " &
                             "UNION ALL SELECT 'REFUND', REFUNDBILLMAST.RFC_SLNO, REFUNDBILLMAST.RF_NO, REFUNDBILLMAST.RFD_DATE, BILLMAST.PT_NO, BILLMAST.PTC_NAME, REFUNDBILLMAST.RFC_CACR, " &
                             "-NVL(REFUNDBILLMAST.RFN_NETAMT,0), -NVL(REFUNDBILLMAST.RFN_CASH,0), -NVL(REFUNDBILLMAST.RFN_CARD,0), -NVL(REFUNDBILLMAST.RFN_CHEQUE,0), -NVL(REFUNDBILLMAST.BMN_RTCREDIT,0) " &
                             "FROM REFUNDBILLMAST, BILLMAST, BLDAYCLOSE WHERE BLDAYCLOSE.DA_NO = ? AND REFUNDBILLMAST.BMC_SLNO = BILLMAST.BMC_SLNO AND REFUNDBILLMAST.OU_CODE = BLDAYCLOSE.OU_CODE " &
                             "AND REFUNDBILLMAST.CN_CODE = BLDAYCLOSE.CN_CODE AND REFUNDBILLMAST.RFC_SLNO BETWEEN BLDAYCLOSE.DAC_FROM_REFUND AND BLDAYCLOSE.DAC_TO_REFUND " &
                             "AND NVL(REFUNDBILLMAST.RFC_CANCEL,'N') = 'N' ORDER BY 1, 2"
        Return GetTable(sSql, If(olDcrNo, ""), If(olDcrNo, ""))
    End Function

    Private Function GetTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim dt As New DataTable
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            command.CommandText = sSql
            For Each oValue As Object In values
                command.Parameters.AddWithValue("?", oValue)
            Next
            Using dataReader As OleDbDataReader = command.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
End Class
