' Lists inpatient discharge bills with their admission, insurance and user details, adding a
' filter supplied by the caller and returning the rows as a DataTable. SearchData opens its own
' connection from AppSettings, loads the results through a data reader, and disposes the command
' and connection in Finally. On any exception it logs the error through AppSettings.SaveTextToFile
' and returns Nothing instead of rethrowing.
Imports System.Security.Cryptography
Imports System.Web
Imports Cylaza.Sysatro.CAS.DataClass.Disbill
Imports Cylaza.Sysatro.CAS.SqlDataLayer.GenericDataAccess
Imports Cylaza.Sysatro.CAS.DataLayer
Imports System.Data
Partial Public Class IpDischargeBillDAL
#Region ""

#Region "Bill Search"
    ''' <summary>
    ''' Filter is appended as-is after the last join condition, so it must be empty or begin with
    ''' AND. It must not hold an ORDER BY, because the ordering is added after it. An empty Filter
    ''' returns every bill that has a matching admission.
    ''' </summary>
    Public Function SearchData(ByVal Filter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOraCommand As OleDb.OleDbCommand
        Dim objOraConnection As New OleDb.OleDbConnection
        objOraCommand = New OleDb.OleDbCommand
        Dim oDT As New DataTable
        Dim qryString As String = ""
        Try
            objOraConnection.ConnectionString = objAppSettings.GetConnectionString
            objOraConnection.Open()
            objOraCommand.Connection = objOraConnection
            ' When Dmc_Multicreditdisbill is 'Y', the prepared date is shown, falling back to
            ' DMD_DATE if it is null. Any other value shows DMD_DATE. The sort at the end still
            ' uses the raw DMD_DATE column.
            qryString = qryString & "SELECT Decode(Nvl(Dmc_Multicreditdisbill,'N'),'Y',Nvl(disbillmast.Dmd_Prepareddt,Disbillmast.DMD_DATE),Disbillmast.DMD_DATE) DMD_DATE,"
            qryString = qryString & "  disbillmast.DM_NO, "
            ' Any code other than C, R, M or U comes back as null.
            qryString = qryString & "  Decode(disbillmast.DMC_CACR,'C','Cash','R','Credit','M','Complimentary','U','Unsettled') Dmc_Cacr, "
            qryString = qryString & "  disbillmast.PT_NO, "
            qryString = qryString & "  INITCAP (IPADMISS.PTC_PTNAME) PTC_PTNAME, "
            qryString = qryString & "  IPADMISS.ins_slno, "
            qryString = qryString & "  INSURANCEMASTER.INC_DESC insurance, "
            qryString = qryString & "  disbillmast.dmc_slno, "
            qryString = qryString & "  disbillmast.DMC_CANCEL,Ipadmiss.Ip_No,Nvl(Disbillmast.Dmn_Netamt,0) Dmn_Netamt, "
            qryString = qryString & "  Nvl(Disbillmast.Dmn_Finalptpayable,0) Dmn_Finalptpayable,Nvl(Disbillmast.Dmn_Finalcredit,0) Dmn_Finalcredit, "
            qryString = qryString & "  Users.Usc_Name,Edituser.Usc_Name Editusc_Name, "
            ' Cancelled bills get an empty status and 'U' bills get 'Unsettled'. Otherwise the
            ' CASE branches are tried in order. For example, payable 100 and credit 50 give UnPaid
            ' when nothing is received, Partial when 60 is received, and Paid when 150 is
            ' received. Payable -20 with no cheque received gives Unsettled.
            qryString = qryString & "  Decode(Disbillmast.Dmc_Cancel,'C','',Decode(disbillmast.dmc_cacr,'U','Unsettled', "
            qryString = qryString + "  case "
            qryString = qryString + "  WHEN (nvl(dmn_finalptpayable,0)+nvl(dmn_finalcredit,0))>0 and nvl(dmn_finalptpayable,0)>=0 and nvl(dmn_recvd,0)=0 "
            qryString = qryString + "      THEN "
            qryString = qryString + " 'UnPaid' "
            qryString = qryString + "  WHEN (nvl(dmn_finalptpayable,0)+nvl(dmn_finalcredit,0) >0 and nvl(dmn_recvd,0)>0 and  nvl(dmn_finalptpayable,0)+nvl(dmn_finalcredit,0)<>nvl(dmn_recvd,0)) "
            qryString = qryString + "      THEN "
            qryString = qryString + " 'Partial' "
            qryString = qryString + "  WHEN (nvl(dmn_finalptpayable,0) <0 and nvl(dmn_chrecvd,0) =0 ) "
            qryString = qryString + "      THEN "
            qryString = qryString + " 'Unsettled' "
            qryString = qryString + "      ELSE "
            qryString = qryString + " 'Paid' "
            qryString = qryString + "   END)) PAIDSTATUS "
            qryString = qryString & "FROM IPADMISS, "
            qryString = qryString & "  disbillmast, "
            qryString = qryString & "  patinsurance, "
            qryString = qryString & "  INSURANCEMASTER, "
            qryString = qryString & "  Users, Users Edituser "
            ' Bill and admission are an inner join. The (+) outer joins keep bills that lack
            ' insurance, a creating user or an editing user, leaving those columns null.
            qryString = qryString & "WHERE (IPADMISS.ip_no    = disbillmast.ip_no) "
            qryString = qryString & "AND IPADMISS.ins_slno    = patinsurance.ins_slno(+) "
            qryString = qryString & "AND Disbillmast.Us_Code  = Users.Us_Code(+) "
            qryString = qryString & "AND Disbillmast.Dmc_Edituscode  = Edituser.Us_Code(+) "
            qryString = qryString & "AND patinsurance.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
            qryString = qryString & Filter
            qryString = qryString & " Order By Disbillmast.Dmd_Date Desc,Disbillmast.Dm_No Desc"
            objOraCommand.CommandText = qryString
            ' The Using block closes the reader before the connection is closed.
            Using objOraDataReader As OleDb.OleDbDataReader = objOraCommand.ExecuteReader()
                oDT.Load(objOraDataReader)
            End Using
            objOraConnection.Close()
            Return oDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                        " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, since failure does not yield an empty table.
            Return Nothing
        Finally
            ' Finally also runs after both Return statements, so the command and connection are
            ' disposed on success and on failure.
            objOraCommand.Dispose()
            objOraConnection.Dispose()
        End Try
    End Function
#End Region
#End Region

End Class
